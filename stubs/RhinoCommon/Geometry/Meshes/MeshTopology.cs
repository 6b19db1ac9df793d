// Stand-in for RhinoCommon's mesh topology work (topology vertices/edges, naked edges, weld,
// unweld, explode, disjoint pieces, hole filling, normal unification): the CAD host can't be had
// here. Topology vertices group vertices at exactly the same location, numbered in the order the
// vertices first appear (so without duplicates a topology index equals the vertex index).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
    internal class MeshTopo
    {
        public int[] VT;                    // vertex -> topology vertex
        public List<List<int>> TV = new List<List<int>>();  // topology vertex -> vertices
        public List<IndexPair> E = new List<IndexPair>();  // edge -> topology vertices
        public List<List<int>> EF = new List<List<int>>();  // edge -> faces
        public List<List<int>> VE = new List<List<int>>();  // topology vertex -> edges
        public int[][] FE;                  // face -> edges
    }

    public partial class Mesh
    {
        MeshTopo topo;
        int topoVersion = -1;

        internal MeshTopo Topo
        {
            get
            {
                if (topo != null && topoVersion == Version) return topo;
                var t = new MeshTopo { VT = new int[V.Count], FE = new int[F.Count][] };
                var pos = new Dictionary<(double, double, double), int>();
                for (int i = 0; i < V.Count; i++)
                {
                    var key = (V[i].X + 0.0, V[i].Y + 0.0, V[i].Z + 0.0);
                    if (!pos.TryGetValue(key, out int tv)) { tv = t.TV.Count; pos[key] = tv; t.TV.Add(new List<int>()); t.VE.Add(new List<int>()); }
                    t.VT[i] = tv; t.TV[tv].Add(i);
                }
                var edges = new Dictionary<(int, int), int>();
                for (int f = 0; f < F.Count; f++)
                {
                    int[] c = F[f].Corners;
                    var fe = new List<int>();
                    for (int k = 0; k < c.Length; k++)
                    {
                        if (c[k] < 0 || c[k] >= V.Count || c[(k + 1) % c.Length] < 0 || c[(k + 1) % c.Length] >= V.Count) continue;
                        int a = t.VT[c[k]], b = t.VT[c[(k + 1) % c.Length]];
                        if (a == b) continue;
                        var key = (Math.Min(a, b), Math.Max(a, b));
                        if (!edges.TryGetValue(key, out int e))
                        {
                            e = t.E.Count; edges[key] = e;
                            t.E.Add(new IndexPair(a, b)); t.EF.Add(new List<int>());
                            t.VE[a].Add(e); t.VE[b].Add(e);
                        }
                        if (!t.EF[e].Contains(f)) t.EF[e].Add(f);
                        if (!fe.Contains(e)) fe.Add(e);
                    }
                    t.FE[f] = fe.ToArray();
                }
                topo = t; topoVersion = Version;
                return t;
            }
        }

        // Naked edges chained into loops, as topology vertex indices in the winding of their faces.
        internal List<List<int>> NakedLoops(out List<bool> closed)
        {
            var t = Topo;
            var next = new Dictionary<int, List<int>>();
            var indeg = new Dictionary<int, int>();
            int count = 0;
            for (int e = 0; e < t.E.Count; e++)
            {
                if (t.EF[e].Count != 1) continue;
                int a = t.E[e].I, b = t.E[e].J;
                int[] c = F[t.EF[e][0]].Corners.Select(v => t.VT[v]).ToArray();
                int ka = Array.IndexOf(c, a);
                if (c[(ka + 1) % c.Length] != b) { int x = a; a = b; b = x; }
                if (!next.TryGetValue(a, out var l)) next[a] = l = new List<int>();
                l.Add(b);
                indeg[b] = indeg.TryGetValue(b, out int d) ? d + 1 : 1;
                count++;
            }
            var loops = new List<List<int>>();
            closed = new List<bool>();
            var starts = next.Keys.Where(v => next[v].Count > (indeg.TryGetValue(v, out int d) ? d : 0)).ToList();
            starts.AddRange(next.Keys.OrderBy(v => v));
            foreach (int s in starts)
            {
                while (next.TryGetValue(s, out var outs) && outs.Count > 0)
                {
                    var loop = new List<int> { s };
                    int cur = s;
                    while (next.TryGetValue(cur, out var o) && o.Count > 0)
                    {
                        cur = o[0]; o.RemoveAt(0);
                        loop.Add(cur);
                        if (cur == s) break;
                    }
                    bool isClosed = loop.Count > 2 && loop[loop.Count - 1] == s;
                    if (isClosed) loop.RemoveAt(loop.Count - 1);
                    loops.Add(loop); closed.Add(isClosed);
                }
            }
            return loops;
        }

        public Polyline[] GetNakedEdges()
        {
            var loops = NakedLoops(out var closed);
            if (loops.Count == 0) return null;
            var t = Topo;
            var res = new Polyline[loops.Count];
            for (int i = 0; i < loops.Count; i++)
            {
                var pts = loops[i].Select(tv => V[t.TV[tv][0]]).ToList();
                if (closed[i]) pts.Add(pts[0]);
                res[i] = new Polyline(pts);
            }
            return res;
        }

        public bool[] GetNakedEdgePointStatus()
        {
            var t = Topo;
            var naked = new bool[t.TV.Count];
            for (int e = 0; e < t.E.Count; e++)
                if (t.EF[e].Count == 1) naked[t.E[e].I] = naked[t.E[e].J] = true;
            return t.VT.Select(tv => naked[tv]).ToArray();
        }

        public bool FillHoles()
        {
            var loops = NakedLoops(out var closed);
            var t = Topo;
            bool any = false;
            for (int i = 0; i < loops.Count; i++)
            {
                if (!closed[i]) continue;
                var idx = loops[i].Select(tv => t.TV[tv][0]).Reverse().ToList();
                foreach (var tri in Triangulate(idx.Select(v => V[v]).ToList()))
                    F.Add(tri.Length == 4 ? new MeshFace(idx[tri[0]], idx[tri[1]], idx[tri[2]], idx[tri[3]]) : new MeshFace(idx[tri[0]], idx[tri[1]], idx[tri[2]]));
                any = true;
            }
            Changed();
            return any;
        }

        static int Find(int[] p, int i) { while (p[i] != i) i = p[i] = p[p[i]]; return i; }
        static void Union(int[] p, int a, int b) { a = Find(p, a); b = Find(p, b); if (a != b) p[Math.Max(a, b)] = Math.Min(a, b); }

        // Rebuilds the vertices from groups of face corners. Corners of two faces meeting at an edge
        // (normals within angle) join; weld also joins every corner at one location, unweld only
        // corners that shared a vertex before.
        void Regroup(double angle, bool weld)
        {
            var t = Topo;
            var fn = Enumerable.Range(0, F.Count).Select(FaceNormal).ToArray();
            var corners = F.Select(f => f.Corners).ToArray();
            var start = new int[F.Count + 1];
            for (int f = 0; f < F.Count; f++) start[f + 1] = start[f] + corners[f].Length;
            var p = Enumerable.Range(0, start[F.Count]).ToArray();
            int CornerAt(int f, int tv) { for (int k = 0; k < corners[f].Length; k++) if (t.VT[corners[f][k]] == tv) return start[f] + k; return -1; }
            int VertexOf(int c) { int f = Array.BinarySearch(start, c); if (f < 0) f = ~f - 1; while (start[f + 1] == c) f++; return corners[f][c - start[f]]; }
            for (int e = 0; e < t.E.Count; e++)
            {
                var fs = t.EF[e];
                for (int i = 0; i < fs.Count; i++)
                    for (int j = i + 1; j < fs.Count; j++)
                    {
                        double a = Vector3d.VectorAngle(fn[fs[i]], fn[fs[j]]);
                        if (!(a <= angle + 1e-9) && !(fn[fs[i]].IsZero || fn[fs[j]].IsZero)) continue;
                        foreach (int tv in new[] { t.E[e].I, t.E[e].J })
                        {
                            int c1 = CornerAt(fs[i], tv), c2 = CornerAt(fs[j], tv);
                            if (weld || VertexOf(c1) == VertexOf(c2)) Union(p, c1, c2);
                        }
                    }
            }
            // Corners sharing a vertex stay together when welding; corners at one location merge.
            var byVertex = new Dictionary<int, int>();
            for (int c = 0; c < p.Length; c++)
            {
                int v = VertexOf(c);
                if (!weld) continue;
                if (byVertex.TryGetValue(v, out int c0)) Union(p, c0, c); else byVertex[v] = c;
            }
            var order = Enumerable.Range(0, p.Length).OrderBy(c => VertexOf(c)).ThenBy(c => c);
            var newIndex = new Dictionary<int, int>();
            var nv = new List<Point3d>(); var nn = new List<Vector3f>(); var nc = new List<System.Drawing.Color>();
            bool hn = HasNormals, hc = HasColors;
            var cornerNew = new int[p.Length];
            var usedV = new bool[V.Count];
            foreach (int c in order)
            {
                int r = Find(p, c), v = VertexOf(c);
                usedV[v] = true;
                if (!newIndex.TryGetValue(r, out int ni))
                {
                    ni = nv.Count; newIndex[r] = ni; nv.Add(V[v]);
                    if (hn) nn.Add(N[v]);
                    if (hc) nc.Add(Col[v]);
                }
                cornerNew[c] = ni;
            }
            for (int f = 0; f < F.Count; f++)
            {
                int s = start[f];
                F[f] = corners[f].Length == 4 ? new MeshFace(cornerNew[s], cornerNew[s + 1], cornerNew[s + 2], cornerNew[s + 3]) : new MeshFace(cornerNew[s], cornerNew[s + 1], cornerNew[s + 2]);
            }
            V.Clear(); V.AddRange(nv); N.Clear(); N.AddRange(nn); Col.Clear(); Col.AddRange(nc);
            Changed();
        }

        /// <summary>
        /// RhinoCommon's Weld can add vertices so that faces meeting at a sharp edge keep separate
        /// vertices. This stub only merges: corners that shared a vertex always stay together, so
        /// the vertex count never grows.
        /// </summary>
        public void Weld(double angleToleranceRadians) => Regroup(angleToleranceRadians, true);
        public bool Unweld(double angleToleranceRadians, bool modifyNormals)
        {
            Regroup(angleToleranceRadians, false);
            if (modifyNormals) Normals.ComputeNormals();
            return true;
        }

        Mesh[] Pieces(Func<MeshFace, IEnumerable<int>> keys)
        {
            var p = Enumerable.Range(0, F.Count).ToArray();
            var owner = new Dictionary<int, int>();
            for (int f = 0; f < F.Count; f++)
                foreach (int k in keys(F[f]))
                    if (owner.TryGetValue(k, out int g)) Union(p, f, g); else owner[k] = f;
            return Enumerable.Range(0, F.Count).GroupBy(f => Find(p, f)).Select(g => SubMesh(g)).ToArray();
        }

        // Pieces joined only through edges whose two vertices are shared.
        public Mesh[] ExplodeAtUnweldedEdges()
        {
            int n = V.Count + 1;
            return Pieces(f => { int[] c = f.Corners; return c.Select((v, k) => Math.Min(v, c[(k + 1) % c.Length]) * n + Math.Max(v, c[(k + 1) % c.Length])); });
        }

        public Mesh[] SplitDisjointPieces()
        {
            var t = Topo;
            return Pieces(f => f.Corners.Select(v => t.VT[v]));
        }

        // Makes neighbouring faces agree in orientation (the first face of each piece leads).
        public int UnifyNormals()
        {
            var t = Topo;
            var seen = new bool[F.Count];
            int flipped = 0;
            for (int s = 0; s < F.Count; s++)
            {
                if (seen[s]) continue;
                seen[s] = true;
                var queue = new Queue<int>(); queue.Enqueue(s);
                while (queue.Count > 0)
                {
                    int f = queue.Dequeue();
                    foreach (int e in t.FE[f])
                        foreach (int g in t.EF[e])
                        {
                            if (seen[g]) continue;
                            seen[g] = true;
                            if (Runs(f, t.E[e]) == Runs(g, t.E[e])) { F[g] = F[g].Flip(); flipped++; }
                            queue.Enqueue(g);
                        }
                }
            }
            if (flipped > 0) { Changed(); if (HasNormals) Normals.ComputeNormals(); }
            return flipped;
        }

        // True when face f runs along the edge from its I end to its J end.
        bool Runs(int f, IndexPair e)
        {
            var t = Topo;
            int[] c = F[f].Corners.Select(v => t.VT[v]).ToArray();
            int k = Array.IndexOf(c, e.I);
            return c[(k + 1) % c.Length] == e.J;
        }
    }
}
