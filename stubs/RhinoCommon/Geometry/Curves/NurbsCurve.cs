// Stand-in for the CAD host's NurbsCurve (the host can't be had here): real rational B-spline evaluation
// (de Boor in homogeneous coordinates), exact derivative, knot insertion for trim/split/seam, global
// interpolation through points and a least-squares fit for Rebuild. Knot vectors are kept clamped.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Collections;

namespace Rhino.Geometry
{
    public class NurbsCurve : Curve
    {
        internal int Deg;
        internal double[][] H;   // homogeneous control points (x*w, y*w, z*w, w)
        internal double[] Knot;  // full clamped knot vector, length Count + Deg + 1

        internal NurbsCurve(int degree, double[][] h, double[] knots) { Deg = degree; H = h; Knot = knots; }
        internal NurbsCurve(NurbsCurve source) : this(source.Deg, source.H.Select(h => (double[])h.Clone()).ToArray(), (double[])source.Knot.Clone()) { }
        internal NurbsCurve(int degree, IList<Point3d> cv, double[] w, double[] knots)
        {
            Deg = degree; Knot = knots;
            H = cv.Select((p, i) => { double wi = w == null ? 1 : w[i]; return new[] { p.X * wi, p.Y * wi, p.Z * wi, wi }; }).ToArray();
        }
        internal Point3d[] Cv => H.Select(h => new Point3d(h[0] / h[3], h[1] / h[3], h[2] / h[3])).ToArray();
        internal double[] W => H.Select(h => h[3]).ToArray();

        public override int Degree => Deg;
        public override Interval Domain
        {
            get => new Interval(Knot[Deg], Knot[H.Length]);
            set
            {
                var d = Domain; if (!value.IsIncreasing || d.Length <= 0) return;
                for (int i = 0; i < Knot.Length; i++) Knot[i] = value.T0 + (Knot[i] - d.T0) * value.Length / d.Length;
            }
        }

        internal static int Span(double[] U, int p, int n, double t)
        {
            if (t >= U[n]) { int k = n - 1; while (k > p && U[k] >= U[n]) k--; return k; }
            if (t <= U[p]) { int k = p; while (k < n - 1 && U[k + 1] <= U[p]) k++; return k; }
            int lo = p, hi = n;
            while (hi - lo > 1) { int m = (lo + hi) / 2; if (U[m] <= t) lo = m; else hi = m; }
            return lo;
        }
        static double[] DeBoor(double[][] P, double[] U, int p, double t)
        {
            int n = P.Length, k = Span(U, p, n, t);
            var d = new double[p + 1][];
            for (int j = 0; j <= p; j++) d[j] = (double[])P[j + k - p].Clone();
            for (int r = 1; r <= p; r++)
                for (int j = p; j >= r; j--)
                {
                    double den = U[j + 1 + k - r] - U[j + k - p], a = den == 0 ? 0 : (t - U[j + k - p]) / den;
                    for (int c = 0; c < 4; c++) d[j][c] = (1 - a) * d[j - 1][c] + a * d[j][c];
                }
            return d[p];
        }
        public override Point3d PointAt(double t)
        {
            var h = DeBoor(H, Knot, Deg, t);
            return new Point3d(h[0] / h[3], h[1] / h[3], h[2] / h[3]);
        }
        internal override Vector3d DerivAt(double t)
        {
            if (Deg == 0) return Vector3d.Zero;
            int n = H.Length; var Q = new double[n - 1][];
            for (int i = 0; i < n - 1; i++)
            {
                double den = Knot[i + Deg + 1] - Knot[i + 1], f = den == 0 ? 0 : Deg / den;
                Q[i] = new double[4]; for (int c = 0; c < 4; c++) Q[i][c] = f * (H[i + 1][c] - H[i][c]);
            }
            var h = DeBoor(H, Knot, Deg, t);
            var dq = DeBoor(Q, Knot.Skip(1).Take(Knot.Length - 2).ToArray(), Deg - 1, t);
            double w = h[3], dw = dq[3];
            return new Vector3d((dq[0] - dw * h[0] / w) / w, (dq[1] - dw * h[1] / w) / w, (dq[2] - dw * h[2] / w) / w);
        }
        internal override List<double> Breaks()
        {
            var d = Domain; var r = new List<double>();
            for (int i = Deg; i <= H.Length; i++) if (r.Count == 0 || Knot[i] > r[r.Count - 1]) r.Add(Knot[i]);
            return r;
        }
        internal override int SpanSamples => Deg == 1 ? 1 : Math.Max(8, 48 / Math.Max(1, Breaks().Count - 1));

