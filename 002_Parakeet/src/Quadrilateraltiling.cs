/*
 * Tiles the plane with copies of one quadrilateral. Half turns of the input about its edge
 * midpoints give neighbours that share those edges, and three such copies plus the original form a
 * cell repeated U by V times. The cell offsets are read from vertices of the turned copies, so the
 * input's vertex order decides which edges are used. Input that does not resolve to a four-segment
 * polyline gives an error and no output.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
	public class Quadrilateraltiling : GH_Component
	{
		public Quadrilateraltiling()
		  : base("Quadrilateral Tiling", "QuadTiling",
			  "Generates a Tiling (Grid) based on any irregular/regular Quadrilateral Curve (any Closed Polyline with 4 points and 4 edges)",
			  "Parakeet", "Tiling")
		{
		}

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddCurveParameter("Based Curve", "C", "Quadrilateral Base Curve (any Closed Polyline with 4 points and 4 edges)", GH_ParamAccess.item);
			pManager.AddIntegerParameter("U Count", "U", "Number of repetitions in  U direction", GH_ParamAccess.item, 5);
			pManager.AddIntegerParameter("V Count", "V", "Number of repetitions in  V direction", GH_ParamAccess.item, 5);
		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddCurveParameter("Quadrilateral Tiling", "QT", "Quadrilateral Tiling", GH_ParamAccess.list);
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
				Curve[] baseCrv = new Curve[1];

				int uCount = 5;
				int vCount = 5;




				if (!DA.GetData(0, ref baseCrv[0])) return;
				if (!DA.GetData(1, ref uCount)) return;
				if (!DA.GetData(2, ref vCount)) return;
				Polyline basePol;
				baseCrv[0].TryGetPolyline(out basePol);
				//only quad is allowed
				Polyline cur1, cur2;

				List<Curve> resultLines = new List<Curve>();
				// Only a polyline with exactly four segments goes on; anything else falls to the
				// error branch.
				if (basePol != null && basePol.GetSegments().Length == 4)
				{
					Line[] basecrv = new Line[4];
					basecrv = basePol.GetSegments();

					Plane plane;
					// The half turns below use this plane's normal, which keeps every copy in the
					// curve's own plane.
					baseCrv[0].TryGetPlane(out plane);

					Curve base1 = baseCrv[0].DuplicateCurve();
					// For a unit square traced (0,0),(1,0),(1,1),(0,1), segment 2 has midpoint
					// (0.5,1). The half turn maps (x,y) to (1−x, 2−y), so base1 is the square
					// directly above.
					base1.Rotate(Math.PI, plane.Normal, basecrv[2].PointAt(0.5));
					base1.TryGetPolyline(out cur1);
					var crv1 = new Line[4];
					crv1 = cur1.GetSegments();

					Curve base2 = baseCrv[0].DuplicateCurve();
					// In the unit-square example, the midpoint of segment 1 is (1,0.5), so base2
					// is the square to the right.
					base2.Rotate(Math.PI, plane.Normal, basecrv[1].PointAt(0.5));
					base2.TryGetPolyline(out cur2);
					Line[] crv2 = new Line[4];
					crv2 = cur2.GetSegments();

					Curve base3 = base2.DuplicateCurve();
					// base3 is base2 turned about the midpoint of its own first segment; in the
					// example it fills the square from (1,1) to (2,2), which completes a 2×2
					// block.
					base3.Rotate(Math.PI, plane.Normal, crv2[0].PointAt(0.5));

					// In the unit-square example, Vec1 = (0,2) and Vec2 = (2,0), which are the
					// block's two steps.
					Vector3d Vec1 = crv1[0].To - basecrv[0].From; //first item for row
					Vector3d Vec2 = crv2[2].To - basecrv[0].From;




					// The outer loop steps by Vec1 U times and the inner loop steps by Vec2 V
					// times, giving 4*U*V curves. A zero or negative count still sets an empty
					// list.
					for (int ii = 0; ii < uCount; ii++)
					{
						for (int i = 0; i < vCount; i++)
						{

							Vector3d vector = new Vector3d(0, 0, 0);

							vector = new Vector3d((Vec1 * ii) + (Vec2 * i)); //get move vector
							// Fresh duplicates for each cell keep the four template curves unmoved
							// between iterations.
							Curve Base1 = baseCrv[0].DuplicateCurve();
							Curve Base2 = base1.DuplicateCurve();
							Curve Base3 = base2.DuplicateCurve();
							Curve Base4 = base3.DuplicateCurve();

							Base1.Translate(vector);// move
							Base2.Translate(vector);
							Base3.Translate(vector);
							Base4.Translate(vector);


							resultLines.Add(Base1);
							resultLines.Add(Base2);
							resultLines.Add(Base3);
							resultLines.Add(Base4);


						}
					}
					DA.SetDataList(0, resultLines);
				}
				else
				{
					this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Base Polygon Should Exactly Have 4 Points and 4 Edges");
				}
			}
		}

		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Parakeet.Properties.Resources.quad_NEW;
			}
		}

		public override GH_Exposure Exposure => GH_Exposure.quarternary;

		public override Guid ComponentGuid
		{
			get { return new Guid("6e9ad513-b26f-415f-b281-c49512c23a58"); }
		}
	}
}
