' Stand-in for ArcObjects (ArcMap is not available here): workspace factories; each opens a stand-in geodatabase folder.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public MustInherit Class TsvWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function OpenFromFile(strFileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If String.IsNullOrEmpty(strFileName) OrElse Not Directory.Exists(GdbPaths.NormalisePath(strFileName)) Then
                Throw New DirectoryNotFoundException("Workspace not found: " & strFileName)
            End If
            Return New TsvWorkspace(strFileName)
        End Function
    End Class

    Public Class FileGDBWorkspaceFactoryClass
        Inherits TsvWorkspaceFactory
    End Class

    ''' <summary>
    ''' The real factory opens a personal geodatabase .mdb file, but here the path must be an
    ''' existing folder.
    ''' </summary>
    Public Class AccessWorkspaceFactoryClass
        Inherits TsvWorkspaceFactory
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Class ShapefileWorkspaceFactoryClass
        Inherits DataSourcesGDB.TsvWorkspaceFactory
    End Class

End Namespace
