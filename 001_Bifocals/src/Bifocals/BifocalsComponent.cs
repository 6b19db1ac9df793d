using System;
using System.Drawing;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using System.Windows.Forms;

using Grasshopper.GUI;
using Grasshopper.GUI.Base;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI.Canvas.Collections;
using Grasshopper.GUI.Gradient;
using Grasshopper.GUI.HTML;
using Grasshopper.GUI.Ribbon;
using Grasshopper.GUI.Script;
using Grasshopper.GUI.SettingsControl;
using Grasshopper.GUI.Widgets;

using GH_IO.Serialization;

using System.Linq;


namespace Bifocals
{
    /// <summary>
    /// Canvas component that wraps each node of its document in a one-member group named after the
    /// node. Double-clicking toggles it, and the "Exceptions" input and the right-click menu decide
    /// which nodes are skipped.
    /// </summary>
    public class BifocalsComponent : GH_Component
    {
        /// <summary>
        /// Static, so every instance of this component in the process shares it. removeAnnotations
        /// deletes exactly these groups and then starts a fresh list.
        /// </summary>
        static List<GH_Group> annotatedGroups = new List<GH_Group>();

        private bool isActive;
        private bool m_clearState = true;
        private bool m_defaultExceptions = true;

        public object Resources { get; private set; }

        /// <summary>
        /// Each implementation of GH_Component must provide a public 
        /// constructor without any arguments.
        /// Category represents the Tab in which the component will appear, 
        /// Subcategory the panel. If you use non-existing tab or panel names, 
        /// new tabs/panels will automatically be created.
        /// </summary>
        public BifocalsComponent()
          : base("Bifocals", "Bifocals",
              "Add floating labels to all components, with a few exceptions. Double-click to activate/deactivate, see right click menu for options.",
              "Params", "Util")
        {
            // Message is set right away so the canvas shows the state before the first solve.
            isActive = true;
            updateMessage();
        }

        List<string> exceptions = new List<string>();

        //Active On Double Click:-------------
        public void toggleActive()
        {
            // Flipping the flag changes nothing on the canvas by itself. The expire below reruns
            // SolveInstance, which adds or removes the labels.
            isActive = !isActive;
            updateMessage();
            ExpireSolution(true);
        }

        public override void CreateAttributes()
        {
            m_attributes = new BifocalsComponentAttributes(this);
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddTextParameter("Exceptions", "E", "List of component names to exclude", GH_ParamAccess.list);
            // Optional so the component still solves with nothing connected. The exception list
            // then holds only the defaults, or is empty when those are turned off.
            pManager[0].Optional = true;

        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
        }


        public void updateMessage()
        {
            // Activate or disable the component
            if (isActive)
            {
                Message = "Active";
            }
            else
            {
                Message = "Inactive";
            }
        }


        override protected void AppendAdditionalComponentMenuItems(ToolStripDropDown menu)
        {
            base.AppendAdditionalComponentMenuItems(menu);
            ToolStripMenuItem clearItem = GH_DocumentObject.Menu_AppendItem(menu, "Clear Labels when Inactive", Menu_ClearClicked, true, m_clearState);
            clearItem.ToolTipText = "When checked, double clicking or deleting the component will remove all labels. To keep labels after delete, uncheck this first.";
            ToolStripMenuItem exceptionItem = GH_DocumentObject.Menu_AppendItem(menu, "Use Default Exceptions", Menu_ExceptionsClicked, true, m_defaultExceptions);
            exceptionItem.ToolTipText = "When checked, Bifocals will avoid labeling certain common components.";
        }

        private void Menu_ClearClicked(Object sender, EventArgs e)
        {
            // Recorded before the flip, so undo restores the previous value.
            RecordUndoEvent("Toggle Clear Labels");
            m_clearState = !m_clearState;
            ExpireSolution(true);
        }

        private void Menu_ExceptionsClicked(Object sender, EventArgs e)
        {
            RecordUndoEvent("Toggle Clear Labels");
            m_defaultExceptions = !m_defaultExceptions;
            ExpireSolution(true);
        }

