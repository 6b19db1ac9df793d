/*
 * Builds two families of interwoven curves over a surface, either along its grid or diagonally
 * across it. SolveInstance reads the surface, counts, height, degree and orientation, resets the
 * surface domains to 0..1, and samples points pushed a distance height to either side of the
 * surface along the unit normal. Where one family uses the point on one side at a node, the
 * crossing family uses the opposite side, so the two pass over and under each other. Each family
 * is made of control-point curves of the given degree and goes to its own output list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using static Parakeet.ArabesquePattern;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace Parakeet
{
    public class Knit : GH_Component
    {

        /// <summary>
        /// The component appears under the Parakeet tab in the Pattern Generation panel; the first
        /// two strings are its name and nickname.
        /// </summary>
        public Knit() : base("Knit", "Knit", "Generates a Knitted Pattern on a Surface", "Parakeet",
            "Pattern Generation")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // Item access: each solve handles one surface, whose domains are overwritten to 0..1
            // before sampling.
            pManager.AddSurfaceParameter("Base Surface", "S", "Base Surface", GH_ParamAccess.item);
            // Values below 2 are raised to 2 in SolveInstance; a value n divides the surface into
            // n steps, so the grid mode samples n+1 rows.
            pManager.AddIntegerParameter("Extend U", "Eu", "Number of Curves in U direction", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Extend V", "Ev", "Number of Curves in V direction", GH_ParamAccess.item, 5);
            pManager.AddNumberParameter("Height", "H", "Height of the Knitted Pattern", GH_ParamAccess.item, 0.5);
            // Passed unchanged as the degree argument of every Curve.CreateControlPointCurve call.
            pManager.AddIntegerParameter("Degree", "D", "Degree of Output Curves", GH_ParamAccess.item, 2);
            // True selects the grid-aligned weave; false selects the diagonal weave built from a
            // staggered point lattice.
            pManager.AddBooleanParameter("Orientation", "O", "Orthogonal or Diagonal Orientation", GH_ParamAccess.item, true);
        }

        /// <summary>
        ///     Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Both branches of SolveInstance fill output 0 and output 1 with the two crossing
            // families.
            pManager.AddCurveParameter("Knited Curves U", "Ku", "Knitted Curves U Direction", GH_ParamAccess.list);
            pManager.AddCurveParameter("Knited Curves V", "Kv", "Knitted Curves V Direction", GH_ParamAccess.list);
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
            // The solve is gated by the Time check; when it fails, the message from Time is shown
            // as an error and no outputs are set.
            Time automated_hybrid = new Time();

            //make sure the trial period has not concluded
            if (!automated_hybrid.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, automated_hybrid.GetMessage());
                return;
            }

            // A one-element array lets DA.GetData fill the surface through ref s[0].
            Surface[] s = new Surface[1];
            // These starting values never reach the geometry: each GetData below either overwrites
            // them or the method returns.
            var height = 0.51;
            var d = 2;
            var orientation = true;
            var eu = 5;
            var ev = 5;

            if (!DA.GetData(0, ref s[0])) return;
            if (!DA.GetData(1, ref eu)) return;
            if (!DA.GetData(2, ref ev)) return;
            if (!DA.GetData(3, ref height)) return;
            if (!DA.GetData(4, ref d)) return;
            if (!DA.GetData(5, ref orientation)) return;


            // Raising small counts to 2 keeps the divisors eu and ev nonzero and gives each
            // grid-mode curve at least three control points.
            if (eu <= 2)
                eu = 2;
            if (ev <= 2)
                ev = 2;

            var int_u = new Interval(0.0, 1.00);
            var int_v = new Interval(0.0, 1.00);

            // Resetting both domains to 0..1 makes a parameter such as i/eu span the surface from
            // edge to edge, whatever its original domain was.
            s[0].SetDomain(0, int_u);
            s[0].SetDomain(1, int_v);

            if (eu > 1 && ev > 1)
            {
                if (orientation)
                {
                    var lines_u = new List<Curve>();
                    var lines_v = new List<Curve>();

                    var v1 = new List<Point3d>();
                    var v2 = new List<Point3d>();
                    // len_v holds the points for the curves that run along j at fixed i, and
                    // len_v2 those for the curves along i at fixed j; both are indexed [i, j] over
                    // (eu+1) x (ev+1) nodes.
                    var len_v = new Point3d[eu + 1, ev + 1];
                    var len_v2 = new Point3d[eu + 1, ev + 1];

                    for (var i = 0; i <= eu; i++)
                        for (var j = 0; j <= ev; j++)
                        {
                            // The four branches differ only in which array gets the upper point:
                            // when i and j have the same parity len_v gets the upper point,
                            // otherwise the lower one, and len_v2 gets the other. For example,
                            // node (0,0) puts the upper point in len_v and node (0,1) the lower
                            // one, so a curve switches sides at each node while the crossing curve
                            // is on the opposite side there.
                            if (i%2 == 0)
                            {
                                if (j%2 == 0)
                                {
                                    // i*1.0/eu forces floating-point division; with eu = 4 and i =
                                    // 1 the parameter is 0.25, not 0.
                                    var pt = s[0].PointAt(i*1.0/eu, j*1.0/ev);
                                    var norm = s[0].NormalAt(i*1.0/eu, j*1.0/ev);

                                    norm.Unitize();
                                    norm *= height;

                                    // pt is moved height along the unit normal to one side and pt2
                                    // lands the same distance on the other side, so the two layers
                                    // are 2*height apart.
                                    pt += norm;

                                    var pt2 = pt - 2*norm;

                                    len_v[i, j] = pt;
                                    len_v2[i, j] = pt2;
                                }
                                else
                                {
                                    var pt = s[0].PointAt(i*1.0/eu, j*1.0/ev);
                                    var norm = s[0].NormalAt(i*1.0/eu, j*1.0/ev);

                                    norm.Unitize();
                                    norm *= height;

                                    pt += norm;

                                    var pt2 = pt - 2*norm;

                                    len_v[i, j] = pt2;
                                    len_v2[i, j] = pt;
                                }
                            }
                            else
                            {
                                if (j%2 == 0)
                                {
                                    var pt = s[0].PointAt(i*1.0/eu, j*1.0/ev);
                                    var norm = s[0].NormalAt(i*1.0/eu, j*1.0/ev);

                                    norm.Unitize();
                                    norm *= height;

                                    pt += norm;

                                    var pt2 = pt - 2*norm;

                                    len_v[i, j] = pt2;
                                    len_v2[i, j] = pt;
                                }
                                else
                                {
                                    var pt = s[0].PointAt(i*1.0/eu, j*1.0/ev);
                                    var norm = s[0].NormalAt(i*1.0/eu, j*1.0/ev);

                                    norm.Unitize();
                                    norm *= height;

                                    pt += norm;
                                    var pt2 = pt - 2*norm;

                                    len_v[i, j] = pt;
                                    len_v2[i, j] = pt2;
                                }
                            }
                        }

                    for (var i = 0; i < eu + 1; i++)
                    {
                        for (var j = 0; j < ev + 1; j++)
                            v1.Add(len_v[i, j]);
                        // One curve per i, with its ev+1 control points taken in order of j; v1 is
                        // cleared so the next curve starts empty.
                        lines_u.Add(Curve.CreateControlPointCurve(v1, d));
                        v1.Clear();
                    }

                    for (var j = 0; j < ev + 1; j++)
                    {
                        for (var i = 0; i < eu + 1; i++)
                            v2.Add(len_v2[i, j]);
                        // One curve per j, with its eu+1 control points taken in order of i from
                        // the opposite layer.
                        lines_v.Add(Curve.CreateControlPointCurve(v2, d));
                        v2.Clear();
                    }

                    DA.SetDataList(0, lines_u);
                    DA.SetDataList(1, lines_v);
                }

                if (!orientation)
                {
                    // u1 and u2 are the two diagonal families; u3 and u4 hold the curves starting
                    // on odd rows, which are appended to them.
                    var u1 = new List<Curve>();
                    var u2 = new List<Curve>();
                    var u3 = new List<Curve>();
                    var u4 = new List<Curve>();
                    var set = new List<List<Point3d>>();
                    var set_cross = new List<List<Point3d>>();
                    var v1 = new List<Point3d>();

                    // set gets 3*eu+1 lists but only rows 0 to 2*eu are filled below; the count
                    // guards in the curve loops skip the empty rows.
                    for (var i = 0; i <= 3*eu; i++)
                        set.Add(new List<Point3d>());

                    for (var i = 0; i <= 2*eu; i++)
                        set_cross.Add(new List<Point3d>());

                    // The lattice has 2*eu+1 rows. Even row i lies at v = i/(2*eu) with ev points
                    // at u = (j+0.5)/ev, since the condition keeps only j < ev; odd row i lies
                    // midway between them at v = (i/2 + 0.5)/eu with ev+1 points at u = j/ev. With
                    // eu = ev = 2, even rows sit at v = 0, 0.5, 1 with u = 0.25, 0.75, and odd
                    // rows sit at v = 0.25, 0.75 with u = 0, 0.5, 1.
                    for (var i = 0; i <= 2*eu; i++)
                        for (var j = 0; j <= ev; j++)
                            if (i%2 == 0 && (j+0.5)/ev < 1)
                            {
                                var pt = s[0].PointAt((j + 0.5)/ev, i*0.5/eu);
                                var norm = s[0].NormalAt((j + 0.5)/ev, i*0.5/eu);

                                norm.Unitize();
                                norm *= height;

                                pt += norm;

                                var pt2 = pt - 2*norm;

                                // In set the even rows hold upper points and the odd rows hold
                                // lower points; set_cross holds the opposite layer, so a path
                                // moving from row to row switches sides at each step.
                                set[i].Add(pt);
                                set_cross[i].Add(pt2);
                                v1.Add(pt);
                            }
                            else if (i%2 != 0 && j/ev <= 1)
                            {
                                var pt = s[0].PointAt((j + 0.0)/ev, (i/2 + 0.5)/eu);
                                var norm = s[0].NormalAt((j + 0.0)/ev, (i/2 + 0.5)/eu);

                                norm.Unitize();
                                norm *= height;

                                pt += norm;

                                var pt2 = pt - 2*norm;

                                set[i].Add(pt2);
                                set_cross[i].Add(pt);
                                v1.Add(pt2);
                            }

                    // set1 is 0, 1, 1, 2, 2, 3, ... (i/2 for i from 1), one column index per row,
                    // rising every second row so that walking down the rows moves diagonally
                    // across the lattice.
                    var set1 = new List<int>();

                    for (var i = 1; i < 2*eu*ev; i++)
                        set1.Add(Math.Abs(i/2));

                    var set2 = new List<int>();

                    // set2 is 0, 0, 1, 1, 2, 2, ..., the same stepping but starting one row
                    // earlier, used for the paths that begin on odd rows.
                    for (var i = 0; i < eu*ev; i++)
                    {
                        set2.Add(i);
                        set2.Add(i);
                    }

                    var list_c1 = new List<Point3d>();

                    // Curve i walks row j at column set1[j] + i, so each curve starts i columns
                    // further along. With i = 0 it visits set[0][0], set[1][1], set[2][1],
                    // set[3][2], ...; rows or columns that do not exist are skipped by the guards.
                    for (var i = 0; i < ev; i++)
                    {
                        for (var j = 0; j < ev*eu; j++)
                            if (j < set.Count && set1[j] + i < set[j].Count)
                                list_c1.Add(set[j][set1[j] + i]);

                        u1.Add(Curve.CreateControlPointCurve(list_c1, d));
                        list_c1.Clear();
                    }
                    u1.Reverse(); // for the sake of the drawing top in right align execution 

                    // Each curve starts on odd row j + 1 and walks down the rows at columns
                    // set2[i], giving the diagonal curves that begin between the first even rows.
                    for (var j = 0; j < 2*eu; j = j + 2)
                    {
                        for (var i = 0; i < ev*eu; i++)
                            if (i + j + 1 < set.Count && set2[i] < set[i + j + 1].Count)
                                list_c1.Add(set[i + j + 1][set2[i]]);

                        u3.Add(Curve.CreateControlPointCurve(list_c1, d));
                        list_c1.Clear();
                    }


                    u1.AddRange(u3);

                    // Reversing the row order of set_cross makes the same index walks run along
                    // the mirrored diagonal, and because set_cross holds the opposite layer these
                    // curves pass over and under the first family.
                    set_cross.Reverse();


                    for (var j = 0; j < ev; j++)
                    {
                        for (var i = 0; i < ev*eu; i++)
                            if (i < set_cross.Count && set1[i] + j < set_cross[i].Count)
                                list_c1.Add(set_cross[i][set1[i] + j]);
                        u2.Add(Curve.CreateControlPointCurve(list_c1, d));
                        list_c1.Clear();
                    }
                    u2.Reverse(); // for the sake of the drawing top in right align execution 

                    for (var i = 0; i < 2*eu; i = i + 2)
                    {
                        for (var j = 0; j < ev*eu; j++)
                            if (j + i + 1 < set_cross.Count && set2[j] < set_cross[j + i + 1].Count)
                                list_c1.Add(set_cross[j + i + 1][set2[j]]);
                        u4.Add(Curve.CreateControlPointCurve(list_c1, d));
                        list_c1.Clear();
                    }

                    u2.AddRange(u4);

                    // Output 0 gets the diagonal family built from set with its odd-row curves
                    // appended; output 1 gets the mirrored family built from set_cross.
                    DA.SetDataList(0, u1);
                    DA.SetDataList(1, u2);
                }
            }
        }

        /// <summary>
        ///     Provides and icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.knit_auto; }
        }

        /// <summary>
        ///     Sets the exposure for this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            // Places the component in the fourth exposure section of its panel.
            get { return GH_Exposure.quarternary; }
        }

        /// <summary>
        ///     Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("f890dfc8-3d83-4e6e-bde4-f33e63012978"); }
        }
    }
}
