// Stand-in for Grasshopper's Delaunay solver (Grasshopper.Kernel.Geometry.Delaunay): the host
// can't be had here. The triangulation is NetTopologySuite's; the jitter argument is not used
// (NetTopologySuite copes with co-circular points itself). Faces index the nodes and run
// anticlockwise; coincident nodes share the index of the first.
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Triangulate;
using Rhino.Geometry;

namespace Grasshopper.Kernel.Geometry.Delaunay
{
    public struct Face
    {
        internal Face(int a, int b, int c) { A = a; B = b; C = c; }
        internal int A, B, C;
    }

    public static class Solver
    {
        public static List<Face> Solve_Faces(Node2List nodes, double jitter)
        {
            var res = new List<Face>();
            if (nodes == null || nodes.Items.Count < 3) return res;
            var index = new Dictionary<(double, double), int>();
            for (int i = 0; i < nodes.Items.Count; i++)
            {
                var k = (nodes.Items[i].X + 0.0, nodes.Items[i].Y + 0.0);
                if (!index.ContainsKey(k)) index[k] = i;
            }
            var builder = new DelaunayTriangulationBuilder();
            builder.SetSites(index.Keys.Select(k => new Coordinate(k.Item1, k.Item2)).ToList());
            var tris = builder.GetTriangles(new GeometryFactory());
            for (int g = 0; g < tris.NumGeometries; g++)
            {
                var c = tris.GetGeometryN(g).Coordinates;
                int a = index[(c[0].X, c[0].Y)], b = index[(c[1].X, c[1].Y)], d = index[(c[2].X, c[2].Y)];
                double area = (c[1].X - c[0].X) * (c[2].Y - c[0].Y) - (c[1].Y - c[0].Y) * (c[2].X - c[0].X);
                if (area == 0) continue;
                res.Add(area > 0 ? new Face(a, b, d) : new Face(a, d, b));
            }
            return res;
        }

        // A mesh with one vertex per node (z = 0) and the given faces (solved when none are given).
        public static Mesh Solve_Mesh(Node2List nodes, double jitter, ref List<Face> faces)
        {
            if (faces == null) faces = Solve_Faces(nodes, jitter);
            var m = new Mesh();
            if (nodes == null) return m;
            m.Vertices.AddVertices(nodes.Items.Select(n => new Point3d(n.X, n.Y, 0)));
            m.Faces.AddFaces(faces.Select(f => new MeshFace(f.A, f.B, f.C)));
            return m;
        }
    }
}
