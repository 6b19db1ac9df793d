/*
 * Grasshopper component that meshes a surface more finely where it bends away from the mesh.
 * SolveInstance samples a 4 by 4 grid of normalized parameters into a 3 by 3 quad mesh, then runs
 * Subdividie It times. Each pass adds surface points over faces that stray beyond the tolerance,
 * triangulates all points in UV space through delmesh, and lets LapMesh smooth and re-triangulate
 * SIt times. PptUV and Projectpt convert between 3D points and UV points that hold the parameters
 * in X and Y.
 */
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Geometry;
using Grasshopper.Kernel.Geometry.Delaunay;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace Parakeet
{
	public class VariableSubdivisionSurface : GH_Component
	{
		public VariableSubdivisionSurface() :
			base("Mesh Surface Variable ", "MeshSrfVar", "Creates a Mesh based on curvature of base surface (Larger mesh faces in flat areas)", "Parakeet", "Mesh")
		{ }
		protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
		{
			pManager.AddSurfaceParameter("Base Surface"	, "S"	, "Base Surface"												, GH_ParamAccess.item					);
			pManager.AddNumberParameter("Tolerance"		, "T"	, "Maximum deviation of mesh from surface"						, GH_ParamAccess.item	, 1.0					);
			pManager.AddIntegerParameter("Laplacian"	, "L"	, "Number of Laplacian smoothing iteration on each mesh vertex"	, GH_ParamAccess.item	, 5						);
			pManager.AddIntegerParameter("Iteration"	, "I"	, "Number of iterations"										, GH_ParamAccess.item	, 2						);

		}

		protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
		{
			pManager.AddMeshParameter("Mesh", "M", "Mesh", GH_ParamAccess.item);
		}

		protected override void SolveInstance(IGH_DataAccess DA)
		{
			#region//Warning
			Time Time = new Time();
			if (!Time.TimeChecking()) { this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning , Time.GetMessage()); return; }
			#endregion

			#region//Inputs

			#region//Inputs
			Surface[] Srfs			= new Surface[1];
			Mesh OMesh				= new Mesh();
			int It					= 0;
			int SIt					= 0;
			double Tlr				= 0.0;

			if (!DA.GetData(0	,ref Srfs[0]		)) return;
			if (!DA.GetData(1	,ref Tlr			)) return;
			if (!DA.GetData(2	,ref SIt			)) return;
			if (!DA.GetData(3	,ref It				)) return;
			#endregion

			#endregion

			#region//Process
			#region//Inputs
			var UInter				= new Interval(0.0, 1.0);
			var VInter				= new Interval(0.0, 1.0);
			var Pts					= new List<Point3d>();

			// Setting both domains to 0 to 1 lets the grid use fractions directly and keeps every
			// UV point from PptUV inside the unit square.
			Srfs[0].SetDomain(0,UInter);
			Srfs[0].SetDomain(1,VInter);
			Pts.Add(Srfs[0].PointAt(0.0,0.0));
			Pts.Add(Srfs[0].PointAt(1.0/3,0.0));
			Pts.Add(Srfs[0].PointAt(2.0/3,0.0));
			Pts.Add(Srfs[0].PointAt(1.0,0.0));

			Pts.Add(Srfs[0].PointAt(0.0,1.0/3));
			Pts.Add(Srfs[0].PointAt(1.0/3,1.0/3));
			Pts.Add(Srfs[0].PointAt(2.0/3,1.0/3));
			Pts.Add(Srfs[0].PointAt(1.0,1.0/3));

			Pts.Add(Srfs[0].PointAt(0.0,2.0/3));
			Pts.Add(Srfs[0].PointAt(1.0/3,2.0/3));
			Pts.Add(Srfs[0].PointAt(2.0/3,2.0/3));
			Pts.Add(Srfs[0].PointAt(1.0,2.0/3));

			Pts.Add(Srfs[0].PointAt(0.0,1.0));
			Pts.Add(Srfs[0].PointAt(1.0/3,1.0));
			Pts.Add(Srfs[0].PointAt(2.0/3,1.0));
			Pts.Add(Srfs[0].PointAt(1.0,1.0));
			// Vertices are stored row by row in v, so grid point (column c, row r) has index 4r +
			// c. Each quad below runs 4r + c, +1, +5, +4; e.g. the cell at column 2, row 1 is 6,
			// 7, 11, 10.
			OMesh.Vertices.AddVertices(Pts);

			OMesh.Faces.AddFace(new MeshFace(0,1,5,4));
			OMesh.Faces.AddFace(new MeshFace(1,2,6,5));
			OMesh.Faces.AddFace(new MeshFace(2,3,7,6));

			OMesh.Faces.AddFace(new MeshFace(4,5,9,8));
			OMesh.Faces.AddFace(new MeshFace(5,6,10,9));
			OMesh.Faces.AddFace(new MeshFace(6,7,11,10));

			OMesh.Faces.AddFace(new MeshFace(8,9,13,12));
			OMesh.Faces.AddFace(new MeshFace(9,10,14,13));
			OMesh.Faces.AddFace(new MeshFace(10,11,15,14));

			// With It at zero, the coarse quad mesh is output as it stands.
			for (int i = 0; i < It; i++)
			{
				OMesh=Subdividie(OMesh,Srfs[0],SIt,Tlr);
			}
			OMesh.Vertices.CombineIdentical(true,true);
			OMesh.Normals.ComputeNormals();
			OMesh.UnifyNormals();
			var SMesh				= new Mesh();

			SMesh.Vertices.AddVertices(OMesh.Vertices);
			SMesh.Faces.AddFaces(OMesh.Faces);
			#endregion
			#endregion
			#region//Sets
			DA.SetData(0, SMesh);
			#endregion

		}


		#region//Methods
		/// <summary>
		/// Keeps every current vertex and appends the surface point over each face that deviates by
		/// more than Tlr. A large tolerance therefore adds nothing, and the pass only
		/// re-triangulates and smooths.
		/// </summary>
		public Mesh  Subdividie(Mesh m,Surface srf, int Itr, double Tlr)
		{
			var MdPts		= new List<Point3d>();
			MdPts.AddRange(m.Vertices.ToPoint3dArray());
			for (int i = 0; i < m.Faces.Count; i++)
			{
				if(Dis(m.Faces[i],m,srf) > Tlr)MdPts.Add(Center(m.Faces[i],m,srf));
			}
			// The triangulation is built on UV points and its vertices are then swapped for the 3D
			// points, which relies on vertex i of the triangulation matching input point i.
			Mesh msh		= delmesh(PptUV(MdPts,srf),0.0);
			msh.Vertices.Clear();
			msh.Vertices.AddVertices(MdPts);
			for (int i = 0; i < Itr; i++)
			{
				msh=LapMesh(msh,srf);
			}
			return msh;
	

		}
		public Mesh LapMesh(Mesh m, Surface srf)
		{
			var vts				= new List<int>();
			var pts				= new List<Point3d>();
			var Opts			= new List<Point3d>();

			// Vertices on naked edges keep their position, so the boundary stays fixed.
			bool[] ol			= m.GetNakedEdgePointStatus();
			Point3d  po			=  new Point3d();
			Point3d pt			= new Point3d();

			for (int i = 0; i<= m.Vertices.Count-1; i ++)
			{
				if (ol[i]  == false)
				{
					vts.AddRange(m.Vertices.GetConnectedVertices(i));

					// An interior vertex moves to the average of its connected vertices;
					// neighbours at (0,0), (2,0), (2,2), (0,2) give (1,1).
					for (int j = 0; j <= vts.Count -1; j++)
					{
						po				+= m.Vertices[vts[j]];
					}
					pt				= new Point3d(po/vts.Count);
					pts.Add(pt);
				}
				else
				{
					pts.Add(m.Vertices[i]);

				}
				// Both the neighbour list and the running sum are reset so the next vertex starts
				// from zero.
				vts.Clear();
				po	= new Point3d();

			}
			
			// The averaged points can leave the surface, so they are mapped to their closest UV
			// points, triangulated there, and placed back on the surface at those parameters.
			var	OMesh				= delmesh(PptUV(pts,srf),0.0);
			OMesh.Vertices.Clear();
			OMesh.Vertices.AddVertices(Projectpt(PptUV(pts,srf),srf));
			pts.Clear();
			Opts.Clear();
			vts.Clear();
			return OMesh;
		} 
		/// <summary>
		/// Returns each point's closest surface parameters as (u, v, 0), in input order.
		/// </summary>
		public List<Point3d> PptUV(List<Point3d> Lpt, Surface srf)
		{
			var UVpts			= new List<Point3d>();
			for (int i = 0; i < Lpt.Count; i++)
			{
				double u		=0;
				double v		=0;
				srf.ClosestPoint(Lpt[i],out u , out v);

				UVpts.Add(new Point3d(u,v,0));
			}
			return UVpts;
		}
		public List<Point3d> Projectpt(List<Point3d> Lpt, Surface srf)
		{
			var UVpts			= new List<Point3d>();
			for (int i = 0; i < Lpt.Count; i++)
			{
				UVpts.Add(srf.PointAt(Lpt[i].X ,Lpt[i].Y));
			}
			return UVpts;
		}
		/// <summary>
		/// Averages the face's three or four vertices and returns the distance from that centroid
		/// to its closest surface point; e.g. corners (0,0,0), (3,0,0), (0,3,0) average to (1,1,0),
		/// and a surface point at (1,1,0.4) gives 0.4.
		/// </summary>
		public double Dis(MeshFace mf, Mesh m, Surface srf)
		{
			var pts				= new List<Point3d>();
			pts.Add(m.Vertices[mf.A]);
			pts.Add(m.Vertices[mf.B]);
			pts.Add(m.Vertices[mf.C]);
			if(mf.IsQuad)
			{
				pts.Add(m.Vertices[mf.D]);
			}
			var Cnt				= new Point3d(0,0,0);
			for (int i = 0; i < pts.Count; i++)
			{
				Cnt				+= pts[i];
			}
			Point3d	Ocnt		= new Point3d();
			Ocnt				= Cnt/pts.Count;
			double u			= 0.0;
			double v			= 0.0;
			srf.ClosestPoint(Ocnt,out u,out v );
			Point3d Oncnt		= new Point3d();
			Oncnt				= srf.PointAt(u,v);
			return  Oncnt.DistanceTo(Ocnt);
		}
		public Point3d Center(MeshFace mf, Mesh m, Surface srf)
		{
			var pts				= new List<Point3d>();
			pts.Add(m.Vertices[mf.A]);
			pts.Add(m.Vertices[mf.B]);
			pts.Add(m.Vertices[mf.C]);
			if(mf.IsQuad)
			{
				pts.Add(m.Vertices[mf.D]);
			}
			var Cnt				= new Point3d(0,0,0);
			for (int i = 0; i < pts.Count; i++)
			{
				Cnt				+= pts[i];
			}
			Point3d	Ocnt		= new Point3d();
			Ocnt				= Cnt/pts.Count;
			double u			= 0.0;
			double v			= 0.0;
			srf.ClosestPoint(Ocnt,out u,out v );
			Point3d Oncnt		= new Point3d();
			Oncnt				= srf.PointAt(u,v);
			return  Oncnt;
		}
		/// <summary>
		/// Only X and Y of each point are used, and jtr is passed unchanged to both Grasshopper
		/// Delaunay solver calls.
		/// </summary>
		public Mesh delmesh(List<Point3d> delpts, double jtr)
		{
			Node2List nl		= new  Node2List();
			for (int i = 0; i < delpts.Count; i++)
			{
				nl.Append(new Node2(delpts[i].X,delpts[i].Y));
			}
			var m				= new Mesh();
			List<Face> fcs		= new List<Face>();

			fcs				= Solver.Solve_Faces(nl,jtr);
			m					= Solver.Solve_Mesh(nl,jtr,ref fcs);
			return m;
		}
		#endregion
		protected override System.Drawing.Bitmap Icon
		{
			get
			{
				return Properties.Resources._00_VarMeshsrf;
			}
		}

		public override Guid ComponentGuid
		{
			get
			{
				return new Guid("3d0b602f-ca23-4624-a8f9-b3eb0c459d35");
			}
		}
	}
}
