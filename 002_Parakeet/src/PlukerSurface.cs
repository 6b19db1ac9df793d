/*
 * Builds a ruled surface from a fan of horizontal segments that run from the Z axis out to a
 * circle of the given radius, each raised to a height that oscillates around the circle. Lpt makes
 * the control points as an axis point and a rim point for each angle. SolveInstance hands these to
 * NurbsSurface.CreateFromPoints as Max(udiv,4)+1 rows of two points, then meshes a Brep of the
 * same surface. The surface, the raw points and the mesh are output, with the last two hidden from
 * preview.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class PlukerSurface : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the PlukerSurface class.
        /// </summary>
        public PlukerSurface()
          : base("PlukerSurface", "PlukerSrf",
              "Creates a Plucker surface with variable parameters",
              "Parakeet", "Primitive")
        {
        }
        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddIntegerParameter("U Division", "U", "Number of divisions on surface U Direction", GH_ParamAccess.item, 50);
            pManager.AddNumberParameter("P Factor", "P", "P Factor (Factor of Pi in outer Sinus curve)", GH_ParamAccess.item, 3);
            pManager.AddNumberParameter("Radius", "R", "Plucker Radius", GH_ParamAccess.item, 10);
            pManager.AddNumberParameter("Height", "H", "Height", GH_ParamAccess.item, 10);
           
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Plucker surface", "S", "Plucker surface", GH_ParamAccess.item);
            pManager.AddPointParameter("Plucker surface points", "P", "Plucker surface as Points", GH_ParamAccess.list);
            pManager.AddMeshParameter("Plucker surface Mesh", "M", "Plucker surface as Mesh", GH_ParamAccess.item);

            pManager.HideParameter(1);
            pManager.HideParameter(2);

        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            //Time checking
            var Ttime = new ArabesquePattern.Time();
            if (!Ttime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, Ttime.GetMessage());
                return;
            }

            double rds = 10;		                                 //PlukerRadius
            double pfcr = 3.0;                                       //PFactor
            int udiv = 50;		                         
            double zfac = 3.0;		

            if (!DA.GetData(0, ref udiv)) return;
            if (!DA.GetData(1, ref pfcr)) return;
            if (!DA.GetData(2, ref rds)) return;
            if (!DA.GetData(3, ref zfac)) return;


            Surface[] srf = new Surface[1];
            List<Point3d> pts = new List<Point3d>();

            Mesh testMesh = new Mesh();

            
            // The row count Max(udiv,4)+1 matches the num+1 angle rows Lpt makes, two points each;
            // udiv 50 gives 102 points in 51 rows.
            srf[0] = NurbsSurface.CreateFromPoints(Lpt(rds, pfcr, udiv, zfac), Math.Max(udiv, 4)+1, 2, 3, 3);
            pts = Lpt(rds, pfcr, udiv, zfac);

            Brep brpRe = new Brep();

            // Lpt is called again here; each call rebuilds the same list from the same inputs.
            brpRe = NurbsSurface.CreateFromPoints(Lpt(rds, pfcr, udiv, zfac), Math.Max(udiv, 4)+1, 2, 3, 3).ToBrep();

            MeshingParameters mpm = MeshingParameters.FastRenderMesh;
            mpm.JaggedSeams = false;
            mpm.ClosedObjectPostProcess = true;


            Mesh[] bReMs = Mesh.CreateFromBrep(brpRe, mpm);
            // Welding with an angle of π merges coincident vertices at every crease so normals are
            // shared, and UnifyNormals below makes the face orientation consistent.
            bReMs[0].Weld(Math.PI);
            bReMs[0].Vertices.CombineIdentical(true, true);

            bReMs[0].Normals.ComputeNormals();
            bReMs[0].UnifyNormals();
            testMesh = bReMs[0];

            



            DA.SetData(0, srf[0]);
            DA.SetDataList(1, pts);
            DA.SetData(2, testMesh);
            
        }
        public List<Point3d> Lpt(double rds, double pfcr, double num, double zfac)
        {
            List<double> vx = new List<double>();
            List<double> vy = new List<double>();
            List<double> vz = new List<double>();
            List<Point3d> list = new List<Point3d>();

            // The radius and P factor are held at 1 or more, and num at 4 or more. SolveInstance
            // holds its row count at the same 4 or more.
            if (rds<1)
            {
                rds = 1;
            }

            if (pfcr<1)
            {
                pfcr = 1;
            }

            if (num<=4)
            {
                num = 4;
            }

            // Takes num steps of 2π/num, and the small epsilon stops rounding in the summed angle
            // from adding a step at 2π. The inner loop runs only for r = 0 and r = rds, since the
            // next value 2·rds exceeds rds, so each angle gives an axis point and a rim point.
            for (double i = 0; i < 2 * Math.PI -0.0000001; i += 2 * Math.PI / num)
            {
                for (double r = 0; r <= rds; r += (rds))
                {
                    vx.Add(r * Math.Cos(i));
                }
            }

            // Repeating the first pair closes the fan back at angle 0, giving num+1 rows.
            vx.Add(vx[0]);
            vx.Add(vx[1]);

            for (double i = 0; i < 2 * Math.PI -0.000001; i += 2 * Math.PI / num)
            {
                for (double r = 0; r <= rds; r += (rds))
                {
                    vy.Add(r * Math.Sin(i));
                }
            }

            vy.Add(vy[0]);
            vy.Add(vy[1]);


            // Sweeps pfcr·π in num steps, so heights are zfac·cos(i)·sin(i) = (zfac/2)·sin(2i),
            // which runs pfcr full waves around the circle. Example: P Factor 3 and Height 10 give
            // three waves between -5 and 5. Both points of a pair share a height, so each ruling
            // stays horizontal.
            for (double i = 0; i <pfcr*Math.PI -0.0000001; i += pfcr*Math.PI / num)
            {
                for (int z = 0; z <=1; z++)
                {
                    vz.Add(zfac*Math.Cos(i) * Math.Sin(i));
                }
            }

            vz.Add(vz[0]);
            vz.Add(vz[1]);
             
            // When each loop runs num steps, vx, vy and vz hold 2·(num+1) entries each and are
            // paired index by index.
            for (int j = 0; j < vx.Count; j++)
            {

                list.Add(new Point3d(
                    vx[j],
                    vy[j],
                    vz[j]
                    ));
            }

            return list;
        }


        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources._00_plucker;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("d723a62c-ee60-4db8-b6b6-1ee2d5ac2c88"); }
        }
    }
}
