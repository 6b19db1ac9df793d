// Stand-in for Grasshopper's data wrappers (Grasshopper.Kernel.Types): the host can't be had here.
// Every wrapper holds one value; casts between kinds go through GH_GooCast, which covers the casts
// the plug-ins rely on (integer <-> number, line/polyline/circle -> curve, surface <-> brep,
// point <-> vector, text <-> numbers, a wrapped object read back).
using System;
using System.Drawing;
using Rhino.Geometry;
using Rhino.Render;

namespace Grasshopper.Kernel.Types
{
    public interface IGH_Goo
    {
        string TypeName { get; }
        IGH_Goo Duplicate();
        bool CastFrom(object source);
        bool CastTo<Q>(ref Q target);
        object ScriptVariable();
    }

    public abstract class GH_Goo<T> : IGH_Goo
    {
        protected T m_value;

        protected GH_Goo() { }
        protected GH_Goo(T value) { m_value = value; }

        public virtual T Value { get => m_value; set => m_value = value; }
        public virtual string TypeName => GetType().Name.Substring(3);

        public virtual IGH_Goo Duplicate()
        {
            var copy = (GH_Goo<T>)MemberwiseClone();
            if (m_value is GeometryBase g) copy.m_value = (T)(object)g.Duplicate();
            return copy;
        }

        public virtual bool CastFrom(object source)
        {
            if (!GH_GooCast.To(source, typeof(T), out object v)) return false;
            m_value = (T)v;
            return true;
        }

        public virtual bool CastTo<Q>(ref Q target)
        {
            if (!GH_GooCast.To(m_value, typeof(Q), out object v)) return false;
            target = (Q)v;
            return true;
        }

        public virtual object ScriptVariable() => m_value;
        public override string ToString() => m_value == null ? "<null>" : m_value.ToString();
    }

    public class GH_Number : GH_Goo<double> { public GH_Number() { } public GH_Number(double v) : base(v) { } }
    public class GH_Integer : GH_Goo<int> { public GH_Integer() { } public GH_Integer(int v) : base(v) { } }
    public class GH_Boolean : GH_Goo<bool> { public GH_Boolean() { } public GH_Boolean(bool v) : base(v) { } }
    public class GH_String : GH_Goo<string> { public GH_String() { } public GH_String(string v) : base(v) { } public override string TypeName => "Text"; }
    public class GH_Point : GH_Goo<Point3d> { public GH_Point() { } public GH_Point(Point3d v) : base(v) { } }
    public class GH_Vector : GH_Goo<Vector3d> { public GH_Vector() { } public GH_Vector(Vector3d v) : base(v) { } }
    public class GH_Plane : GH_Goo<Plane> { public GH_Plane() { } public GH_Plane(Plane v) : base(v) { } }
    public class GH_Line : GH_Goo<Line> { public GH_Line() { } public GH_Line(Line v) : base(v) { } }
    public class GH_Interval : GH_Goo<Interval> { public GH_Interval() { } public GH_Interval(Interval v) : base(v) { } public override string TypeName => "Domain"; }
    public class GH_Colour : GH_Goo<Color> { public GH_Colour() { } public GH_Colour(Color v) : base(v) { } }
    public class GH_Curve : GH_Goo<Curve> { public GH_Curve() { } public GH_Curve(Curve v) : base(v) { } }
    public class GH_Brep : GH_Goo<Brep> { public GH_Brep() { } public GH_Brep(Brep v) : base(v) { } }
    public class GH_Mesh : GH_Goo<Mesh> { public GH_Mesh() { } public GH_Mesh(Mesh v) : base(v) { } }
    public class GH_Material : GH_Goo<RenderMaterial> { public GH_Material() { } public GH_Material(RenderMaterial v) : base(v) { } }
    public class GH_ObjectWrapper : GH_Goo<object> { public GH_ObjectWrapper() { } public GH_ObjectWrapper(object v) : base(v) { } public override string TypeName => "Generic Data"; }

    // A surface is held as a one-face brep, as the host does.
    public class GH_Surface : GH_Goo<Brep>
    {
        public GH_Surface() { }
        public GH_Surface(Surface v) : base(Brep.CreateFromSurface(v)) { }
    }

