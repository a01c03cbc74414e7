' Stand-in for ArcObjects (ArcMap is not available here): Conversion tools PolygonToRaster and RasterToPolygon, Spatial Analyst ZonalStatisticsAsTable and Con.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessing.GpData
Imports NG = NetTopologySuite.Geometries
Imports NetTopologySuite.Algorithm.Locate
Imports NetTopologySuite.Operation.OverlayNG

Namespace ESRI.ArcGIS.ConversionTools

    ' CELL_CENTER: each cell takes value_field of the polygon holding its centre; origin on a multiple of cellsize.
    Public Class PolygonToRaster
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_features As Object
        Public Property value_field As Object
        Public Property out_rasterdataset As Object
        Public Property cell_assignment As Object
        ''' <summary>
        ''' Never read: where polygons overlap, the first in row order takes the cell, since filled
        ''' cells are skipped, while ArcGIS would let the priority field decide.
        ''' </summary>
        Public Property priority_field As Object
        Public Property cellsize As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "PolygonToRaster"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            RequireOption(cell_assignment, "CELL_CENTER")
            Dim t = LoadFeatures(gp.ResolvePath(in_features))
            Dim s = t.ShapeIndex
            If t.Fields(s).Type <> "Polygon" Then Throw New ArgumentException("Input features must be polygons.")
            Dim vf = t.FieldIndex(Text(value_field))
            If vf < 0 Then Throw New ArgumentException("Field " & Text(value_field) & " does not exist.")
            Dim polys = t.Rows.Where(Function(r) TypeOf r(s) Is NG.Geometry AndAlso Not DirectCast(r(s), NG.Geometry).IsEmpty AndAlso Not IsNull(r(vf))).ToList()
            If polys.Count = 0 Then Throw New ArgumentException("No features to convert.")
            Dim ext As New NG.Envelope()
            For Each r In polys
                ext.ExpandToInclude(DirectCast(r(s), NG.Geometry).EnvelopeInternal)
            Next
            Dim cs = CDbl(cellsize)
            If Not cs > 0 Then Throw New ArgumentException("Invalid cell size.")

            Dim g As New AsciiGrid With {.CellSize = cs}
            g.XllCorner = Math.Floor(ext.MinX / cs) * cs
            g.YllCorner = Math.Floor(ext.MinY / cs) * cs
            g.NCols = Math.Max(1, CInt(Math.Ceiling((ext.MaxX - g.XllCorner) / cs)))
            g.NRows = Math.Max(1, CInt(Math.Ceiling((ext.MaxY - g.YllCorner) / cs)))
            ReDim g.Values(g.NRows - 1, g.NCols - 1)
            Dim filled(g.NRows - 1, g.NCols - 1) As Boolean
            For Each r In polys
                Dim poly = DirectCast(r(s), NG.Geometry)
                Dim v = CDbl(r(vf))
                Dim loc As New IndexedPointInAreaLocator(poly)
                Dim e = poly.EnvelopeInternal
                Dim c0 = Math.Max(0, CInt(Math.Floor((e.MinX - g.XllCorner) / cs - 0.5)))
                Dim c1 = Math.Min(g.NCols - 1, CInt(Math.Ceiling((e.MaxX - g.XllCorner) / cs - 0.5)))
                Dim r0 = Math.Max(0, CInt(Math.Floor((e.MinY - g.YllCorner) / cs - 0.5)))
                Dim r1 = Math.Min(g.NRows - 1, CInt(Math.Ceiling((e.MaxY - g.YllCorner) / cs - 0.5)))
                For rb = r0 To r1   ' rows counted from the bottom
                    Dim y = g.YllCorner + (rb + 0.5) * cs
                    Dim row = g.NRows - 1 - rb
                    For c = c0 To c1
                        If filled(row, c) Then Continue For
                        If loc.Locate(New NG.Coordinate(g.XllCorner + (c + 0.5) * cs, y)) <> NG.Location.Exterior Then
                            g.Values(row, c) = v
                            filled(row, c) = True
                        End If
                    Next
                Next
            Next
            For row = 0 To g.NRows - 1
                For c = 0 To g.NCols - 1
                    If Not filled(row, c) Then g.Values(row, c) = g.NoData
                Next
            Next
            g.Save(OutputFile(gp, out_rasterdataset, ".asc"))
        End Sub
    End Class

    ' One polygon (union of its cell squares) per 4-connected region of equal values; field grid_code.
    Public Class RasterToPolygon
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_raster As Object
        Public Property raster_field As Object
        Public Property out_polygon_features As Object
        ''' <summary>
        ''' Never read: the polygons always follow the cell edges exactly, which ArcGIS does only
        ''' with NO_SIMPLIFY, its default being to simplify.
        ''' </summary>
        Public Property simplify As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "RasterToPolygon"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            RequireOption(raster_field, "Value")
            Dim g = LoadGrid(gp.ResolvePath(in_raster))
            Dim f As New NG.GeometryFactory()
            Dim o = NewTable(New TsvField("Shape", "Polygon"), New TsvField("grid_code", "Integer"))
            Dim seen(g.NRows - 1, g.NCols - 1) As Boolean
            Dim cs = g.CellSize
            For r = 0 To g.NRows - 1
                For c = 0 To g.NCols - 1
                    Dim v = g.Values(r, c)
                    If seen(r, c) OrElse v = g.NoData Then Continue For
                    ' Flood fill the region, gathering its cells per row.
                    Dim cells As New List(Of Integer)
                    Dim stack As New Stack(Of Integer)
                    stack.Push(r * g.NCols + c) : seen(r, c) = True
                    While stack.Count > 0
                        Dim k = stack.Pop()
                        cells.Add(k)
                        Dim kr = k \ g.NCols, kc = k Mod g.NCols
                        For d = 0 To 3
                            Dim nr = kr + {-1, 1, 0, 0}(d), nc = kc + {0, 0, -1, 1}(d)
                            If nr < 0 OrElse nc < 0 OrElse nr >= g.NRows OrElse nc >= g.NCols Then Continue For
                            If seen(nr, nc) OrElse g.Values(nr, nc) <> v Then Continue For
                            seen(nr, nc) = True
                            stack.Push(nr * g.NCols + nc)
                        Next
                    End While
                    ' Horizontal runs of cells as rectangles, then their union.
                    cells.Sort()
                    Dim rects As New List(Of NG.Geometry)
                    Dim i = 0
                    While i < cells.Count
                        Dim k0 = cells(i), n = 1
                        While i + n < cells.Count AndAlso cells(i + n) = k0 + n AndAlso (k0 + n) \ g.NCols = k0 \ g.NCols
                            n += 1
                        End While
                        Dim x0 = g.XllCorner + (k0 Mod g.NCols) * cs, x1 = x0 + n * cs
                        Dim y1 = g.YllCorner + (g.NRows - k0 \ g.NCols) * cs, y0 = y1 - cs
                        rects.Add(f.ToGeometry(New NG.Envelope(x0, x1, y0, y1)))
                        i += n
                    End While
                    Dim poly = OverlayNGRobust.Union(rects)
                    o.Rows.Add(New Object() {o.Rows.Count + 1, poly, CInt(v)})
                Next
            Next
            o.Save(OutputFile(gp, out_polygon_features, ".tsv"))
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalystTools

    ' One row per zone (VALUE, COUNT, MEAN, SUM) over the value cells whose centre lies in a zone cell.
    Public Class ZonalStatisticsAsTable
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess, IGPToolRun
        Public Property in_zone_data As Object
        Public Property zone_field As Object
        Public Property in_value_raster As Object
        Public Property out_table As Object
        ''' <summary>
        ''' Never read: the table always holds COUNT, MEAN and SUM, while ArcGIS writes AREA and the
        ''' statistics this option asks for, all of them by default.
        ''' </summary>
        Public Property statistics_type As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "ZonalStatisticsAsTable"
            End Get
        End Property

        Private Sub Run(gp As ESRI.ArcGIS.Geoprocessor.Geoprocessor) Implements IGPToolRun.Run
            RequireOption(zone_field, "Value")
            Dim z = LoadGrid(gp.ResolvePath(in_zone_data))
            Dim v = LoadGrid(gp.ResolvePath(in_value_raster))
            Dim stats As New SortedDictionary(Of Integer, Double())   ' zone -> {count, sum}
            For r = 0 To v.NRows - 1
                Dim y = v.YllCorner + (v.NRows - r - 0.5) * v.CellSize
                Dim zr = z.NRows - 1 - CInt(Math.Floor((y - z.YllCorner) / z.CellSize))
                If zr < 0 OrElse zr >= z.NRows Then Continue For
                For c = 0 To v.NCols - 1
                    Dim val = v.Values(r, c)
                    If val = v.NoData Then Continue For
                    Dim zc = CInt(Math.Floor((v.XllCorner + (c + 0.5) * v.CellSize - z.XllCorner) / z.CellSize))
                    If zc < 0 OrElse zc >= z.NCols OrElse z.Values(zr, zc) = z.NoData Then Continue For
                    Dim zone = CInt(z.Values(zr, zc))
                    Dim st As Double() = Nothing
                    If Not stats.TryGetValue(zone, st) Then st = New Double(1) {} : stats.Add(zone, st)
                    st(0) += 1 : st(1) += val
                Next
            Next
            Dim o = NewTable(New TsvField("VALUE", "Integer"), New TsvField("COUNT", "Integer"), New TsvField("MEAN", "Double"), New TsvField("SUM", "Double"))
            For Each kv In stats
                o.Rows.Add(New Object() {o.Rows.Count + 1, kv.Key, CInt(kv.Value(0)), kv.Value(1) / kv.Value(0), kv.Value(1)})
            Next
            o.Save(OutputFile(gp, out_table, ".tsv"))
        End Sub
    End Class

    ' Only its parameters are kept; the stand-in cannot run it.
    Public Class Con
        Implements ESRI.ArcGIS.Geoprocessor.IGPProcess
        Public Property in_conditional_raster As Object
        Public Property in_true_raster_or_constant As Object
        Public Property in_false_raster_or_constant As Object
        Public Property out_raster As Object
        Public Property where_clause As Object

        Public ReadOnly Property ToolName As String Implements ESRI.ArcGIS.Geoprocessor.IGPProcess.ToolName
            Get
                Return "Con"
            End Get
        End Property
    End Class

End Namespace
