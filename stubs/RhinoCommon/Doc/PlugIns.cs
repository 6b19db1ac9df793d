// Stand-in for Rhino's plug-in description attributes (Rhino.PlugIns): the CAD host can't be had
// here. They only carry their values for a loader to read.
using System;

namespace Rhino.PlugIns
{
    public enum PlugInLoadTime { AtStartup }

    public enum DescriptionType { Address, Country, Email, Phone, Fax, Organization, Icon, UpdateUrl, WebSite }

    [AttributeUsage(AttributeTargets.Assembly)]
    public sealed class LoadingInstructionsAttribute : Attribute
    {
        public LoadingInstructionsAttribute(PlugInLoadTime loadTime) { LoadTime = loadTime; }
        public PlugInLoadTime LoadTime { get; }
    }

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class PlugInDescriptionAttribute : Attribute
    {
        public PlugInDescriptionAttribute(DescriptionType descriptionType, string value) { DescriptionType = descriptionType; Value = value; }
        public DescriptionType DescriptionType { get; }
        public string Value { get; }
    }
}
