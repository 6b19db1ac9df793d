// Stand-in for RhinoCommon's mesh lists (Rhino.Geometry.Collections: vertices, faces, normals,
// colours, topology edges): the CAD host can't be had here. Each list is a view on its Mesh.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.Geometry.Collections
{
    /// <summary>
    /// Lists that each hold only their Mesh and read or write its vertex, normal, colour and face
    /// lists in place; the add, clear and delete methods of the vertex and face lists call the
    /// mesh's Changed, and the topology and adjacency queries read the mesh's Topo tables.
    /// </summary>
    public class MeshVertexList : IEnumerable<Point3f>
    {
        readonly Mesh m;
        internal MeshVertexList(Mesh mesh) { m = mesh; }
        public int Count => m.V.Count;
        /// <summary>
        /// Read-only in this stub; RhinoCommon's vertex list indexer can also set a vertex.
        /// </summary>
        public Point3f this[int index] => (Point3f)m.V[index];
        public int Add(Point3d vertex) { m.V.Add(vertex); m.Changed(); return m.V.Count - 1; }
        public int Add(double x, double y, double z) => Add(new Point3d(x, y, z));
        public void AddVertices(IEnumerable<Point3d> vertices) { m.V.AddRange(vertices.ToList()); m.Changed(); }
        public void AddVertices(IEnumerable<Point3f> vertices) { m.V.AddRange(vertices.Select(p => (Point3d)p).ToList()); m.Changed(); }
        public void Clear() { m.V.Clear(); m.N.Clear(); m.Col.Clear(); m.Changed(); }
        public Point3d[] ToPoint3dArray() => m.V.ToArray();

        // Merges vertices at the same location (and with the same normal unless ignoreNormals).
        public bool CombineIdentical(bool ignoreNormals, bool ignoreAdditional)
        {
            // ignoreAdditional is not used here, so colours never keep vertices apart; in
            // RhinoCommon, false keeps vertices with different texture coordinates or colours
            // unmerged.
            bool hn = m.HasNormals && !ignoreNormals;
            var first = new Dictionary<(double, double, double, double, double, double), int>();
            var map = new int[m.V.Count];
            var keep = new bool[m.V.Count];
            for (int i = 0; i < m.V.Count; i++)
            {
                Point3d p = m.V[i];
                var n = hn ? m.N[i] : new Vector3f();
                var key = (p.X + 0.0, p.Y + 0.0, p.Z + 0.0, n.X + 0.0, n.Y + 0.0, n.Z + 0.0);
                if (first.TryGetValue(key, out int j)) map[i] = j;
                else { first[key] = i; map[i] = i; keep[i] = true; }
            }
            if (keep.All(k => k)) return false;
            for (int i = 0; i < m.F.Count; i++) { var f = m.F[i]; m.F[i] = new MeshFace(map[f.A], map[f.B], map[f.C], map[f.D]); }
            m.Reindex(keep);
            return true;
        }

        // Vertices joined to this one by a face edge (through coincident vertices as well).
        public int[] GetConnectedVertices(int vertexIndex)
        {
            var t = m.Topo;
            int tv = t.VT[vertexIndex];
            return t.VE[tv].Select(e => t.E[e].I == tv ? t.E[e].J : t.E[e].I).Select(o => t.TV[o][0]).Distinct().ToArray();
        }

        public int[] GetVertexFaces(int vertexIndex)
        {
            var res = new List<int>();
            for (int f = 0; f < m.F.Count; f++) if (m.F[f].Corners.Contains(vertexIndex)) res.Add(f);
            return res.ToArray();
        }

        public IEnumerator<Point3f> GetEnumerator() => m.V.Select(p => (Point3f)p).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class MeshFaceList : IEnumerable<MeshFace>
    {
        readonly Mesh m;
        internal MeshFaceList(Mesh mesh) { m = mesh; }
        public int Count => m.F.Count;
        public MeshFace this[int index] => m.F[index];
        public int AddFace(MeshFace face) { m.F.Add(face); m.Changed(); return m.F.Count - 1; }
        public int AddFace(int a, int b, int c) => AddFace(new MeshFace(a, b, c));
        public int AddFace(int a, int b, int c, int d) => AddFace(new MeshFace(a, b, c, d));
        public int[] AddFaces(IEnumerable<MeshFace> faces)
        {
            var list = faces.ToList();
            int start = m.F.Count;
            m.F.AddRange(list); m.Changed();
            return Enumerable.Range(start, list.Count).ToArray();
        }
        public void Clear() { m.F.Clear(); m.Changed(); }

        // Removes the faces at the given indices (invalid indices are ignored); vertices stay.
        public int DeleteFaces(IEnumerable<int> faceIndexes)
        {
            var del = new HashSet<int>(faceIndexes.Where(i => i >= 0 && i < m.F.Count));
            var keep = m.F.Where((f, i) => !del.Contains(i)).ToList();
            m.F.Clear(); m.F.AddRange(keep); m.Changed();
            return del.Count;
        }

        public bool HasNakedEdges(int faceIndex)
        {
            if (faceIndex < 0 || faceIndex >= m.F.Count) return false;
            var t = m.Topo;
            return t.FE[faceIndex].Any(e => t.EF[e].Count == 1);
        }

        // Faces that share an edge with the given face.
        public int[] AdjacentFaces(int faceIndex)
        {
            var t = m.Topo;
            return t.FE[faceIndex].SelectMany(e => t.EF[e]).Where(f => f != faceIndex).Distinct().ToArray();
        }

        public int[] GetTopologicalVertices(int faceIndex)
        {
            var t = m.Topo;
            return m.F[faceIndex].Corners.Select(v => t.VT[v]).ToArray();
        }

        public IEnumerator<MeshFace> GetEnumerator() => m.F.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class MeshVertexNormalList
    {
        readonly Mesh m;
        internal MeshVertexNormalList(Mesh mesh) { m = mesh; }

        // Area-weighted average of the normals of the faces around each vertex.
        public bool ComputeNormals()
        {
            var acc = new Vector3d[m.V.Count];
            for (int f = 0; f < m.F.Count; f++)
            {
                foreach (var t in m.Triangles(f))
                {
                    Vector3d n = Vector3d.CrossProduct(t.b - t.a, t.c - t.a);
                    int[] c = m.F[f].Corners;
                    acc[c[t.ia]] += n; acc[c[t.ib]] += n; acc[c[t.ic]] += n;
                }
            }
            m.N.Clear();
            foreach (var a in acc) { var n = a; n.Unitize(); m.N.Add((Vector3f)n); }
            return m.F.Count > 0;
        }
    }

    // Face normals are worked out from the face corners whenever they are read.
    public class MeshFaceNormalList
    {
        readonly Mesh m;
        internal MeshFaceNormalList(Mesh mesh) { m = mesh; }
        public Vector3f this[int index] => (Vector3f)m.FaceNormal(index);
        /// <summary>
        /// Stores nothing and only reports whether faces exist, as the indexer works each normal
        /// out when read; RhinoCommon computes and stores the face normals here.
        /// </summary>
        public bool ComputeFaceNormals() => m.F.Count > 0;
    }

    public class MeshVertexColorList
    {
        readonly Mesh m;
        internal MeshVertexColorList(Mesh mesh) { m = mesh; }
        public int Add(Color color) { m.Col.Add(color); return m.Col.Count - 1; }
    }

    public class MeshTopologyVertexList
    {
        readonly Mesh m;
        internal MeshTopologyVertexList(Mesh mesh) { m = mesh; }
        public int TopologyVertexIndex(int vertexIndex) => m.Topo.VT[vertexIndex];
        public int[] MeshVertexIndices(int topologyVertexIndex) => m.Topo.TV[topologyVertexIndex].ToArray();
    }

    public class MeshTopologyEdgeList
    {
        readonly Mesh m;
        internal MeshTopologyEdgeList(Mesh mesh) { m = mesh; }
        public int Count => m.Topo.E.Count;
        public IndexPair GetTopologyVertices(int topologyEdgeIndex) => m.Topo.E[topologyEdgeIndex];
        public Line EdgeLine(int topologyEdgeIndex)
        {
            var t = m.Topo; var p = t.E[topologyEdgeIndex];
            return new Line(m.V[t.TV[p.I][0]], m.V[t.TV[p.J][0]]);
        }
        public int[] GetConnectedFaces(int topologyEdgeIndex) => m.Topo.EF[topologyEdgeIndex].ToArray();
        public int[] GetEdgesForFace(int faceIndex) => m.Topo.FE[faceIndex].ToArray();
    }
}
