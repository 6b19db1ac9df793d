/*
 * Maps curves drawn over a source surface onto a grid of patches cut from a target surface,
 * producing one copy of every curve on every patch. Both surfaces are reparameterised to [0, 1] in
 * u and v. This lets parameters found on the source by closest point be evaluated directly on each
 * patch. Patches are built first, then each patch receives each curve in input order, so the
 * output is grouped by patch.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Parakeet
{
  public class MapToSurface : GH_Component
  {
    public MapToSurface()
      : base("Map To Surface", "MapToSrf", "map a Curve onto a Surface", "Parakeet", "Surface")
    {
    }

    protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
    {
      pManager.AddCurveParameter("Curves", "C", "Curves to map", GH_ParamAccess.list);
      pManager.AddSurfaceParameter("Source Surface", "S", "Surface to map curves from", GH_ParamAccess.item);
      pManager.AddSurfaceParameter("Target Surface", "T", "Surface to map curves onto", GH_ParamAccess.item);
      pManager.AddIntegerParameter("U Subdivision", "U", "Number of Curve repetition in U direction", GH_ParamAccess.item, 10);
      pManager.AddIntegerParameter("V Subdivision", "V", "Number of Curve repetition in V direction", GH_ParamAccess.item, 10);
      
    }

    protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
    {
      pManager.AddCurveParameter("Mapped Curves", "C", "Mapped Curves", GH_ParamAccess.list);
    }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time MyTime = new ArabesquePattern.Time();
            if (!MyTime.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, MyTime.GetMessage());
            }
            else
            {



                List<Curve> Crvs = new List<Curve>();
                Surface[] ScrSrf = new Surface[1];
                Surface[] TrgSrf = new Surface[1];
                int Ucoef = 10;
                int Vcoef = 10;


                if (!DA.GetDataList(0, Crvs)) { return; }
                if (!DA.GetData(1, ref ScrSrf[0])) { return; }
                if (!DA.GetData(2, ref TrgSrf[0])) { return; }
                if (!DA.GetData(3, ref Ucoef)) { return; }
                if (!DA.GetData(4, ref Vcoef)) { return; }



                // The target is rebuilt as degree 3 with 15 × 15 control points before being cut
                // into patches.
                Surface TrgSrfTemp = TrgSrf[0].Rebuild(3, 3, 15, 15);
                List<Curve> TrimCrvs = new List<Curve>();
                List<Curve> ReadyCrvs = new List<Curve>();
                List<Curve> FinCrvs = new List<Curve>();
                List<Point3d> Pts = new List<Point3d>();
                List<Point3d> Pts1 = new List<Point3d>();

                Interval Cf = new Interval(0, 1);
                ScrSrf[0].SetDomain(0, Cf);
                ScrSrf[0].SetDomain(1, Cf);
                TrgSrfTemp.SetDomain(0, Cf);
                TrgSrfTemp.SetDomain(1, Cf);

                List<Surface> Fin = new List<Surface>();
                // Ucoef and Vcoef give the patch count in each direction. A zero count makes its
                // step infinite, so the loops below make no patches and the output is empty.
                double Step = (1.0 / (Ucoef * 1.0));
                double Step1 = (1.0 / (Vcoef * 1.0));
                // The slack (0.01, or half a step if smaller) lets the last step run despite
                // rounding. With Ucoef=10 the patches span [0,0.1] through [0.9,1.0].
                for (double p = Step; p <= (1.00 + Math.Min(0.01, Step / 2)); p = p + Step)
                {
                    for (double q = Step1; q <= (1.00 + Math.Min(0.01, Step1 / 2)); q = q + Step1)
                    {
                        // Each patch covers [p − Step, p] × [q − Step1, q] of the rebuilt target
                        // and is renormalised to [0, 1]; patches are stored with q varying
                        // fastest.
                        Surface patch = TrgSrfTemp.Trim(new Interval(p - Step, p), new Interval(q - Step1, q));
                        patch.SetDomain(0, Cf);
                        patch.SetDomain(1, Cf);
                        Fin.Add(patch);


                    }
                }
                foreach (Surface patch in Fin)
                {
                    for (int i = 0; i < Crvs.Count; i++)
                    {
                        
                        // For a degree-1 curve the Greville points are its vertices, so a polyline
                        // is mapped vertex by vertex.
                        Pts1.AddRange(Crvs[i].ToNurbsCurve().GrevillePoints());


                        foreach (Point3d pt in Pts1)
                        {
                            // ClosestPoint returns source parameters in [0, 1], and evaluating the
                            // patch at them places the point proportionally. For example, (0.25,
                            // 0.5) on the patch over [0.3, 0.4] × [0.6, 0.7] lands at (0.325,
                            // 0.65) of the rebuilt target.
                            ScrSrf[0].ClosestPoint(pt, out double u, out double v);

                            Pts.Add(patch.PointAt(u, v));

                        }
                        // Polylines stay straight between mapped vertices; other curves are
                        // interpolated on the patch through the mapped points with tolerance 0.1.
                        if (Crvs[i].IsPolyline())
                        {
                            TrimCrvs.Add(new PolylineCurve(Pts));
                        }
                        else
                        {
                            TrimCrvs.Add(patch.InterpolatedCurveOnSurface(Pts, 0.1));
                        }
                        // The per-curve buffers are cleared so each mapped curve uses only its own
                        // points. ReadyCrvs gathers the curves of one patch before they join
                        // FinCrvs.
                        Pts1.Clear();
                        ReadyCrvs.AddRange(TrimCrvs);
                        TrimCrvs.Clear();
                        Pts.Clear();

                    }
                    FinCrvs.AddRange(ReadyCrvs);
                    ReadyCrvs.Clear();


                }
                var Crv = FinCrvs;
                DA.SetDataList(0, Crv);


            }
        }
    

    protected override System.Drawing.Bitmap Icon
    {
      get
      {
                return Properties.Resources._00_mapsurf;
            }
    }
    public override Guid ComponentGuid
    {
      get { return new Guid("389a9331-eb25-47c7-866e-a185cada6820"); }
    }
  }
}
