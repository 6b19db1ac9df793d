/*
 * Samples a Klein surface formula on a grid, fits a degree-3 NURBS surface through the samples and
 * meshes it as a Grasshopper component. SolveInstance reads the division count and two radii, then
 * calls Lpt. Lpt returns Row_Count + 1 rows of Col_Count + 1 points in the row-by-row order
 * NurbsSurface.CreateFromPoints expects. The same points feed the surface, point and mesh outputs.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Parakeet
{
    public class Klein_Surface : GH_Component
    {
        public Klein_Surface()
          : base("Klein Surface", "Klein Surface", "Creates a Klien Nurbs surface", "Parakeet", "Primitive")
        {
        }


        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Sets Col_Count, the samples per row in v; the number of rows in u is fixed by
            // Row_Count in SolveInstance.
            pManager.AddIntegerParameter("U Division", "U", "Number of divisions on surface U Direction", GH_ParamAccess.item, 100);
            // Radius1 scales the x coordinate of the core circle and Radius2 its y coordinate;
            // equal values keep the core circular.
            pManager.AddNumberParameter("Radius 1", "R1", "Radius 1", GH_ParamAccess.item, 2.0);
            pManager.AddNumberParameter("Radius 2", "R2", "Radius 2", GH_ParamAccess.item, 2.0);
        }


        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Klein Surface", "S", "Klein Surface", GH_ParamAccess.item);
            pManager.AddPointParameter("Klein surface Points", "P", "Klein surface as Points", GH_ParamAccess.list);
            pManager.AddMeshParameter("Klein surface Mesh", "M", "Klein surface  as Mesh", GH_ParamAccess.item);
            pManager.HideParameter(1);
            pManager.HideParameter(2);
        }


        protected override void SolveInstance(IGH_DataAccess DA)
        {

            ArabesquePattern.Time MyTime = new ArabesquePattern.Time();
            if (!MyTime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, MyTime.GetMessage());
            }
            else
            {
                int Col_Count = 50;
                double Radius1 = 10;
                double  Radius2 = 10;
                if (!DA.GetData(0, ref Col_Count)) { return; }
                // Lpt divides 2π by this count for the v step, so values below 1 stop the solve.
                if (Col_Count < 1)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "U Division must be at least 1");
                    return;
                }
                if (!DA.GetData(1, ref Radius1)) { return; }
                if (!DA.GetData(2, ref Radius2)) { return; }
                Surface[] Kleins = new Surface[1];
                List<Point3d> Lpts = new List<Point3d>();
                Mesh Mesh = new Mesh();
                // Not an input: u is always sampled in 100 steps, giving 101 rows.
                int Row_Count = 100;

                // The grid sizes match Lpt's output: with the default 100 divisions that is 101 ×
                // 101 points.
                Kleins[0] = NurbsSurface.CreateFromPoints(Lpt(Row_Count , Col_Count , Radius1 , Radius2), Row_Count + 1, Col_Count + 1, 3, 3);
                Lpts = Lpt(Row_Count, Col_Count, Radius1, Radius2);

                Brep brep = new Brep();
                brep = NurbsSurface.CreateFromPoints(Lpt(Row_Count, Col_Count, Radius1, Radius2), Row_Count + 1, Col_Count + 1, 3, 3).ToBrep();
                MeshingParameters Meshset = MeshingParameters.FastRenderMesh;
                Meshset.JaggedSeams = false;
                Meshset.ClosedObjectPostProcess = true;
                Mesh[] Mesharray = Mesh.CreateFromBrep(brep, Meshset);
                // Weld at π joins vertices across every edge. Coincident vertices are then merged,
                // ignoring normals and other vertex data, before normals are rebuilt and unified.
                Mesharray[0].Weld(Math.PI);
                Mesharray[0].Vertices.CombineIdentical(true, true);
                Mesharray[0].Normals.ComputeNormals();
                Mesharray[0].UnifyNormals();
                Mesh = Mesharray[0];


                DA.SetData(0, Kleins[0]);
                DA.SetDataList(1, Lpts);
                DA.SetData(2, Mesh);
            }
        }



        /// <summary>
        /// Builds rows for u in [0, 2π) in Count1 steps, with the 1e-7 slack keeping rounding from
        /// adding a row at 2π. Each row holds Count2 points in v plus a closing point, and a last
        /// row for u = 2π is appended.
        /// </summary>
        public List<Point3d> Lpt(int Count1, int Count2, double Radius1, double Radius2)  
        {

            List<Point3d> Lpt = new List<Point3d>();
            List<Point3d> Lpt1 = new List<Point3d>();

            double UStep = (2 * Math.PI) / Count1;
            double VStep = (2 * Math.PI) / Count2;

            for (double u = 0; u <= (2 * Math.PI - 0.0000001); u = u + UStep)
            {
                for (double v = 0; v <= (2 * Math.PI - 0.0000001); v = v + VStep)
                {
                    
                    // The half angle u/2 turns the cross-section only half a revolution over a
                    // full turn in u. As a result the row at u = 2π is the row at u = 0 with v
                    // negated.
                    Lpt.Add(new Point3d((Math.Cos(u) * (Radius1 + (Math.Cos(0.5 * u) * Math.Sin(v)) - (Math.Sin(0.5 * u) * Math.Sin(2 * v)))), Math.Sin(u) * (Radius2 + (Math.Cos(0.5 * u) * Math.Sin(v)) - (Math.Sin(0.5 * u) * Math.Sin(2 * v))), Math.Cos(0.5 * u) * Math.Sin(2 * v) + Math.Sin(0.5 * u) * Math.Sin(v)));

                }
                // Closing point: with sin 0 in place of sin v and sin 2v it equals the v = 0
                // point, (Radius1 cos u, Radius2 sin u, 0).
                Lpt.Add(new Point3d(Math.Cos(u) * (Radius1 + (Math.Cos(0.5 * u) * Math.Sin(0)) - (Math.Sin(0.5 * u) * Math.Sin(0))), Math.Sin(u) * (Radius2 + (Math.Cos(0.5 * u) * Math.Sin(0)) - (Math.Sin(0.5 * u) * Math.Sin(0))), Math.Cos(0.5 * u) * Math.Sin(0) + Math.Sin(0.5 * u) * Math.Sin(0)));

            }

            // Last row, built from the formula at u = 0: (Radius1 + sin v, 0, sin 2v).
            for (double v = 0; v <= (2 * Math.PI - 0.0000001); v = v + VStep)
            {
                Lpt1.Add(new Point3d(Math.Cos(0) * (Radius1 + (Math.Cos(0) * Math.Sin(v)) - (Math.Sin(0) * Math.Sin(2 * v))), Math.Sin(0) * (Radius2 + (Math.Cos(0) * Math.Sin(v)) - (Math.Sin(0) * Math.Sin(2 * v))), Math.Cos(0) * Math.Sin(2 * v) + Math.Sin(0) * Math.Sin(v)));

            }
            Lpt1.Add(new Point3d(Math.Cos(0) * (Radius1 + (Math.Cos(0) * Math.Sin(0)) - (Math.Sin(0) * Math.Sin(0))), Math.Sin(0) * (Radius2 + (Math.Cos(0) * Math.Sin(0)) - (Math.Sin(0) * Math.Sin(0))), Math.Cos(0) * Math.Sin(0) + Math.Sin(0) * Math.Sin(0)));
            // Reversing turns this row into the row at u = 2π, where cos(u/2) = −1. For example,
            // the second reversed point comes from v = 2π − VStep. It equals the u = 2π point at v
            // = VStep, (Radius1 − sin VStep, 0, −sin 2VStep).
            Lpt1.Reverse();
            Lpt.AddRange(Lpt1);

            return Lpt;
        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_Kleinsurface_01; 
            }
        }
        /// <summary>
        /// Identifier Grasshopper saves with definitions to find this component; changing it
        /// orphans existing instances.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("12b28c8f-c25c-4bdb-ab4b-6ac5a7b53180"); }
        }
    }
}
