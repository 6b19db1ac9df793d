// Stand-in for Grasshopper's editor window and canvas (Grasshopper.GUI.*): the host can't be had
// here. The canvas is a plain Windows Forms control that shows one document; nothing is drawn.
// The other Grasshopper.GUI namespaces exist because plug-in files name them in usings.
using System.Windows.Forms;
using Grasshopper.Kernel;

namespace Grasshopper.GUI.Canvas
{
    public class GH_Canvas : Control
    {
        public GH_Document Document { get; set; }
    }
}

namespace Grasshopper.GUI
{
    // Nothing the plug-ins do reads the event's details, so it carries none.
    public class GH_CanvasMouseEvent
    {
    }

    public class GH_DocumentEditor : Form
    {
    }
}

namespace Grasshopper.GUI.Base { internal class Anchor { } }
namespace Grasshopper.GUI.Canvas.Collections { internal class Anchor { } }
namespace Grasshopper.GUI.Gradient { internal class Anchor { } }
namespace Grasshopper.GUI.HTML { internal class Anchor { } }
namespace Grasshopper.GUI.Ribbon { internal class Anchor { } }
namespace Grasshopper.GUI.Script { internal class Anchor { } }
namespace Grasshopper.GUI.SettingsControl { internal class Anchor { } }
namespace Grasshopper.GUI.Widgets { internal class Anchor { } }
namespace Grasshopper.Kernel.Parameters.Hints { internal class Anchor { } }
namespace GH_IO { internal class Anchor { } }