        public override NurbsCurve ToNurbsCurve() => (NurbsCurve)Duplicate();
        public override GeometryBase Duplicate() => new NurbsCurve(Deg, H.Select(h => (double[])h.Clone()).ToArray(), (double[])Knot.Clone());
        public override bool Transform(Transform xform)
        {
            var cv = Cv;
            // Only the Euclidean control points are transformed, and the weights are kept. This
            // matches the host for affine transforms but not for projective ones, where the host
            // transforms the homogeneous points and the weights change.
            for (int i = 0; i < H.Length; i++) { var p = xform * cv[i]; double w = H[i][3]; H[i] = new[] { p.X * w, p.Y * w, p.Z * w, w }; }
            return true;
        }
        public override bool Reverse()
        {
            // This stub mirrors the knots about the domain's midpoint, so the domain [a, b] is
            // kept. The host negates the knots, so a reversed curve there has domain [-b, -a] and
            // parameters that differ from this stub's.
            Array.Reverse(H);
            double a = Knot[0], b = Knot[Knot.Length - 1];
            var k = Knot.Select(x => a + b - x).Reverse().ToArray();
            Knot = k;
            return true;
        }
        public override bool TryGetPolyline(out Polyline polyline)
        {
            polyline = null;
            if (Deg != 1) return false;
            polyline = new Polyline(Cv);
            return true;
        }

        public Point3dList GrevillePoints()
        {
            var r = new Point3dList();
            for (int i = 0; i < H.Length; i++)
            {
                double g = 0; for (int j = 1; j <= Deg; j++) g += Knot[i + j];
                r.Add(PointAt(Deg == 0 ? Knot[i] : g / Deg));
            }
            return r;
        }

        // ---- knot insertion, split, trim, seam ----
        void InsertKnot(double u)
        {
            int n = H.Length, p = Deg, k = Span(Knot, p, n, u);
            var q = new double[n + 1][];
            for (int i = 0; i <= n; i++)
            {
                if (i <= k - p) q[i] = H[i];
                else if (i >= k + 1) q[i] = H[i - 1];
                else
                {
                    double a = (u - Knot[i]) / (Knot[i + p] - Knot[i]);
                    q[i] = new double[4]; for (int c = 0; c < 4; c++) q[i][c] = a * H[i][c] + (1 - a) * H[i - 1][c];
                }
            }
            var kn = Knot.ToList(); kn.Insert(k + 1, u);
            H = q; Knot = kn.ToArray();
        }
        internal void SplitAt(double u, out NurbsCurve left, out NurbsCurve right)
        {
            var c = (NurbsCurve)Duplicate(); int p = Deg;
            int s = c.Knot.Count(x => x == u);
            for (int i = s; i < p; i++) c.InsertKnot(u);
            int a = Array.IndexOf(c.Knot, u);
            left = new NurbsCurve(p, c.H.Take(a).ToArray(), c.Knot.Take(a + p).Concat(new[] { u }).ToArray());
            right = new NurbsCurve(p, c.H.Skip(a - 1).ToArray(), new[] { u }.Concat(c.Knot.Skip(a)).ToArray());
        }
        internal override Curve TrimCore(double t0, double t1)
        {
            var d = Domain; NurbsCurve c = this, l, r;
            if (t0 > d.T0) { c.SplitAt(t0, out l, out r); c = r; }
            if (t1 < d.T1) { c.SplitAt(t1, out l, out r); c = l; }
            return c == this ? DuplicateCurve() : c;
        }
        // b follows a (same degree, a's end on b's start)
        internal static NurbsCurve Concat(NurbsCurve a, NurbsCurve b)
        {
            int p = a.Deg; double f = a.H[a.H.Length - 1][3] / b.H[0][3], shift = a.Domain.T1 - b.Domain.T0;
            var h = a.H.Concat(b.H.Skip(1).Select(x => x.Select(v => v * f).ToArray())).ToArray();
            var k = a.Knot.Take(a.Knot.Length - 1).Concat(b.Knot.Skip(p + 1).Select(x => x + shift)).ToArray();
            return new NurbsCurve(p, h, k);
        }
        public override bool ChangeClosedCurveSeam(double t)
        {
            var d = Domain;
            if (!IsClosed) return false;
            if (t <= d.T0 || t >= d.T1) return true;
            SplitAt(t, out var l, out var r);
            var c = Concat(r, l); c.Domain = d;
            H = c.H; Knot = c.Knot;
            return true;
        }

