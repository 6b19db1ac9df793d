/*
 * Sets the active Rhino document's model unit system, but only while the apply input is true,
 * optionally scaling existing objects to the new unit. The integer input selects an entry from a
 * fixed list of unit systems. The component has no outputs, and every solve with apply true
 * changes the document again.
 */
using System;
using Grasshopper.Kernel;
using Rhino;
using System.Collections.Generic;

namespace Parakeet
{
    public class UnitChanger : GH_Component
    {
        public UnitChanger() : base("Unit Changer", "UnitChanger",
            "Changes the rhino unit",
            "Parakeet", "Util")
        { }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("apply", "R", "Apply the change", GH_ParamAccess.item, false);
            // The numbering in this description must match the order of Units1 in SolveInstance;
            // the default, 2, is Centimeters.
            pManager.AddIntegerParameter("Unit Index", "UI", "0=Angstroms\r\n1=AstronomicalUnits\r\n2=Centimeters\r\n3=CustomUnits\r\n4=Decimeters\r\n5=Dekameters\r\n6=Feet\r\n7=Gigameters\r\n8=Hectometers\r\n9=Inches\r\n10=Kilometers\r\n11=LightYears\r\n12=Megameters\r\n13=Meters\r\n14=Microinches\r\n15=Microns\r\n16=Miles\r\n17=Millimeters\r\n18=Mils\r\n19=Nanometers\r\n20=NauticalMiles\r\n21=None\r\n22=Parsecs\r\n23=PrinterPoints\r\n24=PrinterPicas\r\n25=Yards\r\n", GH_ParamAccess.item, 2);
            pManager.AddBooleanParameter("change Scale", "Sc", "set true to scale the rhino objects", GH_ParamAccess.item, false);
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {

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
            bool apply = false;
            int unitindex = 0;
            bool ScaleObj = false;
            if (!DA.GetData(0, ref apply)) return;
            if (!DA.GetData(1, ref unitindex)) return;
            if (!DA.GetData(2, ref ScaleObj)) return;
            if (apply)
            {
                // A list index maps the integer input to the enum, so entry n here must stay the
                // unit labelled n in the input description.
                List<UnitSystem> Units1 = new List<UnitSystem>
                {
                UnitSystem.Angstroms,
                UnitSystem.AstronomicalUnits,
                UnitSystem.Centimeters,
                UnitSystem.CustomUnits,
                UnitSystem.Decimeters,
                UnitSystem.Dekameters,
                UnitSystem.Feet,
                UnitSystem.Gigameters,
                UnitSystem.Hectometers,
                UnitSystem.Inches,
                UnitSystem.Kilometers,
                UnitSystem.LightYears,
                UnitSystem.Megameters,
                UnitSystem.Meters,
                UnitSystem.Microinches,
                UnitSystem.Microns,
                UnitSystem.Miles,
                UnitSystem.Millimeters,
                UnitSystem.Mils,
                UnitSystem.Nanometers,
                UnitSystem.NauticalMiles,
                UnitSystem.None,
                UnitSystem.Parsecs,
                UnitSystem.PrinterPoints,
                UnitSystem.PrinterPicas,
                UnitSystem.Yards
                };
                // Out-of-range indices fall back to 0 (Angstroms), not to the input default of
                // Centimeters; for example, 30 selects Angstroms.
                if (unitindex > 25 || unitindex < 0)
                    unitindex = 0;
                // The second argument decides whether the document's objects are scaled to keep
                // their real size under the new unit.
                RhinoDoc.ActiveDoc.AdjustModelUnitSystem(Units1[unitindex], ScaleObj);
            }
        }
        protected override System.Drawing.Bitmap Icon =>
            Properties.Resources.unitchanger24;
        public override Guid ComponentGuid => new Guid("3F200AFE-6C18-48F2-A2A3-639146151A08");
    }
}
