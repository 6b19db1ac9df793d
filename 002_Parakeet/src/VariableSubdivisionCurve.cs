/*
 * Grasshopper component that approximates a curve with a polyline whose spacing follows curvature,
 * limited by a distance tolerance and a maximum edge count. It outputs the polyline's vertices in
 * order. Inputs are read first; then the polyline is split into segments and their end points are
 * collected.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
	public class VariableSubdivisionCurve : GH_Component
	{
		public VariableSubdivisionCurve() :
			base("Divide Curve Variable", "DivideVar", "Divides a curve based on Curvature with variable parameters", "Parakeet", "Curve")
		{ }

		protected override void RegisterInputParams(GH_InputParamManager pManager)
		{
			pManager.AddCurveParameter("Curve", "C", "Curve to divide", GH_ParamAccess.item);
			pManager.AddNumberParameter("Telorance", "T", "Maximum distance between generated points and curve", GH_ParamAccess.item, 0.0);
			pManager.AddNumberParameter("Max Edge Count", "ME", "Maximum segment count", GH_ParamAccess.item, 1000.0);
		}

		protected override void RegisterOutputParams(GH_OutputParamManager pManager)
		{
			pManager.AddPointParameter("Points", "P", "", GH_ParamAccess.list);
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			Time Time = new Time();
			// When the time check fails, only a warning is shown and nothing is output.
			if (!Time.TimeChecking()) { this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage()); return; }



			#region// Inputs
			Curve[] CV			= new Curve[1];
			double Telorance	= 0;
			double ME			= 0;

			// If any input read fails, the method returns without setting the output.
			if (!DA.GetData(0	,ref CV[0]		)) return;
			if (!DA.GetData(1	,ref Telorance	)) return;
			if (!DA.GetData(2	,ref ME			)) return;
			#endregion


			#region//Outputs
			var pts						= new List<Point3d>();
			var CrvSegments				= new List<Curve>();
			var plCrv					= new PolylineCurve();

			// Only tolerance and maximum count are passed; zero for other limits leaves them
			// unused, so bends get more points and straight runs fewer. The count becomes a
			// minimum edge length of the curve's length over ME, so there are at most ME edges.
			CrvSegments					= CV[0].ToPolyline(0, 0, 0.0, 0.0, 0.0, Telorance, CV[0].GetLength() / ME, 0.0, true).DuplicateSegments().ToList();



			// Taking only each segment's start avoids listing shared points twice.
			for (int i = 0; i < CrvSegments.Count; i++)
			{	
				pts.Add(CrvSegments[i].PointAtStart);
			}
			// The last segment's end completes the list, so n segments give n + 1 points; on a
			// closed curve this last point coincides with the first.
			pts.Add(CrvSegments[CrvSegments.Count - 1].PointAtEnd);
			#endregion
			
			#region// Sets(Including Conversion to IEnumerable)

			DA.SetDataList(0, pts);



			#endregion


		}


		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Properties.Resources._00_varsubcrv;
			}
		}
		public override GH_Exposure Exposure
		{
			get
			{
				return GH_Exposure.secondary;
			}
		}

		public override Guid ComponentGuid
		{
			get
			{
				return new Guid("b43dea70-b31c-40c4-98ca-dd2b68121a0b");
			}
		}
	}


}
