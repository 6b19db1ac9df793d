using System;
using System.Collections.Generic;
using Grasshopper.Kernel;

namespace Parakeet
{
    /// <summary>
    /// Searches for a keyword inside a list of strings and returns a bool (found?)
    /// plus the list of matching strings.
    /// </summary>
    public class TextSearch : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the TextSearch class.
        /// </summary>
        public TextSearch()
          : base("Text Search", "TxtSearch",
            "Searches for a keyword in a list of strings and returns matched items.",
            "Parakeet", "Util")
        { }

        /// <summary>Registers all the input parameters for this component.</summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // Null or empty entries in this list are never matched.
            pManager.AddTextParameter("Texts", "T",
                "List of strings to search through", GH_ParamAccess.list);
            pManager.AddTextParameter("Keyword", "K",
                "Word to search for (case-insensitive)", GH_ParamAccess.item);
        }

        /// <summary>Registers all the output parameters for this component.</summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBooleanParameter("Found", "F",
                "True if at least one match was found", GH_ParamAccess.item);
            pManager.AddTextParameter("Matches", "M",
                "List of strings that contain the keyword", GH_ParamAccess.list);
        }

        /// <summary>This is the method that actually does the work.</summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking()) { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage()); return; }

            var texts = new List<string>();
            // The keyword is required; if it is missing, the component stops and sets no outputs.
            string keyword = "";
            if (!DA.GetDataList(0, texts)) return;
            if (!DA.GetData(1, ref keyword)) return;

            var matches = new List<string>();
            foreach (string t in texts)
            {
                // Matching is case-insensitive through lower-casing both sides with the current
                // culture; an empty keyword matches every non-empty text.
                if (!string.IsNullOrEmpty(t) &&
                    t.ToLower().Contains(keyword.ToLower()))
                    matches.Add(t);
            }

            // Found is true exactly when Matches is non-empty.
            DA.SetData(0, matches.Count > 0);
            DA.SetDataList(1, matches);
        }

        /// <summary>Provides an Icon for the component.</summary>
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.textsearch24; }
        }

        /// <summary>Gets the unique ID for this component.</summary>
        public override Guid ComponentGuid => new Guid("B2F4A891-3C7D-4E5F-8A1B-9D6E2F0C3A47");
    }
}