        // ---- construction ----
        static double[] Uniform(int n, int p)
        {
            var k = new double[n + p + 1];
            for (int i = 0; i < k.Length; i++) k[i] = Math.Max(0, Math.Min(n - p, i - p));
            return k;
        }
        public static NurbsCurve Create(bool periodic, int degree, IEnumerable<Point3d> points)
        {
            var p = points.ToList();
            // With periodic set, this stub only closes the point list and keeps a clamped knot
            // vector, so the closed curve has a kink at the seam. The host builds a true periodic
            // curve, smooth across the seam.
            if (periodic && p.Count > 1 && p[0] != p[p.Count - 1]) p.Add(p[0]);
            degree = Math.Max(1, Math.Min(degree, p.Count - 1));
            if (p.Count < 2) return null;
            return new NurbsCurve(degree, p, null, Uniform(p.Count, degree));
        }
        public static NurbsCurve CreateFromLine(Line line) => Create(false, 1, new[] { line.From, line.To });
        public static NurbsCurve CreateFromCircle(Circle circle) => CreateFromArc(new Arc(circle, 2 * Math.PI));
        public static NurbsCurve CreateFromArc(Arc arc) => CreateFromArc(arc, new Interval(0, arc.Angle));
        internal static NurbsCurve CreateFromArc(Arc arc, Interval dom)
        {
            int m = Math.Max(1, (int)Math.Ceiling(Math.Abs(arc.Angle) / (Math.PI / 2) - 1e-9));
            double da = arc.Angle / m, w1 = Math.Cos(da / 2);
            var pts = new List<Point3d>(); var w = new List<double>(); var k = new List<double> { dom.T0, dom.T0, dom.T0 };
            var pl = arc.Plane;
            Point3d At(double a, double r) => pl.Origin + pl.XAxis * (r * Math.Cos(a)) + pl.YAxis * (r * Math.Sin(a));
            for (int i = 0; i < m; i++)
            {
                double a0 = arc.StartAngle + i * da;
                if (i == 0) { pts.Add(At(a0, arc.Radius)); w.Add(1); }
                pts.Add(At(a0 + da / 2, arc.Radius / w1)); w.Add(w1);
                pts.Add(At(a0 + da, arc.Radius)); w.Add(1);
                double kk = dom.ParameterAt((i + 1.0) / m);
                k.Add(kk); k.Add(kk);
            }
            k.Add(dom.T1);
            return new NurbsCurve(2, pts, w.ToArray(), k.ToArray());
        }

