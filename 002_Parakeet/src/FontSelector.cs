/*
 * Lists the family name of every font installed on the machine and returns the one at index Fi.
 * The list is rebuilt from InstalledFontCollection on every solve, so Fi indexes the collection's
 * order at that moment rather than a stored list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using System.Drawing;

namespace Parakeet
{
    public class FontSelector : GH_Component
    {
        public FontSelector()
          : base("FontSelector", "fonts", "Lists all the font currently installed on this machine. Use Fi parameter to retrieve 'i'th font from the list.", "Parakeet", "Curve")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddIntegerParameter("Fi", "Fi", "TIndex for the font to be selected. See output parameter Fonts for the list of available fonts ", GH_ParamAccess.item,0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {

            pManager.AddTextParameter("Fonts", "F", "List of all Fonts (Font Family Names) available ", GH_ParamAccess.list);
            pManager.AddTextParameter("iFont", "iF", "Name of the Selected Font ", GH_ParamAccess.item);

        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {


            // If the ArabesquePattern.Time check fails, its message appears as a warning and both
            // outputs stay empty.
            ArabesquePattern.Time Time = new ArabesquePattern.Time();
            if(!Time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, Time.GetMessage());
                return;
            }

            int iFont = 0;
            // An unconnected Fi uses its registered default of 0, the first family.
            if (!DA.GetData(0, ref iFont)) return;
            List<string> Fonts = new List<string>();
            // Names are added in the order Families returns them; for families A, B and C, output
            // F is A, B, C and Fi 1 selects B.
            System.Drawing.Text.InstalledFontCollection installedFonts = new System.Drawing.Text.InstalledFontCollection();
            foreach (var fontFamily in installedFonts.Families)
            {
                Fonts.Add(fontFamily.Name);
            }
            DA.SetDataList(0, Fonts);
            // Fi is not range-checked: a negative value, or one equal to or past the font count,
            // makes the list indexer throw ArgumentOutOfRangeException after F has already been
            // set.
            DA.SetData(1, Fonts[iFont]);
        }

     

 
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.FontSelector;
            }
        }

        public override GH_Exposure Exposure
        {
            // Puts the component in the fourth exposure band of its panel.
            get { return GH_Exposure.quarternary; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("d461debc-441c-479b-8014-f14dbf3c3a79"); }
        }
    }
}
