' Stand-in for ArcObjects (ArcMap is not available here): the map, its layers, the view and the renderers; they keep what is set and draw nothing.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Public Enum esriViewDrawPhase
        ''' <summary>
        ''' Only the geography phase is defined here; the ArcObjects enumeration also has other draw
        ''' phases, such as background and selection.
        ''' </summary>
        esriViewGeography = 2
    End Enum

    Public Interface IActiveView
        Property Extent As IEnvelope
        Sub Refresh()
        Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope)
    End Interface

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property AreaOfInterest As IEnvelope
    End Interface

    Public Interface IMap
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(index As Integer) As ILayer
        Sub AddLayer(layer As ILayer)
        Sub DeleteLayer(layer As ILayer)
        Sub MoveLayer(layer As ILayer, toIndex As Integer)
    End Interface

    ''' <summary>The focus map; in data view it is also the active view.</summary>
    Public Class Map
        Implements IMap, IActiveView

        Private ReadOnly mobjLayers As New List(Of ILayer)

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return mobjLayers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILayer Implements IMap.Layer
            Get
                Return mobjLayers(index)
            End Get
        End Property

        ' A new layer goes to the top of the table of contents.
        Public Sub AddLayer(layer As ILayer) Implements IMap.AddLayer
            mobjLayers.Insert(0, layer)
        End Sub

        Public Sub DeleteLayer(layer As ILayer) Implements IMap.DeleteLayer
            mobjLayers.Remove(layer)
        End Sub

        Public Sub MoveLayer(layer As ILayer, toIndex As Integer) Implements IMap.MoveLayer
            If Not mobjLayers.Remove(layer) Then Return
            mobjLayers.Insert(Math.Max(0, Math.Min(toIndex, mobjLayers.Count)), layer)
        End Sub

        ''' <summary>
        ''' Starts as Nothing and returns exactly the envelope last set; ArcMap's view always has an
        ''' extent and fits a new one to the window's shape.
        ''' </summary>
        Public Property Extent As IEnvelope Implements IActiveView.Extent

        ''' <summary>
        ''' Refresh and PartialRefresh return at once and ignore every argument; in ArcMap they
        ''' invalidate the view, all of it or only the given phase and envelope, so that it is
        ''' redrawn.
        ''' </summary>
        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub

        Public Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope) Implements IActiveView.PartialRefresh
        End Sub
    End Class

    Public Interface IFeatureRenderer
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface

    Public Class FeatureLayerClass
        Implements IGeoFeatureLayer
        Private mobjFeatureClass As IFeatureClass

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer

        ' An unnamed layer takes the alias of its feature class.
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return mobjFeatureClass
            End Get
            Set(value As IFeatureClass)
                mobjFeatureClass = value
                If String.IsNullOrEmpty(Name) AndAlso value IsNot Nothing Then Name = value.AliasName
            End Set
        End Property

        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                If mobjFeatureClass Is Nothing Then Return Nothing
                Return CType(mobjFeatureClass, IGeoDataset).Extent
            End Get
        End Property
    End Class

    Public Class FeatureLayer
        Inherits FeatureLayerClass
    End Class

    Public Interface IRasterLayer
        Inherits ILayer
        Sub CreateFromDataset(rasterDataset As IRasterDataset)
        ReadOnly Property FilePath As String
    End Interface

    Public Class RasterLayerClass
        Implements IRasterLayer
        Private mobjDataset As IRasterDataset

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public ReadOnly Property FilePath As String = "" Implements IRasterLayer.FilePath

        Public Sub CreateFromDataset(rasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            mobjDataset = rasterDataset
            Dim objDataset As IDataset = CType(rasterDataset, IDataset)
            Name = objDataset.Name
            _FilePath = objDataset.Workspace.PathName & "\" & objDataset.Name
        End Sub

        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                If mobjDataset Is Nothing Then Return Nothing
                Return CType(mobjDataset, IGeoDataset).Extent
            End Get
        End Property
    End Class

    Public Class RasterLayer
        Inherits RasterLayerClass
    End Class

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
        Property Expanded As Boolean
        Sub Add(layer As ILayer)
    End Interface

    Public Class GroupLayerClass
        Implements IGroupLayer, ICompositeLayer
        Private ReadOnly mobjLayers As New List(Of ILayer)

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property Expanded As Boolean Implements IGroupLayer.Expanded

        Public Sub Add(layer As ILayer) Implements IGroupLayer.Add
            mobjLayers.Add(layer)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return mobjLayers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return mobjLayers(index)
            End Get
        End Property

        ' The union of the members' extents.
        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Dim objUnion As IEnvelope = Nothing
                For Each objLayer As ILayer In mobjLayers
                    Dim objEnv As IEnvelope = objLayer.AreaOfInterest
                    If objEnv Is Nothing Then Continue For
                    If objUnion Is Nothing Then
                        objUnion = New Envelope()
                        objUnion.XMin = objEnv.XMin : objUnion.YMin = objEnv.YMin
                        objUnion.XMax = objEnv.XMax : objUnion.YMax = objEnv.YMax
                    Else
                        objUnion.XMin = Math.Min(objUnion.XMin, objEnv.XMin) : objUnion.YMin = Math.Min(objUnion.YMin, objEnv.YMin)
                        objUnion.XMax = Math.Max(objUnion.XMax, objEnv.XMax) : objUnion.YMax = Math.Max(objUnion.YMax, objEnv.YMax)
                    End If
                Next
                Return objUnion
            End Get
        End Property
    End Class

    Public Class GroupLayer
        Inherits GroupLayerClass
    End Class

    Public Interface ISimpleRenderer
        Property Symbol As ISymbol
    End Interface

    Public Class SimpleRenderer
        Implements ISimpleRenderer, IFeatureRenderer
        Public Property Symbol As ISymbol Implements ISimpleRenderer.Symbol
    End Class

    ''' <summary>VB cannot call a property accessor by name, so the indexed values are get_/set_ methods.</summary>
    Public Interface IClassBreaksRenderer
        Property Field As String
        Property BreakCount As Integer
        Property MinimumBreak As Double
        Sub set_Break(index As Integer, value As Double)
        Function get_Break(index As Integer) As Double
        Sub set_Label(index As Integer, label As String)
        Function get_Label(index As Integer) As String
        ''' <summary>
        ''' No get_Symbol is declared, so a symbol once set cannot be read back through this
        ''' interface; the ArcObjects interface lets each class's symbol be read as well as written.
        ''' </summary>
        Sub set_Symbol(index As Integer, symbol As ISymbol)
    End Interface

    Public Class ClassBreaksRenderer
        Implements IClassBreaksRenderer, IFeatureRenderer
        Private mdblBreaks(-1) As Double
        Private mstrLabels(-1) As String
        Private mobjSymbols(-1) As ISymbol

        Public Property Field As String Implements IClassBreaksRenderer.Field
        Public Property MinimumBreak As Double Implements IClassBreaksRenderer.MinimumBreak

        Public Property BreakCount As Integer Implements IClassBreaksRenderer.BreakCount
            Get
                Return mdblBreaks.Length
            End Get
            Set(value As Integer)
                ReDim Preserve mdblBreaks(value - 1)
                ReDim Preserve mstrLabels(value - 1)
                ReDim Preserve mobjSymbols(value - 1)
            End Set
        End Property

        Public Sub set_Break(index As Integer, value As Double) Implements IClassBreaksRenderer.set_Break
            mdblBreaks(index) = value
        End Sub

        Public Function get_Break(index As Integer) As Double Implements IClassBreaksRenderer.get_Break
            Return mdblBreaks(index)
        End Function

        Public Sub set_Label(index As Integer, label As String) Implements IClassBreaksRenderer.set_Label
            mstrLabels(index) = label
        End Sub

        Public Function get_Label(index As Integer) As String Implements IClassBreaksRenderer.get_Label
            Return mstrLabels(index)
        End Function

        Public Sub set_Symbol(index As Integer, symbol As ISymbol) Implements IClassBreaksRenderer.set_Symbol
            mobjSymbols(index) = symbol
        End Sub
    End Class

End Namespace