        public override bool Write(GH_IWriter writer)
        {
            // my properties
            writer.SetBoolean("isActive", isActive);
            // These keys must match the ones in Read; if a name changes, saved files fall back to
            // the defaults for that option.
            writer.SetBoolean("ClearState", m_clearState);
            writer.SetBoolean("ExceptionsState", m_defaultExceptions);
            return base.Write(writer);
        }

        public override bool Read(GH_IReader reader)
        {
            // Defaults are set first because TryGetBoolean leaves the ref untouched when a key is
            // absent. Files saved without these keys therefore load with both options on.
            m_clearState = true;
            m_defaultExceptions = true;


            isActive = reader.GetBoolean("isActive");
            reader.TryGetBoolean("ClearState", ref m_clearState);
            reader.TryGetBoolean("ExceptionsState", ref m_defaultExceptions);
            // Message is not stored, so it is rebuilt from the restored flag.
            updateMessage();
            return base.Read(reader);
        }


        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retreive from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            List<string> newExceptions = new List<string>();
            DA.GetDataList(0, newExceptions);

            // Rebuilt on every solve, so changing the input or the menu takes effect at once
            // instead of accumulating.
            exceptions = new List<String>();

            if (m_defaultExceptions)
            {
                // Matched against an object's Name with exact, case-sensitive string equality.
                // "Bifocals" keeps this component from labelling itself.
                exceptions.Add("Scribble");
                exceptions.Add("Panel");
                exceptions.Add("Sketch");
                exceptions.Add("Button");
                exceptions.Add("Boolean Toggle");
                exceptions.Add("Number Slider");
                exceptions.Add("Bifocals");
            }

            // Duplicates do no harm, because the list is only tested for membership.
            foreach (string exception in newExceptions)
            {
                exceptions.Add(exception);
            }

            GH_Document doc = OnPingDocument();


            if (isActive)
            {
                // Old labels are removed before everything is relabelled, so repeated solves don't
                // stack a second group around each node.
                removeAnnotations();
                annotateAll();

                // Removing before adding leaves exactly one handler however many times this runs.
                // Removing a handler that isn't attached does nothing.
                doc.ObjectsAdded -= doc_ObjectsAdded;
                doc.ObjectsAdded += doc_ObjectsAdded;
                
                doc.ObjectsDeleted -= Doc_ObjectsDeleted;
                doc.ObjectsDeleted += Doc_ObjectsDeleted;
            }
            else
            {
                
                // While inactive, new objects stay unlabelled, and deleting this component no
                // longer clears labels.
                doc.ObjectsAdded -= doc_ObjectsAdded;
                doc.ObjectsDeleted -= Doc_ObjectsDeleted;

                if (m_clearState)
                {
                    removeAnnotations();
                }
            }
        }

        private void doc_ObjectsAdded(object sender, GH_DocObjectEventArgs e)
        {
            annotateObjects(e.Objects.ToList());
        }

        private void Doc_ObjectsDeleted(object sender, GH_DocObjectEventArgs e)
        {
            GH_Document doc = sender as GH_Document;

            foreach (IGH_DocumentObject obj in e.Objects)
            {
                // ComponentGuid identifies the component type, so deleting any Bifocals instance
                // on the canvas triggers this, not just this one.
                if (obj.ComponentGuid == ComponentGuid)
                {
                    if (doc != null)
                    {
                        doc.ObjectsAdded -= doc_ObjectsAdded;
                        doc.ObjectsDeleted -= Doc_ObjectsDeleted;
                    }
                    if (m_clearState)
                    {
                        removeAnnotations();
                    }
                }
            }
        }

