using System;
using System.Drawing;
using Grasshopper.Kernel;

namespace Bifocals
{
    /// <summary>
    /// Assembly-level details Grasshopper reads to list this plugin.
    /// </summary>
    public class BifocalsInfo : GH_AssemblyInfo
    {
        
        
        public override string Name
        {
            get
            {
                return "Bifocals";
            }
        }
        public override System.Drawing.Bitmap Icon
        {
            get
            {
                //Return a 24x24 pixel bitmap to represent this GHA library.
                return Properties.Resources.bifocals_24;
            }
        }
        public override string Description
        {
            get
            {
                //Return a short string describing the purpose of this GHA library.
                return "Add floating labels to all components, with a few exceptions.";
            }
        }
        public override Guid Id
        {
            get
            {
                // Identifies the library as a whole, separate from the component's ComponentGuid,
                // and must stay fixed so the library keeps one identity.
                return new Guid("9bde5adf-1aa6-414c-a1d4-8832edea1934");
            }
        }

        public override string AuthorName
        {
            get
            {
                //Return a string identifying you or your company.
                return "Jane Doe";
            }
        }
        public override string AuthorContact
        {
            get
            {
                //Return a string representing your preferred contact details.
                return "jane.doe@mail.example";
            }
        }
    }
}
