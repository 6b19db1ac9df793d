/*
 * Builds a pentagonal tiling from a pentagon laid out edge by edge from the plane origin. Edges
 * p0–p1 and p2–p3 have length Size A, edges p1–p2 and p3–p4 have length Size B, the turns between
 * them come from the two rotation inputs in radians, and the edge from p4 back to p0 closes the
 * shape. Three more pentagons come from a half turn about p1, a reflection that lays edge p3–p4
 * onto edge p1–p2, and a half turn of that reflected copy. These four form a cell that is repeated
 * Ex by Ey times along vectors measured between their vertices, and each copy is turned by one
 * fixed angle about the origin.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Collections;

namespace Parakeet
{
	public class Pentagonal_Tiling_T_2B : GH_Component
	{
		public Pentagonal_Tiling_T_2B()
		  : base("Pentagonal Tiling 02_B", "PTiling 02B",
			  "Creates a Euclidean Iregular Pentagonal tiling",
			  "Parakeet", "Tiling")
		{
		}

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, Plane.WorldXY);
			pManager.AddNumberParameter("Size A", "S1", "Size 1", GH_ParamAccess.item, 1);
			pManager.AddNumberParameter("Size B", "S2", "Size 2", GH_ParamAccess.item, 0.8);
			pManager.AddNumberParameter("Rotation1", "R1", "Rotation1", GH_ParamAccess.item, 1.8);
			pManager.AddNumberParameter("Rotation2", "R2", "Rotation2", GH_ParamAccess.item, 2.2);
			pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 3);
			pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);
		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddCurveParameter("Grid Cells", "C", "Grid Cell outlines", GH_ParamAccess.list);
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{

			ArabesquePattern.Time time = new ArabesquePattern.Time();
			if (!time.TimeChecking())
			{
				this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
				return;
			}
			else
			{
				Plane plane = new Plane();
				double param1 = 1;
				double param2 = 1;
				double param3 = 1;
				double param4 = 1;
				int extendX = 5;
				int extendY = 5;

				if (!DA.GetData(0, ref plane)) return;
				if (!DA.GetData(1, ref param1)) return;
				if (!DA.GetData(2, ref param2)) return;
				if (!DA.GetData(3, ref param3)) return;
				if (!DA.GetData(4, ref param4)) return;
				if (!DA.GetData(5, ref extendX)) return;
				if (!DA.GetData(6, ref extendY)) return;

				List<Polyline> resultLines = new List<Polyline>();
				List<Point3d> basePt1 = new List<Point3d>();
				List<Point3d> basePt2 = new List<Point3d>();
				List<Point3d> basePt3 = new List<Point3d>();
				List<Polyline> basePlines = new List<Polyline>();

				//making of pentagon area
				Point3d p0 = plane.Origin;
				Point3d p1 = p0 + plane.XAxis * param1;


				//first opp side

				Vector3d s = p0 - p1;
				// Rotating about the negative normal turns the vector clockwise in the plane by R1
				// radians. With the defaults on WorldXY, (-1,0,0) ends at direction angle 1.3416
				// rad, and after scaling to length 0.8, s ≈ (0.182, 0.779, 0) and p2 ≈ (1.182,
				// 0.779, 0).
				s.Rotate(param3, -1 * plane.ZAxis);
				// Unitizing before scaling makes the edge length exactly Size B, whatever the
				// length of the vector being turned.
				s.Unitize();
				s = s * param2;

				Point3d p2 = p1 + s;
				Vector3d i = p1 - p2;
				i.Rotate(param4, -1 * plane.ZAxis);
				i.Unitize();
				i = i * param1;

				Point3d p3 = p2 + i;
				Vector3d j = p2 - p3;
				// The turn at p3 is π − R1, so the turns at p1 and p3 add up to π.
				j.Rotate(Math.PI - param3, -1 * plane.ZAxis);
				j.Unitize();
				j = j * param2;

				// Only p0 to p4 are constructed, so the length of the closing edge p4–p0 and the
				// angles at p4 and p0 follow from the inputs.
				Point3d p4 = p3 + j;

				basePt3.Add(p0);
				basePt3.Add(p1);
				basePt3.Add(p2);
				basePt3.Add(p3);
				basePt3.Add(p4);
				// Repeating p0 closes the outline, so each vertex list has six entries with index
				// 5 equal to index 0.
				basePt3.Add(p0);//This is for a polyline


				Polyline baseP = new Polyline(basePt3);
				basePlines.Add(baseP);

				// Half turn about p1. It is reused below to make baseP5 from baseP2.
				Transform rm1 = Transform.Rotation(Math.PI, plane.ZAxis, p1);
				Polyline baseP1 = baseP.Duplicate();
				baseP1.Transform(rm1);
				basePlines.Add(baseP1);//base

				Polyline baseP2 = baseP.Duplicate();
				Vector3d z = p4 - p3;
				Vector3d zn = z;
				zn.Rotate(Math.PI / 2, plane.ZAxis);
				Vector3d x = p2 - p1;
				Vector3d xn = x;
				xn.Rotate(Math.PI / 2, -1 * plane.ZAxis);
				// The source frame at p4 has its y axis turned +90° from edge p3→p4, while the
				// target frame at p2 has its y axis turned −90° from edge p1→p2, so the map
				// reverses orientation. Both edges have length Size B and the map does not scale,
				// so p4 lands on p2 and p3 on p1, and baseP2 shares edge p1–p2 with baseP.
				Transform mirror = Transform.PlaneToPlane(new Plane(p4, z, zn), new Plane(p2, x, xn));
				baseP2.Transform(mirror);
				basePlines.Add(baseP2);

				// These Greville points are the polyline vertices, so basePt1[k] and basePt2[k]
				// are vertex k of baseP2 and baseP5.
				basePt1.AddRange(baseP2.ToNurbsCurve().GrevillePoints());
				Polyline baseP5 = baseP2.Duplicate();
				baseP5.Transform(rm1);
				basePlines.Add(baseP5);
				basePt2.AddRange(baseP5.ToNurbsCurve().GrevillePoints());
				// Fixed turn about p0, applied after each translation so the whole array rotates
				// rigidly about the origin.
				double rangle = 0.4292027779646146;
				Transform rroation = Transform.Rotation(rangle, plane.ZAxis, p0);
				// Lattice vectors: x1 runs from p4 to vertex 2 of baseP2, and y from vertex 1 of
				// baseP5 to p3.
				Vector3d x1 = basePt1[2] - p4;
				Vector3d y = p3 - basePt2[1];
				// Output holds 4*Ex*Ey outlines in the order baseP, baseP1, baseP2, baseP5 per
				// cell. A zero or negative extent leaves the list empty.
				for (int j1 = 0; j1 < extendY; j1++)
				{
					for (int i1 = 0; i1 < extendX; i1++)
					{
						Polyline b = baseP.Duplicate();
						Polyline b1 = baseP1.Duplicate();
						Polyline b2 = baseP2.Duplicate();
						Polyline b5 = baseP5.Duplicate();
						Vector3d xx = x1 * i1 + y * j1;
						Transform rtranslate = Transform.Translation(xx);
						b.Transform(rtranslate);
						b1.Transform(rtranslate);
						b2.Transform(rtranslate);
						b5.Transform(rtranslate);

						b.Transform(rroation);
						b1.Transform(rroation);
						b2.Transform(rroation);
						b5.Transform(rroation);

						resultLines.Add(b);
						resultLines.Add(b1);
						resultLines.Add(b2);
						resultLines.Add(b5);
					}
				}
				DA.SetDataList(0, resultLines);
			}
		}

		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Parakeet.Properties.Resources.T2_B;
			}
		}

		public override GH_Exposure Exposure => GH_Exposure.quinary;

		public override Guid ComponentGuid
		{
			get { return new Guid("bd274900-8b8e-476d-9539-3084876e5f70"); }
		}
	}
}
