// Stand-in for Rhino's plug-in description attributes (Rhino.PlugIns): the CAD host can't be had
// here. Nothing here reads them, so they take their arguments and keep nothing.
using System;

namespace Rhino.PlugIns
{
    public enum PlugInLoadTime { AtStartup }

    public enum DescriptionType { Address, Country, Email, Phone, Fax, Organization, Icon, UpdateUrl, WebSite }

    [AttributeUsage(AttributeTargets.Assembly)]
    public sealed class LoadingInstructionsAttribute : Attribute
    {
        public LoadingInstructionsAttribute(PlugInLoadTime loadTime) { }
    }

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class PlugInDescriptionAttribute : Attribute
    {
        public PlugInDescriptionAttribute(DescriptionType descriptionType, string value) { }
    }
}
