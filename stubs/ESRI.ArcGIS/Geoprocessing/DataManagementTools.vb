' Stand-in for ArcObjects (ArcMap is not available here): Data Management tools CalculateField and Delete.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessing.GpData

Namespace ESRI.ArcGIS.DataManagementTools

    ' Expression `[FieldName]`: copies that field's value into Field on every row.
    Public Class CalculateField
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_table As Object
        Public Property Field As Object
        Public Property expression As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "CalculateField"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            Dim p = gp.ResolvePath(in_table)
            Dim file = FindFile(p, ".tsv")
            Dim t = TsvTable.Load(file)
            Dim target = t.FieldIndex(Text(Field))
            If target < 0 Then Throw New ArgumentException("Field " & Text(Field) & " does not exist in " & p & ".")
            Dim expr = Text(expression).Trim()
            ' Only a single bracketed field name is accepted; the ArcGIS tool evaluates full VB or
            ' Python expressions.
            If Not (expr.StartsWith("[") AndAlso expr.EndsWith("]")) Then Throw New NotSupportedException("Expression " & expr & " is not supported.")
            Dim source = t.FieldIndex(expr.Substring(1, expr.Length - 2))
            If source < 0 Then Throw New ArgumentException("Field in expression " & expr & " does not exist in " & p & ".")
            For Each row In t.Rows
                row(target) = t.Fields(target).Coerce(row(source))
            Next
            t.Save(file)
        End Sub
    End Class

    ' Deletes a dataset (data_type "Table": the .tsv, "Raster": the .asc).
    Public Class Delete
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_data As Object
        Public Property data_type As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "Delete"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            IO.File.Delete(FindFile(gp.ResolvePath(in_data), If(Text(data_type) = "Raster", ".asc", ".tsv")))
        End Sub
    End Class

End Namespace
