' Stand-in for ArcObjects (ArcMap is not available here): the geoprocessor that runs the tool classes, and shared tool helpers.
Imports ESRI.ArcGIS.Geodatabase
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geoprocessor

    Public Interface IGPProcess
        ReadOnly Property ToolName As String
    End Interface

    Public Class Geoprocessor
        Private ReadOnly mEnv As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mMessages As New List(Of String)
        Public Property OverwriteOutput As Boolean
        Public Property AddOutputsToMap As Boolean = True

        Public Sub SetEnvironmentValue(environmentName As String, value As Object)
            mEnv(environmentName) = value
        End Sub

        Public Sub ClearMessages()
            mMessages.Clear()
        End Sub

        ''' <summary>
        ''' The severity argument is ignored and every message so far is returned, unlike ArcGIS,
        ''' whose GetMessages returns only the messages of the severity asked for.
        ''' </summary>
        Public Function GetMessages(ByRef severity As Object) As String
            Return String.Join(Environment.NewLine, mMessages)
        End Function

        ' Runs the tool; a failing tool throws, with the reason kept for GetMessages.
        Public Function Execute(process As IGPProcess, trackCancel As Object) As Object
            mMessages.Add("Executing: " & process.ToolName)
            Try
                Dim tool = TryCast(process, ESRI.ArcGIS.Geoprocessing.IGPToolRun)
                ' A tool class with no Run here, such as Con, always fails with this error,
                ' whereas ArcGIS runs any tool it has a licence for.
                If tool Is Nothing Then Throw New NotSupportedException("Tool " & process.ToolName & " is not available.")
                tool.Run(Me)
                mMessages.Add("Succeeded: " & process.ToolName)
                ' The result is an empty object with none of the return value or status that an
                ' ArcGIS result carries.
                Return New ESRI.ArcGIS.Geoprocessing.GeoProcessorResult()
            Catch ex As Exception
                mMessages.Add("ERROR: " & ex.Message)
                mMessages.Add("Failed to execute (" & process.ToolName & ").")
                ' A failed tool surfaces as an InvalidOperationException wrapping the tool's own
                ' exception, where ArcGIS throws a COMException.
                Throw New InvalidOperationException(ex.Message, ex)
            End Try
        End Function

        ' A bare dataset name is taken from the "workspace" environment.
        Friend Function ResolvePath(value As Object) As String
            Dim p = If(value Is Nothing, "", value.ToString().Trim().Trim(""""c))
            If p = "" Then Throw New ArgumentException("A required dataset parameter is empty.")
            If p.IndexOfAny({"\"c, "/"c}) < 0 AndAlso mEnv.ContainsKey("workspace") AndAlso mEnv("workspace") IsNot Nothing Then
                p = mEnv("workspace").ToString().TrimEnd("\"c, "/"c) & "\" & p
            End If
            Return p
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGeoProcessorResult
    End Interface

    Friend Class GeoProcessorResult
        Implements IGeoProcessorResult
    End Class

    ' What every stand-in tool class does when the geoprocessor runs it.
    Friend Interface IGPToolRun
        Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor)
    End Interface

    Friend Module GpData
        Friend Function DatasetName(strPath As String) As String
            Dim folder As String = Nothing, name As String = Nothing
            If GdbPaths.SplitDatasetPath(strPath, folder, name) Then Return name
            Return strPath
        End Function

        ' The dataset's file with the given extension; throws when there is none.
        Friend Function FindFile(strPath As String, ext As String) As String
            Dim folder As String = Nothing, name As String = Nothing
            Dim f = If(GdbPaths.SplitDatasetPath(strPath, folder, name), GdbPaths.FindFile(folder, name & ext), Nothing)
            If f Is Nothing Then Throw New FileNotFoundException("Dataset " & strPath & " does not exist or is not supported.")
            Return f
        End Function

        Friend Function LoadTable(strPath As String) As TsvTable
            Return TsvTable.Load(FindFile(strPath, ".tsv"))
        End Function

        Friend Function LoadFeatures(strPath As String) As TsvTable
            Dim t = LoadTable(strPath)
            If t.ShapeIndex < 0 Then Throw New ArgumentException(strPath & " is not a feature class.")
            Return t
        End Function

        Friend Function LoadGrid(strPath As String) As AsciiGrid
            Return AsciiGrid.Load(FindFile(strPath, ".asc"))
        End Function

        ' A new output table: OBJECTID, then the given fields.
        Friend Function NewTable(ParamArray fields As TsvField()) As TsvTable
            Dim o As New TsvTable
            o.Fields.Add(New TsvField("OBJECTID", "OID"))
            o.Fields.AddRange(fields)
            Return o
        End Function

        ' Refuses an option value other than the one the stand-in does (empty means that one).
        Friend Sub RequireOption(value As Object, strSupported As String)
            If Text(value) <> "" AndAlso Not Text(value).Equals(strSupported, StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(Text(value) & " is not supported.")
        End Sub

        ' File to write the tool's output dataset to; an existing one is removed when overwriting is on.
        Friend Function OutputFile(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor, value As Object, ext As String) As String
            Dim strPath = gp.ResolvePath(value)
            Dim folder As String = Nothing, name As String = Nothing
            If Not GdbPaths.SplitDatasetPath(strPath, folder, name) OrElse name = "" Then Throw New ArgumentException("Invalid output path " & strPath & ".")
            folder = GdbPaths.NormalisePath(folder)
            If Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException("Output location " & folder & " does not exist.")
            For Each e In {".tsv", ".asc"}
                Dim existing = GdbPaths.FindFile(folder, name & e)
                If existing IsNot Nothing Then
                    If Not gp.OverwriteOutput Then Throw New IOException("Output " & strPath & " already exists.")
                    File.Delete(existing)
                End If
            Next
            Return Path.Combine(folder, name & ext)
        End Function

        Friend Function Text(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return value.ToString()
        End Function

        Friend Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        ' OBJECTID of a row (its position + 1 when the table has none).
        Friend Function RowOid(t As TsvTable, i As Integer) As Integer
            Dim k = t.OidIndex
            If k < 0 OrElse IsNull(t.Rows(i)(k)) Then Return i + 1
            Return CInt(t.Rows(i)(k))
        End Function

        Friend Function Dimension(f As TsvField) As Integer
            Select Case f.Type
                Case "Point" : Return 0
                Case "Polyline" : Return 1
                Case Else : Return 2
            End Select
        End Function

        Friend Function GeometryType(intDimension As Integer) As String
            Return {"Point", "Polyline", "Polygon"}(intDimension)
        End Function

        ' The parts of g of the given dimension, as one geometry; Nothing when there are none.
        Friend Function KeepDimension(g As NG.Geometry, intDimension As Integer) As NG.Geometry
            If g Is Nothing OrElse g.IsEmpty Then Return Nothing
            Dim parts As New List(Of NG.Geometry)
            CollectParts(g, intDimension, parts)
            If parts.Count = 0 Then Return Nothing
            If parts.Count = 1 Then Return parts(0)
            Dim f = g.Factory
            Select Case intDimension
                Case 0 : Return f.CreateMultiPoint(parts.Cast(Of NG.Point)().ToArray())
                Case 1 : Return f.CreateMultiLineString(parts.Cast(Of NG.LineString)().ToArray())
                Case Else : Return f.CreateMultiPolygon(parts.Cast(Of NG.Polygon)().ToArray())
            End Select
        End Function

        Private Sub CollectParts(g As NG.Geometry, intDimension As Integer, parts As List(Of NG.Geometry))
            If TypeOf g Is NG.GeometryCollection Then
                For i = 0 To g.NumGeometries - 1
                    CollectParts(g.GetGeometryN(i), intDimension, parts)
                Next
            ElseIf Not g.IsEmpty AndAlso CInt(g.Dimension) = intDimension Then
                parts.Add(g)
            End If
        End Sub

        ' Appends "_1", "_2"... until the name is not taken (case-insensitive); records it.
        Friend Function UniqueName(taken As HashSet(Of String), strName As String) As String
            Dim n = strName, k = 0
            While taken.Contains(n)
                k += 1 : n = strName & "_" & k
            End While
            taken.Add(n)
            Return n
        End Function
    End Module

End Namespace
