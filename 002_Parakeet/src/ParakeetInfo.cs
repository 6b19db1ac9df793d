/*
 * Describes the plugin library to Grasshopper: its display name, logo, a short description, a
 * fixed assembly id, author and contact strings, and a version string. Each one is returned by a
 * read-only override of GH_AssemblyInfo.
 */
using System;
using Grasshopper.Kernel;
using System.Drawing;
namespace Parakeet
{
    public class ParakeetInfo : GH_AssemblyInfo
    {


        public override string Name
        {
            get
            {
                return "Parakeet";
            }
        }
        /// <summary>
        /// The logo is read from the assembly's embedded resources.
        /// </summary>
        public override Bitmap Icon
        {
            get
            {
                return Parakeet.Properties.Resources.Parakeet_logo_04_TEST02;
            }
        }
        public override string Description
        {
            get
            {
                //Return a short string describing the purpose of this GHA library.
                return "Parakeet is a collection of tools to facilitate design process "
                + "focusing in Pattern Generation and geometrical functions";
            }
        }
        /// <summary>
        /// Grasshopper identifies the library by this Guid, so it must not change between builds.
        /// </summary>
        public override Guid Id
        {
            get
            {
                return new Guid("9185694e-1d26-40b5-8259-73f0e2d013e2");
            }
        }

        public override string AuthorName
        {
            get
            {
                //Return a string identifying you or your company.
                return "Draderix Norderia & Valnotro Solrenex";
            }
        }
        public override string AuthorContact
        {
            get
            {
                //Return a string representing your preferred contact details.
                return "contact@pattern-tools.example";
            }
        }

        public override string Version
        {
            get
            {
                return "1.2.0";
            }
        }
      
    }
}