    internal static class GH_GooCast
    {
        // Wraps a plain value in the goo type that belongs to it.
        public static IGH_Goo Wrap(object v)
        {
            switch (v)
            {
                case null: return null;
                case IGH_Goo g: return g;
                case double d: return new GH_Number(d);
                case float f: return new GH_Number(f);
                case int i: return new GH_Integer(i);
                case bool b: return new GH_Boolean(b);
                case string s: return new GH_String(s);
                case Point3d p: return new GH_Point(p);
                case Vector3d vec: return new GH_Vector(vec);
                case Plane pl: return new GH_Plane(pl);
                case Line l: return new GH_Line(l);
                case Interval iv: return new GH_Interval(iv);
                case Color c: return new GH_Colour(c);
                case Curve crv: return new GH_Curve(crv);
                case Polyline poly: return new GH_Curve(new PolylineCurve(poly));
                // Grasshopper has its own GH_Circle and GH_Box wrappers. Here circles are wrapped
                // as curves and boxes as breps, so their TypeName reads Curve or Brep.
                case Circle cir: return new GH_Curve(cir.ToNurbsCurve());
                case Surface srf: return new GH_Surface(srf);
                case Brep brep: return new GH_Brep(brep);
                case Mesh mesh: return new GH_Mesh(mesh);
                case Box box: return new GH_Brep(Brep.CreateFromBox(box));
                case RenderMaterial m: return new GH_Material(m);
                default: return new GH_ObjectWrapper(v);
            }
        }

        public static bool To(object v, Type t, out object result)
        {
            result = null;
            if (v is IGH_Goo goo) v = goo.ScriptVariable();
            if (v == null) return false;
            if (t.IsInstanceOfType(v)) { result = v; return true; }
            if (typeof(IGH_Goo).IsAssignableFrom(t))
            {
                if (t.IsInterface || t.IsAbstract) { result = Wrap(v); return true; }
                var g = (IGH_Goo)Activator.CreateInstance(t);
                if (!g.CastFrom(v)) return false;
                result = g;
                return true;
            }
            result = Convert(v, t);
            return result != null;
        }

        /// <summary>
        /// No branch here produces a Color. Text such as a colour name or R,G,B values fails to
        /// reach a colour param, where Grasshopper would parse it.
        /// </summary>
        private static object Convert(object v, Type t)
        {
            var ci = System.Globalization.CultureInfo.InvariantCulture;
            if (t == typeof(string)) return System.Convert.ToString(v, ci);
            if (v is string s)
            {
                if (t == typeof(bool)) { if (bool.TryParse(s, out bool b)) return b; }
                else if (double.TryParse(s, System.Globalization.NumberStyles.Float, ci, out double d)) v = d;
                else return null;
            }
            if (v is double || v is int || v is bool || v is float)
            {
                double d = System.Convert.ToDouble(v);
                if (t == typeof(double)) return d;
                if (t == typeof(int)) return (int)Math.Round(d);
                if (t == typeof(bool)) return d != 0;
                if (t == typeof(Interval)) return new Interval(0, d);
                return null;
            }
            if (v is Point3d p)
            {
                if (t == typeof(Vector3d)) return new Vector3d(p);
                if (t == typeof(Plane)) return new Plane(p, Vector3d.ZAxis);
                return null;
            }
            if (v is Vector3d vec) return t == typeof(Point3d) ? (object)new Point3d(vec) : null;
            // Value shapes that the host reads as curves or breps.
            object lifted = v is Line line ? new LineCurve(line) : v is Polyline poly ? new PolylineCurve(poly)
                : v is Circle cir ? cir.ToNurbsCurve()
                : v is Box box ? Brep.CreateFromBox(box) : (object)null;
            if (lifted != null) return To(lifted, t, out object r) ? r : null;
            if (v is Curve c)
            {
                if (t == typeof(Line) && c.IsLinear()) return new Line(c.PointAtStart, c.PointAtEnd);
                if (t == typeof(Polyline) && c.TryGetPolyline(out Polyline pl)) return pl;
                if (t == typeof(PolylineCurve) && c.TryGetPolyline(out Polyline pl2)) return new PolylineCurve(pl2);
                if (t == typeof(NurbsCurve)) return c.ToNurbsCurve();
                // A closed planar curve is not turned into a brep or surface here. Grasshopper
                // makes a planar surface from it in that cast.
                return null;
            }
            if (v is Brep brep)
            {
                if (typeof(Surface).IsAssignableFrom(t) && brep.Faces.Count == 1)
                {
                    Surface srf = brep.Faces[0].DuplicateSurface();
                    return t.IsInstanceOfType(srf) ? srf : null;
                }
                // A brep yields no mesh here. Grasshopper meshes a brep when it is passed to a
                // mesh input.
                return null;
            }
            if (v is Surface sf) return t == typeof(Brep) ? Brep.CreateFromSurface(sf) : null;
            return null;
        }
    }
}
