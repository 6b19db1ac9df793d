using System;
using Grasshopper.Kernel;

namespace Parakeet
{
    /// <summary>
    /// Outputs True for a set duration after a rising-edge trigger.
    /// </summary>
    public class Timer : GH_Component
    {
        /// <summary>
        /// State lives on the instance, so each Timer component keeps its own edge memory and start
        /// time between solutions.
        /// </summary>
        private DateTime _startTime;
        private bool _running = false;
        private bool _lastTrigger = false;

        /// <summary>
        /// Initializes a new instance of the Timer class.
        /// </summary>
        public Timer()
          : base("Timer", "Timer",
            "Outputs True for a given duration (in seconds) after a rising-edge Trigger, then returns to False.",
            "Parakeet", "Util")
        { }

        /// <summary>Registers the inputs for this component.</summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Trigger", "T",
                "Rising-edge (False → True) starts the timer", GH_ParamAccess.item, false);
            pManager.AddNumberParameter("Seconds", "S",
                "Duration in seconds to stay True", GH_ParamAccess.item, 1.0);
        }

        /// <summary>Registers the outputs for this component.</summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBooleanParameter("Out", "O",
                "True while the timer is running, False otherwise", GH_ParamAccess.item);
        }

        /// <summary>Every call derives the elapsed time from the current time and the stored start time.</summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var time = new ArabesquePattern.Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            bool trigger = false;
            double seconds = 1.0;
            if (!DA.GetData(0, ref trigger)) return;
            if (!DA.GetData(1, ref seconds)) return;

            // Only a False → True change starts the timer; holding Trigger at True does not
            // restart or extend it.
            bool risingEdge = trigger && !_lastTrigger;
            _lastTrigger = trigger;

            if (risingEdge)
            {
                // Start time uses local clock time, so the elapsed time is measured against the
                // system clock at each solve.
                _startTime = DateTime.Now;
                _running = true;
                // Queues a re-solve so the component keeps updating without any input change.
                ScheduleNext();
            }

            if (!_running)
            {
                DA.SetData(0, false);
            }
            else if ((DateTime.Now - _startTime).TotalSeconds < seconds)
            {
                DA.SetData(0, true);
                // Each solve while running requeues itself, giving a polling loop of about 30 ms
                // until the duration expires.
                ScheduleNext();
            }
            else
            {
                DA.SetData(0, false);
                // No reschedule here, so polling stops once the output has gone back to False.
                _running = false;
                
            }
        }

        private void ScheduleNext(int ms = 30)
        {
            var doc = OnPingDocument();
            if (doc == null) return;
            doc.ScheduleSolution(ms, d => ExpireSolution(false));
        }

        /// <summary>Provides an Icon for the component.</summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.timer24;
            }
        }

        /// <summary>Gets the unique ID for this component. Do not change this ID after release.</summary>
        public override Guid ComponentGuid => new Guid("A3F7C210-5B8D-4E1A-9C3F-2D6B0E4A7F85");
    }

}
