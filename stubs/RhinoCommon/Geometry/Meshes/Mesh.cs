// Stand-in for RhinoCommon's Mesh, MeshFace, MeshPoint, MeshingParameters and Rhino.IndexPair:
// the CAD host can't be had here. Vertices, faces, vertex normals and colours are plain lists
// (vertices kept in double precision); topology is derived from them on demand.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino.Geometry.Collections;

namespace Rhino
{
    public struct IndexPair
    {
        public int I, J;
        public IndexPair(int i, int j) { I = i; J = j; }
        public int this[int index] => index == 0 ? I : J;
    }
}

namespace Rhino.Geometry
{
    public struct MeshFace
    {
        public MeshFace(int a, int b, int c) : this(a, b, c, c) { }
        public MeshFace(int a, int b, int c, int d) { A = a; B = b; C = c; D = d; }
        public int A { get; set; }
        public int B { get; set; }
        public int C { get; set; }
        public int D { get; set; }
        public bool IsTriangle => C == D;
        public bool IsQuad => C != D;
        internal MeshFace Flip() => IsQuad ? new MeshFace(A, D, C, B) : new MeshFace(A, C, B);
        internal int[] Corners => IsQuad ? new[] { A, B, C, D } : new[] { A, B, C };
        public override string ToString() => IsQuad ? $"Q({A},{B},{C},{D})" : $"T({A},{B},{C})";
    }

    public class MeshPoint
    {
        internal Mesh Mesh;
        internal int FaceIndex;
        internal Point3d Point;
        internal double[] T;   // barycentric weights of the face corners A, B, C, D
    }

    public class MeshingParameters
    {
        public static MeshingParameters FastRenderMesh => new MeshingParameters();
        public bool JaggedSeams { get; set; }
        public bool ClosedObjectPostProcess { get; set; }
    }

    public partial class Mesh : GeometryBase
    {
        internal readonly List<Point3d> V = new List<Point3d>();
        internal readonly List<MeshFace> F = new List<MeshFace>();
        internal readonly List<Vector3f> N = new List<Vector3f>();
        internal readonly List<Color> Col = new List<Color>();
        internal int Version;
        internal void Changed() => Version++;

        public Mesh()
        {
            Vertices = new MeshVertexList(this);
            Faces = new MeshFaceList(this);
            Normals = new MeshVertexNormalList(this);
            FaceNormals = new MeshFaceNormalList(this);
            VertexColors = new MeshVertexColorList(this);
            TopologyEdges = new MeshTopologyEdgeList(this);
            TopologyVertices = new MeshTopologyVertexList(this);
        }

        public MeshVertexList Vertices { get; }
        public MeshFaceList Faces { get; }
        public MeshVertexNormalList Normals { get; }
        public MeshFaceNormalList FaceNormals { get; }
        public MeshVertexColorList VertexColors { get; }
        public MeshTopologyEdgeList TopologyEdges { get; }
        public MeshTopologyVertexList TopologyVertices { get; }

        internal bool HasNormals => N.Count == V.Count && V.Count > 0;
        internal bool HasColors => Col.Count == V.Count && V.Count > 0;

        public Mesh DuplicateMesh()
        {
            var m = new Mesh();
            m.V.AddRange(V); m.F.AddRange(F); m.N.AddRange(N); m.Col.AddRange(Col);
            return m;
        }

        public override GeometryBase Duplicate() => DuplicateMesh();

        public override bool Transform(Transform xform)
        {
            for (int i = 0; i < V.Count; i++) V[i] = xform * V[i];
            for (int i = 0; i < N.Count; i++)
            {
                Vector3d n = xform * (Vector3d)N[i];
                n.Unitize();
                N[i] = (Vector3f)n;
            }
            Changed();
            return true;
        }

        public override BoundingBox GetBoundingBox(bool accurate) => V.Count == 0 ? BoundingBox.Empty : new BoundingBox(V);

