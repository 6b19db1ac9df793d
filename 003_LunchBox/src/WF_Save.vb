' A Grasshopper component that, when its boolean input is true, bakes the supplied geometry into
' the active Rhino document on a named layer, exports that layer to a file through scripted Rhino
' commands, and then deletes the layer's objects and the layer itself. SolveInstance reads all
' eight inputs and builds one ObjectAttributes shared by every baked object. It then drives
' selection, export and deletion as command-line scripts. Order matters: the objects must sit on
' the layer before _SelLayer runs, and that selection is what both export and delete act on.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types


Public Class WF_Save
    Inherits GH_Component

    ''' <summary>
    ''' Arguments are the display name, nickname, description, tab and panel that Grasshopper shows.
    ''' </summary>
    Public Sub New()
        MyBase.New("Object Save", "Save", "Saves geometry to a specified file location.", "LunchBox", "Workflow")
    End Sub
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            ' Grasshopper identifies this component in saved definitions by this fixed GUID, so
            ' changing it stops existing files from finding it.
            Return New Guid("{6979c478-e349-46f8-89f2-202310f599f4}")
        End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_ExportMesh
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        ' Both colours default to white, so the comparison in SolveInstance leaves objects on
        ' layer colour unless one colour input is changed.
        Dim objColor As New System.Drawing.Color
        Dim layerColor As New System.Drawing.Color

        objColor = System.Drawing.Color.White
        layerColor = System.Drawing.Color.White

        pManager.AddBooleanParameter("Bake Toggle", "Bake", "Set to 'True' to bake objects.", GH_ParamAccess.item, False)
        pManager.AddTextParameter("File Directory", "Dir", "Target directory of the file", GH_ParamAccess.item)
        ' The extension of this name reaches Rhino's Export command, which chooses the file format
        ' from it.
        pManager.AddTextParameter("File Name", "File", "Name of the file with extension (*.3dm, *.dwg, *.sat, *.stl, *.obj, etc).", GH_ParamAccess.item, "GH_Obj.3dm")
        pManager.AddGenericParameter("Geometry Objects", "Objects", "Geometry to save.", GH_ParamAccess.list)
        pManager.AddTextParameter("Layer", "Layer", "Bake geometry to a layer.", GH_ParamAccess.item, "GH_Export")
        pManager.AddTextParameter("Object Name", "objName", "Name of the geometry object.", GH_ParamAccess.item, "GH_Obj")
        pManager.AddColourParameter("Object Color", "objColor", "Color of the geometry object.", GH_ParamAccess.item, objColor)
        pManager.AddColourParameter("Layer Color", "layerColor", "Color of the geometry layer.", GH_ParamAccess.item, layerColor)
    End Sub

    ''' <summary>
    ''' No outputs: the component acts only on the document and the disk.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
    End Sub

    Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim bake As Boolean = True
        Dim saveDir As String = Nothing
        Dim saveFile As String = Nothing
        Dim saveObjects As New List(Of Object)
        Dim layer As String = Nothing
        Dim objName As String = Nothing
        Dim objColor As New System.Drawing.Color
        Dim layerColor As New System.Drawing.Color
        ' A failed GetData leaves the local value as it was, so an unread directory stays Nothing.
        DA.GetData(0, bake)
        DA.GetData(1, saveDir)
        DA.GetData(2, saveFile)
        DA.GetDataList(3, saveObjects)
        DA.GetData(4, layer)
        DA.GetData(5, objName)
        DA.GetData(6, objColor)
        DA.GetData(7, layerColor)

        Dim save As String
        ' Directory "C:\out" and file "GH_Obj.3dm" give "C:\out/GH_Obj.3dm".
        save = saveDir + "/" + saveFile
        Dim doc As RhinoDoc = Rhino.RhinoDoc.ActiveDoc

        If bake = True Then
            Dim objAttributes As New Rhino.DocObjects.ObjectAttributes
            ' Find returns a negative index when no such layer exists, and the Else branch then
            ' creates the layer with layerColor.
            Dim index As Integer = doc.Layers.Find(layer, True)
            If index >= 0 Then
                objAttributes.LayerIndex = index
            Else
                index = doc.Layers.Add(layer, layerColor)
                objAttributes.LayerIndex = index
            End If
            objAttributes.Name = objName

            ' When both colours are equal, objects keep the default colour source and follow the
            ' layer's colour.
            If objColor <> layerColor Then
                objAttributes.ColorSource = Rhino.DocObjects.ObjectColorSource.ColorFromObject
                objAttributes.ObjectColor = objColor
            End If

            Dim obj As Object
            For Each obj In saveObjects
                ' Matching is by exact full type name, so any other wrapper type, such as GH_Line,
                ' is skipped without a message.
                If obj.GetType().FullName = "Grasshopper.Kernel.Types.GH_Point" Then
                    Dim _ghPoint As Grasshopper.Kernel.Types.GH_Point = CType(obj, Grasshopper.Kernel.Types.GH_Point)
                    Dim _point As Rhino.Geometry.Point3d = _ghPoint.Value
                    doc.Objects.AddPoint(_point, objAttributes)
                End If

                If obj.GetType().FullName = "Grasshopper.Kernel.Types.GH_Brep" Then
                    Dim _ghBrep As Grasshopper.Kernel.Types.GH_Brep = CType(obj, Grasshopper.Kernel.Types.GH_Brep)
                    Dim _brep As Brep = _ghBrep.Value
                    doc.Objects.AddBrep(_brep, objAttributes)
                End If

                If obj.GetType().FullName = "Grasshopper.Kernel.Types.GH_Curve" Then
                    Dim _ghCurve As Grasshopper.Kernel.Types.GH_Curve = CType(obj, Grasshopper.Kernel.Types.GH_Curve)
                    Dim _curve As Rhino.Geometry.Curve = _ghCurve.Value
                    doc.Objects.AddCurve(_curve, objAttributes)
                End If

                If obj.GetType().FullName = "Grasshopper.Kernel.Types.GH_Surface" Then
                    Dim _ghSurface As Grasshopper.Kernel.Types.GH_Surface = CType(obj, Grasshopper.Kernel.Types.GH_Surface)
                    ' A GH_Surface wraps its value as a Brep, so it is added with AddBrep.
                    Dim _surf As Brep = _ghSurface.Value
                    doc.Objects.AddBrep(_surf, objAttributes)
                End If

                If obj.GetType().FullName = "Grasshopper.Kernel.Types.GH_Mesh" Then
                    Dim _ghMesh As Grasshopper.Kernel.Types.GH_Mesh = CType(obj, Grasshopper.Kernel.Types.GH_Mesh)
                    Dim _mesh As Rhino.Geometry.Mesh = _ghMesh.Value
                    doc.Objects.AddMesh(_mesh, objAttributes)
                End If
            Next

            ' Skip dialog boxes (Enter)
            Call Rhino.RhinoApp.RunScript("_SelNone", True)
            ' The dash runs the command-line form without a dialog. Chr(34) quotes the name so
            ' that a layer name with spaces stays one token. Every object on the layer is
            ' selected, including any that were there before this run.
            Call Rhino.RhinoApp.RunScript("-_SelLayer " + Chr(34) + layer + Chr(34), True)
            ' The two Enter tokens accept the exporter's option prompts with their current
            ' settings.
            Call Rhino.RhinoApp.RunScript("-_Export " + Chr(34) + save + Chr(34) + " Enter Enter", True)
            ' This deletes the whole selection made by _SelLayer, not only the objects added here.
            Call Rhino.RhinoApp.RunScript("_delete", True)

            ' The index is looked up again by name before the layer is removed, and the True
            ' argument runs the deletion quietly.
            index = doc.Layers.Find(layer, True)
            doc.Layers.Delete(index, True)
        End If

    End Sub
End Class
