/*
 * Builds a Penrose-style tiling as a Grasshopper component. It starts from ten triangles fanned
 * around the base plane origin and splits them for a set number of iterations using golden-ratio
 * points. It then scales the result to the requested size and merges the triangle edges into a
 * mesh, whose faces become the output outlines. The helpers phi and DigitizePoint give the split
 * points and the rounding that finds shared edges.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Rhino.Geometry;
using Grasshopper.Kernel.Parameters;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Registers the component on the Parakeet tab under the Tiling panel.
    /// </summary>
    public class Penrose : GH_Component
    {
        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public Penrose()
          : base("Penrose", "Penrose",
              "Creates a Penrose Tiling(Penrose of Type 2) Consisting of Quadrilateral Polygons",
              "Parakeet", "Tiling")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // The default plane is the world XY plane at the origin.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0,0,0),new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // Size becomes the length of the first segment of the first final triangle after
            // scaling, not the radius of the starting decagon.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1.0);
            // Each iteration replaces every triangle with two or three smaller ones, so the output
            // grows quickly with this value.
            pManager.AddIntegerParameter("Iteration", "I", "Number of iterations", GH_ParamAccess.item,2);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // Each output item is a closed outline built from one mesh face.
            pManager.AddCurveParameter("Polyline", "P", "", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The Time check runs before any input is read; when it fails, the component only
            // shows its message and produces no output.
            Time Time = new Time();
            if (!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            // These starting values are overwritten by GetData, so they take effect only when an
            // input cannot be read.
            Plane basePlane = new Plane();
            double size = 10.0;
            int count = 5;

            // If any input cannot be read, the method returns and the output stays empty.
            if (!DA.GetData(0, ref basePlane)) { return; }
            if (!DA.GetData(1, ref size)) { return; }
            if (!DA.GetData(2, ref count)) { return; }

            // IOの読み込み

            Point3d[] ptArray = new Point3d[3];

            List<Line> MotherLines = new List<Line>();
            List<Polyline> QuadPolylines = new List<Polyline>();

            // Divides the full circle into ten steps of 36 degrees.
            double DevideAngle = Math.PI * 2.0 / 10.0;

            Point3d[] pts = new Point3d[11];
            Vector3d[] Vectors = new Vector3d[11];

            Vector3d V0 = basePlane.XAxis * size;
            int i = 0;
            // Visits the angles 0, 36, ..., 360 degrees, so the last point repeats the first and
            // the eleven points form a closed decagon.
            for (double angle = 0.0; angle <= Math.PI * 2.0; angle += DevideAngle)
            {
                Vectors[i] = V0;
                Vectors[i].Rotate(angle, basePlane.ZAxis);
                pts[i] = (basePlane.Origin + Vectors[i]);
                i++;
            }


            // 中心Penroserに始まる左斜めの線分の格納
            Polyline RhombusA = new Polyline(pts);
            // The center of the decagon becomes the shared apex of the ten starting triangles.
            Point3d Center = RhombusA.CenterPoint();

            // The ten decagon sides become the bases of the starting triangles.
            MotherLines.AddRange(RhombusA.GetSegments());

            for (int j = 0; j < MotherLines.Count; j++)
            {
                // Even and odd sides store their end points in opposite order, so neighbouring
                // triangles are mirror images. Each triangle is an open three-point polyline whose
                // two segments run rim to center and center to rim.
                if (j % 2 == 0)
                {
                    ptArray[0] = MotherLines[j].From;
                    ptArray[1] = Center;
                    ptArray[2] = MotherLines[j].To;
                    QuadPolylines.Add(new Polyline(ptArray));
                }
                else
                {
                    ptArray[0] = MotherLines[j].To;
                    ptArray[1] = Center;
                    ptArray[2] = MotherLines[j].From;
                    QuadPolylines.Add(new Polyline(ptArray));
                }
            }

            List<Polyline> QuadPolylines2 = new List<Polyline>();

            foreach (Polyline item in QuadPolylines)
            {
                Line[] lines = new Line[2];
                lines = item.GetSegments();

                Point3d[] pArray = new Point3d[3];

                Point3d[] qArray = new Point3d[3];

                // phi places pt1 on the rim-to-center edge, 1/(1+φ) ≈ 0.382 of the way from the
                // rim vertex toward the center.
                Point3d pt1 = phi(lines[0].From, Center);

                // The triangle is cut along pt1 into two triangles, each again stored as three
                // points with its apex in the middle.
                pArray[0] = pt1;
                pArray[1] = lines[1].To;
                pArray[2] = lines[0].From;

                qArray[0] = lines[1].To;
                qArray[1] = pt1;
                qArray[2] = lines[0].To;

                QuadPolylines2.Add(new Polyline(pArray));
                QuadPolylines2.Add(new Polyline(qArray));

            }

            List<Polyline> NewPolylines = new List<Polyline>();
            List<Polyline> OldPolylines = new List<Polyline>();
            for (int j = 0; j < count; j++)
            {
                // Every pass rebuilds the whole list. Acute triangles yield two pieces and the
                // others yield three.
                for (int i2 = 0; i2 < QuadPolylines2.Count; i2++)
                {
                    Line[] lines = new Line[2];
                    lines = QuadPolylines2[i2].GetSegments();

                    // v1 and v2 are both reversed from the sides leaving the middle point, so
                    // their angle equals the interior angle at that vertex.
                    Vector3d v1 = lines[0].To - lines[0].From;
                    Vector3d v2 = lines[1].From - lines[1].To;

                    double dtAngle = Vector3d.VectorAngle(v1, v2);
                    // The 60 degree threshold separates the narrow triangles with a 36 degree apex
                    // from the wide ones with a 108 degree apex.
                    if (dtAngle < Math.PI / 3)
                    {
                        Line[] LL = new Line[2];
                        Point3d middle = lines[0].To;

                        Point3d[] pArray = new Point3d[3];

                        Point3d[] qArray = new Point3d[3];

                        Point3d pt1 = phi(lines[0].From, middle);

                        pArray[0] = pt1;
                        pArray[1] = lines[1].To;
                        pArray[2] = lines[0].From;

                        qArray[0] = lines[1].To;
                        qArray[1] = pt1;
                        qArray[2] = lines[0].To;

                        NewPolylines.Add(new Polyline(pArray));
                        NewPolylines.Add(new Polyline(qArray));
                    }
                    else
                    {
                        Line[] LL = new Line[2];

                        Point3d[] pArray = new Point3d[3];
                        Point3d[] qArray = new Point3d[3];
                        Point3d[] rArray = new Point3d[3];
                        // Both split points lie 0.382 of the way from a base vertex toward the
                        // first vertex, on its two sides.
                        Point3d fromToPhi = phi(lines[0].To, lines[0].From);
                        Point3d fromFromPhi = phi(lines[1].To, lines[0].From);

                        pArray[0] = fromFromPhi;
                        pArray[1] = fromToPhi;
                        pArray[2] = lines[0].From;

                        qArray[0] = fromToPhi;
                        qArray[1] = fromFromPhi;
                        qArray[2] = lines[0].To;

                        rArray[0] = lines[1].To;
                        rArray[1] = fromFromPhi;
                        rArray[2] = lines[0].To;

                        NewPolylines.Add(new Polyline(pArray));
                        NewPolylines.Add(new Polyline(qArray));
                        NewPolylines.Add(new Polyline(rArray));
                    }
                }
                // Swaps the new generation in so the next pass splits the triangles made in this
                // one.
                QuadPolylines2.Clear();
                QuadPolylines2.AddRange(NewPolylines);
                NewPolylines.Clear();
            }

            // pentagonは三角方から黄金比によって生成されているため、まずは拡大縮小
            // 全ての三角形の底辺は等しいので、変数modelDimに底辺の長さを格納する。
            double modelDim = QuadPolylines2[0].GetSegments()[0].From.DistanceTo(QuadPolylines2[0].GetSegments()[0].To);
            // The list cannot be empty here, because it starts with 20 triangles and each pass
            // replaces every triangle with two or three. For example, a measured length of 0.2
            // with size 1 gives a scale factor of 5.
            double scale = size / modelDim;
            //baseplaneの原点を中心に拡大
            Transform lToilScale = Transform.Scale(basePlane.Origin, scale);

            List<Polyline> Penroses = new List<Polyline>();
            foreach (Polyline item in QuadPolylines2)
            {
                //拡大縮小
                item.Transform(lToilScale);
                // Each polyline is scaled in place and then added, so Penroses and QuadPolylines2
                // hold the same objects.
                Penroses.Add(item);
            }

            List<Line> MeshLines = new List<Line>();
            List<Curve> LineCurves = new List<Curve>();
            List<Curve> MeshCurves = new List<Curve>();

            //重複を省く
            HashSet<Point3d> pointSet = new HashSet<Point3d>();

            foreach(Polyline PolylineWithinPenroses in Penroses)
            {
                MeshLines.AddRange(PolylineWithinPenroses.GetSegments());
            }

            foreach(Line LinesFromPenroses in MeshLines)
            {
                // Adjacent triangles contribute the same edge twice. Rounding the midpoint to a
                // 0.01 grid lets the set keep only the first copy. Only the two stored segments of
                // each open triangle are included, never its closing side.
                if(pointSet.Add(DigitizePoint(LinesFromPenroses.PointAt(0.5),0.01)))
                LineCurves.Add(LinesFromPenroses.ToNurbsCurve());
            }


            //pentagonの作成
            Mesh PentagonMeshInside = new Mesh();
            // Builds faces from the network of kept lines, with at most 5 edges per face and a
            // 0.01 tolerance.
            PentagonMeshInside = Mesh.CreateFromLines(LineCurves.ToArray(), 5, 0.01);
            var vertices = PentagonMeshInside.Vertices;
            // Each face is closed back to A. For a triangular face C and D are the same vertex, so
            // the outline repeats one point.
            foreach (MeshFace face in PentagonMeshInside.Faces)
            {
                MeshCurves.Add(new PolylineCurve(new Point3d[]
                {
            vertices[face.A],
            vertices[face.B],
            vertices[face.C],
            vertices[face.D],
            vertices[face.A]
                }).ToNurbsCurve());
            }

            // The mesh itself is not output; only the face outlines are.
            DA.SetDataList(0, MeshCurves);
        }

        //黄金比をもとにした、方程式
        public Point3d phi(Point3d a, Point3d b)
        {
            // Returns (φa + b)/(1 + φ), which equals a + (b − a)/φ². For example, a = (0,0,0) and
            // b = (1,0,0) gives (0.382,0,0).
            double gen = (1 + Math.Sqrt(5)) / 2;
            //普通にDevide(/)を繰り返してもいいし、pDから伸びるベクトルに黄金比をかけてbまでのベクトルを足してもいい。
            //二つは発散するnとn-1で比を取ると臨界点は黄金比になることに着目。
            Point3d phiPt = (gen * a + b) / (1 + gen);
            return phiPt;
        }

        /// <summary>
        /// Snaps a point to a grid with spacing Scope so that nearly equal points compare equal in
        /// the HashSet.
        /// </summary>
        public Point3d DigitizePoint(Point3d pt, double Scope)
        {
            double x = pt.X; double y = pt.Y; double z = pt.Z;
            // Each coordinate is rounded to the nearest multiple of Scope. For example, 1.23456
            // with Scope 0.01 gives 123.456, which rounds to 123 and then becomes 1.23.
            double xd = Scope * (Math.Round(x/Scope));
            double yd = Scope * (Math.Round(y/Scope));
            double zd = Scope * (Math.Round(z/Scope));
            return new Point3d(xd,yd,zd);
        }


        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                // The icon is the penrose bitmap from the project resources.
                return Properties.Resources.penrose;
            }

        }

        /// <summary>
        /// Gets the Exposure of the component, i.e. where it is supposed to appear in other than the default
        /// rib panel in the main window.
        /// Choose between:
        ///               Hidden
        ///              Primary
        ///            Secondary
        ///             Tertiary
        ///         Quarternary
        ///               Quinary
        ///                Senary
        ///              Septenary
        /// </summary>
        public override GH_Exposure Exposure
        {
            // Places the component in the septenary group of the panel.
            get { return GH_Exposure.septenary; }
        }
        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Grasshopper uses this fixed GUID to match saved definitions to this component.
            get { return new Guid("{e07a9690-7d9e-4683-a19c-4964cb45d148}"); }
        }
    }
}
