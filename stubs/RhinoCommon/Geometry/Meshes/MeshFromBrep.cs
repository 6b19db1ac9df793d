// Stand-in for RhinoCommon's Mesh.CreateFromBrep (the CAD host can't be had here): one mesh per brep
// face. A whole (untrimmed) surface gets a quad grid over its domain (one quad per span of a degree-1
// direction, the brep stand-in's tessellation density otherwise); a plane region bounded by curves
// gets the brep stand-in's NetTopologySuite triangulation, with its vertices shared. The meshing
// parameters' settings are not used.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    public partial class Mesh
    {
        public static Mesh[] CreateFromBrep(Brep brep, MeshingParameters meshingParameters)
        {
            if (brep == null) return null;
            var res = new List<Mesh>();
            foreach (BrepFace f in brep.Faces)
            {
                var m = new Mesh();
                if (f.IsTrimmedPlanar)
                {
                    var index = new Dictionary<Point3d, int>();
                    int Id(Point3d p) { if (!index.TryGetValue(p, out int i)) { i = m.V.Count; index[p] = i; m.V.Add(p); } return i; }
                    foreach (var t in Brep.Triangles(f)) m.F.Add(new MeshFace(Id(t[0]), Id(t[1]), Id(t[2])));
                }
                else
                {
                    var ns = f.UnderlyingSurface() as NurbsSurface ?? f.ToNurbsSurface();
                    int N(int d) => ns.deg[d] == 1 ? ns.cnt[d] - 1 : Brep.Divisions(ns, d);
                    int nu = N(0), nv = N(1);
                    Interval a = f.Domain(0), b = f.Domain(1);
                    for (int j = 0; j <= nv; j++)
                        for (int i = 0; i <= nu; i++) m.V.Add(f.PointAt(a.ParameterAt(i / (double)nu), b.ParameterAt(j / (double)nv)));
                    for (int j = 0; j < nv; j++)
                        for (int i = 0; i < nu; i++)
                        {
                            int k = j * (nu + 1) + i;
                            m.F.Add(f.OrientationIsReversed ? new MeshFace(k, k + nu + 1, k + nu + 2, k + 1) : new MeshFace(k, k + 1, k + nu + 2, k + nu + 1));
                        }
                }
                m.Normals.ComputeNormals();
                res.Add(m);
            }
            return res.ToArray();
        }
    }
}
