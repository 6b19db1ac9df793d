/*
 * Builds a repeated 2-uniform tiling as closed polylines on a chosen plane. SolveInstance reads a
 * base plane, an edge length and column and row counts, then computes one origin per column and
 * row and calls Lpl there. Lpl builds one patch of 15 cells: triangles, four-sided cells and one
 * hexagon. Every patch is appended to a single list, which becomes the only output. Odd columns
 * are shifted up by half a row pitch, and Lpl keeps no state between calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows;
using Rhino;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Rhino.Geometry;

namespace Parakeet
{
    /// <summary>
    /// Grasshopper component whose one output is a flat list of every cell outline of every patch.
    /// </summary>
    public class _2Reg03 : GH_Component
    {
        /// <summary>
        /// Display name, nickname, description, then the Parakeet category and Tiling subcategory
        /// where the component is listed.
        /// </summary>
        public _2Reg03() : base("2-Uniform Tiling C ", "2TilingC", "Creates a Euclidean 2-Uniform tiling consisting of convex polygons with vertex configuration of ([3.3.3.4.4; 6.4.3.4])", "Parakeet", "Tiling")
        {
        }
        /// <summary>
        /// Defaults are the world XY plane, size 1 and 3 by 3 patches, so the component produces
        /// output without any wiring.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 3);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // List access: one list holds every polyline from every patch.
            pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
        }
        /// <summary>
        /// If the time check fails, or any input cannot be read, the method returns before writing
        /// output, so the output stays empty.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            // A false result from TimeChecking stops the solve, and only the warning text from
            // GetMessage is shown.
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }
            //pl étend baseplane for grid
            Plane pl = new Plane();
            double SiS = 1.0;
            int eX = 5;
            int eY = 5;
            // Each read returns early on failure, so later inputs are not read once one fails.
            if (!DA.GetData(0, ref pl)) { return; }
            if (!DA.GetData(1, ref SiS)) { return; }
            if (!DA.GetData(2, ref eX)) { return; }
            if (!DA.GetData(3, ref eY)) { return; }

            Polyline[,] plControlPLinesA = new Polyline[eX, eY];
            List<Polyline> plControlPLines = new List<Polyline>();
            List<Polyline> plTiling = new List<Polyline>();
            List<Polyline> pl_last_Line = new List<Polyline>();
            plTiling.AddRange(Lpl(pl, SiS));

            // Outer loop walks rows (eY), inner loop walks columns (eX); a count of zero leaves
            // the output list empty.
            for (int i = 0; i < eY; i++)
            {
                for (int j = 0; j < eX; j++)
                {
                    // Even and odd columns share the X step and differ only in an extra Y shift,
                    // which staggers alternate columns.
                    if (j % 2 == 0)
                    {
                    
                    Plane Basis = pl;
                    Vector3d plXAxis = Basis.XAxis;
                    Vector3d plYAxis = Basis.YAxis;
                    Point3d plOrigin = Basis.Origin;
                    // Column pitch along X is j·S·(2·cos30° + 1.5) ≈ 3.232·S·j; with S = 1, column
                    // 2 starts at x ≈ 6.464.
                    Point3d plNewOrigin = plOrigin + (2 * SiS * Math.Cos(Math.PI / 6) * j) * plXAxis + (j * 1.5 * SiS) * plXAxis;
                    // Row pitch along Y is i·S·(2·cos30° + 2) ≈ 3.732·S·i.
                    plNewOrigin = plNewOrigin + (2 * SiS * Math.Cos(Math.PI / 6) * i) * plYAxis + (2 * SiS) * plYAxis * i;
                    Plane NewPlane = new Plane(plNewOrigin, Basis.XAxis, Basis.YAxis);
                    plControlPLines.AddRange(Lpl(NewPlane, SiS));
                    }
                    else
                    {
                    
                    Plane Basis = pl;
                    Vector3d plXAxis = Basis.XAxis;
                    Vector3d plYAxis = Basis.YAxis;
                    Point3d plOrigin = Basis.Origin;
                    Point3d plNewOrigin = plOrigin   + (j * 1.5 * SiS) * plXAxis + (2 * SiS * Math.Cos(Math.PI / 6) * j) * plXAxis;
                    // The extra S·cos30° + S ≈ 1.866·S is exactly half the row pitch; with S = 1,
                    // column 1 of row 0 starts at (3.232, 1.866).
                    plNewOrigin = plNewOrigin + (2 * SiS * Math.Cos(Math.PI / 6) * i) * plYAxis + (2 * SiS) * plYAxis * i + ( SiS * Math.Cos(Math.PI / 6)) *plYAxis + (SiS) *plYAxis;
                    Plane NewPlane = new Plane(plNewOrigin, Basis.XAxis, Basis.YAxis);
                    plControlPLines.AddRange(Lpl(NewPlane, SiS));
                    }
                }
            }

            // Only the patches built in the loop are written to the output.
            DA.SetDataList(0, plControlPLines);

        }

        /// <summary>
        /// Builds one patch by walking from the plane origin with six step vectors, each Sgm long.
        /// Rhino plane axes are unit vectors, so every edge of every cell has length Sgm.
        /// </summary>
        public List<Polyline> Lpl(Plane Pn, double Sgm)
        {
            Point3d Po = Pn.Origin;
            Vector3d Vm = Pn.YAxis * Sgm;
            Vector3d Vm0 = Vm;
            // Rotations are in radians about the plane normal, counterclockwise for positive
            // angles. On the XY plane with Sgm = 1, Vm = (0,1) turned −120° gives Vm0 ≈ (0.866,
            // −0.5).
            Vm0.Rotate(-Math.PI * 120 / 180, Pn.ZAxis);
            Vector3d Vm1 = Vm;
            Vector3d Vmx = Pn.XAxis * Sgm;
            Vm1.Rotate(-Math.PI * 30 / 180, Pn.ZAxis);
            Vector3d vmm = Vm;
            vmm.Rotate(Math.PI * 30 / 180, Pn.ZAxis);
            Vector3d Vm4 = Pn.XAxis * -1 * Sgm;
            Vector3d Vm3 = Vm;
            Vm3.Rotate(Math.PI * 60 / 180, Pn.ZAxis);
            // Each point is the previous point plus one step vector, so cells share exact corner
            // coordinates. With the example values, Po = (0,0), Po0 = (0,1) and P03 = (0.866, 0.5)
            // make an equilateral first triangle.
            Point3d Po0 = Po + Vm;
            Point3d P03 = Po0 + Vm0;
            Point3d P0x = P03 + Vmx;
            Point3d P010 = P03 + Vm;
            Point3d P0x2 = P010 + Vmx;
            Point3d P03x = P0x2 + Vm0;
            Point3d P03x2 = P03x + Vm1;
            Point3d P0xm = P0x2 + Vm1;
            Point3d P04 = P03x2 + Vm;
            Point3d P0xm2 = P04 + vmm;
            Point3d P0x4m = P0xm + vmm;
            Point3d Po25 = P0x4m + Vm;
            Point3d Po4 = Po25 + Vm4;
            Point3d P03P02 = Po0 + vmm;
            Point3d P0xmP0x4m = P0x4m + Vm4;
            Point3d P04P03 = P03P02 + Vm;
            Point3d P04P03P1 = P04P03 + Vm1;
            Point3d P02P03 = P010 + vmm;
            Point3d P04P03P1P = P03P02 + Vm3;

            // Each outline repeats its first point at the end so the polyline is closed.
            Polyline Pl = new Polyline();
            Pl.Add(Po);
            Pl.Add(Po0);
            Pl.Add(P03);
            Pl.Add(Po);

            Polyline Pl1 = new Polyline();
            Pl1.Add(Po0);
            Pl1.Add(P03);
            Pl1.Add(P010);
            Pl1.Add(Po0);

            // Its sides are Vmx and Vm, which are perpendicular, so this cell is a square.
            Polyline Pl2 = new Polyline();
            Pl2.Add(P03);
            Pl2.Add(P0x);
            Pl2.Add(P0x2);
            Pl2.Add(P010);
            Pl2.Add(P03);

            Polyline Pl25 = new Polyline();
            Pl25.Add(P0x);
            Pl25.Add(P0x2);
            Pl25.Add(P03x);
            Pl25.Add(P0x);

            Polyline Pl3 = new Polyline();
            Pl3.Add(P0x2);
            Pl3.Add(P03x);
            Pl3.Add(P03x2);
            Pl3.Add(P0xm);
            Pl3.Add(P0x2);

            Polyline Pl4 = new Polyline();
            Pl4.Add(P0xm);
            Pl4.Add(P03x2);
            Pl4.Add(P04);
            Pl4.Add(P0xm);

            Polyline Pl5 = new Polyline();
            Pl5.Add(P0xm);
            Pl5.Add(P04);
            Pl5.Add(P0xm2);
            Pl5.Add(P0x4m);
            Pl5.Add(P0xm);

            Polyline Pl6 = new Polyline();
            Pl6.Add(P0x4m);
            Pl6.Add(P0xm2);
            Pl6.Add(Po25);
            Pl6.Add(P0x4m);

            Polyline Pl7 = new Polyline();
            Pl7.Add(P0xmP0x4m);
            Pl7.Add(P0x4m);
            Pl7.Add(Po25);
            Pl7.Add(Po4);
            Pl7.Add(P0xmP0x4m);

            Polyline Pl8 = new Polyline();
            Pl8.Add(Po0);
            Pl8.Add(P010);
            Pl8.Add(P02P03);
            Pl8.Add(P03P02);
            Pl8.Add(Po0);

            Polyline Pl9 = new Polyline();
            Pl9.Add(P03P02);
            Pl9.Add(P02P03);
            Pl9.Add(P04P03);
            Pl9.Add(P03P02);

            Polyline Pl10 = new Polyline();
            Pl10.Add(P04P03);
            Pl10.Add(P02P03);
            Pl10.Add(P0xmP0x4m);
            Pl10.Add(P04P03P1);
            Pl10.Add(P04P03);

            Polyline Pl11 = new Polyline();
            Pl11.Add(P0xmP0x4m);
            Pl11.Add(Po4);
            Pl11.Add(P04P03P1);
            Pl11.Add(P0xmP0x4m);

            Polyline Pl12 = new Polyline();
            Pl12.Add(P03P02);
            Pl12.Add(P04P03);
            Pl12.Add(P04P03P1P);
            Pl12.Add(P03P02);

            // The hexagon's six corners are all reached by unit steps. On the XY plane with Sgm =
            // 1, it runs from (0.866, 1.5) through (1.866, 1.5), (2.366, 2.366), (1.866, 3.232)
            // and (0.866, 3.232) to (0.366, 2.366).
            Polyline Pl18 = new Polyline();
            Pl18.Add(P010);
            Pl18.Add(P0x2);
            Pl18.Add(P0xm);
            Pl18.Add(P0x4m);
            Pl18.Add(P0xmP0x4m);
            Pl18.Add(P02P03);
            Pl18.Add(P010);

            // The list holds 8 triangles, 6 four-sided cells and 1 hexagon; the order here is the
            // order of each patch in the output.
            List<Polyline> Polyline0 = new List<Polyline> { Pl, Pl1, Pl2, Pl25, Pl3, Pl4, Pl5, Pl6, Pl7, Pl8, Pl9, Pl10, Pl11, Pl12, Pl18};

            return Polyline0;
        }
       
        /// <summary>
        /// Toolbar icon taken from the project's embedded resources.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Properties.Resources._2TilingC;

            }
        }

        /// <summary>
        /// Secondary exposure places the component in the second group of its Tiling panel.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get
            {
                return GH_Exposure.secondary;
            }
        }

        /// <summary>
        /// Grasshopper uses this identifier to match saved definitions to the component, so it must
        /// not change.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("d37eff4d-3d92-47ee-84f3-69c9fec2bb75"); }
        }
    }
}
