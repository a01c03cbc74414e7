' Stand-in for ArcObjects (ArcMap is not available here): tables, feature classes, rows, cursors and raster datasets of the file geodatabase.
Imports ESRI.ArcGIS.Geometry
Imports NtsGeometry = NetTopologySuite.Geometries.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public MustInherit Class TsvDatasetBase
        Implements IDataset
        Protected ReadOnly mobjWorkspace As TsvWorkspace

        Protected Sub New(objWorkspace As TsvWorkspace, strFile As String)
            mobjWorkspace = objWorkspace
            FilePath = strFile
        End Sub

        ' Full path of the dataset's file.
        Public ReadOnly Property FilePath As String

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return Path.GetFileNameWithoutExtension(FilePath)
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return mobjWorkspace
            End Get
        End Property
    End Class

    ' A table: <Name>.tsv without a geometry field.
    Public Class TsvTableDataset
        Inherits TsvDatasetBase
        Implements ITable, IObjectClass

        Public Sub New(objWorkspace As TsvWorkspace, strFile As String)
            MyBase.New(objWorkspace, strFile)
        End Sub

        ' The fields as they are now (the edit session's copy, else the file's header).
        Public Function Schema() As List(Of TsvField)
            Dim t = EditSessions.Pending(mobjWorkspace.PathName, FilePath)
            Return If(t IsNot Nothing, t.Fields, TsvTable.LoadHeader(FilePath))
        End Function

        Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return New TsvFields(Schema())
            End Get
        End Property

        Public Function FindField(strName As String) As Integer Implements ITable.FindField
            Return TsvTable.FieldIndex(Schema(), strName)
        End Function

        ''' <summary>
        ''' blnRecycling is ignored. Each row is a separate object holding its own copy of the
        ''' values, whereas an ArcObjects recycling cursor hands back one reused row object.
        ''' </summary>
        Public Function Search(objFilter As IQueryFilter, blnRecycling As Boolean) As ICursor Implements ITable.Search
            Return New TsvCursor(SelectRows(objFilter))
        End Function

        ' The rows matching the filter's where clause, in file order.
        Friend Function SelectRows(objFilter As IQueryFilter) As List(Of TsvRow)
            Dim t = EditSessions.Read(mobjWorkspace.PathName, FilePath)
            Dim strWhere = If(objFilter Is Nothing, Nothing, objFilter.WhereClause)
            Dim objFields As New TsvFields(t.Fields)
            Dim lst As New List(Of TsvRow)
            For i = 0 To t.Rows.Count - 1
                If t.Matches(t.Rows(i), strWhere) Then lst.Add(New TsvRow(Me, t.Fields, objFields, CType(t.Rows(i).Clone(), Object()), i))
            Next
            Return lst
        End Function

        ' IFeatureClass.AddField: the new, empty column is written to the file (and to an edit session's copy).
        Protected Sub AddFieldToFile(objField As IField)
            Dim strType = Field.ToTsvType(objField.Type)
            If String.IsNullOrWhiteSpace(objField.Name) Then Throw New ArgumentException("Field name missing")
            If FindField(objField.Name) >= 0 Then Throw New ArgumentException("Field already exists: " & objField.Name)
            Dim t = TsvTable.Load(FilePath)
            AppendColumn(t, objField.Name, strType)
            t.Save(FilePath)
            Dim p = EditSessions.Pending(mobjWorkspace.PathName, FilePath)
            If p IsNot Nothing Then AppendColumn(p, objField.Name, strType)
        End Sub

        Private Shared Sub AppendColumn(t As TsvTable, strName As String, strType As String)
            t.Fields.Add(New TsvField(strName, strType))
            For i = 0 To t.Rows.Count - 1
                Dim r = t.Rows(i)
                ReDim Preserve r(t.Fields.Count - 1)
                r(t.Fields.Count - 1) = DBNull.Value
                t.Rows(i) = r
            Next
        End Sub

        ' IRow.Store: writes the row's values (matched by OID, else by position) at once, or into the edit session.
        Friend Sub StoreRow(lstFields As List(Of TsvField), objValues As Object(), intIndex As Integer)
            Dim blnHeld As Boolean
            Dim t = EditSessions.ForEdit(mobjWorkspace.PathName, FilePath, blnHeld)
            Dim target As Object() = Nothing
            Dim intOidSrc = lstFields.FindIndex(Function(f) f.Type = "OID")
            If intOidSrc >= 0 AndAlso t.OidIndex >= 0 AndAlso Not TypeOf objValues(intOidSrc) Is DBNull Then
                Dim oid = CInt(objValues(intOidSrc))
                target = t.Rows.FirstOrDefault(Function(r) Not TypeOf r(t.OidIndex) Is DBNull AndAlso CInt(r(t.OidIndex)) = oid)
            ElseIf intOidSrc < 0 AndAlso intIndex >= 0 AndAlso intIndex < t.Rows.Count Then
                target = t.Rows(intIndex)
            End If
            If target Is Nothing Then
                target = Enumerable.Repeat(Of Object)(DBNull.Value, t.Fields.Count).ToArray()
                If t.OidIndex >= 0 Then target(t.OidIndex) = t.NextOid()
                t.Rows.Add(target)
            End If
            For i = 0 To lstFields.Count - 1
                Dim j = t.FieldIndex(lstFields(i).Name)
                If j >= 0 AndAlso j <> t.OidIndex Then target(j) = objValues(i)
            Next
            If Not blnHeld Then t.Save(FilePath)
        End Sub
    End Class

    ' A feature class: <Name>.tsv with a geometry field.
    Public Class TsvFeatureClass
        Inherits TsvTableDataset
        Implements IFeatureClass, IGeoDataset

        Public Sub New(objWorkspace As TsvWorkspace, strFile As String)
            MyBase.New(objWorkspace, strFile)
        End Sub

        Private Function ShapeField() As TsvField
            Return Schema().First(Function(f) f.IsGeometry)
        End Function

        Private ReadOnly Property IFeatureClass_Fields As IFields Implements IFeatureClass.Fields
            Get
                Return Fields
            End Get
        End Property

        Private Function IFeatureClass_FindField(strName As String) As Integer Implements IFeatureClass.FindField
            Return FindField(strName)
        End Function

        Public Sub AddField(objField As IField) Implements IFeatureClass.AddField
            AddFieldToFile(objField)
        End Sub

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Select Case ShapeField().Type
                    Case "Point" : Return esriGeometryType.esriGeometryPoint
                    Case "Polyline" : Return esriGeometryType.esriGeometryPolyline
                    Case Else : Return esriGeometryType.esriGeometryPolygon
                End Select
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return ShapeField().Name
            End Get
        End Property

        Public ReadOnly Property OIDFieldName As String Implements IFeatureClass.OIDFieldName
            Get
                Dim f = Schema().FirstOrDefault(Function(x) x.Type = "OID")
                Return If(f Is Nothing, "", f.Name)
            End Get
        End Property

        Private Function IFeatureClass_Search(objFilter As IQueryFilter, blnRecycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New TsvCursor(SelectRows(objFilter))
        End Function

        Public Function GetFeature(intOid As Integer) As IFeature Implements IFeatureClass.GetFeature
            Dim row = SelectRows(Nothing).FirstOrDefault(Function(r) r.OID = intOid)
            If row Is Nothing Then Throw New Exception("Feature not found: OID " & intOid & " in " & Name)
            Return row
        End Function

        Public Function FeatureCount(objFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return SelectRows(objFilter).Count
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim t = EditSessions.Read(mobjWorkspace.PathName, FilePath)
                Dim env As New NetTopologySuite.Geometries.Envelope()
                For Each r In t.Rows
                    Dim g = TryCast(r(t.ShapeIndex), NtsGeometry)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then env.ExpandToInclude(g.EnvelopeInternal)
                Next
                If env.IsNull Then Return New Envelope()
                Return New Envelope With {.XMin = env.MinX, .YMin = env.MinY, .XMax = env.MaxX, .YMax = env.MaxY}
            End Get
        End Property
    End Class

    ' A row or feature read by a cursor; Store writes it back.
    Public Class TsvRow
        Implements IFeature
        Private ReadOnly mobjOwner As TsvTableDataset
        Private ReadOnly mlstFields As List(Of TsvField)
        Private ReadOnly mobjFields As IFields
        Private ReadOnly mobjValues As Object()
        Private ReadOnly mintIndex As Integer

        Friend Sub New(objOwner As TsvTableDataset, lstFields As List(Of TsvField), objFields As IFields, objValues As Object(), intIndex As Integer)
            mobjOwner = objOwner : mlstFields = lstFields : mobjFields = objFields : mobjValues = objValues : mintIndex = intIndex
        End Sub

        Public Property Value(intIndex As Integer) As Object Implements IRow.Value
            Get
                Dim v = mobjValues(intIndex)
                If TypeOf v Is NtsGeometry Then Return New NtsShape(DirectCast(v, NtsGeometry))
                Return v
            End Get
            Set(value As Object)
                mobjValues(intIndex) = mlstFields(intIndex).Coerce(value)
            End Set
        End Property

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Dim i = mlstFields.FindIndex(Function(f) f.Type = "OID")
                If i < 0 OrElse TypeOf mobjValues(i) Is DBNull Then Return -1
                Return CInt(mobjValues(i))
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IRow.Fields
            Get
                Return mobjFields
            End Get
        End Property

        Public Sub Store() Implements IRow.Store
            mobjOwner.StoreRow(mlstFields, mobjValues, mintIndex)
        End Sub

        ''' <summary>
        ''' The shape is read-only here, and each read wraps the stored geometry in a new NtsShape.
        ''' In ArcObjects, IFeature.Shape can also be set.
        ''' </summary>
        Public ReadOnly Property Shape As IGeometry Implements IFeature.Shape
            Get
                Dim i = mlstFields.FindIndex(Function(f) f.IsGeometry)
                If i < 0 OrElse Not TypeOf mobjValues(i) Is NtsGeometry Then Return Nothing
                Return New NtsShape(DirectCast(mobjValues(i), NtsGeometry))
            End Get
        End Property
    End Class

    Public Class TsvCursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly mlstRows As List(Of TsvRow)
        Private mintPos As Integer
        Friend Sub New(lstRows As List(Of TsvRow))
            mlstRows = lstRows
        End Sub
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextFeature()
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If mintPos >= mlstRows.Count Then Return Nothing
            mintPos += 1
            Return mlstRows(mintPos - 1)
        End Function
    End Class

    ' A raster dataset: <Name>.asc, an ESRI ASCII grid.
    Public Class TsvRasterDataset
        Inherits TsvDatasetBase
        Implements IRasterDataset, IGeoDataset

        Public Sub New(objWorkspace As TsvWorkspace, strFile As String)
            MyBase.New(objWorkspace, strFile)
        End Sub

        Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
            Get
                Return Name
            End Get
        End Property

        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return New TsvRaster(AsciiGrid.Load(FilePath))
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim g = AsciiGrid.Load(FilePath)
                Return New Envelope With {.XMin = g.XllCorner, .YMin = g.YllCorner,
                    .XMax = g.XllCorner + g.NCols * g.CellSize, .YMax = g.YllCorner + g.NRows * g.CellSize}
            End Get
        End Property
    End Class

    Public Class TsvRaster
        Implements IRaster, IRasterProps
        Public ReadOnly Property Grid As AsciiGrid
        Public Sub New(objGrid As AsciiGrid)
            Grid = objGrid
        End Sub
        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                ' Only X is set here, while the ArcObjects property also gives the cell height in
                ' Y.
                Return New Pnt With {.X = Grid.CellSize}
            End Get
        End Property
    End Class

End Namespace
