' Stand-in for ArcObjects (ArcMap is not available here): fields, field lists and query filters.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Class Field
        Implements IField, IFieldEdit2
        Private mstrName As String = ""
        Private meType As esriFieldType = esriFieldType.esriFieldTypeString
        Private mobjGeometryDef As IGeometryDef

        Public Sub New()
        End Sub

        Friend Sub New(objField As TsvField)
            mstrName = objField.Name
            meType = ToEsriType(objField.Type)
            If objField.IsGeometry Then mobjGeometryDef = New GeometryDef(objField.MetresPerUnit)
        End Sub

        Public Property Name As String Implements IField.Name, IFieldEdit.Name
            Get
                Return mstrName
            End Get
            Set(value As String)
                mstrName = value
            End Set
        End Property
        Public Property Type As esriFieldType Implements IField.Type, IFieldEdit.Type
            Get
                Return meType
            End Get
            Set(value As esriFieldType)
                meType = value
            End Set
        End Property
        Public Property Precision As Integer Implements IFieldEdit.Precision
        Public Property Scale As Integer Implements IFieldEdit.Scale
        Public ReadOnly Property GeometryDef As IGeometryDef Implements IField.GeometryDef
            Get
                Return mobjGeometryDef
            End Get
        End Property

        Friend Shared Function ToEsriType(strType As String) As esriFieldType
            Select Case strType
                Case "OID" : Return esriFieldType.esriFieldTypeOID
                Case "Integer" : Return esriFieldType.esriFieldTypeInteger
                Case "Double" : Return esriFieldType.esriFieldTypeDouble
                Case "Date" : Return esriFieldType.esriFieldTypeDate
                Case "Point", "Polyline", "Polygon" : Return esriFieldType.esriFieldTypeGeometry
                Case Else : Return esriFieldType.esriFieldTypeString
            End Select
        End Function

        Friend Shared Function ToTsvType(eType As esriFieldType) As String
            Select Case eType
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger : Return "Integer"
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : Return "Double"
                Case esriFieldType.esriFieldTypeDate : Return "Date"
                Case esriFieldType.esriFieldTypeOID : Return "OID"
                Case esriFieldType.esriFieldTypeString : Return "String"
                Case Else : Throw New ArgumentException("Field type not supported: " & eType.ToString())
            End Select
        End Function
    End Class

    Public Class GeometryDef
        Implements IGeometryDef
        Public Sub New(dblMetresPerUnit As Double)
            SpatialReference = New ProjectedCoordinateSystem(dblMetresPerUnit)
        End Sub
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference
    End Class

    Public Class TsvFields
        Implements IFields
        Private ReadOnly mlstFields As New List(Of IField)

        Public Sub New(lstFields As IEnumerable(Of TsvField))
            For Each f In lstFields
                mlstFields.Add(New Field(f))
            Next
        End Sub
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return mlstFields.Count
            End Get
        End Property
        Public ReadOnly Property Field(intIndex As Integer) As IField Implements IFields.Field
            Get
                Return mlstFields(intIndex)
            End Get
        End Property
        Public Function FindField(strName As String) As Integer Implements IFields.FindField
            If strName Is Nothing Then Return -1
            Return mlstFields.FindIndex(Function(f) String.Equals(f.Name, strName.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

End Namespace
