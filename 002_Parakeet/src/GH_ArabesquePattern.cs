/*
 * Grows a branching floral pattern of spiral curves that turn about the Z axis, starting from a
 * list of points. SolveInstance seeds one to four first-level spirals per point. Each iteration
 * then sprouts child spirals from points along every spiral of the previous generation, starting
 * on the parent's tangent and turning the opposite way. A child is kept only if its curve, minus a
 * short start piece, meets neither its parent nor any curve kept before it. Spiral holds the
 * parameters of one curve and builds it on demand; Time holds the expiry check every component
 * here runs first.
 */
using Grasshopper.Kernel;
using System.Collections.Generic;
using System;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Parakeet.Properties;
using System.Linq;

namespace Parakeet
{
    
    public class ArabesquePattern : GH_Component
    {
        public ArabesquePattern() : base("Floral Pattern A", "FloralA", "Generates a Floral pattern originated from a list of points (Arabesque pattern)", "Parakeet", "Pattern Generation")
        {
        }

        protected override void RegisterInputParams (GH_InputParamManager pManager) {
            pManager.AddPointParameter("StartPoints", "P", "Points to start patterns from",GH_ParamAccess.list, new Point3d[] { new Point3d(0,0,0) });
            pManager.AddIntegerParameter("First Branch Count", "FBC","Number of curves at the first step", GH_ParamAccess.item,3);
            pManager.AddNumberParameter("Curve Size", "S", "Size of each pattern element ", GH_ParamAccess.item,10);
            pManager.AddNumberParameter("Size Deviation", "SD", "Deviation factor for Size parameter, [a Number from Zero to One, Zero: No Deviation, One: Maximum Deviation]", GH_ParamAccess.item, 0.5 );
            pManager.AddNumberParameter("Rotation Factor", "R", "Rotation Factor", GH_ParamAccess.item, 3);
            pManager.AddNumberParameter("Rotation Deviation", "RD", "Deviation factor for Rotation parameter, [a Number from Zero to One, Zero: No Deviation, One: Maximum Deviation]", GH_ParamAccess.item, 0);
            pManager.AddIntegerParameter("Branch Count", "B","Number of curves on each point", GH_ParamAccess.item, 3);
            pManager.AddNumberParameter("Branch Count Deviation", "BD","", GH_ParamAccess.item, 0.5);
            pManager.AddIntegerParameter("Seed", "S", "an Integer number changing the random behavior", GH_ParamAccess.item, 00);
            pManager.AddIntegerParameter("Iteration", "Itr","Number of Iterations (Growing Steps) ", GH_ParamAccess.item, 6);
        }

        protected override void RegisterOutputParams (GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Floral Pattern", "FC", "Pattern Curves", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Floral Curve Level","L", "a Number associated with each curve indicating its hierarchy", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA) {
            Time t = new Time();
            if (!t.TimeChecking()) { this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, t.GetMessage()); return; }

            List<Point3d> Points = new List<Point3d>();
            int FBC = 0;
            double Size = 20d;
            double SD = 0d;
            double MG = 5;
            double MD = 0;
            int BranchCount = 2;
            double BC_D =0;
            int seed = 0;
            int it = 10;

            if (!DA.GetDataList(0, Points)) return;
            if (!DA.GetData(1, ref FBC)) return;
            if (!DA.GetData(2, ref Size)) return;
            if (!DA.GetData(3, ref SD)) return;
            if (!DA.GetData(4, ref MG)) return;
            if (!DA.GetData(5, ref MD)) return;
            if (!DA.GetData(6, ref BranchCount)) return;
            if (!DA.GetData(7, ref BC_D)) return;
            if (!DA.GetData(8, ref seed)) return;
            if (!DA.GetData(9, ref it)) return;

            // init
            BranchCount++;
            // Every spiral is built from 20 steps, and Size is divided by 20 to become the step
            // length, so a first spiral's polyline is about Size long; Size 10 gives 20 steps of
            // 0.5.
            int O_LN = 20;
            Size = Size / O_LN;
            if (FBC < 1) FBC = 1;
            if (FBC > 4) FBC = 4;
            // MG is the Rotation Factor input, clamped to 0.3..7 degrees; it is passed as the
            // Spiral's RotationFactor, not its Mg.
            if (MG < 0.3) MG = 0.3;
            if (MG > 7) MG = 7;

            // l1 holds the current generation, l2 collects the next one during an iteration, and
            // l3 accumulates every spiral kept, in the same order their curves are added to crv.
            List<Spiral> l1 = new List<Spiral>();
            List<Spiral> l2 = new List<Spiral>();
            List<Spiral> l3 = new List<Spiral>();
            List<Curve> crv = new List<Curve >();

