' Stand-in for ArcObjects (ArcMap is not available here): reading and writing the stand-in file geodatabase (.tsv tables, .asc grids).
Imports System.Globalization
Imports System.Text
Imports NtsGeometry = NetTopologySuite.Geometries.Geometry
Imports NetTopologySuite.IO
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Class TsvField
        Public Name As String
        Public Type As String
        Public MetresPerUnit As Double = 1.0
        Public Sub New(strName As String, strType As String, Optional dblMetresPerUnit As Double = 1.0)
            Name = strName : Type = strType : MetresPerUnit = dblMetresPerUnit
        End Sub
        Public ReadOnly Property IsGeometry As Boolean
            Get
                Return Type = "Point" OrElse Type = "Polyline" OrElse Type = "Polygon"
            End Get
        End Property

        ' A value converted to this field's type (null, or blank text for a non-text field, becomes DBNull).
        Public Function Coerce(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso Type <> "String" AndAlso CStr(v).Trim() = "") Then Return DBNull.Value
            Select Case Type
                Case "OID", "Integer" : Return CInt(v)
                Case "Double" : Return CDbl(v)
                Case "Date" : Return If(TypeOf v Is String, DateTime.Parse(CStr(v), CultureInfo.InvariantCulture), CDate(v))
                Case "String" : Return Convert.ToString(v, CultureInfo.InvariantCulture)
                Case Else : Return If(TypeOf v Is NtsShape, DirectCast(v, NtsShape).Geometry, v)
            End Select
        End Function
    End Class

    Public Class TsvTable
        Public Fields As New List(Of TsvField)
        Public Rows As New List(Of Object())

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Public Shared Function Load(strFile As String) As TsvTable
            Dim t As New TsvTable
            Dim lines = File.ReadAllLines(GdbPaths.NormalisePath(strFile), Encoding.UTF8)
            If lines.Length = 0 Then Return t
            t.Fields = ParseHeader(lines(0))
            Dim reader As New WKTReader()
            For i = 1 To lines.Length - 1
                If lines(i) = "" Then Continue For
                Dim cells = lines(i).Split(ControlChars.Tab)
                Dim row(t.Fields.Count - 1) As Object
                For j = 0 To t.Fields.Count - 1
                    Dim s = If(j < cells.Length, cells(j), "")
                    row(j) = ParseCell(s, t.Fields(j), reader)
                Next
                t.Rows.Add(row)
            Next
            Return t
        End Function

        ' Fields named by a header line (`Name:Type[:metres per unit]` cells).
        Public Shared Function ParseHeader(strLine As String) As List(Of TsvField)
            Dim lst As New List(Of TsvField)
            If String.IsNullOrEmpty(strLine) Then Return lst
            For Each cell In strLine.Split(ControlChars.Tab)
                Dim parts = cell.Split(":"c)
                Dim mpu As Double = 1.0
                If parts.Length > 2 AndAlso parts(2).Trim() <> "" Then mpu = Double.Parse(parts(2), Inv)
                lst.Add(New TsvField(parts(0).Trim(), If(parts.Length > 1, parts(1).Trim(), "String"), mpu))
            Next
            Return lst
        End Function

        ' The fields of a .tsv file, reading its first line only.
        Public Shared Function LoadHeader(strFile As String) As List(Of TsvField)
            Return ParseHeader(File.ReadLines(GdbPaths.NormalisePath(strFile), Encoding.UTF8).FirstOrDefault())
        End Function

        Private Shared Function ParseCell(s As String, f As TsvField, reader As WKTReader) As Object
            If s = "" Then Return DBNull.Value
            Select Case f.Type
                Case "OID", "Integer" : Return CInt(Double.Parse(s, Inv))
                Case "Double" : Return Double.Parse(s, Inv)
                Case "Date" : Return DateTime.Parse(s, Inv)
                Case "Point", "Polyline", "Polygon" : Return reader.Read(s)
                Case Else : Return s
            End Select
        End Function

        Public Shared Function FormatCell(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            If TypeOf v Is NtsGeometry Then Return DirectCast(v, NtsGeometry).AsText()
            If TypeOf v Is Double Then Return FormatDouble(DirectCast(v, Double))
            If TypeOf v Is Single Then Return FormatDouble(CDbl(DirectCast(v, Single)))
            If TypeOf v Is DateTime Then Return DirectCast(v, DateTime).ToString("yyyy-MM-dd HH:mm:ss", Inv)
            If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, Inv)
            Return v.ToString().Replace(ControlChars.Tab, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ' Invariant culture, the shortest form that reads back to the same value.
        Public Shared Function FormatDouble(d As Double) As String
            For Each fmt In {"G15", "G16"}
                Dim s = d.ToString(fmt, Inv)
                If Double.Parse(s, Inv) = d Then Return s
            Next
            Return d.ToString("R", Inv)
        End Function

        Public Sub Save(strFile As String)
            Dim sb As New StringBuilder
            sb.Append(String.Join(ControlChars.Tab, Fields.Select(Function(f) f.Name & ":" & f.Type &
                If(f.IsGeometry AndAlso f.MetresPerUnit <> 1.0, ":" & FormatDouble(f.MetresPerUnit), ""))))
            sb.Append(vbLf)
            For Each row In Rows
                sb.Append(String.Join(ControlChars.Tab, row.Select(Function(v) FormatCell(v))))
                sb.Append(vbLf)
            Next
            File.WriteAllText(GdbPaths.NormalisePath(strFile), sb.ToString(), New UTF8Encoding(False))
        End Sub

        ' Index of the field named strName (case-insensitive) in lstFields, -1 when absent.
        Public Shared Function FieldIndex(lstFields As List(Of TsvField), strName As String) As Integer
            If strName Is Nothing Then Return -1
            Return lstFields.FindIndex(Function(f) String.Equals(f.Name, strName.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FieldIndex(strName As String) As Integer
            Return FieldIndex(Fields, strName)
        End Function

        Public ReadOnly Property ShapeIndex As Integer
            Get
                Return Fields.FindIndex(Function(f) f.IsGeometry)
            End Get
        End Property

        Public ReadOnly Property OidIndex As Integer
            Get
                Return Fields.FindIndex(Function(f) f.Type = "OID")
            End Get
        End Property

        Public Function NextOid() As Integer
            Dim i = OidIndex, m = 0
            If i < 0 Then Return Rows.Count + 1
            For Each r In Rows
                If Not TypeOf r(i) Is DBNull AndAlso r(i) IsNot Nothing AndAlso CInt(r(i)) > m Then m = CInt(r(i))
            Next
            Return m + 1
        End Function

        ' Where clause: `Field = 'text'` (case-sensitive) or `Field = number`, joined by OR; empty matches all.
        Public Function Matches(row As Object(), strWhere As String) As Boolean
            If String.IsNullOrWhiteSpace(strWhere) Then Return True
            ' Only `Field = value` comparisons joined by OR are understood, unlike the SQL where
            ' clauses ArcObjects accepts: AND, LIKE, IN, other comparison operators and IS NULL
            ' are not handled, and a row whose field is null never matches.
            For Each cmp In strWhere.Split({" OR "}, StringSplitOptions.None)
                Dim parts = cmp.Split({"="c}, 2)
                Dim v = row(FieldIndex(parts(0))), lit = parts(1).Trim()
                If IsDBNull(v) Then Continue For
                ' A quoted literal is compared with the FormatCell text of the value, so a date
                ' matches only in its `yyyy-MM-dd HH:mm:ss` form, and a number matches only in its
                ' shortest round-trip form.
                If If(lit.StartsWith("'"), FormatCell(v) = lit.Substring(1, lit.Length - 2).Replace("''", "'"), CDbl(v) = Double.Parse(lit, Inv)) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class AsciiGrid
        Public NCols As Integer, NRows As Integer
        Public XllCorner As Double, YllCorner As Double, CellSize As Double
        Public NoData As Double = -9999
        Public Values As Double(,)

        Public Shared Function Load(strFile As String) As AsciiGrid
            Dim g As New AsciiGrid
            Dim inv = CultureInfo.InvariantCulture
            Dim tokens As New List(Of String)
            Dim header As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim centre = False
            For Each line In File.ReadAllLines(GdbPaths.NormalisePath(strFile))
                Dim parts = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                If tokens.Count = 0 AndAlso parts.Length = 2 AndAlso Char.IsLetter(parts(0)(0)) Then
                    header(parts(0)) = parts(1)
                Else
                    tokens.AddRange(parts)
                End If
            Next
            g.NCols = CInt(header("ncols")) : g.NRows = CInt(header("nrows"))
            g.CellSize = Double.Parse(header("cellsize"), inv)
            If header.ContainsKey("xllcenter") Then
                g.XllCorner = Double.Parse(header("xllcenter"), inv) - g.CellSize / 2
                g.YllCorner = Double.Parse(header("yllcenter"), inv) - g.CellSize / 2
            Else
                g.XllCorner = Double.Parse(header("xllcorner"), inv)
                g.YllCorner = Double.Parse(header("yllcorner"), inv)
            End If
            If header.ContainsKey("nodata_value") Then g.NoData = Double.Parse(header("nodata_value"), inv)
            ReDim g.Values(g.NRows - 1, g.NCols - 1)
            For r = 0 To g.NRows - 1
                For c = 0 To g.NCols - 1
                    Dim k = r * g.NCols + c
                    g.Values(r, c) = If(k < tokens.Count, Double.Parse(tokens(k), inv), g.NoData)
                Next
            Next
            Return g
        End Function

        Public Sub Save(strFile As String)
            Dim inv = CultureInfo.InvariantCulture
            Dim isInt = True
            For Each v In Values
                If v <> Math.Floor(v) Then isInt = False : Exit For
            Next
            Dim sb As New StringBuilder
            sb.Append("ncols " & NCols & vbLf & "nrows " & NRows & vbLf)
            sb.Append("xllcorner " & TsvTable.FormatDouble(XllCorner) & vbLf & "yllcorner " & TsvTable.FormatDouble(YllCorner) & vbLf)
            sb.Append("cellsize " & TsvTable.FormatDouble(CellSize) & vbLf)
            sb.Append("NODATA_value " & If(isInt, Math.Round(NoData).ToString("0", inv), TsvTable.FormatDouble(NoData)) & vbLf)
            For r = 0 To NRows - 1
                Dim cells(NCols - 1) As String
                For c = 0 To NCols - 1
                    cells(c) = If(isInt, Values(r, c).ToString("0", inv), TsvTable.FormatDouble(Values(r, c)))
                Next
                sb.Append(String.Join(" ", cells) & vbLf)
            Next
            File.WriteAllText(GdbPaths.NormalisePath(strFile), sb.ToString(), New UTF8Encoding(False))
        End Sub
    End Class

    Public Module GdbPaths
        Public Function SplitDatasetPath(strPath As String, ByRef strFolder As String, ByRef strName As String) As Boolean
            If String.IsNullOrEmpty(strPath) Then Return False
            Dim p = strPath.TrimEnd("\"c, "/"c)
            Dim i = p.LastIndexOfAny({"\"c, "/"c})
            If i < 0 Then Return False
            strFolder = p.Substring(0, i)
            If strFolder = "" Then strFolder = p.Substring(0, 1)
            strName = p.Substring(i + 1)
            Return True
        End Function

        Public Function FindDatasetFile(strPath As String) As String
            Dim folder As String = Nothing, name As String = Nothing
            If Not SplitDatasetPath(strPath, folder, name) Then Return Nothing
            folder = NormalisePath(folder)
            If Not Directory.Exists(folder) Then Return Nothing
            For Each ext In {".tsv", ".asc"}
                Dim f = FindFile(folder, name & ext)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        ' Case-insensitive lookup of a file in a folder; Nothing when absent.
        Public Function FindFile(strFolder As String, strFileName As String) As String
            strFolder = NormalisePath(strFolder)
            If Not Directory.Exists(strFolder) Then Return Nothing
            Dim exact = Path.Combine(strFolder, strFileName)
            If File.Exists(exact) Then Return exact
            For Each f In Directory.GetFiles(strFolder)
                If String.Equals(Path.GetFileName(f), strFileName, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        Public Function NormalisePath(strPath As String) As String
            If strPath Is Nothing Then Return Nothing
            Dim p = strPath.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
            If p.Length > 1 AndAlso p.EndsWith(Path.DirectorySeparatorChar) Then p = p.TrimEnd(Path.DirectorySeparatorChar)
            If p = "" Then p = Path.DirectorySeparatorChar
            Return p
        End Function
    End Module

End Namespace
