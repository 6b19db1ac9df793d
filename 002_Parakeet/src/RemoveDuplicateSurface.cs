using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Parakeet.Properties;
using static Parakeet.ArabesquePattern;

namespace Parakeet
{
    /// <summary>
    /// Creates an instance of a component
    /// </summary>
    public class RemoveDuplicateSurface : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the RemoveDuplicateSurface class.
        /// </summary>
        public RemoveDuplicateSurface()
            : base("RemoveDuplicateSurface", "RemoveDupSrf",
                "Removes identical Surfaces from a List",
                "Parakeet", "Surface")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surfaces", "S", "Surfaces to clean", GH_ParamAccess.list);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        /// <param name="pManager">The Parameter list to add the parameters to.</param>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surfaces", "S", "Unique surfaces", GH_ParamAccess.list);
            pManager.AddIntegerParameter("Unique Surfaces indexes", "Si", "Indexes of unique surfaces in input list", GH_ParamAccess.list);
        }

        /// <summary>
        /// Called Each time the Component recalculates its outputs. This is the core of the component
        /// and the most important part of the computation of the computable instance in GH.
        /// </summary>
        /// <param name="DA">The Data Access instance in which we store Input and get buffered Output.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The validity-period check runs before any input is read. If it fails, the component
            // shows a warning and returns with both outputs left empty.
            Time timeclass = new Time();
            if (!timeclass.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, timeclass.GetMessage());
                return;
            }

            List<Surface> inputsrf = new List<Surface>();
            List<Surface> uniquesrf = new List<Surface>();
            List<int> indexlist = new List<int>();
            // With no surfaces connected, the component returns here and sets neither output.
            if (!DA.GetDataList(0, inputsrf)) { return; }

            // This one set holds the five sample points of each surface as a single entry, so each
            // surface is checked against the whole point sets of all earlier surfaces.
            HashSet<Tuple<Point3d, Point3d, Point3d, Point3d, Point3d>> mainpointlist = new HashSet<Tuple<Point3d, Point3d, Point3d, Point3d, Point3d>>();
            List<Point3d> pt1srf = new List<Point3d>();
            List<Point3d> pt2srf = new List<Point3d>();
            List<Point3d> pt3srf = new List<Point3d>();
            List<Point3d> pt4srf = new List<Point3d>();
            List<Point3d> pt5srf = new List<Point3d>();

            List<Surface> unqsrf = new List<Surface>();
            List<int> unqsrfindex = new List<int>();



            foreach (var inputitem in inputsrf)
            {
                // Both domains are set to 0..1 on a copy of each input surface, so the same parameters
                // sample the same fractions of every surface whatever its original domain.
                Surface srf = inputitem == null ? null : (Surface)inputitem.Duplicate();
                if (srf == null)
                {
                    pt1srf.Add(Point3d.Unset);
                    pt2srf.Add(Point3d.Unset);
                    pt3srf.Add(Point3d.Unset);
                    pt4srf.Add(Point3d.Unset);
                    pt5srf.Add(Point3d.Unset);
                    continue;
                }
                Interval domain = new Interval(0, 1);
                srf.SetDomain(0, domain);
                srf.SetDomain(1, domain);

                // Five points along the parameter diagonal stand in for the whole surface.
                // Surfaces that match at these five points count as identical.
                pt1srf.Add(srf.PointAt(1, 1));
                pt2srf.Add(srf.PointAt(0, 0));
                pt3srf.Add(srf.PointAt(0.25, 0.25));
                pt4srf.Add(srf.PointAt(0.50, 0.50));
                pt5srf.Add(srf.PointAt(0.85, 0.85));
             

            }

            // Loop indexes line up with inputsrf, since exactly one point per surface went into
            // each list.
            for (int i = 0; i < pt1srf.Count; i++)
            {
                // A surface is kept only if its five points together are new; null items are
                // skipped. Point3d compares exact coordinates, so no tolerance applies. The first
                // of several matching surfaces is the one kept.
                if (inputsrf[i] != null && mainpointlist.Add(Tuple.Create(pt1srf[i], pt2srf[i], pt3srf[i], pt4srf[i], pt5srf[i])))
                {
                    unqsrf.Add(inputsrf[i]);
                    unqsrfindex.Add(i);
                }

                
            }
         
            uniquesrf = unqsrf;
            indexlist = unqsrfindex;

            // The two outputs run in parallel: the surface at output position k came from the
            // input index at position k.
            DA.SetDataList(0, uniquesrf);
            DA.SetDataList(1, indexlist);


        }

        /// <summary>
        /// Provides an Icon for the component.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources._00_dupsrf;
            }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("0c9d5c70-2c48-426b-b49a-1ad1bd525708"); }
        }
    }
}
