/*
 * Samples a Klein bottle formula on a grid, fits a degree-3 NURBS surface through the samples and
 * meshes that surface as a Grasshopper component. SolveInstance reads the inputs and calls Lpt,
 * which returns the points ring by ring. The ring count and the points per ring must match the
 * grid sizes given to NurbsSurface.CreateFromPoints. The same points feed the surface, point and
 * mesh outputs.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Parakeet
{
    public class KleinBottle : GH_Component
    {
        public KleinBottle()
          : base("Klein Bottle", "Klein Bottle", "Creates a Klien bottle as a Nurbs surface", "Parakeet", "Primitive")
        {
            
        }



        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Sets RowCount, the number of samples around each ring; the number of rings is fixed
            // by ColCount in SolveInstance, not by an input.
            pManager.AddIntegerParameter("U Division", "U", "Number of divisions on surface U Direction", GH_ParamAccess.item, 50);
            // Lpt receives X, Y and R as z, u and v: X scales the x term of the centre path, Y its
            // y term, and R the tube radius.
            pManager.AddNumberParameter("X Factor", "X", "Scale factor on X direction", GH_ParamAccess.item, 5.0);
            pManager.AddNumberParameter("Y Factor", "Y", "Scale factor on Y direction", GH_ParamAccess.item, 20.0);
            pManager.AddNumberParameter("Radius", "R", "Radius", GH_ParamAccess.item, 5.0);

        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Klein Bottle", "S", "Klein Bottle", GH_ParamAccess.item);
            pManager.AddPointParameter("Klein Bottle Points", "P", "Klein bottle as Points", GH_ParamAccess.list);
            pManager.AddMeshParameter("Klein Bottle Mesh", "M", "Klein bottle as mesh", GH_ParamAccess.item);
            // Only the surface output is previewed; the points and mesh stay hidden.
            pManager.HideParameter(1);
            pManager.HideParameter(2);


        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the ArabesquePattern.Time check fails, its message is reported as an error and
            // no outputs are set.
            ArabesquePattern.Time MyTime = new ArabesquePattern.Time();
            if (!MyTime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, MyTime.GetMessage());
            }
            else
            {
                int RowCount = 50;
                double X = 10;
                double Y = 10;
                double R = 5;
                // Not an input: the bottle is always sampled in ColCount + 1 = 301 rings.
                int ColCount = 300;

                Surface[] Kleins = new Surface[1];
                List<Point3d> Lpts = new List<Point3d>();
                Mesh Mesh = new Mesh();

                if (!DA.GetData(0, ref RowCount)) { return; }
                // Lpt divides 2π by this count for the step around each ring, so values below 1
                // stop the solve before any geometry is built.
                if (RowCount < 1)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "U Division must be at least 1");
                    return;
                }
                if (!DA.GetData(1, ref X)) { return; }
                if (!DA.GetData(2, ref Y)) { return; }
                if (!DA.GetData(3, ref R)) { return; }


                // The grid sizes equal what Lpt emits: with the defaults that is 301 rings of 51
                // points, 15351 points in all.
                Kleins[0] = NurbsSurface.CreateFromPoints(Lpt(ColCount, RowCount, X, Y, R), ColCount + 1, RowCount + 1, 3, 3);
                Lpts = Lpt(ColCount, RowCount, X, Y, R);

                Brep brep = new Brep();
                brep = NurbsSurface.CreateFromPoints(Lpt(ColCount, RowCount, X, Y, R), ColCount + 1, RowCount + 1, 3, 3).ToBrep();
                // Only the first mesh returned by CreateFromBrep is processed and output.
                MeshingParameters Meshset = MeshingParameters.FastRenderMesh;
                Meshset.JaggedSeams = false;
                Meshset.ClosedObjectPostProcess = true;
                Mesh[] Mesharray = Mesh.CreateFromBrep(brep, Meshset);
                // Weld at π joins vertices across every edge so shading stays smooth.
                // CombineIdentical then merges coincident vertices, ignoring normals and other
                // vertex data, before normals are rebuilt and unified.
                Mesharray[0].Weld(Math.PI);
                Mesharray[0].Vertices.CombineIdentical(true,true);
                Mesharray[0].Normals.ComputeNormals();
                Mesharray[0].UnifyNormals();
                Mesh = Mesharray[0];


                DA.SetData(0, Kleins[0]);
                DA.SetDataList(1, Lpts);
                DA.SetData(2, Mesh);
            }
        }




        /// <summary>
        /// The outer loop makes x rings for u1 in [0, 2π), and the 1e-7 slack keeps rounding from
        /// adding a ring at 2π. Each ring has y points in v1 plus a closing point, and a final ring
        /// at 2π brings the total to (x + 1) × (y + 1).
        /// </summary>
        public List<Point3d> Lpt(double x, double y, double z, double u, double v) 
        {


            List<Point3d> Lpt = new List<Point3d>();

            double UStep = (2 * Math.PI) / x;
            double VStep = (2 * Math.PI) / y;

                for (double u1 = 0; u1 <= (2 * Math.PI - 0.0000001); u1 = u1 + UStep)
                {
                    for (double v1 = 0; v1 <= (2 * Math.PI - 0.0000001); v1 = v1 + VStep)
                    {
                        double M1 = v * (1 - (Math.Cos(u1) / 2));
                        // From u1 = π on, the ring offset moves only x and z, so each ring lies
                        // parallel to the x-z plane, with its angle shifted by π.
                        if (u1 < Math.PI)
                        {
                            Lpt.Add(new Point3d(z * Math.Cos(u1) * (1 + Math.Sin(u1)) + M1 * Math.Cos(u1) * Math.Cos(v1), u * Math.Sin(u1) + M1 * Math.Sin(u1) * Math.Cos(v1), M1 * Math.Sin(v1)));
                        }
                        else
                        {
                            Lpt.Add(new Point3d(z * Math.Cos(u1) * (1 + Math.Sin(u1)) + M1 * Math.Cos(v1 + Math.PI), u * Math.Sin(u1), M1 * Math.Sin(v1)));
                        }
                    }
                    // Closing point at v1 = 2π (written cos 3π in the second branch). It repeats
                    // the ring's first point so the surface closes around v1.
                    if (u1 < Math.PI)
                    {
                        Lpt.Add(new Point3d(z * Math.Cos(u1) * (1 + Math.Sin(u1)) + v * (1 - (Math.Cos(u1) / 2)) * Math.Cos(u1) * Math.Cos(2 * Math.PI), u * Math.Sin(u1) + v * (1 - (Math.Cos(u1) / 2)) * Math.Sin(u1) * Math.Cos(2 * Math.PI), v * (1 - (Math.Cos(u1) / 2)) * Math.Sin(2 * Math.PI)));
                    }
                    else
                    {
                        Lpt.Add(new Point3d(z * Math.Cos(u1) * (1 + Math.Sin(u1)) + v * (1 - (Math.Cos(u1) / 2)) * Math.Cos(3 * Math.PI), u * Math.Sin(u1), v * (1 - (Math.Cos(u1) / 2)) * Math.Sin(2 * Math.PI)));
                    }
                }

                // Final ring at u1 = 2π. With cos 2π = 1 and M2 = v/2 it is the circle of radius
                // v/2 about (z, 0, 0) in the x-z plane. This is the same circle as the ring at u1
                // = 0 but mirrored: its point at v1 matches the first ring's point at π − v1.
                for (double v1 = 0; v1 <= (2 * Math.PI - 0.0000001); v1 = v1 + VStep)
                {
                    double M2 = v * (1 - (Math.Cos(2 * Math.PI) / 2));
                    Lpt.Add(new Point3d(z * Math.Cos(2 * Math.PI) * (1 + Math.Sin(2 * Math.PI)) + M2 * Math.Cos(v1 + Math.PI), u * Math.Sin(2 * Math.PI), M2 * Math.Sin(v1)));
                }
                Lpt.Add(new Point3d(z * Math.Cos(2 * Math.PI) * (1 + Math.Sin(2 * Math.PI)) + v * (1 - (Math.Cos(2 * Math.PI) / 2)) * Math.Cos(3 * Math.PI), u * Math.Sin(2 * Math.PI), v * (1 - (Math.Cos(2 * Math.PI) / 2)) * Math.Sin(2 * Math.PI)));


                return Lpt;

        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_KleinBottle;
            }
        }
        /// <summary>
        /// Identifier Grasshopper saves with definitions to find this component; changing it
        /// orphans existing instances.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("3557e16c-a0d4-4634-8bae-f98452ced7fd"); }
        }
    }
}
