/*
 * Splits one Brep along the edges given by index, using RhinoCommon's UnjoinEdges, and outputs the
 * resulting pieces as a list.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace Parakeet
{
    public class UnjoinBrepFaces : GH_Component
    {
        public UnjoinBrepFaces() : base("Unjoin Brep Faces", "Unjoin Brep",
            "explodes a Brep from some specific edges",
            "Parakeet", "Surface")
        { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Brep to explode", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Brep Edge Indices", "EI", "Indices of Brep edges that the explosion occures from there ", GH_ParamAccess.list);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("Brep", "B", "Brep to explode", GH_ParamAccess.list);
        }
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Check Time limit and if expires active 'return'
            ArabesquePattern.Time TimeLimit = new ArabesquePattern.Time();
            if (!TimeLimit.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, TimeLimit.GetMessage());
                return;
            }
            // A one-element array lets GetData fill the Brep through a ref to the array slot.
            Brep[] brep = new Brep[1];
            List<int> edgeIDs = new List<int>();

            if (!DA.GetData(0, ref brep[0])) return;
            // The component also stops when no edge indices are supplied, so some edges must be
            // given.
            if (!DA.GetDataList(1, edgeIDs)) return;

            Brep[] ExplodedBoreps = brep[0].UnjoinEdges(edgeIDs);
            DA.SetDataList(0, ExplodedBoreps);

        }
        protected override System.Drawing.Bitmap Icon =>
            Properties.Resources.Unjoinbrepface1;
        /// <summary>
        /// This GUID identifies the component in saved definitions, so it must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("d8dddca3-5f3a-4221-ad96-1cb557244e0c");
    }
}
