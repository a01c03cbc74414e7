' Stand-in for ArcObjects (ArcMap is not available here): the file geodatabase workspace, dataset lists, domains and edit sessions.
Imports System.Text

Namespace ESRI.ArcGIS.Geodatabase

    ' A geodatabase folder (see README.md): .tsv tables and feature classes, .asc rasters, .domain domains.
    Public Class TsvWorkspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace, IRasterWorkspaceEx, IWorkspaceDomains2

        Public Sub New(strPath As String)
            PathName = strPath
        End Sub

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName

        Friend ReadOnly Property Folder As String
            Get
                Return GdbPaths.NormalisePath(PathName)
            End Get
        End Property

        Public ReadOnly Property Datasets(eType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Dim lst As New List(Of IDataset)
                If Directory.Exists(Folder) AndAlso (eType = esriDatasetType.esriDTFeatureClass OrElse
                        eType = esriDatasetType.esriDTTable OrElse eType = esriDatasetType.esriDTRasterDataset) Then
                    For Each f In Directory.GetFiles(Folder).OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                        Dim ds = OpenFile(f)
                        If ds Is Nothing Then Continue For
                        If (eType = esriDatasetType.esriDTFeatureClass AndAlso TypeOf ds Is TsvFeatureClass) OrElse
                           (eType = esriDatasetType.esriDTTable AndAlso TypeOf ds Is TsvTableDataset AndAlso Not TypeOf ds Is TsvFeatureClass) OrElse
                           (eType = esriDatasetType.esriDTRasterDataset AndAlso TypeOf ds Is TsvRasterDataset) Then lst.Add(ds)
                    Next
                End If
                Return New DatasetEnum(lst)
            End Get
        End Property

        ' The dataset in this workspace named strName (feature class, table or raster); Nothing when absent.
        Public Function OpenDataset(strName As String) As IDataset
            Dim f = GdbPaths.FindDatasetFile(Folder & Path.DirectorySeparatorChar & strName)
            Return If(f Is Nothing, Nothing, OpenFile(f))
        End Function

        Private Function OpenFile(strFile As String) As IDataset
            Select Case Path.GetExtension(strFile).ToLowerInvariant()
                Case ".tsv"
                    If TsvTable.LoadHeader(strFile).Any(Function(f) f.IsGeometry) Then Return New TsvFeatureClass(Me, strFile)
                    Return New TsvTableDataset(Me, strFile)
                Case ".asc"
                    Return New TsvRasterDataset(Me, strFile)
            End Select
            Return Nothing
        End Function

        Public Function OpenFeatureClass(strName As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim f = GdbPaths.FindFile(Folder, strName & ".tsv")
            Dim ds = If(f Is Nothing, Nothing, OpenFile(f))
            ' A missing feature class, or a .tsv that has no geometry column, raises a plain
            ' Exception here, whereas ArcObjects raises a COMException.
            If Not TypeOf ds Is TsvFeatureClass Then Throw New Exception("Feature class not found: " & strName)
            Return DirectCast(ds, IFeatureClass)
        End Function

        Public Function OpenRasterDataset(strName As String) As IRasterDataset Implements IRasterWorkspaceEx.OpenRasterDataset
            Dim f = GdbPaths.FindFile(Folder, strName & ".asc")
            If f Is Nothing Then Throw New Exception("Raster dataset not found: " & strName)
            Return New TsvRasterDataset(Me, f)
        End Function

        Public Function DomainByName(strName As String) As ICodedValueDomain Implements IWorkspaceDomains2.DomainByName
            Dim f = GdbPaths.FindFile(Folder, strName & ".domain")
            Return If(f Is Nothing, Nothing, New TsvCodedValueDomain(f))
        End Function
    End Class

    Public Class DatasetEnum
        Implements IEnumDataset
        Private ReadOnly mlst As List(Of IDataset)
        Private mintPos As Integer
        Public Sub New(lst As List(Of IDataset))
            mlst = lst
        End Sub
        Public Sub Reset() Implements IEnumDataset.Reset
            mintPos = 0
        End Sub
        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            If mintPos >= mlst.Count Then Return Nothing
            mintPos += 1
            Return mlst(mintPos - 1)
        End Function
    End Class

    ' A coded value domain: one `code<TAB>name` line per value (the code is kept as text).
    Public Class TsvCodedValueDomain
        Implements ICodedValueDomain
        Private ReadOnly mlstValues As New List(Of String())
        Public Sub New(strFile As String)
            For Each line In File.ReadAllLines(strFile, Encoding.UTF8)
                If line.Trim() <> "" Then mlstValues.Add(line.Split(ControlChars.Tab))
            Next
        End Sub
        Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return mlstValues.Count
            End Get
        End Property
        Public ReadOnly Property Name(intIndex As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return If(mlstValues(intIndex).Length > 1, mlstValues(intIndex)(1), "")
            End Get
        End Property
        Public ReadOnly Property Value(intIndex As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return mlstValues(intIndex)(0)
            End Get
        End Property
    End Class

    ' Open edit sessions (IEditor): per workspace folder, the tables edited so far, held until StopEditing.
    Public Module EditSessions
        Private ReadOnly mdicSessions As New Dictionary(Of String, Dictionary(Of String, TsvTable))

        Private Function Key(strPath As String) As String
            Return Path.GetFullPath(GdbPaths.NormalisePath(strPath)).TrimEnd(Path.DirectorySeparatorChar).ToLowerInvariant()
        End Function

        ' A fresh session: any copies still held for the workspace are dropped.
        Public Sub StartSession(strWorkspacePath As String)
            mdicSessions(Key(strWorkspacePath)) = New Dictionary(Of String, TsvTable)
        End Sub

        ' Writes (blnSave) or drops the rows stored since StartSession, and closes the session.
        Public Sub StopSession(strWorkspacePath As String, blnSave As Boolean)
            Dim k = Key(strWorkspacePath)
            Dim dic As Dictionary(Of String, TsvTable) = Nothing
            If Not mdicSessions.TryGetValue(k, dic) Then Return
            mdicSessions.Remove(k)
            If blnSave Then
                For Each kv In dic
                    kv.Value.Save(kv.Key)
                Next
            End If
        End Sub

        ' The session's copy of a table file, Nothing when none is held.
        Public Function Pending(strWorkspacePath As String, strFile As String) As TsvTable
            Dim dic As Dictionary(Of String, TsvTable) = Nothing
            Dim t As TsvTable = Nothing
            If mdicSessions.TryGetValue(Key(strWorkspacePath), dic) AndAlso dic.TryGetValue(Path.GetFullPath(GdbPaths.NormalisePath(strFile)), t) Then Return t
            Return Nothing
        End Function

        ' The table as seen now: the session's copy if held, else the file.
        Friend Function Read(strWorkspacePath As String, strFile As String) As TsvTable
            Return If(Pending(strWorkspacePath, strFile), TsvTable.Load(strFile))
        End Function

        ' The table to change: the session's copy (blnHeld True; loaded into the session if new), else a fresh load.
        Friend Function ForEdit(strWorkspacePath As String, strFile As String, ByRef blnHeld As Boolean) As TsvTable
            Dim dic As Dictionary(Of String, TsvTable) = Nothing
            blnHeld = mdicSessions.TryGetValue(Key(strWorkspacePath), dic)
            If Not blnHeld Then Return TsvTable.Load(strFile)
            Dim f = Path.GetFullPath(GdbPaths.NormalisePath(strFile))
            Dim t As TsvTable = Nothing
            If Not dic.TryGetValue(f, t) Then
                t = TsvTable.Load(f)
                dic(f) = t
            End If
            Return t
        End Function
    End Module

End Namespace
