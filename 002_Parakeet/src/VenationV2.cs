using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Collections;
using Grasshopper;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Geometry;
using Grasshopper.Kernel.Geometry.Voronoi;
using Parakeet.Properties;


namespace Parakeet
{
    /// <summary>
    /// Grows a branching network of lines from root nodes toward attractor points ("oxins"),
    /// pulling each new tip onto the base mesh. Growth repeats until the node set stops changing,
    /// measured by DD and by comparing the node lists directly.
    /// </summary>
    public class VenationV2 : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public VenationV2()
          : base("Venation II", "Venation II",
              "Generates a Venetaion [Branching] Network of Curves among a List of Points   \n \n This algorithm is based on an Essay Written by Anna Berg,Carl Dunn,Eric Moss & Frank Hale \n  entitled [Modeling and visualization of leaf venation patterns] at University of Calgary",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Points or 'Oxins' that Generate the Venation Network, preferably on a Mesh", GH_ParamAccess.list);
            pManager.AddMeshParameter("Base Mesh", "M", "Mesh that Venation Networks gets pulled onto", GH_ParamAccess.item);
            pManager.AddPointParameter("Root Points", "RP", "Points that operate as Venation 'Roots'", GH_ParamAccess.list);
            pManager.AddNumberParameter("Cut Off Distance", "CO", "Maximum Distance that each points explores to create a New Branch", GH_ParamAccess.item, 0.2);
            pManager.AddNumberParameter("Step Size", "S", "Step size that the 'Plant' Grows in each iteration", GH_ParamAccess.item, 0.2);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Venation Network", "V", "A branching network of lines representing the step-by-step growth of the venation system.",GH_ParamAccess.tree);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time Checking
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            // When the time check fails, the component only warns and sets no output.
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            List<Point3d> Oxins = new List<Point3d>();
            Mesh[] BaseMesh = new Mesh[1];
            List<Point3d> Nodes = new List<Point3d>();
            double Co = 0.01;
            double Ac = 0.01;

            if (!DA.GetDataList(0, Oxins)) { return; }
            if (!DA.GetData(1, ref BaseMesh[0])) { return; }
            if (!DA.GetDataList(2, Nodes)) { return; }
            if (!DA.GetData(3, ref Co)) { return; }
            if (!DA.GetData(4, ref Ac)) { return; }

            List<Point3d> newNodes = new List<Point3d>();
            List<Point3d> newOxins = new List<Point3d>();
            List<Point3d> LateNodes = new List<Point3d>();
            List<Point3d> NewNodeCenters = new List<Point3d>();
            List<Line> Lines = new List<Line>();
            List<Line> AllLines = new List<Line>();
            List<int> AllNodes = new List<int>();
            List<double> Diffs = new List<double>();

            // Step sizes below 0.01 are raised to 0.01, so each pass always moves a node at least
            // that far before projection.
            if (Ac < 0.01)
            {
                Ac = 0.01;
            }

            // Attractors already within the cut-off distance of a root are dropped before growth
            // starts. Root Points must be non-empty, because CulOxin and Oxinization take a
            // minimum over the nodes.
            List<Point3d> CulledOxins = new List<Point3d>();
            CulledOxins.AddRange(CulOxin(Oxins, Nodes, Co));
            Oxins.Clear();
            Oxins.AddRange(CulledOxins);
            CulledOxins.Clear();

            // Two unequal seed values keep Diffs holding at least two entries, so the loop
            // condition can always compare the last two.
            Diffs.Add(0.01);
            Diffs.Add(0.02);
            List<Point3d> PrevNodes = new List<Point3d>();
            do
            {
                // Each pass replaces the node list with what it returns. Nodes that attracted no
                // oxin are not carried forward.
                Oxinization(Oxins, Nodes, Ac, Co, BaseMesh[0], out newOxins, out newNodes, out Lines, out NewNodeCenters);
                PrevNodes = new List<Point3d>(Nodes);
                Oxins.Clear();
                Nodes.Clear();
                Oxins.AddRange(newOxins);
                Nodes.AddRange(newNodes);
                
                AllLines.AddRange(Lines);
                LateNodes.AddRange(NewNodeCenters);


                // The loop stops only when this sum exactly equals the previous pass's sum and the
                // node list is unchanged.
                Diffs.Add(DD(Nodes));
            }
            while (Diffs[Diffs.Count - 1] != Diffs[Diffs.Count - 2] || !Nodes.SequenceEqual(PrevNodes));
            DA.SetDataList(0, AllLines);
        }

