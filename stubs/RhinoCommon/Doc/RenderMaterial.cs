// Stand-in for Rhino's render material (Rhino.Render.RenderMaterial): the CAD host can't be had
// here. A basic render material just keeps a copy of the material it was made from.
using Rhino.DocObjects;

namespace Rhino.Render
{
    public class RenderMaterial
    {
        readonly Material _material;
        RenderMaterial(Material material) { _material = material.Copy(); }

        public static RenderMaterial CreateBasicMaterial(Material material) => material == null ? null : new RenderMaterial(material);

        public Material ToMaterial() => _material.Copy();
        public override string ToString() => "Basic " + _material;
    }
}
