// Stand-in for the CAD host's surfaces (Surface, NurbsSurface, IsoStatus); the host can't be had here.
// NurbsSurface evaluates real rational tensor-product B-splines. Derivatives and normals come from central
// differences; ClosestPoint is a grid search refined by Gauss-Newton steps. Trim keeps the control net and
// narrows the active knot range; Extend widens it past the end spans (the end polynomial continues, so the
// `smooth` flag changes nothing). Rebuild and Offset fit a new net that interpolates surface points at Greville
// parameters: exact for planar and bilinear input, approximate otherwise. InterpolatedCurveOnSurface interpolates
// in (u,v) and then through dense surface points of that curve, so between those points it lies near the surface.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    /// <summary>
    /// Only the four side values are defined here. RhinoCommon's IsoStatus also has None, X and Y,
    /// which have no counterpart in this stub.
    /// </summary>
    public enum IsoStatus { West = 3, South = 4, East = 5, North = 6 }

    public abstract class Surface : GeometryBase
    {
        public abstract Interval Domain(int direction);
        public abstract bool SetDomain(int direction, Interval domain);
        public abstract Point3d PointAt(double u, double v);
        public abstract NurbsSurface ToNurbsSurface();

        internal void Derivatives(double u, double v, out Vector3d su, out Vector3d sv)
        {
            double hu = Math.Abs(Domain(0).Length) * 1e-5, hv = Math.Abs(Domain(1).Length) * 1e-5;
            if (hu == 0) hu = 1e-5;
            if (hv == 0) hv = 1e-5;
            su = (PointAt(u + hu, v) - PointAt(u - hu, v)) / (2 * hu);
            sv = (PointAt(u, v + hv) - PointAt(u, v - hv)) / (2 * hv);
        }

        public virtual Vector3d NormalAt(double u, double v)
        {
            Interval a = Domain(0), b = Domain(1);
            for (int k = 0; k < 5; k++)
            {
                Derivatives(u, v, out var su, out var sv);
                var n = Vector3d.CrossProduct(su, sv);
                if (n.Length > 1e-10 * su.Length * sv.Length && n.Unitize()) return n;
                // collapsed edge: step towards the middle of the domain
                double f = 1e-4 * Math.Pow(10, k);
                u += (a.Mid - u) * f; v += (b.Mid - v) * f;
            }
            return Vector3d.Zero;
        }

        public bool ClosestPoint(Point3d testPoint, out double u, out double v)
        {
            Interval a = Domain(0), b = Domain(1);
            int n = 24;
            if ((this is BrepFace bf ? bf.srf : this) is NurbsSurface ns) n = Math.Min(96, Math.Max(24, 3 * Math.Max(ns.cnt[0], ns.cnt[1])));
            double best = double.MaxValue; u = a.T0; v = b.T0;
            for (int i = 0; i <= n; i++)
                for (int j = 0; j <= n; j++)
                {
                    double s = a.ParameterAt(i / (double)n), t = b.ParameterAt(j / (double)n);
                    double d = PointAt(s, t).DistanceToSquared(testPoint);
                    if (d < best) { best = d; u = s; v = t; }
                }
            for (int it = 0; it < 30; it++)
            {
                var p = PointAt(u, v);
                Derivatives(u, v, out var su, out var sv);
                var r = testPoint - p;
                double a11 = su * su, a12 = su * sv, a22 = sv * sv, b1 = su * r, b2 = sv * r;
                double det = a11 * a22 - a12 * a12;
                double du, dv;
                if (Math.Abs(det) > 1e-14 * (a11 * a22 + 1e-300)) { du = (b1 * a22 - b2 * a12) / det; dv = (a11 * b2 - a12 * b1) / det; }
                else { du = a11 > 0 ? b1 / a11 : 0; dv = a22 > 0 ? b2 / a22 : 0; }
                double nu = Clamp(u + du, a), nv = Clamp(v + dv, b);
                if (PointAt(nu, nv).DistanceToSquared(testPoint) > p.DistanceToSquared(testPoint)) { nu = Clamp(u + du / 4, a); nv = Clamp(v + dv / 4, b); }
                if (PointAt(nu, nv).DistanceToSquared(testPoint) > p.DistanceToSquared(testPoint)) break;
                bool done = Math.Abs(nu - u) <= 1e-13 * (1 + Math.Abs(a.Length)) && Math.Abs(nv - v) <= 1e-13 * (1 + Math.Abs(b.Length));
                u = nu; v = nv;
                if (done) break;
            }
            return true;
        }

        internal static double Clamp(double t, Interval d) => Math.Max(d.Min, Math.Min(d.Max, t));

        public bool GetSurfaceSize(out double width, out double height)
        {
            Interval a = Domain(0), b = Domain(1);
            width = height = 0;
            for (int k = 0; k <= 2; k++)
            {
                double lu = 0, lv = 0;
                for (int i = 0; i < 32; i++)
                {
                    lu += PointAt(a.ParameterAt(i / 32.0), b.ParameterAt(k / 2.0)).DistanceTo(PointAt(a.ParameterAt((i + 1) / 32.0), b.ParameterAt(k / 2.0)));
                    lv += PointAt(a.ParameterAt(k / 2.0), b.ParameterAt(i / 32.0)).DistanceTo(PointAt(a.ParameterAt(k / 2.0), b.ParameterAt((i + 1) / 32.0)));
                }
                width = Math.Max(width, lu); height = Math.Max(height, lv);
            }
            return width > 0 || height > 0;
        }

        /// <summary>
        /// The accurate flag is ignored, and the box only spans a 17 by 17 grid of surface points.
        /// RhinoCommon's box encloses the whole surface, and is tight when accurate is true.
        /// </summary>
        public override BoundingBox GetBoundingBox(bool accurate)
        {
            Interval a = Domain(0), b = Domain(1);
            var pts = new List<Point3d>();
            for (int i = 0; i <= 16; i++)
                for (int j = 0; j <= 16; j++) pts.Add(PointAt(a.ParameterAt(i / 16.0), b.ParameterAt(j / 16.0)));
            return new BoundingBox(pts);
        }

        public Surface Reverse(int direction) { var s = ToNurbsSurface().Copy(); s.ReverseDir(direction); return s; }
        public Surface Transpose() { var s = ToNurbsSurface().Copy(); s.TransposeUV(); return s; }

        public Surface Trim(Interval u, Interval v)
        {
            var s = ToNurbsSurface().Copy();
            Interval[] want = { u, v };
            for (int d = 0; d < 2; d++)
            {
                var w = new Interval(Math.Max(s.dom[d].Min, want[d].Min), Math.Min(s.dom[d].Max, want[d].Max));
                if (!(w.Length > 0)) return null;
                s.range[d] = new Interval(s.ToKnot(d, w.T0), s.ToKnot(d, w.T1));
                s.dom[d] = w;
            }
            return s;
        }

        /// <summary>
        /// RhinoCommon gives a ruled (C1) extension when smooth is false and a smooth one when it
        /// is true. Here both cases widen the active knot range by the same step, so the end span's
        /// polynomial simply continues.
        /// </summary>
        public Surface Extend(IsoStatus edge, double extensionLength, bool smooth)
        {
            int d = edge == IsoStatus.West || edge == IsoStatus.East ? 0 : edge == IsoStatus.South || edge == IsoStatus.North ? 1 : -1;
            if (d < 0 || extensionLength <= 0) return null;
            bool atMax = edge == IsoStatus.East || edge == IsoStatus.North;
            var s = ToNurbsSurface().Copy();
            Interval dm = s.dom[d], other = s.dom[1 - d];
            double t = atMax ? dm.T1 : dm.T0, speed = 0;
            for (int i = 0; i <= 8; i++)
            {
                double o = other.ParameterAt(i / 8.0);
                s.Derivatives(d == 0 ? t : o, d == 0 ? o : t, out var su, out var sv);
                speed += (d == 0 ? su : sv).Length / 9;
            }
            if (speed <= 0) return null;
            double dt = extensionLength / speed, k0 = s.range[d].T0, k1 = s.range[d].T1, dk = dt / dm.Length * (k1 - k0);
            if (atMax) { s.range[d] = new Interval(k0, k1 + dk); s.dom[d] = new Interval(dm.T0, dm.T1 + dt); }
            else { s.range[d] = new Interval(k0 - dk, k1); s.dom[d] = new Interval(dm.T0 - dt, dm.T1); }
            return s;
        }

        public NurbsSurface Rebuild(int uDegree, int vDegree, int uPointCount, int vPointCount) =>
            NurbsSurface.Fit(PointAt, Domain(0), Domain(1), uDegree, vDegree, uPointCount, vPointCount);

        /// <summary>
        /// Here tolerance only scales the planarity test on the control net. The fitted net is
        /// never checked against it, whereas RhinoCommon uses it as the accuracy of the offset
        /// surface.
        /// </summary>
        public Surface Offset(double distance, double tolerance)
        {
            var ns = ToNurbsSurface();
            if (ns.IsPlanarNet(out var n, Math.Max(tolerance * 1e-3, 1e-10)))
            {
                var s = ns.Copy();
                s.Transform(Geometry.Transform.Translation(n * distance));
                return s;
            }
            return NurbsSurface.Fit((u, v) => PointAt(u, v) + NormalAt(u, v) * distance, Domain(0), Domain(1),
                ns.deg[0], ns.deg[1], Math.Max(ns.cnt[0], 8), Math.Max(ns.cnt[1], 8));
        }

        public NurbsCurve InterpolatedCurveOnSurface(IEnumerable<Point3d> points, double tolerance)
        {
            var uv = points.Select(p => { ClosestPoint(p, out double u, out double v); return new Point3d(u, v, 0); }).ToList();
            if (uv.Count < 2) return null;
            // interpolate in (u,v), then through dense surface points of that curve (the given points among them)
            var c = Curve.CreateInterpolatedCurve(uv, 3);
            var ts = uv.Select(q => { c.ClosestPoint(q, out double t); return t; }).ToList();
            ts[0] = c.Domain.T0; ts[ts.Count - 1] = c.Domain.T1;
            var pts = new List<Point3d>();
            for (int i = 0; i + 1 < ts.Count; i++)
                for (int k = 0; k < 8; k++) { var q = c.PointAt(ts[i] + (ts[i + 1] - ts[i]) * k / 8); pts.Add(PointAt(q.X, q.Y)); }
            pts.Add(PointAt(uv[uv.Count - 1].X, uv[uv.Count - 1].Y));
            return Curve.CreateInterpolatedCurve(pts, 3)?.ToNurbsCurve();
        }

        public Brep ToBrep() => Brep.CreateFromSurface(this);
    }

    public class NurbsSurface : Surface
    {
        internal int[] deg = new int[2], cnt = new int[2];
        internal Point3d[,] cv;
        internal double[,] w;
        internal double[][] knots = new double[2][];
        internal Interval[] range = new Interval[2];   // active spline parameters
        internal Interval[] dom = new Interval[2];     // domain seen by callers

        internal NurbsSurface(int uDegree, int vDegree, Point3d[,] points)
        {
            cv = points;
            cnt[0] = points.GetLength(0); cnt[1] = points.GetLength(1);
            deg[0] = uDegree; deg[1] = vDegree;
            w = new double[cnt[0], cnt[1]];
            for (int i = 0; i < cnt[0]; i++) for (int j = 0; j < cnt[1]; j++) w[i, j] = 1;
            for (int d = 0; d < 2; d++)
            {
                knots[d] = UniformKnots(cnt[d], deg[d]);
                range[d] = dom[d] = new Interval(0, cnt[d] - deg[d]);
            }
        }
        private NurbsSurface() { }

        internal static double[] UniformKnots(int n, int p)
        {
            var k = new double[n + p + 1];
            for (int i = 0; i < k.Length; i++) k[i] = Math.Min(Math.Max(i - p, 0), n - p);
            return k;
        }

        public static NurbsSurface CreateFromCorners(Point3d corner1, Point3d corner2, Point3d corner3, Point3d corner4)
        {
            var s = new NurbsSurface(1, 1, new[,] { { corner1, corner4 }, { corner2, corner3 } });
            return s;
        }

        public static NurbsSurface CreateFromPoints(IEnumerable<Point3d> points, int uCount, int vCount, int uDegree, int vDegree)
        {
            var p = points.ToList();
            if (uCount < 2 || vCount < 2 || p.Count != uCount * vCount) return null;
            var g = new Point3d[uCount, vCount];
            for (int i = 0; i < uCount; i++) for (int j = 0; j < vCount; j++) g[i, j] = p[i * vCount + j];
            return new NurbsSurface(Math.Max(1, Math.Min(uDegree, uCount - 1)), Math.Max(1, Math.Min(vDegree, vCount - 1)), g);
        }

        internal NurbsSurface Copy()
        {
            var s = new NurbsSurface { cv = (Point3d[,])cv.Clone(), w = (double[,])w.Clone() };
            for (int d = 0; d < 2; d++)
            {
                s.deg[d] = deg[d]; s.cnt[d] = cnt[d]; s.knots[d] = (double[])knots[d].Clone();
                s.range[d] = range[d]; s.dom[d] = dom[d];
            }
            return s;
        }

        public override Interval Domain(int direction) => dom[direction == 0 ? 0 : 1];
        public override bool SetDomain(int direction, Interval domain)
        {
            if (!domain.IsValid || domain.T0 >= domain.T1) return false;
            dom[direction == 0 ? 0 : 1] = domain;
            return true;
        }
        public override NurbsSurface ToNurbsSurface() => Copy();
        public override GeometryBase Duplicate() => Copy();

        public override bool Transform(Transform xform)
        {
            for (int i = 0; i < cnt[0]; i++) for (int j = 0; j < cnt[1]; j++) cv[i, j] = xform * cv[i, j];
            return true;
        }

        internal double ToKnot(int d, double t) => range[d].ParameterAt(dom[d].NormalizedParameterAt(t));

        // B-spline basis values at knot parameter t; outside the knots the end span's polynomial continues
        internal static int Basis(double[] U, int p, int n, double t, double[] N)
        {
            int s = p;
            while (s < n - 1 && t >= U[s + 1]) s++;
            var left = new double[p + 1]; var right = new double[p + 1];
            N[0] = 1;
            for (int j = 1; j <= p; j++)
            {
                left[j] = t - U[s + 1 - j]; right[j] = U[s + j] - t;
                double saved = 0;
                for (int r = 0; r < j; r++)
                {
                    double tmp = N[r] / (right[r + 1] + left[j - r]);
                    N[r] = saved + right[r + 1] * tmp;
                    saved = left[j - r] * tmp;
                }
                N[j] = saved;
            }
            return s - p;
        }

        public override Point3d PointAt(double u, double v)
        {
            var nu = new double[deg[0] + 1]; var nv = new double[deg[1] + 1];
            int su = Basis(knots[0], deg[0], cnt[0], ToKnot(0, u), nu), sv = Basis(knots[1], deg[1], cnt[1], ToKnot(1, v), nv);
            double x = 0, y = 0, z = 0, ws = 0;
            for (int i = 0; i <= deg[0]; i++)
                for (int j = 0; j <= deg[1]; j++)
                {
                    double b = nu[i] * nv[j] * w[su + i, sv + j];
                    var c = cv[su + i, sv + j];
                    x += b * c.X; y += b * c.Y; z += b * c.Z; ws += b;
                }
            return new Point3d(x / ws, y / ws, z / ws);
        }

        internal bool IsFullRange(int d) => range[d].T0 == knots[d][deg[d]] && range[d].T1 == knots[d][cnt[d]];
        internal bool IsRational() { foreach (var x in w) if (x != 1) return true; return false; }

        internal void ReverseDir(int d)
        {
            d = d == 0 ? 0 : 1;
            var c = (Point3d[,])cv.Clone(); var ww = (double[,])w.Clone();
            for (int i = 0; i < cnt[0]; i++)
                for (int j = 0; j < cnt[1]; j++)
                {
                    int a = d == 0 ? cnt[0] - 1 - i : i, b = d == 1 ? cnt[1] - 1 - j : j;
                    cv[i, j] = c[a, b]; w[i, j] = ww[a, b];
                }
            var k = knots[d]; double s = k[0] + k[k.Length - 1];
            knots[d] = Enumerable.Reverse(k).Select(x => s - x).ToArray();
            range[d] = new Interval(s - range[d].T1, s - range[d].T0);
        }

        internal void TransposeUV()
        {
            var c = new Point3d[cnt[1], cnt[0]]; var ww = new double[cnt[1], cnt[0]];
            for (int i = 0; i < cnt[0]; i++) for (int j = 0; j < cnt[1]; j++) { c[j, i] = cv[i, j]; ww[j, i] = w[i, j]; }
            cv = c; w = ww;
            Array.Reverse(deg); Array.Reverse(cnt); Array.Reverse(knots); Array.Reverse(range); Array.Reverse(dom);
        }

        internal bool IsPlanarNet(out Vector3d normal, double tol)
        {
            normal = NormalAt(dom[0].Mid, dom[1].Mid);
            var o = PointAt(dom[0].Mid, dom[1].Mid);
            double size = 0;
            foreach (var p in cv) size = Math.Max(size, p.DistanceTo(o));
            foreach (var p in cv) if (Math.Abs((p - o) * normal) > tol * (1 + size)) return false;
            return !normal.IsZero;
        }

        // interpolates q (at Greville parameters of uniform clamped knots) with a degree-p B-spline of q.Length points
        internal static double[,] GrevilleInverse(int n, int p, out double[] sites)
        {
            var U = UniformKnots(n, p);
            sites = new double[n];
            var A = new double[n, 2 * n];
            var N = new double[p + 1];
            for (int i = 0; i < n; i++)
            {
                double g = 0;
                for (int k = 1; k <= p; k++) g += U[i + k];
                sites[i] = g / p;
                int s = Basis(U, p, n, sites[i], N);
                for (int k = 0; k <= p; k++) A[i, s + k] = N[k];
                A[i, n + i] = 1;
            }
            for (int c = 0; c < n; c++)
            {
                int piv = c;
                for (int r = c + 1; r < n; r++) if (Math.Abs(A[r, c]) > Math.Abs(A[piv, c])) piv = r;
                for (int k = 0; k < 2 * n; k++) { double t = A[c, k]; A[c, k] = A[piv, k]; A[piv, k] = t; }
                double f = A[c, c];
                for (int k = 0; k < 2 * n; k++) A[c, k] /= f;
                for (int r = 0; r < n; r++)
                {
                    if (r == c || A[r, c] == 0) continue;
                    double m = A[r, c];
                    for (int k = 0; k < 2 * n; k++) A[r, k] -= m * A[c, k];
                }
            }
            var inv = new double[n, n];
            for (int i = 0; i < n; i++) for (int j = 0; j < n; j++) inv[i, j] = A[i, n + j];
            return inv;
        }

        internal static Point3d[] Solve(double[,] inv, Point3d[] q)
        {
            var r = new Point3d[q.Length];
            for (int i = 0; i < q.Length; i++)
            {
                double x = 0, y = 0, z = 0;
                for (int j = 0; j < q.Length; j++) { double a = inv[i, j]; x += a * q[j].X; y += a * q[j].Y; z += a * q[j].Z; }
                r[i] = new Point3d(x, y, z);
            }
            return r;
        }

        internal static NurbsSurface Fit(Func<double, double, Point3d> f, Interval du, Interval dv, int pu, int pv, int nu, int nv)
        {
            nu = Math.Max(2, nu); nv = Math.Max(2, nv);
            pu = Math.Max(1, Math.Min(pu, nu - 1)); pv = Math.Max(1, Math.Min(pv, nv - 1));
            var iu = GrevilleInverse(nu, pu, out var su); var iv = GrevilleInverse(nv, pv, out var sv);
            var g = new Point3d[nu, nv];
            for (int i = 0; i < nu; i++)
                for (int j = 0; j < nv; j++) g[i, j] = f(du.ParameterAt(su[i] / (nu - pu)), dv.ParameterAt(sv[j] / (nv - pv)));
            for (int j = 0; j < nv; j++)
            {
                var col = Solve(iu, Enumerable.Range(0, nu).Select(i => g[i, j]).ToArray());
                for (int i = 0; i < nu; i++) g[i, j] = col[i];
            }
            for (int i = 0; i < nu; i++)
            {
                var row = Solve(iv, Enumerable.Range(0, nv).Select(j => g[i, j]).ToArray());
                for (int j = 0; j < nv; j++) g[i, j] = row[j];
            }
            var s = new NurbsSurface(pu, pv, g);
            s.dom[0] = du; s.dom[1] = dv;
            return s;
        }

        // boundary curve of side 0..3 (south, east, north, west), running anticlockwise in (u,v)
        internal Curve IsoEdge(int side)
        {
            int d = side % 2 == 0 ? 0 : 1;                 // direction the edge runs along
            bool atMax = side == 1 || side == 2, back = side >= 2;
            var pts = new List<Point3d>();
            Interval run = dom[d], fix = dom[1 - d];
            double c = atMax ? fix.T1 : fix.T0;
            if (IsFullRange(0) && IsFullRange(1) && !IsRational() && deg[d] > 1)
            {
                for (int i = 0; i < cnt[d]; i++) pts.Add(d == 0 ? cv[i, atMax ? cnt[1] - 1 : 0] : cv[atMax ? cnt[0] - 1 : 0, i]);
                if (back) pts.Reverse();
                return NurbsCurve.Create(false, deg[d], pts);
            }
            var ts = new List<double>();
            if (deg[d] == 1)
            {
                ts.Add(run.T0);
                foreach (var k in knots[d].Distinct())
                    if (k > range[d].T0 && k < range[d].T1) ts.Add(run.ParameterAt(range[d].NormalizedParameterAt(k)));
                ts.Add(run.T1);
            }
            else for (int i = 0; i <= 4 * cnt[d]; i++) ts.Add(run.ParameterAt(i / (4.0 * cnt[d])));
            foreach (var t in ts) pts.Add(d == 0 ? PointAt(t, c) : PointAt(c, t));
            if (back) pts.Reverse();
            if (pts.Count == 2) return new LineCurve(pts[0], pts[1]);
            if (deg[d] == 1) return new PolylineCurve(pts);
            return Curve.CreateInterpolatedCurve(pts, 3);
        }
    }
}