        /// <summary>
        /// A non-group object is labelled unless it is already the sole member of some group or its
        /// Name is an exception. Groups themselves are never labelled; matching ones are only
        /// tracked.
        /// </summary>
        private void annotateObjects(List<IGH_DocumentObject> objs)
        {
            GH_Document doc = OnPingDocument();
            List<IGH_DocumentObject> allObjects = doc.Objects.ToList();
            List<GH_Group> allGroups = allObjects.Where(obj => obj is GH_Group).Cast<GH_Group>().ToList();
            // One-member groups count as existing labels, and their members' GUIDs go into
            // singleObjGuids.
            List<GH_Group> singleObjGroups = allGroups.Where(grp => grp.ObjectIDs.Count == 1).ToList();
            List<GH_Group> multipleObjGroups = allGroups.Where(grp => grp.ObjectIDs.Count > 1).ToList();

            List<Guid> singleObjGuids = singleObjGroups.Select(grp => grp.ObjectIDs[0]).ToList();


            for (int i = 0; i < objs.Count; i++)
            {
                //Group up each group of one item with a label
                if (objs[i] is GH_Group)
                {


                    GH_Group grp = (objs[i] as GH_Group);

                    if (singleObjGroups.Contains(grp))
                    {
                        // A group is adopted only when its nickname equals its member's name,
                        // which is how labels are named here. It is then tracked so a later clear
                        // removes it.
                        if (grp.Objects().Count() > 0 && grp.NickName == grp.Objects()[0].Name)
                        {
                            annotatedGroups.Add(grp);
                        }
                    }




                    continue;

                }
                else
                {

                    //If the object is in the list of already created annotations, skip it

                    if (singleObjGuids.Contains(objs[i].InstanceGuid))
                    {
                        // The node is already alone in a group, so it gets no second one.
                        continue;
                    }

                    //If the object is not in the exceptions list and we are not skipping, add the new group



                    if (!exceptions.Contains(objs[i].Name.ToString()))
                    {



                        //Check if the object we're annotating is in an existing group, and store that pre-existing group if it does
                        List<GH_Group> existingParentGroup = allGroups.Where(grp => grp.ObjectIDs.Contains(objs[i].InstanceGuid)).Cast<GH_Group>().ToList();





                        GH_Group annotation = new GH_Group();
                        // Alpha 0 makes the group's fill fully transparent.
                        annotation.Colour = Color.FromArgb(0, 100, 150, 75);
                        annotation.NickName = objs[i].Name;
                        annotation.AddObject(objs[i].InstanceGuid);
                        annotation.ExpireCaches();

                        doc.AddObject(annotation, false, doc.ObjectCount + 1);
                        // Tracked so removeAnnotations can delete it later.
                        annotatedGroups.Add(annotation);

                        if (existingParentGroup.Count() > 0)
                        {
                            existingParentGroup[0].AddObject(annotation.InstanceGuid);
                        }

                    }
                }


            }
        }

        private void removeAnnotations()
        {

            if (annotatedGroups != null && annotatedGroups.Count > 0)
            {
                // Each label is removed from the document that holds it, which need not be the
                // active canvas's.
                foreach (GH_Group grp in annotatedGroups)
                {
                    grp.OnPingDocument()?.RemoveObjects(new[] { grp }, false);
                }
            }
            // Reset even when nothing was removed, so the list never holds groups from an earlier
            // pass.
            annotatedGroups = new List<GH_Group>();
        }


        private void annotateAll()
        {
            GH_Document doc = OnPingDocument();
            // Passes every object, groups included; annotateObjects decides what is labelled.
            annotateObjects(doc.Objects.ToList());
        }

        public void expireThis(GH_Document doc)
        {
            this.ExpireSolution(false);

        }


        public override GH_Exposure Exposure
        {
            get
            {
                return GH_Exposure.primary;
            }
        }


        /// <summary>
        /// Provides an Icon for every component that will be visible in the User Interface.
        /// Icons need to be 24x24 pixels.
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.bifocals_24;
            }
        }


        /// <summary>
        /// Each component must have a unique Guid to identify it. 
        /// It is vital this Guid doesn't change otherwise old ghx files 
        /// that use the old ID will partially fail during loading.
        /// </summary>
        public override Guid ComponentGuid
        {
            // Doc_ObjectsDeleted also compares against this value to detect that a Bifocals
            // component was deleted.
            get { return new Guid("{aced9701-8be9-4860-bc37-7e22622afff4}"); }
        }
       
    }
}