        public bool IsValid => V.Count > 0 && F.Count > 0 && F.All(f => f.Corners.All(i => i >= 0 && i < V.Count));

        public bool IsClosed => F.Count > 0 && Topo.EF.All(fs => fs.Count != 1);

        public void Append(Mesh other)
        {
            if (other == null) return;
            bool keepN = (HasNormals || V.Count == 0) && other.HasNormals;
            bool keepC = (HasColors || V.Count == 0) && other.HasColors;
            int o = V.Count;
            V.AddRange(other.V);
            foreach (var f in other.F) F.Add(new MeshFace(f.A + o, f.B + o, f.C + o, f.D + o));
            if (keepN) N.AddRange(other.N); else N.Clear();
            if (keepC) Col.AddRange(other.Col); else Col.Clear();
            Changed();
        }

        public bool Compact()
        {
            F.RemoveAll(f => f.Corners.Any(i => i < 0 || i >= V.Count) || f.Corners.Distinct().Count() < 3);
            var used = new bool[V.Count];
            foreach (var f in F) foreach (int i in f.Corners) used[i] = true;
            Reindex(used);
            return true;
        }

        // Keeps the flagged vertices (in order) and renumbers the faces.
        internal void Reindex(bool[] keep)
        {
            var map = new int[V.Count];
            var nv = new List<Point3d>(); var nn = new List<Vector3f>(); var nc = new List<Color>();
            bool hn = HasNormals, hc = HasColors;
            for (int i = 0; i < V.Count; i++)
            {
                map[i] = -1;
                if (!keep[i]) continue;
                map[i] = nv.Count; nv.Add(V[i]);
                if (hn) nn.Add(N[i]);
                if (hc) nc.Add(Col[i]);
            }
            for (int i = 0; i < F.Count; i++) { var f = F[i]; F[i] = new MeshFace(map[f.A], map[f.B], map[f.C], map[f.D]); }
            V.Clear(); V.AddRange(nv); N.Clear(); N.AddRange(nn); Col.Clear(); Col.AddRange(nc);
            Changed();
        }

        /// <summary>
        /// The faceNormals argument is ignored in this stub, because face normals are worked out
        /// from corner order when read and so reverse only with faceOrientation; RhinoCommon can
        /// reverse face normals on their own.
        /// </summary>
        public void Flip(bool vertexNormals, bool faceNormals, bool faceOrientation)
        {
            if (vertexNormals) for (int i = 0; i < N.Count; i++) N[i] = new Vector3f(-N[i].X, -N[i].Y, -N[i].Z);
            if (faceOrientation) for (int i = 0; i < F.Count; i++) F[i] = F[i].Flip();
            Changed();
        }

        // Geometric normal of face f (Newell's method over its corners), unit length or zero.
        internal Vector3d FaceNormal(int f)
        {
            int[] c = F[f].Corners;
            var n = new Vector3d();
            for (int k = 0; k < c.Length; k++)
            {
                Point3d p = V[c[k]], q = V[c[(k + 1) % c.Length]];
                n += new Vector3d((p.Y - q.Y) * (p.Z + q.Z), (p.Z - q.Z) * (p.X + q.X), (p.X - q.X) * (p.Y + q.Y));
            }
            n.Unitize();
            return n;
        }

        // The face as triangles (quads split along A-C), each with its corner slots in the face.
        internal IEnumerable<(Point3d a, Point3d b, Point3d c, int ia, int ib, int ic)> Triangles(int f)
        {
            var x = F[f];
            yield return (V[x.A], V[x.B], V[x.C], 0, 1, 2);
            if (x.IsQuad) yield return (V[x.A], V[x.C], V[x.D], 0, 2, 3);
        }

        internal Mesh SubMesh(IEnumerable<int> faces)
        {
            var m = new Mesh();
            m.V.AddRange(V); if (HasNormals) m.N.AddRange(N); if (HasColors) m.Col.AddRange(Col);
            foreach (int f in faces) m.F.Add(F[f]);
            m.Compact();
            return m;
        }
    }
}
