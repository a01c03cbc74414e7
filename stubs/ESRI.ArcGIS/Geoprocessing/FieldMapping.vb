' Stand-in for ArcObjects (ArcMap is not available here): data elements, arrays and GP field mappings.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.esriSystem

    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(index As Integer) As Object
        Sub Add(unk As Object)
    End Interface

    Public Class Array
        Implements IArray
        Private ReadOnly mItems As New List(Of Object)
        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return mItems.Count
            End Get
        End Property
        Public ReadOnly Property Element(index As Integer) As Object Implements IArray.Element
            Get
                Return mItems(index)
            End Get
        End Property
        Public Sub Add(unk As Object) Implements IArray.Add
            mItems.Add(unk)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    ' A table or feature class described by its path and fields.
    Public Interface IDETable
        ReadOnly Property CatalogPath As String
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Friend Class DETable
        Implements IDETable
        Friend ReadOnly Fields As List(Of TsvField)
        Friend Sub New(strPath As String)
            CatalogPath = strPath
            Fields = TsvTable.LoadHeader(GpData.FindFile(strPath, ".tsv"))
        End Sub
        Public ReadOnly Property CatalogPath As String Implements IDETable.CatalogPath
    End Class

    Public Interface GPUtilities
        Function MakeDataElement(catalogPath As String, container As Object, workspace As Object) As Object
    End Interface

    Public Class GPUtilitiesClass
        Implements GPUtilities
        Public Function MakeDataElement(catalogPath As String, container As Object, workspace As Object) As Object Implements GPUtilities.MakeDataElement
            ' Always returns a table element read from the .tsv header and ignores container and
            ' workspace; the ArcObjects call returns an element that matches whatever dataset the
            ' path names.
            Return New DETable(catalogPath)
        End Function
    End Class

    ''' <summary>
    ''' Only First and Sum exist here; the ArcObjects enum also has rules such as Last, Mean, Min,
    ''' Max and Join.
    ''' </summary>
    Public Enum esriGPFieldMapMergeRule
        esriGPFieldMapMergeRuleFirst
        esriGPFieldMapMergeRuleSum
    End Enum

    Public Interface IGPFieldMap
        Property OutputField As IField
        Property MergeRule As esriGPFieldMapMergeRule
        ReadOnly Property FieldCount As Integer
        Function GetField(index As Integer) As IField
        Function FindInputField(table As IDETable, fieldName As String) As Integer
        Sub AddInputField(table As IDETable, field As IField, startPosition As Integer, endPosition As Integer)
    End Interface

    Public Class GPFieldMapClass
        Implements IGPFieldMap
        Private ReadOnly mInputs As New List(Of KeyValuePair(Of IDETable, IField))
        Public Property OutputField As IField Implements IGPFieldMap.OutputField
        Public Property MergeRule As esriGPFieldMapMergeRule = esriGPFieldMapMergeRule.esriGPFieldMapMergeRuleFirst Implements IGPFieldMap.MergeRule

        Public ReadOnly Property FieldCount As Integer Implements IGPFieldMap.FieldCount
            Get
                Return mInputs.Count
            End Get
        End Property

        Public Function GetField(index As Integer) As IField Implements IGPFieldMap.GetField
            Return mInputs(index).Value
        End Function

        Public Function FindInputField(table As IDETable, fieldName As String) As Integer Implements IGPFieldMap.FindInputField
            Return mInputs.FindIndex(Function(p) String.Equals(p.Key.CatalogPath, table.CatalogPath, StringComparison.OrdinalIgnoreCase) AndAlso
                                                 String.Equals(p.Value.Name, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddInputField(table As IDETable, field As IField, startPosition As Integer, endPosition As Integer) Implements IGPFieldMap.AddInputField
            ' startPosition and endPosition are ignored, so text values are never cut to a
            ' substring as ArcGIS field maps do with them.
            mInputs.Add(New KeyValuePair(Of IDETable, IField)(table, field))
            If OutputField Is Nothing Then OutputField = field
        End Sub
    End Class

    Public Class GPFieldMappingClass
        Friend ReadOnly Maps As New List(Of IGPFieldMap)

        ' One field map per attribute field of the tables (same-named fields share a map).
        Public Sub Initialize(tables As ESRI.ArcGIS.esriSystem.IArray, targetTable As Object)
            Maps.Clear()
            For i = 0 To tables.Count - 1
                Dim t = DirectCast(tables.Element(i), DETable)
                For Each f In t.Fields
                    If f.IsGeometry OrElse f.Type = "OID" Then Continue For
                    Dim k = FindFieldMap(f.Name)
                    If k < 0 Then
                        Maps.Add(New GPFieldMapClass)
                        k = Maps.Count - 1
                    End If
                    Maps(k).AddInputField(t, New Field(f), -1, -1)
                Next
            Next
        End Sub

        Public Function FindFieldMap(fieldName As String) As Integer
            Return Maps.FindIndex(Function(m) m.OutputField IsNot Nothing AndAlso String.Equals(m.OutputField.Name, fieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetFieldMap(index As Integer) As IGPFieldMap
            Return Maps(index)
        End Function

        Public Sub RemoveAll()
            Maps.Clear()
        End Sub

        Public Sub AddFieldMap(fieldMap As IGPFieldMap)
            Maps.Add(fieldMap)
        End Sub
    End Class

End Namespace