        /// <summary>
        /// One growth pass. Each oxin goes to its nearest node. An oxin survives to the next pass
        /// only if it is farther than Co from every node. Each node with at least one oxin grows a
        /// segment of length Ac toward the mean direction of its oxins, and the tip is snapped to
        /// the closest point on m.
        /// </summary>
        public void Oxinization(List<Point3d> Oxin, List<Point3d> Node, double Ac, double Co, Mesh m, out List<Point3d> newOxin, out List<Point3d> newNode, out List<Line> Ln, out List<Point3d> NCntd)
        {
            newNode = new List<Point3d>();
            newOxin = new List<Point3d>();
            NCntd = new List<Point3d>();
            Ln = new List<Line>();
            var values = new List<List<Point3d>>(); //Seperates Oxins to groups, based on the closest Node w/ the shortest distances

            for (int i = 0; i < Node.Count; i++)
            {
                values.Add(new List<Point3d>());
            }

            for (int i = 0; i < Oxin.Count; i++)
            {
                List<double> D = new List<double>();
                for (int j = 0; j < Node.Count; j++)
                {
                    D.Add(Oxin[i].DistanceTo(Node[j]));
                }

                // On equal distances the oxin goes to the lowest-index node, because IndexOf
                // returns the first match.
                values[MinInx(D)].Add(Oxin[i]);

                // This uses the same distances computed above, so an oxin within Co of any node is
                // consumed in this pass.
                if (D.Min() > Co)
                {
                    newOxin.Add(Oxin[i]);
                }
            }
            
            for (int i = 0; i < Node.Count; i++)
            {
                if (values[i].Count > 0)
                {
                    Vector3d Veca = AvVr(Node[i], values[i]);
                    Point3d projectedPoint = m.ClosestPoint(Node[i] + Ac * Veca);
                    Ln.Add(new Line(Node[i], projectedPoint));
                    // The node is added before its tip, so in the next pass every tip sits at an
                    // odd index.
                    newNode.Add(Node[i]);
                    newNode.Add(projectedPoint);
                }

                // Given the pairing above, an odd index holds a tip grown in the previous pass.
                // This records tips that drew no oxins.
                if (i % 2 == 1 && values[i].Count == 0)
                {
                    NCntd.Add(Node[i]);
                }
            }

        }

        /// <summary>
        /// Returns the index of the first smallest value. D must be non-empty.
        /// </summary>
        public int MinInx(List<double> D)
        {
            return D.IndexOf(D.Min());
        }

        /// <summary>
        /// Sums the raw offsets from pt to each point and then unitizes the sum, so farther points
        /// pull harder. Example: pt at the origin with points (2,0,0) and (0,1,0) sums to (2,1,0),
        /// giving about (0.894,0.447,0).
        /// </summary>
        public Vector3d AvVr(Point3d pt, List<Point3d> Lpt)
        {
            Vector3d Vec = new Vector3d();
            foreach (Point3d p in Lpt)
                Vec = Vec + (p - pt);
            Vec.Unitize();
            return Vec;
        }

        /// <summary>
        /// Keeps only the oxins farther than Co from every node. Node must be non-empty.
        /// </summary>
        public List<Point3d> CulOxin(List<Point3d> Oxin, List<Point3d> Node, double Co)
        {
            List<Point3d> Points = Oxin.Where(p => Node.Select(a => p.DistanceTo(a)).ToList().Min() > Co).ToList();
            return Points;

        }

        /// <summary>
        /// Sum of all coordinates of all points, used as the change signal for the growth loop.
        /// Example: (1,2,0) and (0,0,3) give 6.
        /// </summary>
        public double DD(List<Point3d> Lp)
        {
            var Total = Lp.Select(p => p.X + p.Y + p.Z);
            return Total.Sum();
        }



        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.Growth2;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("492ab6cc-baa4-49e4-beb2-d0c830c51f2f"); }
        }
    }
}
