/*
 * Deletes named files from one folder when the boolean input is true, then outputs the paths of
 * the files left in that folder. With the toggle false nothing is removed, so the component simply
 * lists the folder. The listing runs after the deletion loop, so the output already reflects the
 * removals.
 */
using System;
using System.Collections.Generic;
namespace Parakeet
{
    public class DeleteFiles : Grasshopper.Kernel.GH_Component
    {
        public DeleteFiles()
          : base("Delete Files", "Del files",
              "Delete files from a repository",
              "Parakeet", "Util")
        {
        }

        protected override void RegisterInputParams(Grasshopper.Kernel.GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("delete", "del", "delete", Grasshopper.Kernel.GH_ParamAccess.item, false);
            pManager.AddTextParameter("Folder path", "FP", "Repository path", Grasshopper.Kernel.GH_ParamAccess.item);
            pManager.AddTextParameter("File names", "FN", "File names to delete (ex: file.txt) ", Grasshopper.Kernel.GH_ParamAccess.list, new List<string> { "1.txt" });
        }
        protected override void RegisterOutputParams(Grasshopper.Kernel.GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddTextParameter("Repository files", "EF", "Exisiting files in the repository", Grasshopper.Kernel.GH_ParamAccess.list);
        }

        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            // A failed TimeChecking shows its message as a warning and returns before anything is
            // deleted or listed.
            ArabesquePattern.Time T = new ArabesquePattern.Time();
            if (!T.TimeChecking())
            {
                AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Warning, T.GetMessage());
                return;
            }
            bool del = false;
            string folderPath = "";
            List<string> fileNames = new List<string>();


            // All three inputs must be readable. The file-name list defaults to a single entry
            // when unwired.
            if (!DA.GetData(0, ref del)) return;
            if (!DA.GetData(1, ref folderPath)) return;
            if (!DA.GetDataList(2, fileNames)) return;

            string myFolder = folderPath;
            // Deletion happens only while the toggle is true and only when the folder exists.
            if (del == true)
            {
                if (System.IO.Directory.Exists(myFolder))
                {
                    System.Threading.Thread.Sleep(1);
                    foreach (var fileName in fileNames)
                    {
                        // Each name is joined to the folder path. Names with no matching file are
                        // skipped without error.
                        string targetFile = System.IO.Path.Combine(myFolder, fileName);
                        if (System.IO.File.Exists(targetFile)) System.IO.File.Delete(targetFile);
                    }
                }
            }

            // This runs whether or not deletion was requested. GetFiles returns full paths for the
            // folder's top level only, not its subfolders.
            var files = System.IO.Directory.GetFiles(folderPath);

            DA.SetDataList(0, files);



        }



        protected override System.Drawing.Bitmap Icon
        {
            get
            {

                return Parakeet.Properties.Resources.deletefile24;
            }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("514528A6-3D41-4A1E-8FF9-5AB91B4DB006"); }
        }
    }
}
