' Stand-in for ArcObjects (ArcMap is not available here): Analysis tools Clip, Select, Intersect and SpatialJoin.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessing.GpData
Imports NG = NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Prepared
Imports NetTopologySuite.Index.Strtree
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG

Namespace ESRI.ArcGIS.AnalysisTools

    Friend Module GeoOps
        Friend Function Geom(value As Object) As NG.Geometry
            Dim g = TryCast(value, NG.Geometry)
            If g Is Nothing OrElse g.IsEmpty Then Return Nothing
            Return g
        End Function

        Friend Function Intersection(a As NG.Geometry, b As NG.Geometry, intDimension As Integer) As NG.Geometry
            Return KeepDimension(OverlayNGRobust.Overlay(a, b, SpatialFunction.Intersection), intDimension)
        End Function

        ' Spatial index of a table's geometries, by row index.
        Friend Function Index(t As TsvTable) As STRtree(Of Integer)
            Dim tree As New STRtree(Of Integer)
            For i = 0 To t.Rows.Count - 1
                Dim g = Geom(t.Rows(i)(t.ShapeIndex))
                If g IsNot Nothing Then tree.Insert(g.EnvelopeInternal, i)
            Next
            Return tree
        End Function

        Friend Function Candidates(tree As STRtree(Of Integer), env As NG.Envelope) As List(Of Integer)
            Dim l = tree.Query(env).ToList()
            l.Sort()
            Return l
        End Function

        ' Copy of the table's fields with no rows.
        Friend Function EmptyCopy(t As TsvTable) As TsvTable
            Dim o As New TsvTable
            For Each f In t.Fields
                o.Fields.Add(New TsvField(f.Name, f.Type, f.MetresPerUnit))
            Next
            Return o
        End Function

        ' Adds a copy of row with the next OBJECTID (from 1) and, when given, a new geometry.
        Friend Sub AddCopy(o As TsvTable, row As Object(), g As NG.Geometry)
            Dim r = DirectCast(row.Clone(), Object())
            If o.OidIndex >= 0 Then r(o.OidIndex) = o.Rows.Count + 1
            If g IsNot Nothing Then r(o.ShapeIndex) = g
            o.Rows.Add(r)
        End Sub
    End Module

    Public Class Clip
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_features As Object
        Public Property clip_features As Object
        Public Property out_feature_class As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "Clip"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            Dim t = LoadFeatures(gp.ResolvePath(in_features))
            Dim c = LoadFeatures(gp.ResolvePath(clip_features))
            If c.Fields(c.ShapeIndex).Type <> "Polygon" Then Throw New ArgumentException("Clip features must be polygons.")
            Dim o = EmptyCopy(t)
            Dim s = t.ShapeIndex, d = Dimension(t.Fields(s))
            Dim area = OverlayNGRobust.Union(c.Rows.Select(Function(r) Geom(r(c.ShapeIndex))).Where(Function(g) g IsNot Nothing).ToList())
            If area IsNot Nothing AndAlso Not area.IsEmpty Then
                Dim prep = PreparedGeometryFactory.Prepare(area)
                For Each row In t.Rows
                    Dim g = Geom(row(s))
                    If g Is Nothing OrElse Not prep.Intersects(g) Then Continue For
                    Dim r = If(prep.ContainsProperly(g), g, GeoOps.Intersection(g, area, d))
                    If r IsNot Nothing Then AddCopy(o, row, r)
                Next
            End If
            o.Save(OutputFile(gp, out_feature_class, ".tsv"))
        End Sub
    End Class

    Public Class [Select]
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_features As Object
        Public Property out_feature_class As Object
        Public Property where_clause As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "Select"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            Dim t = LoadTable(gp.ResolvePath(in_features))
            Dim o = EmptyCopy(t)
            For Each row In t.Rows
                If t.Matches(row, Text(where_clause)) Then AddCopy(o, row, Nothing)
            Next
            o.Save(OutputFile(gp, out_feature_class, ".tsv"))
        End Sub
    End Class

    ' ONLY_FID / INPUT: OBJECTID, Shape, FID_<first>, FID_<second>; one row per intersecting pair.
    Public Class Intersect
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_features As Object
        Public Property out_feature_class As Object
        Public Property join_attributes As Object
        Public Property output_type As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "Intersect"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            Dim paths = Text(in_features).Split(";"c).Select(Function(p) p.Trim().Trim(""""c).Trim()).Where(Function(p) p <> "").Select(Function(p) gp.ResolvePath(p)).ToList()
            ' Exactly two inputs are accepted here, while the ArcGIS Intersect tool takes any
            ' number of input feature classes.
            If paths.Count <> 2 Then Throw New ArgumentException("Intersect needs two input feature classes.")
            ' Only ONLY_FID and INPUT are provided for here; the ArcGIS tool also offers ALL and
            ' NO_FID join attributes and LINE or POINT output.
            RequireOption(join_attributes, "ONLY_FID") : RequireOption(output_type, "INPUT")
            Dim a = LoadFeatures(paths(0)), b = LoadFeatures(paths(1))
            Dim sa = a.ShapeIndex, sb = b.ShapeIndex
            Dim d = Math.Min(Dimension(a.Fields(sa)), Dimension(b.Fields(sb)))
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"OBJECTID", "Shape"}
            Dim o = NewTable(New TsvField("Shape", GeometryType(d), a.Fields(sa).MetresPerUnit),
                             New TsvField(UniqueName(names, "FID_" & DatasetName(paths(0))), "Integer"),
                             New TsvField(UniqueName(names, "FID_" & DatasetName(paths(1))), "Integer"))
            Dim tree = Index(b)
            For i = 0 To a.Rows.Count - 1
                Dim ga = Geom(a.Rows(i)(sa))
                If ga Is Nothing Then Continue For
                Dim prep = PreparedGeometryFactory.Prepare(ga)
                For Each j In Candidates(tree, ga.EnvelopeInternal)
                    Dim gb = Geom(b.Rows(j)(sb))
                    If Not prep.Intersects(gb) Then Continue For
                    Dim r = GeoOps.Intersection(ga, gb, d)
                    If r IsNot Nothing Then o.Rows.Add(New Object() {o.Rows.Count + 1, r, RowOid(a, i), RowOid(b, j)})
                Next
            Next
            o.Save(OutputFile(gp, out_feature_class, ".tsv"))
        End Sub
    End Class

    ' JOIN_ONE_TO_ONE / INTERSECT: one row per target: OBJECTID, Shape, Join_Count, TARGET_FID,
    ' the target's fields, then each field map's output field merged over the matching join features.
    Public Class SpatialJoin
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property target_features As Object
        Public Property join_features As Object
        Public Property out_feature_class As Object
        Public Property join_operation As Object
        Public Property field_mapping As Object
        Public Property match_option As Object
        Public Property search_radius As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "SpatialJoin"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            ' Only one-to-one joins with the INTERSECT match option are provided for, and
            ' search_radius is never read; the ArcGIS tool also offers one-to-many joins and other
            ' match options, and it uses the search radius when matching.
            RequireOption(join_operation, "JOIN_ONE_TO_ONE") : RequireOption(match_option, "INTERSECT")
            Dim t = LoadFeatures(gp.ResolvePath(target_features))
            Dim j = LoadFeatures(gp.ResolvePath(join_features))

            ' Field maps: the given mapping, or by default one map (merge rule First) per join field.
            Dim maps As List(Of IGPFieldMap)
            If TypeOf field_mapping Is GPFieldMappingClass Then
                maps = DirectCast(field_mapping, GPFieldMappingClass).Maps
            ElseIf Text(field_mapping) = "" Then
                maps = New List(Of IGPFieldMap)
                For Each f In j.Fields
                    If f.IsGeometry OrElse f.Type = "OID" Then Continue For
                    Dim m As New GPFieldMapClass
                    m.AddInputField(Nothing, New Field(f), -1, -1)
                    maps.Add(m)
                Next
            Else
                Throw New ArgumentException("Invalid field mapping.")
            End If

            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"OBJECTID", "Shape", "Join_Count", "TARGET_FID"}
            Dim st = t.ShapeIndex
            Dim o = NewTable(New TsvField("Shape", t.Fields(st).Type, t.Fields(st).MetresPerUnit), New TsvField("Join_Count", "Integer"), New TsvField("TARGET_FID", "Integer"))
            Dim targetCols As New List(Of Integer)
            For k = 0 To t.Fields.Count - 1
                Dim f = t.Fields(k)
                If f.IsGeometry OrElse f.Type = "OID" Then Continue For
                targetCols.Add(k)
                o.Fields.Add(New TsvField(UniqueName(names, f.Name), f.Type))
            Next
            Dim mapCols As New List(Of List(Of Integer))
            For Each m In maps
                If m.OutputField Is Nothing Then Throw New ArgumentException("A field map has no output field.")
                Dim cols As New List(Of Integer)
                For k = 0 To m.FieldCount - 1
                    Dim c = j.FieldIndex(m.GetField(k).Name)
                    If c < 0 Then Throw New ArgumentException("Field " & m.GetField(k).Name & " does not exist in " & Text(join_features) & ".")
                    cols.Add(c)
                Next
                mapCols.Add(cols)
                o.Fields.Add(New TsvField(UniqueName(names, m.OutputField.Name), Field.ToTsvType(m.OutputField.Type)))
            Next

            Dim sj = j.ShapeIndex
            Dim tree = Index(j)
            For i = 0 To t.Rows.Count - 1
                Dim g = Geom(t.Rows(i)(st))
                Dim matches As New List(Of Integer)
                If g IsNot Nothing Then
                    Dim prep = PreparedGeometryFactory.Prepare(g)
                    For Each k In Candidates(tree, g.EnvelopeInternal)
                        If prep.Intersects(Geom(j.Rows(k)(sj))) Then matches.Add(k)
                    Next
                End If
                Dim row As New List(Of Object) From {i + 1, t.Rows(i)(st), matches.Count, RowOid(t, i)}
                For Each k In targetCols
                    row.Add(t.Rows(i)(k))
                Next
                For m = 0 To maps.Count - 1
                    row.Add(o.Fields(row.Count).Coerce(Merge(maps(m).MergeRule, j, matches, mapCols(m))))
                Next
                o.Rows.Add(row.ToArray())
            Next
            o.Save(OutputFile(gp, out_feature_class, ".tsv"))
        End Sub

        ' Sum: the non-null values of every match added (0 when none); First: the first match's value.
        Private Shared Function Merge(rule As esriGPFieldMapMergeRule, j As TsvTable, matches As List(Of Integer), cols As List(Of Integer)) As Object
            ' Any rule other than Sum is handled as First here, whereas ArcGIS field maps also
            ' apply rules such as Last, Mean, Min, Max and Join.
            If rule = esriGPFieldMapMergeRule.esriGPFieldMapMergeRuleSum Then
                Dim total As Double = 0
                For Each k In matches
                    For Each c In cols
                        If Not IsNull(j.Rows(k)(c)) Then total += CDbl(j.Rows(k)(c))
                    Next
                Next
                Return total
            End If
            For Each k In matches
                For Each c In cols
                    Return j.Rows(k)(c)
                Next
            Next
            Return DBNull.Value
        End Function
    End Class

End Namespace
