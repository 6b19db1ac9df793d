Option Strict On
Option Explicit On



Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' While this is Nothing, lookups use the current thread's CurrentUICulture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager is built on first use, and later calls return the same cached
                ' instance.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must match the name of the embedded resources in this
                    ' assembly, or every lookup below fails.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LunchBox.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                ' The new culture applies to every later lookup through this module, not just the
                ' next one.
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DATA_JSONtoXML() As System.Drawing.Bitmap
            Get
                ' The key is case-sensitive and must match the name in the resource file. A key
                ' that is not there gives Nothing rather than an error.
                Dim obj As Object = ResourceManager.GetObject("DATA_JSONtoXML", resourceCulture)
                ' CType passes Nothing through, but it throws InvalidCastException if the stored
                ' object is not a Bitmap.
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property DATA_XMLtoJSON() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DATA_XMLtoJSON", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property GEN_Attractor() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GEN_Attractor", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property GEN_AttractorNorm() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GEN_AttractorNorm", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property GEN_ConstQuadSub() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GEN_ConstQuadSub", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property GEN_Frame() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GEN_Frame", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property GEN_QuadSub() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GEN_QuadSub", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property GEN_TriSub() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GEN_TriSub", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property LogoSMALL() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LogoSMALL", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property LogoSMALL1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LogoSMALL1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Enneper() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_Enneper", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Helicoid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_Helicoid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Klein() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_Klein", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Mobius() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_Mobius", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Paraboloid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_Paraboloid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_PlatoCube() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_PlatoCube", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_PlatoDodec() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_PlatoDodec", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_PlatoIcosa() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_PlatoIcosa", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_PlatoOcta() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_PlatoOcta", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_PlatoTetra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_PlatoTetra", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_PluckerConoid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_PluckerConoid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Supershape() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MATH_Supershape", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property MATH_Torus() As System.Drawing.Bitmap
            Get
                ' The torus component returns this as its 24x24 icon, so renaming this property
                ' means changing that reference too.
                Dim obj As Object = ResourceManager.GetObject("MATH_Torus", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_Diamond() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_Diamond", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_DiamondGrid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_DiamondGrid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_HexCells() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_HexCells", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_Quad() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_Quad", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_QuadGrid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_QuadGrid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_QuadRand() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_QuadRand", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_QuadStag() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_QuadStag", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_SkewQuad() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_SkewQuad", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_Tri() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_Tri", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_TriB() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_TriB", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PANEL_TriC() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PANEL_TriC", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_BraceGrid1D() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_BraceGrid1D", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_BraceGrid2D() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_BraceGrid2D", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_Diagrid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_Diagrid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_Grid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_Grid", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_Hexagon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_Hexagon", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_SpaceTruss() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_SpaceTruss", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_SpaceTruss2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_SpaceTruss2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_TriSub() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_TriSub", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property STRUCT_Truss() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("STRUCT_Truss", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_ArcDivide() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_ArcDivide", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_CreateChartForm() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_CreateChartForm", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_CreateDataGridForm() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_CreateDataGridForm", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_Createlayers() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_Createlayers", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_DeconWireframe() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_DeconWireframe", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_FlatCheck() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_FlatCheck", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_MeshEdges() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_MeshEdges", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_MeshReduce() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_MeshReduce", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_Patch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_Patch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_RandomSplitList() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_RandomSplitList", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_RebuildSurface() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_RebuildSurface", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_Relative() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_Relative", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_ReverseSrf() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_ReverseSrf", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_SortDup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_SortDup", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_SortDupBrep() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_SortDupBrep", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_SortDupCurve() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_SortDupCurve", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_SortDupPoint() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_SortDupPoint", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UTIL_Unroll() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UTIL_Unroll", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_Bake() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_Bake", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_CreateCSV() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_CreateCSV", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_CreateDataSet() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_CreateDataSet", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_CreateDataTable() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_CreateDataTable", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_CreateXML() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_CreateXML", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_ExportMesh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_ExportMesh", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_LaunchApp() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_LaunchApp", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_LayerNames() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_LayerNames", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_LayerRef() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_LayerRef", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_ParseCSV() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_ParseCSV", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_ReadXML() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_ReadXML", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_RhinoCommand() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_RhinoCommand", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_TreeToXML() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_TreeToXML", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_XLRead() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_XLRead", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_XLRead_Legacy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_XLRead_Legacy", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_XLWrite() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_XLWrite", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property WF_XLWrite_Legacy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("WF_XLWrite_Legacy", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
