using System;
using System.Collections.Generic;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Parakeet.Properties;


namespace Parakeet
{
    /// <summary>
    /// Traces each start point across a vertex-coloured mesh, following a vector field derived from
    /// the brightness gradient of the colours.
    /// </summary>
    public class WavePattern : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public WavePattern()
          : base("Wave Pattern", "WavePt",
              "Generates a Wave pattern based on an image originated from a list of points.",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Input colored Mesh", GH_ParamAccess.item);
            pManager.AddPointParameter("StartPoints", "P", "Points to start patterns from", GH_ParamAccess.list);
            // Threshold is used as the sampling offset for the gradient in curl.
            pManager.AddNumberParameter("Threshold", "T", "Threshold", GH_ParamAccess.item, .2);
            pManager.AddIntegerParameter("Step Count", "C", "Number of steps", GH_ParamAccess.item, 100);
            pManager.AddIntegerParameter("Type", "T", "5 pattern types - from 0 to 4", GH_ParamAccess.item, 0);
        }


        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Wave Pattern", "Pt", "The list of points to generate the curves", GH_ParamAccess.tree);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time Checking
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            List<Point3d> StartPts = new List<Point3d>();
            Mesh ColoredMesh = new Mesh();
            double Threshold = 0.1;
            int StepCount = 100;
            int mode = 0;
            if (!DA.GetData(0, ref ColoredMesh)) return;
            if (!DA.GetDataList(1, StartPts)) return;
            if (!DA.GetData(2, ref Threshold)) return;
            if (!DA.GetData(3, ref StepCount)) return;
            if (!DA.GetData(4, ref mode)) return;

            DataTree<Point3d> PtTree = new DataTree<Point3d>();

            //Calculation
            for (int i = 0; i < StepCount; i++)
            {
                for (int j = 0; j < StartPts.Count; j++)
                {
                    // The step is not normalised, so its length equals the gradient magnitude and
                    // grows where brightness changes quickly.
                    Vector3d Veca = curl(ColoredMesh, StartPts[j], Threshold, mode);
                    Point3d pt = StartPts[j] + Veca;
                    // A move landing 0.01 or more off the mesh is discarded and the point stays
                    // put. Because curl depends only on position, later steps from that point
                    // repeat the same move.
                    if (ColoredMesh.ClosestPoint(pt).DistanceTo(pt) < .01)
                    {
                        // Each start point gets its own branch {j}. Only accepted moves are
                        // recorded, not the start point itself.
                        PtTree.Add(pt, new GH_Path(j));
                        StartPts[j] = pt;
                    }
                }
            }

            DA.SetDataTree(0, PtTree);
        }


        /// <summary>
        /// Central differences of colour brightness in world X and Y, sampled at ±Epsilon with Z
        /// forced to 0. A sample farther than 100 from the mesh returns null, and that component
        /// stays 0. Example: brightness 0.8 and 0.4 with Epsilon 0.2 gives x = 0.4/0.4 = 1.
        /// </summary>
        public Vector3d curl(Mesh ColoredMesh, Point3d StartPoint, double Epsilon, int mode)
        {
            double x = 0;
            double y = 0;

            MeshPoint p1 = ColoredMesh.ClosestMeshPoint(new Point3d(StartPoint.X + Epsilon, StartPoint.Y, 0), 100);
            MeshPoint p2 = ColoredMesh.ClosestMeshPoint(new Point3d(StartPoint.X - Epsilon, StartPoint.Y, 0), 100);
            if (p1 != null && p2 != null)
            {
                double c1 = ColoredMesh.ColorAt(p1).GetBrightness();
                double c2 = ColoredMesh.ColorAt(p2).GetBrightness();
                x = (c1 - c2) / (2 * Epsilon);
            }

            MeshPoint p3 = ColoredMesh.ClosestMeshPoint(new Point3d(StartPoint.X, StartPoint.Y + Epsilon, 0), 100);
            MeshPoint p4 = ColoredMesh.ClosestMeshPoint(new Point3d(StartPoint.X, StartPoint.Y - Epsilon, 0), 100);

            if (p3 != null && p4 != null)
            {
                double c3 = ColoredMesh.ColorAt(p3).GetBrightness();
                double c4 = ColoredMesh.ColorAt(p4).GetBrightness();
                y = (c3 - c4) / (2 * Epsilon);
            }

            Vector3d pt = new Vector3d();
            // Mode 0 turns the gradient 90°, so points follow lines of equal brightness. Mode 1
            // follows the gradient toward brighter areas. Mode 2 swaps the components. Mode 3
            // mirrors across Y. Any other value mirrors across X.
            if (mode == 0)
                pt = new Vector3d(y, -x, 0);
            else if (mode == 1)
                pt = new Vector3d(x, y, 0);
            else if (mode == 2)
                pt = new Vector3d(y, x, 0);
            else if (mode == 3)
                pt = new Vector3d(-x, y, 0);
            else
                pt = new Vector3d(x, -y, 0);

            return pt;
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.Wave_pattern_P;

            }
        }

        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("5356078b-755f-4a33-a585-f523d7a73363"); }
        }
    }
}