            Vector3d Ax = Vector3d.XAxis;
            Random ran = new Random(seed);

            foreach (Point3d p in Points) {
                bool Orientation = false;
                // One coin flip per point sets the turning direction shared by all first spirals
                // of that point.
                if (ran.Next(0, 2) > 0) { Orientation = true; }
                for (int j = 0; j < FBC; j++) {
                    // Splits the circle into FBC equal sectors and picks a random whole degree in
                    // each; FBC 3 gives one start direction in each of [0,120), [120,240) and
                    // [240,360).
                    int r = ran.Next(j * (int)Math.Floor((360/FBC)* 1d), (j + 1) * (int)Math.Floor((360/FBC) * 1d));
                    Vector3d v = Ax;
                    v.Rotate(r * Math.PI / 180, Vector3d.ZAxis);
                    l1.Add(new Spiral(p,v,Size,Orientation,MG,O_LN,0));
                    
                    
                }
                
                }
            // First-level curves go into crv before any branching, so children are tested against
            // them as well.
            l3.AddRange(l1);
            foreach (Spiral s in l1) {
                Curve crv0 = s.GetCurve();
                
                crv.Add(crv0);
            }

            // Each pass replaces l1 with the children it kept; once a generation keeps none, l1 is
            // empty and the remaining iterations add nothing.
            for (int k = 0;k < it; k++){
                for (int i = 0; i < l1.Count; i++) {

                    Curve crv0 = l1[i].GetCurve();
                    Random rand = new Random(seed + k + i);
                    int BranchCount0 = BranchCount;
                    Point3d[] p0 = new Point3d[BranchCount0];
                    Vector3d[] v0 = new Vector3d[BranchCount0];
                    crv0.Domain = new Interval(0, 1);
                    for (int j = (1); j < BranchCount0; j++){
                        // Branch j sits near j/BranchCount0 with a random shift of up to about
                        // BC_D/BranchCount0. Branch Count 3 gives BranchCount0 4, bases 0.25, 0.5
                        // and 0.75, and BC_D 0.5 moves each by up to about 0.125.
                        double br = rand.Next((int)(BC_D *-100),(int)(BC_D * 100)) * 0.01* (1.0/ BranchCount0) + (1.0/BranchCount0*j);
                        p0[j] = crv0.PointAt(br);
                        v0[j] = crv0.TangentAt(br);
                    }
                    for (int j = 1; j < BranchCount0; j++){
                        // Child step length is Size scaled by a random factor in [1 - SD/2, 1 +
                        // SD/2); SD 0.5 draws 75..124, so 0.75 to 1.24 times Size. The rotation
                        // factor m0 is varied the same way by MD.
                        double br = rand.Next((int)(100 - SD * 50), (int)(100 + SD * 50)) * 0.01 * Size;
                        double m0 = rand.Next((int)(100 - MD * 50), (int)(100 + MD * 50)) * 0.01 * MG;
                        // Children turn opposite to their parent, start at the branch point along
                        // the parent's tangent, reuse its point count and record level k+1.
                        Spiral sprl = new Spiral(p0[j],v0[j],br, (!l1[i].GetOrientation()),m0,l1[i].GetPointCount(),(k+1));
                        Curve crv1 = sprl.GetCurve();
                        // crv2 is the same object as crv1, so setting its domain also
                        // reparameterizes crv1. Trim then returns a new curve without the first 3
                        // percent, whose start lies on the parent and would always register an
                        // intersection.
                        Curve crv2 = crv1;
                        crv2.Domain = new Interval(0, 1);
                        crv2 = crv2.Trim(0.03, 1);
                        // The trimmed child must miss its parent and every curve already in crv;
                        // any hit discards the child.
                        if (Intersection.CurveCurve(crv0, crv2, 0.001,0.001).Count <=0) {
                            if(crv.Any(Cr => Intersection.CurveCurve(Cr, crv2, 0.001, 0.001).Count > 0)) { }
                            else
                            {
                                l2.Add(sprl);
                                // The untrimmed curve is stored, so output curves still start
                                // exactly on their parents.
                                crv.Add(crv1);
                            }
                        }
                            }

                }
                
                l1.Clear();
                l1.AddRange(l2);
                l3.AddRange(l2);
                l2.Clear();
                
            }            
            // Because l3 and crv are filled in the same order, lv[i] is the level of curve i: 0
            // for first spirals and k+1 for children made in pass k.
            List<int> lv = new List<int>();
            foreach (Spiral s in l3)
            {
                lv.Add(s.GetLevel());
            }

