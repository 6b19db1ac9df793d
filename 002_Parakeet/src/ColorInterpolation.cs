/*
 * Linearly blends RGB colors: the input colors are placed at equal steps over 0..1, and each
 * requested parameter is matched to the pair of neighboring colors it falls between. It is then
 * mixed channel by channel. SolveInstance does all the work after a TimeChecking gate. It builds
 * per-channel lists and a list of evenly spaced anchor parameters, which a nested loop searches
 * for every parameter.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using System.Linq;
using System.Drawing;

namespace Parakeet
{
    public class ColorInterpolation : GH_Component
    {
        public ColorInterpolation()
            : base("Interpolate Color", "Interpolate Color", "Interpolates a Collection of Colors", "Parakeet", "Util")
        {
        }

        #region Inputs/Outputs
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddColourParameter("Colors", "C", "Colors to interpolate", GH_ParamAccess.list);
            pManager.AddNumberParameter("Interpolation Parameters", "t", "Normalized (Between 0~1) interpolation parameters", GH_ParamAccess.list);

        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddColourParameter("Interpolated Colors", "C", "Interpolated Colors", GH_ParamAccess.list);
        }
        #endregion
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // When TimeChecking returns false, the text from GetMessage is shown as a warning and
            // the solve ends without setting any output.
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }

            List<Color> colors = new List<Color>();
            List<double> parameters = new List<double>();
            
            if (!DA.GetDataList(0, colors)) return;
            if (!DA.GetDataList(1, parameters)) return;

            List<double> red = new List<double>();
            List<double> green = new List<double>();
            List<double> blue = new List<double>();
            List<double> mainParam = new List<double>();
            List<Color> interpolatedColors = new List<Color>();

            // Anchors sit at i/(count-1), so three colors land at 0, 0.5 and 1.
            for (int i = 0; i < colors.Count; i++)
            {
                mainParam.Add((1 / ((double)colors.Count() - 1)) * (i));
            }

            foreach (Color clr in colors)
            {
                red.Add(clr.R);
                green.Add(clr.G);
                blue.Add(clr.B);
            }

            // Each parameter takes the first segment whose closed range holds it, so a value
            // exactly on an inner anchor such as 0.5 uses the lower segment. Values outside 0..1
            // match no segment and add no color, so the output can be shorter than the parameter
            // list.
            for (int i = 0; i < parameters.Count(); i++)
            {
                for (int j = 0; j < (colors.Count() - 1); j++)
                {
                    if (parameters[i] >= mainParam[j] && parameters[i] <= mainParam[j + 1])
                    {
                        // This is a linear blend within one segment: with red 0 at anchor 0 and
                        // red 200 at anchor 0.5, t = 0.25 gives 200 * 0.25 / 0.5 + 0 = 100.
                        double tmpR = ((red[j + 1] - red[j]) * (parameters[i] - mainParam[j])) / (mainParam[j + 1] - mainParam[j]) + red[j];
                        double tmpG = ((green[j + 1] - green[j]) * (parameters[i] - mainParam[j])) / (mainParam[j + 1] - mainParam[j]) + green[j];
                        double tmpB = ((blue[j + 1] - blue[j]) * (parameters[i] - mainParam[j])) / (mainParam[j + 1] - mainParam[j]) + blue[j];
                        // Convert.ToInt32 rounds to the nearest integer, sending halves to the
                        // even one. The three-argument FromArgb makes a fully opaque color, so any
                        // input alpha is not carried over.
                        interpolatedColors.Add(Color.FromArgb(Convert.ToInt32(tmpR), Convert.ToInt32(tmpG), Convert.ToInt32(tmpB)));
                        break;
                    }                    
                }
            }

            DA.SetDataList(0, interpolatedColors);
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Parakeet.Properties.Resources._00_colorinterpolate;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("c77420d6-77b4-424f-ad7c-77ca8cf8efb3"); }
        }
    }
}
