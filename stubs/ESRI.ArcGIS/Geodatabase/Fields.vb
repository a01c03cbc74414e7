' Stand-in for ArcObjects (ArcMap is not available here): fields, field lists and query filters.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Class Field
        Implements IField, IFieldEdit2
        Public Sub New()
        End Sub

        Friend Sub New(objField As TsvField)
            Name = objField.Name
            Type = [Enum].Parse(GetType(esriFieldType), "esriFieldType" & If(objField.IsGeometry, "Geometry", objField.Type))
            If objField.IsGeometry Then GeometryDef = New GeometryDef(objField.MetresPerUnit)
        End Sub

        Public Property Name As String = "" Implements IField.Name, IFieldEdit.Name
        Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString Implements IField.Type, IFieldEdit.Type
        ''' <summary>
        ''' Precision and Scale are only stored here and nothing in this stub reads them, whereas
        ''' ArcObjects uses them to define the column when the field is added to a table.
        ''' </summary>
        Public Property Precision As Integer Implements IFieldEdit.Precision
        Public Property Scale As Integer Implements IFieldEdit.Scale
        Public ReadOnly Property GeometryDef As IGeometryDef Implements IField.GeometryDef

        ' The stand-in type names are the esriFieldType names without their prefix.
        Friend Shared Function ToTsvType(eType As esriFieldType) As String
            Return eType.ToString().Substring("esriFieldType".Length)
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
        Private ReadOnly mlstFields As List(Of TsvField)

        Public Sub New(lstFields As List(Of TsvField))
            mlstFields = lstFields.ToList()
        End Sub
        Public ReadOnly Property Field(intIndex As Integer) As IField Implements IFields.Field
            Get
                Return New Field(mlstFields(intIndex))
            End Get
        End Property
        Public Function FindField(strName As String) As Integer Implements IFields.FindField
            Return TsvTable.FieldIndex(mlstFields, strName)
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
