' Stand-in for ArcObjects (ArcMap is not available here): workspace factories; each opens a stand-in geodatabase folder.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public Class FileGDBWorkspaceFactoryClass
        Implements IWorkspaceFactory
        Public Function OpenFromFile(strFileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return WorkspaceOpener.Open(strFileName)
        End Function
    End Class

    Public Class AccessWorkspaceFactoryClass
        Implements IWorkspaceFactory
        Public Function OpenFromFile(strFileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return WorkspaceOpener.Open(strFileName)
        End Function
    End Class

    Friend Module WorkspaceOpener
        Friend Function Open(strPath As String) As IWorkspace
            If String.IsNullOrEmpty(strPath) OrElse Not Directory.Exists(GdbPaths.NormalisePath(strPath)) Then
                Throw New DirectoryNotFoundException("Workspace not found: " & strPath)
            End If
            Return New TsvWorkspace(strPath)
        End Function
    End Module

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Class ShapefileWorkspaceFactoryClass
        Implements IWorkspaceFactory
        Public Function OpenFromFile(strFileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return ESRI.ArcGIS.DataSourcesGDB.WorkspaceOpener.Open(strFileName)
        End Function
    End Class

End Namespace
