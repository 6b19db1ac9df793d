/*
 * Builds an irregular pentagonal tiling as a Grasshopper component. One pentagon comes from
 * closed-form vertex formulas driven by the third input, is scaled by Size and is moved onto the
 * input plane. Seven more copies are derived from it by mirroring across edges, half turns about
 * edge midpoints, and a turn by one of its own corner angles. The resulting eight-pentagon cell is
 * repeated Ex by Ey times along two vectors measured between those copies, and every copy is then
 * turned by one fixed angle about the first pentagon's vertex 4. Each step reads vertices of
 * earlier copies, so the copies must be built in the order shown.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Collections;

namespace Parakeet
{
	public class Pentagonal_Tiling_T9 : GH_Component
	{
		public Pentagonal_Tiling_T9()
		  : base("Pentagonal Tiling 09", "PTiling 09",
			  "Creates a Euclidean Iregular Pentagonal tiling ",
			  "Parakeet", "Tiling")
		{
		}

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, Plane.WorldXY);
			pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);
			// SolveInstance does not use this value as an angle: it maps it linearly into the
			// shape parameter of the vertex formulas, so it changes the pentagon's proportions.
			pManager.AddNumberParameter("Rotation", "R", "Rotation", GH_ParamAccess.item, 0.25);
			pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 2);
			pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);
		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{

			ArabesquePattern.Time time = new ArabesquePattern.Time();
			// When this check fails, only a warning is shown and no geometry or output is
			// produced.
			if (!time.TimeChecking())
			{
				this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
				return;
			}
			else
			{
				Plane plane = new Plane();
				double param2 = 1;
				double param1 = 1;
				int extendX = 5;
				int extendY = 5;

				if (!DA.GetData(0, ref plane)) return;
				if (!DA.GetData(1, ref param1)) return;
				if (!DA.GetData(2, ref param2)) return;
				if (!DA.GetData(3, ref extendX)) return;
				if (!DA.GetData(4, ref extendY)) return;
				List<Point3d> baseP1 = new List<Point3d>();
				List<Point3d> baseP2 = new List<Point3d>();
				List<Point3d> baseP3 = new List<Point3d>();
				List<Point3d> baseP4 = new List<Point3d>();
				List<Point3d> baseP5 = new List<Point3d>();
				List<Point3d> baseP6 = new List<Point3d>();
				List<Point3d> centerP = new List<Point3d>();
				List<Polyline> basePlines = new List<Polyline>();

				List<Polyline> resultLines = new List<Polyline>();

				// Linear remap of the input, for example the default 0.25 becomes 0.5857*0.25 +
				// 1.4143 = 1.560725, so x2 ≈ 2.4359.
				param2 = 0.5857 * param2 + 1.4143;
				double x2 = Math.Pow(param2, 2);
				double x4 = Math.Pow(param2, 4);
				double x6 = Math.Pow(param2, 6);

				// Math.Sqrt(-1 + x2) needs a mapped value of at least 1, which means an input of
				// about -0.707 or more; below that the coordinates become NaN. The shared
				// denominator 8 - 5*x2 + x4 equals (x2 - 2.5)^2 + 1.75, so it is never zero. With
				// the default input, point0 ≈ (0, -1.198, 0).
				Point3d point0 = new Point3d(0, -1 * Math.Sqrt(-1 + x2), 0);
				Point3d point1 = new Point3d(-1 + 2 / x2 + 2 * (-1 + x2) / (8 - 5 * x2 + x4), 4 * (-4 + x2) * Math.Sqrt(-1 + x2) / (x2 * (8 - 5 * x2 + x4)), 0);
				Point3d point2 = new Point3d(2 * (-1 + 1 / x2 + (-1 + x2) / (8 - 5 * x2 + x4)), -1 * (Math.Sqrt(-1 + x2) * (16 + 4 * x2 - 5 * x4 + x6) / (x2 * (8 - 5 * x2 + x4))), 0);
				Point3d point3 = new Point3d(-2 + 4 / x2, (-1 - 4 / x2) * Math.Sqrt(-1 + x2), 0);
				Point3d point4 = new Point3d(-3 + 4 / x2, -1 * (4 * Math.Sqrt(-1 + x2) / x2), 0);

				baseP1.Add(point0); //0
				baseP1.Add(point1); //1
				baseP1.Add(point2); //2
				baseP1.Add(point3); //3
				baseP1.Add(point4); //4
				// Repeating point0 closes the polyline, so every vertex list read later has six
				// entries, with index 5 equal to index 0.
				baseP1.Add(point0); //5

				Polyline c1 = new Polyline(baseP1);
				// Scaling about point4 keeps point4 fixed. The plane-to-plane map then puts point4
				// on the input plane's origin and the local X and Y axes onto the plane's axes.
				Transform tr1 = Transform.Scale(point4, param1);
				c1.Transform(tr1);
				Transform trp1 = Transform.PlaneToPlane(new Plane(point4, new Vector3d(1, 0, 0), new Vector3d(0, 1, 0)), plane);
				c1.Transform(trp1);
				// For a degree-one curve the Greville points are its control points, so baseP2[k]
				// is vertex k of c1 in order.
				baseP2.AddRange(c1.ToNurbsCurve().GrevillePoints());

				basePlines.Add(c1);

				Polyline c5 = c1.Duplicate();
				// This plane contains the direction of edge 3 to 2 and the plane normal, so the
				// mirror flips c1 across the line of its edge 2–3, giving a neighbour that shares
				// that edge.
				Plane m2 = new Plane(baseP2[2], baseP2[2] - baseP2[3], plane.ZAxis);
				Transform trm2 = Transform.Mirror(m2);
				c5.Transform(trm2);
				basePlines.Add(c5);

				centerP.AddRange(c5.ToNurbsCurve().GrevillePoints());

				Point3d centerP1 = (centerP[2] + centerP[1]) / 2;


				// Half turn about the midpoint of c5's edge 1–2. It is applied to both c1 and c5
				// to give the pair c2 and c6.
				Transform rot1 = Transform.Rotation(Math.PI, plane.ZAxis, centerP1);
				Polyline c2 = c1.Duplicate();
				c2.Transform(rot1);
				basePlines.Add(c2);
				Polyline c6 = c5.Duplicate();
				c6.Transform(rot1);
				basePlines.Add(c6);
				baseP3.AddRange(c6.ToNurbsCurve().GrevillePoints());
				// Interior angle of c1 at vertex 4, between its edges to vertices 3 and 0.
				// VectorAngle gives an unsigned value from 0 to π, and c7 is c6 turned by that
				// amount about c6's vertex 4.
				double rotA = Vector3d.VectorAngle(baseP2[3] - baseP2[4], baseP2[0] - baseP2[4]);
				Transform rot2 = Transform.Rotation(rotA, plane.ZAxis, baseP3[4]);
				Polyline c7 = c6.Duplicate();
				c7.Transform(rot2);
				basePlines.Add(c7);
				baseP4.AddRange(c7.ToNurbsCurve().GrevillePoints());

				// Repeats the earlier pattern on c7: c8 mirrors c7 across its edge 2–3, and c3 and
				// c4 are c7 and c8 given a half turn about the midpoint of c8's edge 1–2.
				Polyline c8 = c7.Duplicate();
				Plane m4 = new Plane(baseP4[2], baseP4[2] - baseP4[3], plane.ZAxis);
				Transform trm4 = Transform.Mirror(m4);
				c8.Transform(trm4);
				basePlines.Add(c8);
				baseP5.AddRange(c8.ToNurbsCurve().GrevillePoints());



				Point3d centerP2 = (baseP5[2] + baseP5[1]) / 2;
				Transform rot3 = Transform.Rotation(Math.PI, plane.ZAxis, centerP2);
				Polyline c3 = c7.Duplicate();
				c3.Transform(rot3);
				basePlines.Add(c3);
				baseP6.AddRange(c3.ToNurbsCurve().GrevillePoints());
				Polyline c4 = c8.Duplicate();
				c4.Transform(rot3);
				basePlines.Add(c4);
				// Fixed turn about c1's vertex 4, which is the plane origin. It is applied after
				// each translation, so the whole array turns rigidly about that point.
				Transform rot4 = Transform.Rotation(0.1359996819735841, plane.ZAxis, baseP2[4]);
				// Lattice vectors: x runs from c1's vertex 3 to c3's vertex 0, and y from c7's
				// vertex 1 to c8's vertex 4. Cell (i, j) is shifted by i*x + j*y.
				Vector3d x = baseP6[0] - baseP2[3];
				Vector3d y = baseP5[4] - baseP4[1];

				// Output holds 8*extendX*extendY polylines in the order c1 through c8 per cell. A
				// zero or negative extent yields an empty list.
				for (int j = 0; j < extendY; j++)
				{
					for (int i = 0; i < extendX; i++)
					{
						Polyline b1 = c1.Duplicate();
						Polyline b2 = c2.Duplicate();
						Polyline b3 = c3.Duplicate();
						Polyline b4 = c4.Duplicate();
						Polyline b5 = c5.Duplicate();
						Polyline b6 = c6.Duplicate();
						Polyline b7 = c7.Duplicate();
						Polyline b8 = c8.Duplicate();
						Vector3d k = x * i + y * j;
						Transform trans1 = Transform.Translation(k);
						b1.Transform(trans1);
						b2.Transform(trans1);
						b3.Transform(trans1);
						b4.Transform(trans1);
						b5.Transform(trans1);
						b6.Transform(trans1);
						b7.Transform(trans1);
						b8.Transform(trans1);
						b1.Transform(rot4);
						b2.Transform(rot4);
						b3.Transform(rot4);
						b4.Transform(rot4);
						b5.Transform(rot4);
						b6.Transform(rot4);
						b7.Transform(rot4);
						b8.Transform(rot4);
						resultLines.Add(b1);
						resultLines.Add(b2);
						resultLines.Add(b3);
						resultLines.Add(b4);
						resultLines.Add(b5);
						resultLines.Add(b6);
						resultLines.Add(b7);
						resultLines.Add(b8);
					}
				}






				DA.SetDataList(0, resultLines);
			}
		}

		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Parakeet.Properties.Resources.T9;
			}
		}

		public override GH_Exposure Exposure => GH_Exposure.quinary;

		public override Guid ComponentGuid
		{
			get { return new Guid("af6f2d6a-aaca-4cd5-a5c8-0eae66a0863d"); }
		}
	}
}