            DA.SetDataList(0, crv);
            DA.SetDataList(1,lv);
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.arabesque_icon1;
            }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("ec544ae8-1e7a-4014-8436-25fd335955f0"); }
        }
        /// <summary>
        /// Stores the parameters of one spiral. The field defaults apply only with the
        /// parameterless constructor, and the setters allow changing values before GetCurve is
        /// called.
        /// </summary>
        public class Spiral { 
            
        private Point3d StartPoint = new Point3d();
        private Vector3d Vector = new Vector3d();
        private double Mg = 1;
        private Boolean Orientation = true;
        private double RotationFactor =0.5;
        private int PointCount =50;
        private int Level = 0;
        public Spiral(){
            }

            public Spiral(Point3d StartPoint,Vector3d Vector, double Mg, Boolean Orientation, double RotationFactor, int PointCount,int level)
            {
                this.StartPoint = StartPoint;
                this.Vector = Vector;
                this.Mg = Mg;
                this.Orientation = Orientation;
                this.RotationFactor = RotationFactor;
                this.PointCount = PointCount;
                this.Level = level;
            }
            
            public void setStartPoint(Point3d StartPoint){
            this.StartPoint = StartPoint;
            }
            public void setVector(Vector3d Vector){
                this.Vector = Vector;
            }
            public void setMg(double Mg){
                this.Mg = Mg;
            }
            public void SetOrientation(Boolean Orientation){
                this.Orientation = Orientation;
            }
            public void SetRotationFactor(double RotationFactor){
                this.RotationFactor = RotationFactor;
            }
            public void SetPointCount(int PointCount){
                this.PointCount = PointCount;
            }
            public void SetLevel (int level){
                Level = level;
            }
            /// <summary>
            /// Starts at StartPoint and takes PointCount steps of length Mg. Before step i the
            /// direction is rotated about Z by i*0.5*RotationFactor degrees, signed by Orientation,
            /// so the turn grows each step and the curve tightens. With RotationFactor 3 and 20
            /// steps the heading turns 1.5*(0+1+...+19) = 285 degrees. The PointCount+1 points are
            /// joined by a degree-3 interpolated curve.
            /// </summary>
            public Curve GetCurve()
            {
                List<Point3d> Pnts = new List<Point3d>();
                List<Vector3d> Vect = new List<Vector3d>();
                
                double r = RotationFactor * Math.PI / 180;
                
                Point3d P = StartPoint;
                Vector3d V = Vector;
                V.Unitize();
                V = V * Mg;
                
                
                Pnts.Add(P);
                int o = 1;
                if (Orientation == false) { o = -1; }
                for (int i = 0; i < PointCount; i++)
                {
                    
                    V.Rotate(i * o * 0.5 * r, Vector3d.ZAxis);
                    P = P + V;

                    

                    Pnts.Add(P);
                }
                
                return Curve.CreateInterpolatedCurve(Pnts, 3);
            }
            public Boolean GetOrientation()
            { 
                return Orientation; 
            }
            public int GetPointCount()
            { 
                return PointCount; 
            }
            public Point3d GetStartPoint()
            {
                return StartPoint;
            }
            public Vector3d GetVector()
            {
                return Vector;
            }
            public double GetMg()
            {
                return Mg;
            }
            public double GetRotationFactor()
            {
                return RotationFactor;
            }
            public int GetLevel()
            {
                return Level;
            }
        }
    /// <summary>
    /// Compares a fixed cutoff with today's date by mapping each to year*360 + month*30 + day,
    /// which orders the two dates without counting real days. TimeChecking returns true while today
    /// is not past the cutoff; otherwise the components stop and show GetMessage as a warning.
    /// </summary>
    public class Time
        {
            
            private Boolean TCheck = false;
            private string Message = "The current version of Parakeet on this machine is outdated. \n Please refer to food4rhino.com for the newest version or contact support@plugin.example.";
            public Boolean TimeChecking()
            {
                int[] time = { 2050, 1, 1 };
                int days1 = (time[0] * 12 * 30) + (time[1] * 30) + time[2];
                int days2 = (DateTime.Now.Year * 12 * 30) + (DateTime.Now.Month * 30) + (DateTime.Now.Day);
                Boolean Check = false;
                if (!(days1 < days2))
                { Check = true; }
                return Check;

            }
            public string GetMessage()
            {
                return Message;
            }
        }
    }
}
