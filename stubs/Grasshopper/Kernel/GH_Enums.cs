// Stand-in for Grasshopper's kernel enumerations: the host can't be had here.
using System;

namespace Grasshopper.Kernel
{
    public enum GH_ParamAccess { item, list, tree }

    /// <summary>
    /// Grasshopper's GH_Exposure also has a hidden member; this stub does not.
    /// </summary>
    [Flags]
    public enum GH_Exposure
    {
        primary = 2, secondary = 4, tertiary = 8, quarternary = 16,
        quinary = 32, senary = 64, septenary = 128, obscure = 256
    }

    public enum GH_RuntimeMessageLevel { Blank, Remark, Warning, Error }
    public enum GH_LoadingInstruction { Proceed, Abort }
    public enum GH_ParamWireDisplay { @default, faint }
    public enum GH_DocumentContext { Unknown, None, Open, Close, Loaded, Unloaded, Lock, Unlock }
}

namespace Grasshopper.GUI.Canvas
{
    public enum GH_ObjectResponse { Ignore, Handled }
}
