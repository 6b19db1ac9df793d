/*
 * Draws contour segments across a mesh from one scalar value per vertex, using the marching
 * squares case table. For each face, the four corner values are tested against the threshold, the
 * resulting bits form a case number from 0 to 15, and a switch picks which pairs of edge midpoints
 * to join with line segments. Faces are handled independently, so the output is a flat list of
 * unjoined segments, and neighbouring faces meet at the midpoints of their shared edges. Avg,
 * GetState and Round supply the midpoints, case numbers and corner bits.
 */
using System;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using System.Collections.Generic;
using System.Linq;

namespace Parakeet
{
    public class MarchingSquare : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the MarchingSquare class.
        /// </summary>
        public MarchingSquare()
          : base("Marching Square Pattern", "MarchingS",
              "Generates a contouring pattern based on a Mesh \n "+
              "Marching squares is a computer graphics algorithm that generates contours for a two - dimensional scalar field ",
              "Parakeet", "Pattern Generation")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Base Mesh", "M", "Base Mesh", GH_ParamAccess.item);
            // Values are looked up by vertex index, so the list needs at least one entry per mesh
            // vertex, in vertex order; a shorter list makes the lookups below throw.
            pManager.AddNumberParameter("VertexValues", "VV", "Set a Value(number) for each Vertex {between 0~1}",GH_ParamAccess.list);
            pManager.AddNumberParameter("Threshold", "T", "Threshold (Iso Parameter)", GH_ParamAccess.item, 0.5);

        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Pattern Curves", "P", "Pattern Curves", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, time.GetMessage());
                return;
            }
            // These defaults are replaced by the inputs, and the solve ends without output if any
            // input cannot be read.
            Mesh M = new Mesh();
            List<double> VV = new List<double>();
            double T = 0.5;
            if (!DA.GetData(0, ref M)) return;
            if (!DA.GetDataList(1, VV)) return;
            if (!DA.GetData(2, ref T)) return;
            var faces = new List<MeshFace>();
            var vertices = new List<Point3d>();
            var orgCrvs = new List<Line>();
            // Face corners are vertex indices into vertices, which holds the mesh vertices as
            // double-precision points in the same order.
            faces.AddRange(M.Faces);
            vertices.AddRange(M.Vertices.ToPoint3dArray ());

            for (int i = 0; i < faces.Count; i++)
            {
                // Taking the corners in the order A, B, C, D gives bits worth 8, 4, 2 and 1. For a
                // triangle face, D repeats C, so d always equals c there.
                int Va = Round(VV[faces[i].A], T);
                int Vb = Round(VV[faces[i].B], T);
                int Vc = Round(VV[faces[i].C], T);
                int Vd = Round(VV[faces[i].D], T);
                // Example with T = 0.5: corner values 0.9, 0.2, 0.1 and 0.3 give the bits 1, 0, 0,
                // 0 and state 8.
                var state = GetState(Va, Vb, Vc, Vd);

                // Segments end at edge midpoints, not at interpolated crossings. A state and its
                // complement (15 minus the state) separate the same corners, so they draw the same
                // segment: 1 and 14, 2 and 13, 3 and 12, 4 and 11, 6 and 9, 7 and 8.
                switch (state)
                {
                    case 1:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].C], vertices[faces[i].D]), 
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;

                    case 2:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].B], vertices[faces[i].C]), 
                                            Avg(vertices[faces[i].C], vertices[faces[i].D])));
                        break;

                    case 3:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].B], vertices[faces[i].C]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;

                    case 4:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].B], vertices[faces[i].C])));
                        break;

                    // State 5 (B and D above the threshold) is a saddle and is drawn as two
                    // segments, one cutting off corner A and one cutting off corner C.
                    case 5:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].B], vertices[faces[i].C]),
                                            Avg(vertices[faces[i].C], vertices[faces[i].D])));
                        break;

                    case 6:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].C], vertices[faces[i].D])));
                        break;
                    case 7:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;
                    case 8:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;
                    case 9:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].C], vertices[faces[i].D])));
                        break;
                    // State 10 (A and C above the threshold) is the other saddle, and its two
                    // segments cut off corners B and D.
                    case 10:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].B], vertices[faces[i].C])));
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].C], vertices[faces[i].D]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;
                    case 11:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].A], vertices[faces[i].B]),
                                            Avg(vertices[faces[i].B], vertices[faces[i].C])));
                        break;
                    case 12:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].B], vertices[faces[i].C]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;
                    case 13:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].B], vertices[faces[i].C]),
                                            Avg(vertices[faces[i].C], vertices[faces[i].D])));
                        break;
                    case 14:
                        orgCrvs.Add(new Line(Avg(vertices[faces[i].C], vertices[faces[i].D]),
                                            Avg(vertices[faces[i].D], vertices[faces[i].A])));
                        break;
                    // In states 0 and 15 every corner is on the same side of the threshold, so no
                    // segment is drawn.
                    default:
                        break;

                }
            }

            DA.SetDataList(0, orgCrvs);
        }
        public Point3d Avg(Point3d p1, Point3d p2)
        {
            Point3d p = p1*0.5 + p2*0.5;
            return p;
        }
        /// <summary>
        /// Packs four bits into a case number; for example, a=1, b=0, c=1, d=1 gives 8 + 2 + 1 =
        /// 11.
        /// </summary>
        public int GetState(int a, int b, int c, int d)
        {
            return a * 8 + b * 4 + c * 2 + d;
        }

        /// <summary>
        /// Returns 1 only when V is strictly above the threshold, so a value equal to it counts as
        /// 0; for example, V = 0.5 with C = 0.5 gives 0.
        /// </summary>
        public int Round(double V, double C)
        {
            if (V > C) return 1;
            else return 0;
        }
        protected override System.Drawing.Bitmap Icon => Properties.Resources.MarchingSquare;
        /// <summary>
        /// Places the component in the fourth section of its panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;
        /// <summary>
        /// Saved definitions refer to the component by this GUID, so it must stay unchanged.
        /// </summary>
        public override Guid ComponentGuid => new Guid("2381c38f-8afb-46bc-a9d8-e88ec128367d");
    }
}
