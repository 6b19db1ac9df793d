/*
 * Truncates a network of polylines in repeated passes: each pass shortens every polyline at its
 * corners and adds a new polygon around each vertex where more than two distinct edges meet. Input
 * curves that are not polylines are dropped, Distance is clamped to 0..1 and Iteration is capped
 * at 3. Each pass rebuilds the whole list from the previous one, so vertex polygons from one pass
 * are truncated again in the next, and the final list is written to the single output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;
using Grasshopper;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;

namespace Parakeet
{
    public class LoopTrancate : GH_Component
    {

        /// <summary>
        /// Registered under the Parakeet tab in the Curve panel.
        /// </summary>
        public LoopTrancate() : base("Loop Trancate", "Trancate",
            "Truncates a Pattern (2D or 3D Network of Lines/Curves) recursivly ", "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curves", "C", "Pattern to Truncate (facet) [both 2D and 3D Patterns are acceptable]", GH_ParamAccess.list);
            // Clamped to 0..1; each cut is made dist/2 along a segment, so a value of 1 cuts from
            // both ends up to the midpoint.
            pManager.AddNumberParameter("Distance", "D", "Normalized Truncation Distance (Between 0~1)", GH_ParamAccess.item, 0.5);
            // Values above 3 are lowered to 3; zero or less skips the loop, and the input
            // polylines are output unchanged.
            pManager.AddIntegerParameter("Iteration", "I", "Number of Truncation loops (Preferably Smaller than 3)", GH_ParamAccess.item, 1);
            // Used to merge duplicate vertices and edge midpoints and to match edges to midpoints;
            // matching vertices to edge endpoints uses a fixed 0.01 instead.
            pManager.AddNumberParameter("Tolerance", "T",
                "Tolerance", GH_ParamAccess.item, 0.01);
        }

        /// <summary>
        ///     Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Trancated Curves", "TC", "Trancated Pattern", GH_ParamAccess.list);
        }

        /// <summary>
        ///     This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">
        ///     The DA object can be used to retrieve data from input parameters and
        ///     to store data in output parameters.
        /// </param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time automated_hybrid = new Time();

            //make sure the trial period has not concluded
            if (!automated_hybrid.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, automated_hybrid.GetMessage());
                return;
            }

            var curves = new List<Curve>();
            var dist = 0.0;
            var iteration = 0;
            var tolerance = 0.0;

            // Curves that are not polylines leave TryGetPolyline's out value unfilled, so only
            // curves that are polylines are added to the list.
            if (!DA.GetDataList(0, curves)) return;
            if (!DA.GetData(1, ref dist)) return;
            if (!DA.GetData(2, ref iteration)) return;
            if (!DA.GetData(3, ref tolerance)) return;

            if (iteration > 3)
                iteration = 3;
            var poly = new List<Polyline>();

            foreach (var c in curves)
            {
                Polyline pol;
                if (c.TryGetPolyline(out pol))
                    poly.Add(pol);
            }


            if (dist >= 1.0)
                dist = 1.0;
            if (dist <= 0)
                dist = 0;
            // Each pass reads poly and replaces its contents at the end, so the passes compound.
            for (var k = 0; k < iteration; k++)
            {
                var poly2 = new List<Polyline>();

                foreach (var p in poly)
                {
                    var lines = new List<Line>();
                    lines.AddRange(p.GetSegments());
                    var pts_seg = new List<Point3d>();

                    // Every segment keeps only its middle part, from dist/2 to 1 - dist/2; with
                    // dist = 0.5, a segment of length 4 keeps the part from 1 to 3.
                    foreach (var l in lines)
                    {
                        pts_seg.Add(l.PointAt(dist/2));
                        pts_seg.Add(l.PointAt(1 - dist/2)); // to make both ends
                    }
                    // Repeating the first cut point closes the shortened polyline, whether or not
                    // the input was closed.
                    pts_seg.Add(lines[0].PointAt(dist/2));

                    var pl = new Polyline(pts_seg);

                    poly2.Add(pl);
                    pts_seg.Clear();

                    lines.Clear();
                }

                var points = new List<Point3d>();
                var all_lines = new List<Line>();
                var cull_point = new List<Point3d>();
                var cull_line = new List<Line>();

                foreach (var p in poly)
                {
                    // For a degree-1 curve the Greville points are its vertices, so points gathers
                    // every vertex of every polyline.
                    points.AddRange(p.ToNurbsCurve().GrevillePoints());
                    all_lines.AddRange(p.GetSegments());
                }

                cull_point.AddRange(Point3d.CullDuplicates(points, tolerance)); //candidate set of points (A)


                // Edges are identified by their midpoints: midpoints within tolerance of each
                // other, as when two polylines share an edge, merge into one.
                var pop_line = new List<Point3d>();
                var cull_mid = new List<Point3d>();

                foreach (var l in all_lines) pop_line.Add(l.PointAt(0.5));

                cull_mid.AddRange(Point3d.CullDuplicates(pop_line, tolerance)); //all popped lines on curve (B)

                // For each unique midpoint the first edge passing within tolerance of it is kept,
                // so cull_line holds one line per distinct edge.
                foreach (var c in cull_mid)
                    foreach (var al in all_lines)
                        if (al.DistanceTo(c, true) < tolerance)
                        {
                            cull_line.Add(al);
                            break;
                        }

                var pol = new List<Polyline>();


                for (var i = 0; i < cull_point.Count; i++)
                {
                    // for each point on existing curve, find two points (by constructing lines) on each cull_line that meets condition.
                    // What follows is to construct "spokes" from points A 

                    var lines_add = new List<Point3d>();

                    // Edges with an endpoint within 0.01 of the vertex count as incident; for each
                    // one, a point is placed dist/2 of the way from the vertex toward the far
                    // endpoint. With dist = 0.5 that is a quarter of the edge length from the
                    // vertex.
                    for (var j = 0; j < cull_line.Count; j++)
                        if (cull_point[i].DistanceTo(cull_line[j].To) <= 0.01
                            || cull_point[i].DistanceTo(cull_line[j].From) <= 0.01
                        )
                        {
                            if (cull_point[i].DistanceTo(cull_line[j].To) <= 0.01)
                            {
                                var aa = new Line(cull_point[i], cull_line[j].From);
                                lines_add.Add(aa.PointAt(dist/2));
                            }
                            else
                            {
                                var aa = new Line(cull_point[i], cull_line[j].To);
                                lines_add.Add(aa.PointAt(dist/2));
                            }
                        }


                    // Only vertices with more than two incident edges get a polygon; open ends and
                    // simple bends add nothing.
                    if (lines_add.Count > 2)
                    {
                        var pt_add = new Point3d[lines_add.Count];
                        pt_add = lines_add.ToArray();
                        Plane plane;

                        var pl = new PolylineCurve(lines_add);
                        // The fitted plane is the measuring plane for the angles below, so points
                        // from a 3D network are sorted within their own local plane.
                        Plane.FitPlaneToPoints(lines_add, out plane);

                        var pl_center = pl.ToPolyline().CenterPoint();

                        double[] angle_a = new double[lines_add.Count];

                        // Each point's angle is measured in the plane from the first point's
                        // direction around the center, giving values from 0 up to a full turn;
                        // sorting angle_a reorders pt_add with it, so the points run around the
                        // vertex in order.
                        for (var a = 0; a < lines_add.Count; a++)
                            angle_a[a] = Vector3d.VectorAngle(new Vector3d(lines_add[a] - pl_center),
                                new Vector3d(lines_add[0] - pl_center), plane);
                        Array.Sort(angle_a, pt_add);

                        var pts = new List<Point3d>();

                        pts.AddRange(pt_add);
                        pts.Add(pt_add[0]); // to make both ends







                        var p = new Polyline(pts);

                        // Segments shorter than 0.01 are removed, as when two cut points nearly
                        // coincide.
                        p.DeleteShortSegments(0.01);

                        pol.Add(p);

                        pts.Clear();
                    }

                    lines_add.Clear();
                }





                // The next pass works on the vertex polygons followed by the shortened polylines.
                poly.Clear();
                poly.AddRange(pol);

                poly.AddRange(poly2);

                pol.Clear();
                poly2.Clear();

                points.Clear();
                all_lines.Clear();
                cull_point.Clear();
                cull_line.Clear();
            }
            DA.SetDataList(0, poly);
        }

        /// <summary>
        ///     Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.truncate_A; }
        }

        /// <summary>
        ///     Sets the exposure for this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }

        /// <summary>
        ///     Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("c4814e8b-5373-4db1-b42f-5b5e4dfdaabd"); }
        }
    }
}
