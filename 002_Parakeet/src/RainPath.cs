using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Windows.Forms;
using System.Drawing;
using Grasshopper;
using Rhino;


namespace Parakeet
{
    public class RainPath : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public RainPath()
          : base("Flow Path", "Flow", "Generates a [Discrete] Fluid Flow Path on a Mesh", "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Base Mesh", GH_ParamAccess.item);
            pManager.AddPointParameter("Start Points", "P", "Flow Start Points", GH_ParamAccess.list);
            pManager.AddNumberParameter("Step", "Sl", "Distance between twe consecutive points on each Flow-path (Lower Number = Smoother Flow-path)", GH_ParamAccess.item, 1);
            pManager.AddBooleanParameter("Flow Direction", "FD", "Path Flows Downwards?", GH_ParamAccess.item, true);
            pManager.AddIntegerParameter("Itreations", "Itrs", "Number of calculation iterations", GH_ParamAccess.item, 20);
            pManager.AddIntegerParameter("Flow Resolution", "FR", "Resolution of the Flow-Path (Higher Number = Smoother Flow-path)", GH_ParamAccess.item, 10);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Flow Path", "FP", "Points of the Flow-Path", GH_ParamAccess.tree);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time t = new ArabesquePattern.Time();
            if (!t.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, t.GetMessage());
            }
            else
            {
                // intialize variables/input whatever
                List<Point3d> pL = new List<Point3d>();
                Mesh m = new Mesh();
                DataTree<Point3d> pT = new DataTree<Point3d>(); // output Variables always needs to be a DataTree
                int iter = 20; // Number of itterations
                int res = 10; // resolution (More number - More Smotther path)
                double dist = 1;
                bool dir = true;

                // input collection
                if (!DA.GetData(0, ref m)) return;
                if (!DA.GetDataList(1, pL)) return;
                if (!DA.GetData(2, ref dist)) return;
                if (!DA.GetData(3, ref dir)) return;
                if (!DA.GetData(4, ref iter)) return;
                if (!DA.GetData(5, ref res)) return;

                // calculation
                for (int j = 0; j < pL.Count; j++)
                {
                    Point3d pt = pL[j];
                    pT.Add(pt, new Grasshopper.Kernel.Data.GH_Path(j));

                    // rain move calculation
                    for (int i = 0; i < iter; i++) // Iteration
                    {
                        // The local plane at the mesh point nearest pt gives the directions for
                        // the sampling circle.
                        Plane p1 = new Plane(pt, m.NormalAt(m.ClosestMeshPoint(m.ClosestPoint(pt), 1000))); // Plane
                        Point3d p2 = m.ClosestPoint(pt); // reference point for Z-hight
                        Point3d[] p3 = new Point3d[res + 1]; // points around (circle like)
                        double[] h = new double[res + 1]; // Z - height for all around points above
                        int k = 0;

                        //rain calculation whatever
                        for (double d = 0; d < Math.PI * 2 + Math.PI / res; d += (Math.PI * 2) / res) // whole Plane
                        {
                            Point3d a = (p1.XAxis * Math.Cos(d) + p1.YAxis * Math.Sin(d)) * dist + p2; // point on the circle around the reference point
                            p3[k] = m.ClosestPoint(a); // collect list of points
                            // ClosestPoint is called twice on the same point. The height is stored
                            // separately so Array.Sort can order p3 by Z.
                            h[k] = m.ClosestPoint(a).Z;
                            k++;
                        }
                        // After sorting, p3[0] is the lowest sample. When reversed for the upward
                        // direction, p3[0] becomes the highest.
                        Array.Sort(h, p3); // sorting by height
                        if (!dir)
                        {
                            Array.Reverse(p3);
                        }

                        //rain condition 
                        if (dir == true)
                        {
                            // The path stops when even the best candidate would go against the
                            // flow. This ends the path at a local minimum, or a maximum when
                            // flowing upward.
                            if (p3[0].Z > pt.Z) // see if it is going down or up
                            {
                                break;
                            }
                        }
                        else
                        {
                            if (p3[0].Z < pt.Z) // see if it is going down or up
                            {
                                break;
                            }
                        }

                        //rain add - add in order - first it adds in the datatree
                        pT.Add(p3[0], new Grasshopper.Kernel.Data.GH_Path(j));
                        // The next step starts from the chosen point. Each start point keeps its
                        // own branch path j.
                        pt = p3[0];
                    }

                }
                // result
                DA.SetDataTree(0, pT);
            }
        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.rain2;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("cd8ae415-d9b1-4e5b-8744-e2ec50eae6ba"); }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }
    }
}
