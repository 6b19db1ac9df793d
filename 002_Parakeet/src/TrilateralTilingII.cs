/*
 * Grasshopper component that turns a closed three-edge polyline into a lattice of triangle
 * outlines. SolveInstance rebuilds the triangle around its longest edge and mirrors it over that
 * edge. It then adds half-turned and shifted copies of both triangles to form an eight-curve cell.
 * That cell is placed U by V times along two step vectors taken from the copies, and every curve
 * goes into one output list.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;


namespace Parakeet
{
	public class TrilateralTilingII : GH_Component
	{
		public TrilateralTilingII() :
			base("Trilateral Tiling II", "TriTiling II", "Generates a Tiling (Grid) based on any irregular/regular Trilateral Curve (any Closed Polyline with 3 points and 3 edges)", "Parakeet", "Tiling")
		{ }

		protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
		{
			pManager.AddCurveParameter("Based Curve"	, "C"	, "Trilateral Base Curve (any Closed Polyline with 3 points and 3 edges)"	, GH_ParamAccess.item					);
			pManager.AddIntegerParameter("U Count"		, "U"	, "Number of repetitions in  U direction"									, GH_ParamAccess.item	, 2				);
			pManager.AddIntegerParameter("V Count"		, "V"	, "Number of repetitions in  V direction"									, GH_ParamAccess.item	, 2				);

		}


		protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
		{
			pManager.AddCurveParameter("Trilateral Tiling II", "TT", "Trilateral Tiling", GH_ParamAccess.list);
		}


		protected override void SolveInstance(IGH_DataAccess DA)
		{
			Time Time = new Time();
			if (!Time.TimeChecking()) {this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage()); return; }


			#region// Outputs



			#region//Inputs
			Curve[] Cvs				= new Curve[1];
			int Ucount				= 5;
			int Vcount				= 5;
		

			if (!DA.GetData(0	,ref Cvs[0]			)) return;
			if (!DA.GetData(1	,ref Ucount			)) return;
			if (!DA.GetData(2	,ref Vcount			)) return;
			#endregion



			Polyline pl			= new Polyline();
			Cvs[0].TryGetPolyline(out pl);
			var	STiles = new List<Curve>();
			// Any other shape skips the tiling and reports an error, and the empty list is still
			// set as output.
			if(pl != null && pl.GetSegments().Length ==3)
			{
				#region// CreateTris

				var Lines				= new Line[3];
				double[] Distances		= new double[3];
				Lines					= pl.GetSegments();
				for (int i = 0; i < 3; i++)
				{
					Distances[i]	=Lines[i].Length;
				}

				// Sorting the lengths with the lines as paired items orders the edges by length:
				// lengths 5, 3, 4 become 3, 4, 5, so Lines[0] is the shortest and Lines[2] the
				// longest.
				Array.Sort(Distances, Lines);
				Point3d[] pts			= new Point3d[4];

				// First Point
				pts[0]					= Lines[2].From;

				// Second Point
				double SDis1			= Lines[2].ClosestPoint(Lines[0].From, true).DistanceTo(Lines[0].From);
				double SDis2			= Lines[2].ClosestPoint(Lines[0].To, true).DistanceTo(Lines[0].To);


				// The shortest and longest edges share one vertex, whose distance to the longest
				// edge is zero, so taking the farther end of the shortest edge gives the vertex
				// opposite the longest edge; e.g. SDis1 0 and SDis2 2.4 choose Lines[0].To.
				if( SDis1  > SDis2)
				{
					pts[1]=Lines[0].From;
				}
				else
				{
					pts[1]=Lines[0].To;
				}

				// Third Point
				pts[2]					= Lines[2].To;
				pts[3]					= pts[0];


				var polyline			= new PolylineCurve(pts);

				Plane plane;
				polyline.TryGetPlane(out plane);
				var vec					= new Vector3d(Lines[2].ToX - Lines[2].FromX, Lines[2].ToY - Lines[2].FromY, Lines[2].ToZ - Lines[2].FromZ);
				// A quarter turn about the triangle normal makes the longest edge's direction an
				// in-plane perpendicular, which is used as the mirror plane normal.
				vec.Rotate(Math.PI/2,plane.Normal);

				var oppPoly				= polyline.DuplicateCurve();
				// The mirror plane passes through the edge midpoint and contains both the edge and
				// the triangle normal, so the copy is the triangle flipped over its longest edge.
				Transform T0			= Transform.Mirror(Lines[2].PointAt(.5), vec);

				oppPoly.Transform(T0);


				// Midpoints of the mirrored triangle's edge from the longest edge's start to the
				// mirrored vertex, and of its edge from there to the longest edge's end.
				var C					= oppPoly.DuplicateSegments()[0].PointAtNormalizedLength(.5);
				var B					= oppPoly.DuplicateSegments()[1].PointAtNormalizedLength(.5);
				var rot1				= polyline.DuplicateCurve();
				// A half turn about the plane normal through a point is a point reflection through
				// that point, applied to both triangles.
				rot1.Rotate(Math.PI,plane.Normal,C);

				var srot1				= oppPoly.DuplicateCurve();
				srot1.Rotate(Math.PI,plane.Normal,C);


				var rot2				= polyline.DuplicateCurve();

				rot2.Rotate(Math.PI,plane.Normal,B);
				var srot2				= oppPoly.DuplicateCurve();

				srot2.Rotate(Math.PI,plane.Normal,B);




				var T					= Transform.Translation(new Vector3d(oppPoly.DuplicateSegments()[0].PointAtEnd - polyline.DuplicateSegments()[0].PointAtEnd));
				var t1					= polyline.DuplicateCurve();
				t1.Transform(T);
				var t2					= oppPoly.DuplicateCurve();
				t2.Transform(T);

				// Both lattice steps are measured from the original opposite vertex; cell (i, j)
				// is offset by i*v1 + j*v2.
				var v1					= new Vector3d(srot1.DuplicateSegments()[1].PointAtEnd - polyline.DuplicateSegments()[0].PointAtEnd);
				var v2					= new Vector3d(srot2.DuplicateSegments()[0].PointAtStart - polyline.DuplicateSegments()[0].PointAtEnd);
				

				// Each cell adds eight curves, so U 2 and V 3 give 48; a count of zero or less
				// gives an empty list.
				for (int i = 0; i < Ucount; i++)
				{
					for (int j = 0; j < Vcount; j++)
					{
						var V = new Vector3d(0,0,0);
						V = v1*i+ v2*j;
						var Tile0 = polyline.DuplicateCurve();
						var Tile1 = oppPoly.DuplicateCurve();
						var Tile2 = rot1.DuplicateCurve();
						var Tile3 = srot1.DuplicateCurve();
						var Tile4 = rot2.DuplicateCurve();
						var Tile5 = srot2.DuplicateCurve();
						var Tile6 = t1.DuplicateCurve();
						var Tile7 = t2.DuplicateCurve();

						Tile0.Translate(V);
						Tile1.Translate(V);
						Tile2.Translate(V);
						Tile3.Translate(V);
						Tile4.Translate(V);
						Tile5.Translate(V);
						Tile6.Translate(V);
						Tile7.Translate(V);

						STiles.Add(Tile0);
						STiles.Add(Tile1);
						STiles.Add(Tile2);
						STiles.Add(Tile3);
						STiles.Add(Tile4);
						STiles.Add(Tile5);
						STiles.Add(Tile6);
						STiles.Add(Tile7);
					}
				}
				#endregion
			}
			else
			{
				this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Base Polygon Should Exactly Have 3 Points and 3 Edges");
			}

			#endregion

			#region// Sets(Including Conversion to IEnumerable)

			DA.SetDataList(0, STiles);



			#endregion
		}


		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Properties.Resources.tri_II;
			}
		}
		public override GH_Exposure Exposure
		{
			get
			{
				return GH_Exposure.quarternary;
			}
		}

		public override Guid ComponentGuid
		{
			get
			{
				return new Guid("63138ddc-1b35-409d-8365-6d7939f028cf");
			}
		}
	}
}
