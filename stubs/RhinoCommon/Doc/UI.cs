// Stand-in for Rhino's viewport mouse hook (Rhino.UI.MouseCallback): the CAD host can't be had
// here. Enabled callbacks are kept in a list; with no real viewports, a mouse event is delivered
// to them by calling RaiseMouseDown / RaiseMouseMove (as the host's views would).
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Rhino.Display;

namespace Rhino.UI
{
    public abstract class MouseCallback
    {
        static readonly List<MouseCallback> _enabled = new List<MouseCallback>();

        public bool Enabled
        {
            get => _enabled.Contains(this);
            set
            {
                if (!value) _enabled.Remove(this);
                else if (!_enabled.Contains(this)) _enabled.Add(this);
            }
        }

        protected virtual void OnMouseDown(MouseCallbackEventArgs e) { }
        protected virtual void OnMouseMove(MouseCallbackEventArgs e) { }

        // Returns true when a callback cancelled the event (the view then ignores it).
        public static bool RaiseMouseDown(RhinoView view, MouseButtons button) => Raise(view, button, (c, e) => c.OnMouseDown(e));
        public static bool RaiseMouseMove(RhinoView view, MouseButtons button) => Raise(view, button, (c, e) => c.OnMouseMove(e));

        static bool Raise(RhinoView view, MouseButtons button, System.Action<MouseCallback, MouseCallbackEventArgs> send)
        {
            var e = new MouseCallbackEventArgs(view, button);
            foreach (var c in _enabled.ToList())
                send(c, e);
            return e.Cancel;
        }
    }

    public class MouseCallbackEventArgs : System.ComponentModel.CancelEventArgs
    {
        internal MouseCallbackEventArgs(RhinoView view, MouseButtons button) { View = view; Button = button; }
        public RhinoView View { get; }
        public MouseButtons Button { get; }
    }
}
