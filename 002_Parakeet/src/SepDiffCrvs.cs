/*
 * Sorts planar curves into groups of matching shape and outputs one tree branch per group. Curves
 * are first turned to face the same way as the first curve. Each then gets a text signature built
 * from its NURBS Greville points: the vertex count, the sorted vertex angles rounded to two
 * decimals and the sorted edge lengths rounded to three. Distinct signatures are gathered in a
 * HashSet. A second pass recomputes each curve's signature and puts the curve on branch {i} when
 * it equals the i-th one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Special;
using Accord.Collections;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class SepDiffCrvs : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the SepDiffCrvs class.
        /// </summary>
        public SepDiffCrvs()
          : base("SeparateDifferentCurves", "SepCrvs",
              "Separate different types of Curves",
              "Parakeet", "Curve")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Polygons", "P", "Polygons", GH_ParamAccess.list);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Separated Polygons", "SP", "Separated Polygons", GH_ParamAccess.tree);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            Time timeCheck = new Time();
            if (!timeCheck.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeCheck.GetMessage());
                return;
            }
            //Inputs
            List<Curve> Cruves = new List<Curve>();
            if (!DA.GetDataList(0, Cruves)) { return; }
            //Filter and Reverse if needed
            Plane basPlane;
            // The first curve's plane normal is the reference direction for orientation, and its
            // plane is reused below for every angle measurement.
            Cruves[0].TryGetPlane(out basPlane);
            Vector3d vec = basPlane.ZAxis;
            for (int i = 0; i < Cruves.Count; i++)
            {
                Plane pln;
                Cruves[i].TryGetPlane(out pln);
                Vector3d vi = pln.ZAxis;
                Vector3d vi2 = pln.ZAxis * -1;
                // A curve whose normal lies closer to the flipped reference than to the reference
                // is replaced in the list by a reversed duplicate; the input curve object is not
                // changed.
                if (Vector3d.VectorAngle(vi, vec) > Vector3d.VectorAngle(vi2, vec))
                {
                    Curve c = Cruves[i].DuplicateCurve();
                    c.Reverse();
                    Cruves[i] = c;
                }
            }
            //Equence Same Curve in Grouping
            HashSet<string> hash = new HashSet<string>();
            // labels gives indexed access to the signatures, so branch number i matches labels[i].
            List<string> labels = new List<string>();
            //Create Custum String Names For Curves
            foreach (Curve c2 in Cruves)
            {
                List<Point3d> p = new List<Point3d>();
                //Change The geometry to Nurbs
                p.AddRange(c2.ToNurbsCurve().GrevillePoints());
                double n = p.Count - 1;
                Plane plane;
                Cruves[0].TryGetPlane(out plane);
                double[] ang = new double[p.Count - 1];
                double[] disr = new double[p.Count - 1];
                for (int i2 = 0; i2 < p.Count - 1; i2++)
                {
                    // Indices wrap modulo p.Count − 1, so the last passes reach back to vertex 0.
                    // Each pass measures the angle at vertex i2+1 between its two neighbours in
                    // the first curve's plane, then keeps the smaller of it and 2π minus it. Unit
                    // square example: n = 4, each angle rounds to 1.57 (its complement 4.71 is
                    // larger) and each length to 1, giving "4-1.57-1.57-1.57-1.57||-1-1-1-1".
                    double angle = Vector3d.VectorAngle(p[i2] - p[(i2 + 1) % (p.Count - 1)], p[(i2 + 2) % (p.Count - 1)] - p[(i2 + 1) % (p.Count - 1)], plane);
                    double angle2 = (2 * Math.PI) - angle;
                    angle = Math.Round(angle, 2);
                    angle2 = Math.Round(angle2, 2);
                    if (angle2 < angle) angle = angle2;
                    ang[i2] = angle;
                    double dis = p[i2].DistanceTo(p[(i2 + 1) % (p.Count - 1)]);
                    disr[i2] = Math.Round(dis, 3);
                }
                // Sorting removes dependence on start vertex and direction. Angles and lengths are
                // sorted separately, so curves whose angle and length sets agree share a signature
                // even if their order around the curve differs.
                Array.Sort(ang);
                Array.Sort(disr);
                // ToString follows the current culture, but both passes use the same calls, so the
                // equality test below still matches.
                string nam = n.ToString();
                string nam2 = "||";
                for (int i2 = 0; i2 < p.Count - 1; i2++)
                {
                    nam = nam + "-" + ang[i2].ToString();
                    nam2 = nam2 + "-" + disr[i2].ToString();
                }
                nam += nam2;
                // The HashSet keeps one copy of each signature, so repeated shapes add no new
                // group.
                hash.Add(nam);
            }
            labels.AddRange(hash);
            //Remove Duplcate and Create Tree
            DataTree<Curve> Diff = new DataTree<Curve>();
            // For each distinct signature every curve is tested again. The signature code in this
            // loop must stay identical to the one above, or curves will not match their labels.
            for (int i = 0; i < hash.Count; i++)
            {
                for (int j = 0; j < Cruves.Count; j++)
                {
                    List<Point3d> p = new List<Point3d>();
                    p.AddRange(Cruves[j].ToNurbsCurve().GrevillePoints());
                    double n = p.Count - 1;
                    Plane plane;
                    Cruves[0].TryGetPlane(out plane);
                    double[] ang = new double[p.Count - 1];
                    double[] disr = new double[p.Count - 1];
                    for (int i2 = 0; i2 < p.Count - 1; i2++)
                    {
                        double angle = Vector3d.VectorAngle(p[i2] - p[(i2 + 1) % (p.Count - 1)], p[(i2 + 2) % (p.Count - 1)] - p[(i2 + 1) % (p.Count - 1)], plane);
                        double angle2 = (2 * Math.PI) - angle;
                        angle = Math.Round(angle, 2);
                        angle2 = Math.Round(angle2, 2);
                        if (angle2 < angle) angle = angle2;
                        ang[i2] = angle;
                        double dis = p[i2].DistanceTo(p[(i2 + 1) % (p.Count - 1)]);
                        disr[i2] = Math.Round(dis, 3);
                    }
                    Array.Sort(ang);
                    Array.Sort(disr);
                    string nam = n.ToString();
                    string nam2 = "||";
                    for (int i2 = 0; i2 < p.Count - 1; i2++)
                    {
                        nam = nam + "-" + ang[i2].ToString();
                        nam2 = nam2 + "-" + disr[i2].ToString();
                    }
                    nam += nam2;
                    if (nam == labels[i])
                    {
                        Diff.Add(Cruves[j], new GH_Path(i));
                    }
                }
            }
            DA.SetDataTree(0, Diff);
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.SepDifCrv;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("3ccd3c30-3064-4957-98cd-d4b48f999fcd"); }
        }
    }
}
