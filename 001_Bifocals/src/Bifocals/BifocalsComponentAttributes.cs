using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel.Attributes;

namespace Bifocals
{
  /// <summary>
  /// Custom attributes allow us to manipulate the 
  /// behaviour or appearance of a grasshopper object.
  /// </summary>
  public class BifocalsComponentAttributes : GH_ComponentAttributes
  {
    public BifocalsComponentAttributes(BifocalsComponent owner)
      : base(owner)
    {
    }

    public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      //Cast the owner to our class.
      var owner = Owner as BifocalsComponent;
      //Invoke our method.
      if (owner != null)
      {
          owner.toggleActive();
        // Handled marks the double-click as consumed, so the toggle is its only effect.
        return GH_ObjectResponse.Handled;
      }
      else
      {
        //If something went wrong, call the base class anyway to prevent crashes.
          return base.RespondToMouseDoubleClick(sender, e);
      }
    }

  }
}
