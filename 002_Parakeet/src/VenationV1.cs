/*
 * Builds a branching network of lines over a point set by letting growing tips claim nearby free
 * points. The chosen root indices are cleaned, and all other points form the free list. On each
 * iteration every current tip, in turn, links through ClP to up to B of the nearest free points
 * within the cut-off distance. newFoods then drops the linked points from the free list before the
 * next tip runs. newHunters turns the line ends back into point indices, which become the next
 * iteration's tips, and lines from iteration i go to path {i} of the output tree.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Data;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    public class VenationV1 : GH_Component
    {
        /// <summary>
        /// Constructor of Component
        /// </summary>
        public VenationV1()
          : base("Venation I", "Venation I",
              "Generates a Venetaion [Branching] Network of Curves among a List of Points",
              "Parakeet", "Pattern Generation")
        { }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Venation Points", "P", "Points to Create Venation Network", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Root Indeces", "SPi", "Indexes of Points in [P] to be considered as Veneation Roots", GH_ParamAccess.list, new int[] { 0 });
            pManager.AddIntegerParameter("Branch Count", "B", "Maximum number of New Branches on each point", GH_ParamAccess.item, 3);
            pManager.AddNumberParameter("Cut Off Distance", "C", "Maximum Distance that each points explores to create a New Branch", GH_ParamAccess.item, 2.0);
            pManager.AddIntegerParameter("Iterations", "Itrs", "Number of Calculation iterations", GH_ParamAccess.item, 120);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Venation Pattern", "V", "A branching network of lines representing the step-by-step growth of the venation system.\r\n\r\n", GH_ParamAccess.tree);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time t = new Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage());
                return;
            }
            List<Point3d> Tt = new List<Point3d>();
            List<int> Rt = new List<int>();
            double Cnd = 1.0;
            int Itrs = 20; int B = 2;
            if (!DA.GetDataList(0, Tt)) return;
            if (!DA.GetDataList(1, Rt)) return;
            if (!DA.GetData(2, ref B)) return;
            if (!DA.GetData(3, ref Cnd)) return;
            if (!DA.GetData(4, ref Itrs)) return;

            //adding unique roots
            HashSet<int> hs = new HashSet<int>();
            // Duplicate root indices are dropped so no root is removed from the free list twice.
            foreach (int i in Rt) { hs.Add(i); }
            Rt.Clear();
            Rt.AddRange(hs);

            //eliminating roots above point List count
            List<int> Str = new List<int>();
            // Indices at or above the point count are discarded; the ascending sort is needed by
            // the removal step below.
            for (int i = 0; i < Rt.Count; i++) if (Rt[i] < Tt.Count) Str.Add(Rt[i]);
            int[] strArr = Str.ToArray();
            Array.Sort(strArr);

            //sorting & eliminating duplicates
            Rt.Clear();
            Rt.AddRange(strArr);
            List<int> FoodInd = new List<int>();
            List<int> tempF = new List<int>();
            List<int> root = new List<int>();
            root.AddRange(Rt);
            ///populate food list with indeces
            for (int i = 0; i < Tt.Count; i++) FoodInd.Add(i);
            // Each earlier removal shifts later entries down by one, so the i-th sorted root sits
            // at Rt[i] - i. Example: roots {2, 5} remove position 2, then position 4, which now
            // holds point 5.
            for (int i = 0; i < Rt.Count; i++) FoodInd.RemoveAt(Rt[i] - i);
            List<Line> LstLn = new List<Line>();
            List<int> pLn = new List<int>();

            GH_Structure<GH_Line> Lns = new GH_Structure<GH_Line>();

            for (int i = 0; i < Itrs; i++)
            {
                List<Line> n_Ln = new List<Line>();

                for (int j = 0; j < root.Count; j++)
                {
                    // Tips run one after another with the free list updated between them, so a
                    // point claimed by one tip is unavailable to later tips of the same iteration.
                    // Once no free points remain, later iterations add no lines and so no
                    // branches.
                    if (root.Count > 0 && FoodInd.Count > 0)
                    {
                        List<Line> T1 = ClP(Tt[root[j]], FoodInd, Tt, B, Cnd);
                        n_Ln.AddRange(T1);
                        tempF.AddRange(newFoods(T1, Tt, FoodInd));
                        FoodInd.Clear();
                        FoodInd.AddRange(tempF);
                        tempF.Clear();
                    }
                }
                // Next tips come only from this iteration's line ends, so a tip that found nothing
                // within reach stops growing.
                pLn.AddRange(newHunters(n_Ln, Tt));
                root.Clear();
                root.AddRange(pLn);
                pLn.Clear();

                for (int j = 0; j < n_Ln.Count; j++)
                {
                    // Each line keeps its iteration number as its path, recording the growth step
                    // by step.
                    Lns.Append(new GH_Line(n_Ln[j]), new GH_Path(i));
                }
            }

            DA.SetDataTree(0, Lns);

        }

        #region NewMethods
        #region TargetHunter
        /// <summary>
        /// Maps each line end (PointAt(1), the claimed point) to every point index within 0.01 of
        /// it, so coincident points are all returned; the result is sorted ascending.
        /// </summary>
        public List<int> newHunters(List<Line> LstLn, List<Point3d> x)
        {
            List<int> I = new List<int>();
            List<Point3d> Pt = new List<Point3d>();

            for (int i = 0; i < LstLn.Count; i++)
            {
                Pt.Add(LstLn[i].PointAt(1));
            }
            for (int i = 0; i < Pt.Count; i++)
            {
                for (int j = 0; j < x.Count; j++)
                {
                    if (Pt[i].DistanceTo(x[j]) < 0.01)
                    {
                        I.Add(j);
                    }
                }
            }
            int[] Int = I.ToArray();
            Array.Sort(Int);
            List<int> Int2 = new List<int>();
            Int2.AddRange(Int);
            return Int2;
        }
        #endregion
        #region Environment
        /// <summary>
        /// Removes from OLDFInd, in place, every index that newHunters matches to the line ends,
        /// then returns a new list holding what is left; the caller's free list is thus already
        /// updated before it is cleared and refilled from the result.
        /// </summary>
        public List<int> newFoods(List<Line> LstLn, List<Point3d> x, List<int> OLDFInd)
        {
            List<int> I = new List<int>();
            List<int> todel = new List<int>();
            List<Point3d> Pt = new List<Point3d>();

            for (int i = 0; i < LstLn.Count; i++)
            {
                Pt.Add(LstLn[i].PointAt(1));
            }
            todel.AddRange(newHunters(LstLn, x));

            for (int i = 0; i < OLDFInd.Count; i++)
            {
                for (int j = 0; j < todel.Count; j++)
                {
                    OLDFInd.Remove(todel[j]);
                }
            }

            I.AddRange(OLDFInd);
            return I;
        }
        #endregion
        #region ClosestPoint
        /// <summary>
        /// Returns up to Brch lines from p to the nearest free points, skipping any farther than
        /// Cnd. Example: Brch 3, Cnd 2 and sorted distances 0.5, 1.5, 2.5 give two lines.
        /// </summary>
        public List<Line> ClP(Point3d p, List<int> IndF1, List<Point3d> Tt, int Brch, double Cnd)
        {
            List<Line> I = new List<Line>();
            List<Line> Ln = new List<Line>();
            List<double> d = new List<double>();
            List<int> inds = new List<int>();
            List<Point3d> x = new List<Point3d>();
            for (int i = 0; i < IndF1.Count; i++)
            {
                x.Add(Tt[IndF1[i]]);
            }
            for (int i = 0; i < x.Count; i++)
            {
                d.Add(p.DistanceTo(x[i]));
                inds.Add(i);
            }

            double[] dArr = new double[d.Count];
            int[] indArr = new int[inds.Count];

            dArr = d.ToArray();
            indArr = inds.ToArray();

            // Sorting with a key array and an item array reorders the positions in step with the
            // distances, so indArr[i] is the position in x of the i-th nearest point.
            Array.Sort(dArr, indArr);

            for (int i = 0; i < Brch; i++)
            {
                // The length check lets Brch exceed the number of free points.
                if (i < indArr.Length && p.DistanceTo(x[indArr[i]]) < Cnd)
                {
                    Ln.Add(new Line(p, x[indArr[i]]));
                }
            }
            return Ln;
        }
        #endregion
        #endregion
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.Growth1;   }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("b323bb78-240b-424e-8ced-2e69dd1e1892"); }
        }
    }
}
