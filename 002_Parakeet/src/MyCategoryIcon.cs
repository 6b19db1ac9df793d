using Rhino.PlugIns;
using System.Drawing;

[assembly: LoadingInstructions(PlugInLoadTime.AtStartup)]
[assembly: PlugInDescription(DescriptionType.Address, "--")]
[assembly: PlugInDescription(DescriptionType.Country, "oo")]
[assembly: PlugInDescription(DescriptionType.Email, "---")]
[assembly: PlugInDescription(DescriptionType.Phone, "---")]
[assembly: PlugInDescription(DescriptionType.Fax, "---")]
[assembly: PlugInDescription(DescriptionType.Organization, "")]

// Plug-in Description Attributes - all of these are optional.
// These will show in Rhino's option dialog, in the tab Plug-ins.
[assembly: PlugInDescription(DescriptionType.Icon, "Parakeet.Resources.Parakeet_logo_04_TEST02.png")]
[assembly: PlugInDescription(DescriptionType.UpdateUrl, "https://####s/Parakeet")]
[assembly: PlugInDescription(DescriptionType.WebSite, "g")]

public class MyCategoryIcon : Grasshopper.Kernel.GH_AssemblyPriority
{
    public override Grasshopper.Kernel.GH_LoadingInstruction PriorityLoad()
    {
        // First add the category icon to the right panel
        Grasshopper.Instances.ComponentServer.AddCategoryIcon("Parakeet", Parakeet.Properties.Resources.Parakeet_logo_04_TEST02);
        // Set the short name for Parakeet - this will set it to "PK" rather than "Parakeet" in the Canvas
        Grasshopper.Instances.ComponentServer.AddCategoryShortName("Parakeet", "PK");
        // Set the category symbol name
        Grasshopper.Instances.ComponentServer.AddCategorySymbolName("Parakeet", 'P');
        // Indicate that everything has loaded correctly
        return Grasshopper.Kernel.GH_LoadingInstruction.Proceed;
    }
}
