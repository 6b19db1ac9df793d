// Stand-in for Grasshopper's standard parameters (Grasshopper.Kernel.Parameters): the host can't
// be had here. Each holds one goo type; its id is derived from its type name.
using System;
using System.Security.Cryptography;
using System.Text;
using Grasshopper.Kernel.Types;

namespace Grasshopper.Kernel.Parameters
{
    public abstract class GH_StandardParam<T> : GH_PersistentParam<T> where T : class, IGH_Goo
    {
        protected GH_StandardParam(string name, string nickname, string description)
            : base(name, nickname, description, "Params", "Primitive") { }

        /// <summary>
        /// Grasshopper's standard params each carry a fixed id of their own. Here the id is an MD5
        /// hash of the type's full name, so it will not equal the host's id for the same param.
        /// </summary>
        public override Guid ComponentGuid =>
            new Guid(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(GetType().FullName)));
    }

    public class Param_Boolean : GH_StandardParam<GH_Boolean> { public Param_Boolean() : base("Boolean", "Bool", "Contains a collection of boolean values") { } }
    public class Param_Integer : GH_StandardParam<GH_Integer> { public Param_Integer() : base("Integer", "Int", "Contains a collection of integer numbers") { } }
    public class Param_Number : GH_StandardParam<GH_Number> { public Param_Number() : base("Number", "Num", "Contains a collection of floating point numbers") { } }
    public class Param_String : GH_StandardParam<GH_String> { public Param_String() : base("Text", "Txt", "Contains a collection of text fragments") { } public override string TypeName => "Text"; }
    public class Param_FilePath : GH_StandardParam<GH_String> { public Param_FilePath() : base("File Path", "File", "Contains a collection of file paths") { } public override string TypeName => "File Path"; }
    public class Param_Colour : GH_StandardParam<GH_Colour> { public Param_Colour() : base("Colour", "Col", "Contains a collection of colours") { } }
    public class Param_Interval : GH_StandardParam<GH_Interval> { public Param_Interval() : base("Domain", "Dom", "Contains a collection of numeric domains") { } public override string TypeName => "Domain"; }
    public class Param_Point : GH_StandardParam<GH_Point> { public Param_Point() : base("Point", "Pt", "Contains a collection of three-dimensional points") { } }
    public class Param_Plane : GH_StandardParam<GH_Plane> { public Param_Plane() : base("Plane", "Pln", "Contains a collection of three-dimensional axis-systems") { } }
    public class Param_Line : GH_StandardParam<GH_Line> { public Param_Line() : base("Line", "Ln", "Contains a collection of line segments") { } }
    public class Param_Curve : GH_StandardParam<GH_Curve> { public Param_Curve() : base("Curve", "Crv", "Contains a collection of generic curves") { } }
    public class Param_Surface : GH_StandardParam<GH_Surface> { public Param_Surface() : base("Surface", "Srf", "Contains a collection of generic surfaces") { } }
    public class Param_Brep : GH_StandardParam<GH_Brep> { public Param_Brep() : base("Brep", "B", "Contains a collection of Breps (Boundary REPresentations)") { } }
    public class Param_Mesh : GH_StandardParam<GH_Mesh> { public Param_Mesh() : base("Mesh", "M", "Contains a collection of polygon meshes") { } }
    public class Param_GenericObject : GH_StandardParam<IGH_Goo>
    {
        public Param_GenericObject() : base("Generic Data", "Data", "Contains a collection of generic data") { }
        public override string TypeName => "Generic Data";
    }
}
