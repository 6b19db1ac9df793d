/*
 * Grasshopper component that extends one input surface along the sides picked by index, by a
 * single distance, either smoothly or linearly. The indices are processed in list order. Each
 * Extend call works on the result of the previous one, so the extensions add up and a repeated
 * index extends that side again.
 */
using System;
using System.Collections.Generic;

using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper;

namespace Parakeet
{
    public class ExtendSurface : GH_Component
    {
        public ExtendSurface()
          : base("Extend Surface", "ExtendSrf", "Extends a surface by specified edge and distance", "Parakeet", "Surface")
        {
        }


        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Base Surface", "B", "Surface to extend", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Edge indexes", "i", "Indices of surface edges for extention", GH_ParamAccess.list);
            pManager.AddNumberParameter("Extend Distance", "D", "Extend Distance", GH_ParamAccess.item, 1.0);
            pManager.AddBooleanParameter("Extend Type", "E", "Extend Type (True = Smooth, False= Linear)", GH_ParamAccess.item, true);
        }


        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Extended Surface", "S", "Extended Surface", GH_ParamAccess.item);
        }


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When the ArabesquePattern.Time check fails, its message is shown as a warning and
            // the solve returns with no output.
            ArabesquePattern.Time TCheck = new ArabesquePattern.Time();
            if (!TCheck.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TCheck.GetMessage()); return; }

            // Element 0 holds the current surface, and each extension step replaces it with the
            // extended surface.
            Surface[] out_surface = new Surface[1];
            List<int> boundaries = new List<int>();
            double extend_distance = 1;
            Boolean extend_smooth = true;

            if (!DA.GetData(0, ref out_surface[0])) { return; }
            if (!DA.GetDataList(1, boundaries)) { return; }
            if (!DA.GetData(2, ref extend_distance)) { return; }
            if (!DA.GetData(3, ref extend_smooth)) { return; }

            // The list order fixes the index mapping: 0 is East, 1 is North, 2 is South and 3 is
            // West.
            List<IsoStatus> directions = new List<IsoStatus>();
            directions.Add(IsoStatus.East);
            directions.Add(IsoStatus.North);
            directions.Add(IsoStatus.South);
            directions.Add(IsoStatus.West);


            foreach (int i in boundaries)
            {
                // Indices outside 0 to 3 and distances of zero or less are skipped without a
                // message. If no index qualifies, the input surface is output unchanged.
                if (i >=0 && i <= 3 && extend_distance > 0)
                {
                    out_surface[0] = out_surface[0].Extend(directions[i], extend_distance, extend_smooth);
                }
            }

            DA.SetData(0, out_surface[0]);

        }


        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Parakeet.Properties.Resources._00_extndsrf;
            }
        }


        public override Guid ComponentGuid
        {
            get { return new Guid("65960266-a93f-4297-8f34-e1ffb0cf94aa"); }
        }
    }
}
