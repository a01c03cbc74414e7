' Stand-in for ArcObjects (ArcMap is not available here): geometry interfaces over NetTopologySuite, envelopes, points, spatial references.
Imports NtsGeometry = NetTopologySuite.Geometries.Geometry

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryAny = 7
        esriGeometryPoint = 1
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
    End Enum

    Public Interface IGeometry
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
    End Interface

    Public Interface ICurve
        ReadOnly Property Length As Double
    End Interface

    ' A shape read from the stand-in geodatabase: wraps the NTS geometry (coordinates in data units).
    Public Class NtsShape
        Implements IGeometry, IArea, ICurve
        Public ReadOnly Property Geometry As NtsGeometry
        Public Sub New(objGeometry As NtsGeometry)
            Geometry = objGeometry
        End Sub
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Geometry.Area
            End Get
        End Property
        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Geometry.Length
            End Get
        End Property
    End Class

    Public Interface IEnvelope
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
    End Interface

    ''' <summary>
    ''' Bounds start at 0 here, while a new ArcObjects envelope is empty and reports NaN for them.
    ''' </summary>
    Public Class Envelope
        Implements IEnvelope
        Public Property XMin As Double Implements IEnvelope.XMin
        Public Property YMin As Double Implements IEnvelope.YMin
        Public Property XMax As Double Implements IEnvelope.XMax
        Public Property YMax As Double Implements IEnvelope.YMax
    End Class

    Public Interface IPnt
        Property X As Double
    End Interface

    ''' <summary>
    ''' Only X exists here; the ArcObjects point also carries Y.
    ''' </summary>
    Public Class Pnt
        Implements IPnt
        Public Property X As Double Implements IPnt.X
    End Class

    Public Interface ISpatialReference
    End Interface

    Public Interface ILinearUnit
        ReadOnly Property MetersPerUnit As Double
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As ILinearUnit
    End Interface

    Public Class LinearUnit
        Implements ILinearUnit
        Public Sub New(dblMetersPerUnit As Double)
            MetersPerUnit = dblMetersPerUnit
        End Sub
        Public ReadOnly Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit
    End Class

    ' The stand-in's only spatial reference: a projected system known by its linear unit.
    Public Class ProjectedCoordinateSystem
        Implements IProjectedCoordinateSystem
        Public Sub New(dblMetersPerUnit As Double)
            CoordinateUnit = New LinearUnit(dblMetersPerUnit)
        End Sub
        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
    End Class

End Namespace
