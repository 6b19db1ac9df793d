/*
 * Builds a Rhino render material from an optional texture image path, a colour and two 0-to-1
 * values, and outputs it wrapped as a Grasshopper material. Before each solution, if nothing feeds
 * the texture input, the component creates a file path parameter once, places it beside itself and
 * wires it in through a scheduled document callback. SolveInstance then reads the inputs, clamps
 * the two numbers, fills a Material and converts it to a basic RenderMaterial.
 */
using System;
using Rhino.Render;
using Rhino.DocObjects;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper;

namespace Parakeet
{
    public class CreateMatt : GH_Component
    {
        /// <summary>
        /// Created at most once per component instance; because it stays non-null afterwards,
        /// BeforeSolveInstance never adds a second path parameter, even if this one is later
        /// removed.
        /// </summary>
        Grasshopper.Kernel.Parameters.Param_FilePath FilePath0 = null;
        IGH_Param parameter0 = null;
        public CreateMatt()
          : base("Create Material", "PMaterial",
              "Create a Material, from an Image as Texture, Color, Reflection, and Smoothness Values. (Texture Mapping is based on Surface UV map) \n Use output material with Grasshopper's 'Custom Preview' Component",
              "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {

            pManager.AddTextParameter("Texture", "TP", "Path of Texture Image (Location of Image File)", GH_ParamAccess.item);
            pManager.AddColourParameter("Color", "C", "Color", GH_ParamAccess.item, Color.Gray);
            pManager.AddNumberParameter("Reflection Value", "R", "it must be between 0~1", GH_ParamAccess.item, 0.5);
            pManager.AddNumberParameter("Smoothness Value", "S", "it must be between 0~1", GH_ParamAccess.item, 0.5);

            // Kept so BeforeSolveInstance can check and rewire the texture input without looking
            // it up again.
            parameter0 = this.Params.Input[0];
            // Optional so a missing texture does not stop the solution; SolveInstance then builds
            // the material without a bitmap.
            pManager[0].Optional = true;

        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_GenericParam("Material", "M", "Material \n Use this with Grasshopper's 'Custom Preview' Component", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            ArabesquePattern.Time AppTimer = new ArabesquePattern.Time();
            // All work is gated on this check; when it fails, only an error message is shown and
            // the output stays empty.
            if (!AppTimer.TimeChecking())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, AppTimer.GetMessage());
            }
            else
            {
                string filePath = "";
                Color DiffuseColor = Color.Gray;
                double ReflectionValue = 0.8;
                double SmoothnessValue = 0.5;
                if (!DA.GetData(0, ref filePath))
                {
                    filePath = null;
                }

                if (!DA.GetData(1, ref DiffuseColor)) { return; }
                if (!DA.GetData(2, ref ReflectionValue)) { return; }
                if (!DA.GetData(3, ref SmoothnessValue)) { return; }

                // Clamps to 0..1, e.g. 1.4 becomes 1 and -0.2 becomes 0; the smoothness line below
                // does the same.
                ReflectionValue = Math.Min(Math.Max(ReflectionValue, 0),1);
                SmoothnessValue = Math.Min(Math.Max(SmoothnessValue, 0), 1);

                Rhino.DocObjects.Material P_Material = new Rhino.DocObjects.Material();
                if (filePath != null)
                    P_Material.SetBitmapTexture(filePath);
                // The chosen colour goes to both DiffuseColor and ReflectionColor, so the
                // picked colour shows in the preview and tints the reflection.
                P_Material.DiffuseColor = DiffuseColor;
                // Black ambient and emission mean the material adds no light of its own beyond its
                // diffuse colour.
                P_Material.AmbientColor = Color.Black;
                P_Material.EmissionColor = Color.Black;
                P_Material.Reflectivity = ReflectionValue;
                P_Material.ReflectionGlossiness = SmoothnessValue;
                P_Material.ReflectionColor = DiffuseColor;
                // Converted to a RenderMaterial because GH_Material is built from one; the output
                // is meant for Grasshopper's Custom Preview.
                RenderMaterial M_Material = RenderMaterial.CreateBasicMaterial(P_Material);

                Grasshopper.Kernel.Types.GH_Material result_G_Material = new Grasshopper.Kernel.Types.GH_Material(M_Material);

                DA.SetData(0, result_G_Material);
            }
        }
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.ParaMaterial;

            }
        }

        protected override void BeforeSolveInstance()
        {

            // Acts only while the texture input has no wire; once it is connected, nothing happens
            // here.
            if (parameter0.SourceCount < 1)
            {

                if (FilePath0 == null)
                {
                    FilePath0 = new Grasshopper.Kernel.Parameters.Param_FilePath();
                    FilePath0.CreateAttributes();
                    // Placed 100 units left of and 30 units above the component's pivot, in canvas
                    // coordinates.
                    FilePath0.Attributes.Pivot = new PointF(this.Attributes.Pivot.X - 100, this.Attributes.Pivot.Y - 30);
                    // Adding objects and wires is deferred to a callback scheduled 1 ms out
                    // instead of changing the document during the running solution. The callback
                    // adds the parameter, wires it in, gathers its data and expires this component
                    // so it solves again with the new source.
                    OnPingDocument().ScheduleSolution(1, doc =>
                    {
                        doc.AddObject(FilePath0, false, int.MaxValue);

                        parameter0.AddSource(FilePath0);

                        parameter0.CollectData();

                        ExpireSolution(false);
                    });
                }


            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("92c61a1d-1221-4806-8d25-3a022c133260"); }
        }

    }
}
