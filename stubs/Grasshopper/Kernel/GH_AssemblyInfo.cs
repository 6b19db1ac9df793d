// Stand-in for Grasshopper's plug-in description and loading hooks (GH_AssemblyInfo,
// GH_AssemblyPriority, GH_ComponentServer, Instances): the host can't be had here.
using System;
using System.Collections.Generic;
using System.Drawing;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;

namespace Grasshopper.Kernel
{
    public abstract class GH_AssemblyInfo
    {
        public virtual string Name => GetType().Assembly.GetName().Name;
        public virtual Bitmap Icon => null;
        public virtual string Description => "";
        public virtual Guid Id => GetType().GUID;
        public virtual string AuthorName => "";
        public virtual string AuthorContact => "";
        public virtual string Version => GetType().Assembly.GetName().Version.ToString();
    }

    public abstract class GH_AssemblyPriority
    {
        public abstract GH_LoadingInstruction PriorityLoad();
    }

    public class GH_ComponentServer
    {
        private readonly Dictionary<string, Bitmap> m_icons = new Dictionary<string, Bitmap>();
        private readonly Dictionary<string, string> m_shortNames = new Dictionary<string, string>();
        private readonly Dictionary<string, char> m_symbols = new Dictionary<string, char>();

        public void AddCategoryIcon(string category, Bitmap icon) => m_icons[category] = icon;
        public void AddCategoryShortName(string category, string shortName) => m_shortNames[category] = shortName;
        public void AddCategorySymbolName(string category, char symbol) => m_symbols[category] = symbol;

        // The short name a priority loader set, else the category itself.
        public string GetCategoryShortName(string category) =>
            m_shortNames.TryGetValue(category, out string s) ? s : category;
    }
}

namespace Grasshopper
{
    public static class Instances
    {
        public static GH_ComponentServer ComponentServer { get; } = new GH_ComponentServer();
        public static GH_Canvas ActiveCanvas { get; set; }
        public static GH_DocumentEditor DocumentEditor { get; set; }
    }
}
