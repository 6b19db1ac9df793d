/*
 * Emits a one-solve True pulse a set number of seconds after Trigger goes from False to True.
 * Instance fields hold the last trigger value, the start time and the running, fired and cooldown
 * state. SolveInstance advances that state each time it runs, and ScheduleNext keeps it moving by
 * asking the document for another solve 30 ms later. Polling stops once the pulse has been emitted
 * and cleared.
 */
using static Parakeet.ArabesquePattern;
using System;
using Grasshopper.Kernel;
using Parakeet.Properties;

namespace Parakeet
{
    public class Delay : GH_Component
    {
        /// <summary>
        /// Set on each rising edge; every polled solve measures elapsed time from it.
        /// </summary>
        private DateTime _startTime;
        private bool _running = false;
        private bool _lastTrigger = false;
        private bool _fired = false;      // true after the Out pulse has been emitted
        private bool _cooldown = false;   // one extra solve to let Out settle back to false

        public Delay()
          : base("Delay", "Delay",
                "Fires a single True pulse after a set delay (in seconds) from a rising-edge Trigger.",
                "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Trigger", "T",
                "Rising-edge (False → True) starts the delay countdown",
                GH_ParamAccess.item, false);
            pManager.AddNumberParameter("Seconds", "S",
                "Delay in seconds before firing the True pulse",
                GH_ParamAccess.item, 1.0);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddBooleanParameter("Out", "O",
                "Fires True for one solve after the delay, then returns to False",
                GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Time time = new Time();
            if (!time.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, time.GetMessage());
                return;
            }

            bool trigger = false;
            double seconds = 1.0;
            if (!DA.GetData(0, ref trigger)) return;
            if (!DA.GetData(1, ref seconds)) return;

            // ── Detect rising edge ──────────────────────────────────────────
            bool rising = trigger && !_lastTrigger;
            // Holding Trigger True arms only once. It must be False in some solve before a new
            // rising edge can occur, and that edge restarts any countdown in progress.
            _lastTrigger = trigger;

            // ── Clear the pulse from the previous tick ──────────────────────
            DA.SetData(0, false);

            // The arming solve never fires, even for zero or negative Seconds; the earliest pulse
            // comes on the scheduled solve about 30 ms later.
            if (rising)
            {
                // Arm the delay
                _startTime = DateTime.Now;
                _running = true;
                _fired = false;
                _cooldown = false;
                ScheduleNext(30);
            }
            else if (_running)
            {
                TimeSpan elapsed = DateTime.Now - _startTime;

                // Seconds is re-read on each solve, so changing it mid-countdown moves the firing
                // point. With 1.0, the first poll at or past one second emits True.
                if (!_fired && elapsed.TotalSeconds >= seconds)
                {
                    // ── Emit the pulse this solve ───────────────────────────
                    DA.SetData(0, true);
                    _fired = true;
                    _cooldown = true;   // pulse is live; need one more solve to reset
                    ScheduleNext(30);
                }
                else if (_cooldown)
                {
                    // ── Output has been True for the minimum window; reset ──
                    DA.SetData(0, false);
                    _running = false;
                    _cooldown = false;
                    // Don't schedule — stop ticking until next trigger
                }
                else
                {
                    ScheduleNext(30);
                }
            }
        }

        /// <summary>
        /// Asks the document to expire this component after ms milliseconds. With no document,
        /// nothing is scheduled and the countdown stalls.
        /// </summary>
        private void ScheduleNext(int ms)
        {
            var doc = OnPingDocument();
            if (doc == null) return;
            doc.ScheduleSolution(ms, d => ExpireSolution(false));
        }

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Resources.delay24;
            }
        }

        public override Guid ComponentGuid => new Guid("D1E4B630-7A2C-4F9E-8B5D-3C0A6E1F2D94");
    }
}
