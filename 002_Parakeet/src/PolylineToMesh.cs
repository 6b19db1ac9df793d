/*
 * Turns each closed polyline curve into a mesh. For a positive thickness it builds a solid by
 * copying that mesh straight down the world Z axis and stitching quad walls between the two
 * outlines. Curves that are null, are not polylines, have fewer than four points or produce no
 * faces are skipped without a message. The output list can therefore be shorter than the input,
 * and its indexes need not match.
 */
using System;
using System.Collections.Generic;
using static Parakeet.ArabesquePattern;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    /// <summary>
    /// Converts closed polylines to meshes. Optionally extrudes by a thickness amount.
    /// </summary>
    public class PolylineToMesh : GH_Component
    {
        public PolylineToMesh()
          : base("Polyline To Mesh", "Poly2Mesh",
                "Converts closed polylines to meshes. Optionally extrudes them by a thickness.",
                "Parakeet", "Mesh")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Polylines", "P", "Closed polylines to convert", GH_ParamAccess.list);
            pManager.AddNumberParameter("Thickness", "T", "Extrusion thickness (0 = flat mesh)", GH_ParamAccess.item, 0.0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Meshes", "M", "Resulting meshes", GH_ParamAccess.list);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            List<Curve> curves = new List<Curve>();
            double thickness = 0.0;

            if (!DA.GetDataList(0, curves)) return;
            if (!DA.GetData(1, ref thickness)) return;

            List<Mesh> meshes = new List<Mesh>();

            foreach (var crv in curves)
            {
                if (crv == null) continue;

                if (!crv.TryGetPolyline(out Polyline pl))
                {
                    continue;
                }
                // Four points is the smallest closed polyline, a triangle whose last point repeats
                // the first.
                if (pl == null || pl.Count < 4)
                {
                    continue;
                }

                // Close the polyline if needed
                Polyline closedPl = new Polyline(pl);
                // An open polyline gets its first point appended, because vertCount below assumes
                // the last point duplicates the first.
                if (!closedPl.IsClosed)
                    closedPl.Add(closedPl[0]);

                Mesh mesh = Mesh.CreateFromClosedPolyline(closedPl);
                if (mesh == null || mesh.Faces.Count == 0)
                {
                    continue;
                }

                // Extrude downwards
                if (thickness > 0.0)
                {
                    // Zero or negative thickness takes the else branch and returns the flat mesh.
                    // Extrusion always runs along −Z, whatever plane the polyline lies in.
                    Mesh topFace = mesh.DuplicateMesh();
                    topFace.Translate(new Vector3d(0, 0, -thickness));

                    // Flip offset cap normals so they point outward
                    topFace.Flip(true, true, true);

                    // Stitch side walls between the original and offset caps
                    Mesh sides = new Mesh();
                    // For a closed square stored as five points, vertCount is 4: vertices 0–3 are
                    // the original outline and 4–7 its lowered copy.
                    int vertCount = closedPl.Count - 1; // unique perimeter points

                    // Original perimeter verts
                    for (int i = 0; i < vertCount; i++)
                        sides.Vertices.Add(closedPl[i]);

                    // Offset perimeter verts
                    for (int i = 0; i < vertCount; i++)
                        sides.Vertices.Add(new Point3d(
                            closedPl[i].X,
                            closedPl[i].Y,
                            closedPl[i].Z - thickness));

                    for (int i = 0; i < vertCount; i++)
                    {
                        // next wraps to 0 on the last edge; for vertCount 4, i = 3 adds the quad
                        // 3, 0, 4, 7, which closes the wall loop.
                        int next = (i + 1) % vertCount;
                        sides.Faces.AddFace(i, next, vertCount + next, vertCount + i);
                    }
                    sides.Normals.ComputeNormals();

                    // The three parts are appended without welding, so each outline vertex appears
                    // separately in a cap and in the walls.
                    Mesh combined = new Mesh();
                    combined.Append(mesh);    // original cap
                    combined.Append(topFace); // offset cap
                    combined.Append(sides);   // walls
                    combined.Normals.ComputeNormals();
                    // Compact removes vertices and other elements that no face uses.
                    combined.Compact();
                    meshes.Add(combined);
                }
                else
                {
                    meshes.Add(mesh);
                }
            }

            // Meshes are emitted in input order, with skipped curves left out.
            DA.SetDataList(0, meshes);
        }

        protected override System.Drawing.Bitmap Icon => Properties.Resources.polylinetomesh24;
        public override Guid ComponentGuid => new Guid("C9EBAF68-0DEF-4F2A-5B8C-6EDF9A7D0B14");
    }
}