        // nonzero basis functions N[span-p .. span] at t
        internal static double[] Basis(double[] U, int p, int span, double t)
        {
            var N = new double[p + 1]; var left = new double[p + 1]; var right = new double[p + 1]; N[0] = 1;
            for (int j = 1; j <= p; j++)
            {
                left[j] = t - U[span + 1 - j]; right[j] = U[span + j] - t; double saved = 0;
                for (int r = 0; r < j; r++)
                {
                    double den = right[r + 1] + left[j - r], tmp = den == 0 ? 0 : N[r] / den;
                    N[r] = saved + right[r + 1] * tmp; saved = left[j - r] * tmp;
                }
                N[j] = saved;
            }
            return N;
        }
        internal static double[] Solve(double[,] a, double[] b)
        {
            int n = b.Length;
            for (int c = 0; c < n; c++)
            {
                int piv = c; for (int r = c + 1; r < n; r++) if (Math.Abs(a[r, c]) > Math.Abs(a[piv, c])) piv = r;
                for (int j = 0; j < n; j++) { var t = a[c, j]; a[c, j] = a[piv, j]; a[piv, j] = t; }
                { var t = b[c]; b[c] = b[piv]; b[piv] = t; }
                if (a[c, c] == 0) continue;
                for (int r = c + 1; r < n; r++)
                {
                    double f = a[r, c] / a[c, c]; if (f == 0) continue;
                    for (int j = c; j < n; j++) a[r, j] -= f * a[c, j];
                    b[r] -= f * b[c];
                }
            }
            var x = new double[n];
            for (int r = n - 1; r >= 0; r--)
            {
                double s = b[r]; for (int j = r + 1; j < n; j++) s -= a[r, j] * x[j];
                x[r] = a[r, r] == 0 ? 0 : s / a[r, r];
            }
            return x;
        }
        static Point3d[] SolvePoints(double[,] a, IList<Point3d> q)
        {
            int n = q.Count;
            var x = Solve((double[,])a.Clone(), q.Select(p => p.X).ToArray());
            var y = Solve((double[,])a.Clone(), q.Select(p => p.Y).ToArray());
            var z = Solve((double[,])a.Clone(), q.Select(p => p.Z).ToArray());
            return Enumerable.Range(0, n).Select(i => new Point3d(x[i], y[i], z[i])).ToArray();
        }
        static double[] ChordParams(IList<Point3d> q)
        {
            var u = new double[q.Count];
            for (int i = 1; i < q.Count; i++) u[i] = u[i - 1] + q[i].DistanceTo(q[i - 1]);
            return u;
        }
        // global interpolation: chord-length parameters, averaged knots
        internal static NurbsCurve Interpolate(List<Point3d> pts, int degree)
        {
            var q = new List<Point3d>();
            foreach (var x in pts) if (q.Count == 0 || q[q.Count - 1].DistanceTo(x) > 1e-12) q.Add(x);
            if (q.Count < 2) return null;
            int n = q.Count, p = Math.Max(1, Math.Min(degree, n - 1));
            var u = ChordParams(q);
            var U = new double[n + p + 1];
            for (int i = 0; i <= p; i++) { U[i] = u[0]; U[n + i] = u[n - 1]; }
            for (int j = 1; j < n - p; j++) { double s = 0; for (int i = j; i < j + p; i++) s += u[i]; U[j + p] = s / p; }
            if (p == 1) return new NurbsCurve(1, q, null, U);
            var A = new double[n, n];
            for (int k = 0; k < n; k++)
            {
                int sp = Span(U, p, n, u[k]); var N = Basis(U, p, sp, u[k]);
                for (int j = 0; j <= p; j++) A[k, sp - p + j] = N[j];
            }
            return new NurbsCurve(p, SolvePoints(A, q), null, U);
        }
        // least-squares fit with uniform knots on [0,1]; the ends are held
        internal static NurbsCurve Fit(List<Point3d> q, int count, int p)
        {
            var u = ChordParams(q); double L = u[u.Length - 1]; if (L <= 0) return null;
            for (int i = 0; i < u.Length; i++) u[i] /= L;
            var U = Uniform(count, p).Select(x => x / (count - p)).ToArray();
            var A = new double[count, count]; var rhs = new Point3d[count];
            for (int k = 0; k < q.Count; k++)
            {
                double wk = k == 0 || k == q.Count - 1 ? 1e6 : 1;
                int sp = Span(U, p, count, u[k]); var N = Basis(U, p, sp, u[k]);
                for (int a = 0; a <= p; a++)
                {
                    int ia = sp - p + a; rhs[ia] += q[k] * (wk * N[a]);
                    for (int b = 0; b <= p; b++) A[ia, sp - p + b] += wk * N[a] * N[b];
                }
            }
            return new NurbsCurve(p, SolvePoints(A, rhs), null, U);
        }
    }
}
