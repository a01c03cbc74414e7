Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' Geodatabase helpers, and the marker that tells a weight was never set.
''' </summary>
Public Class clsDbFunctions

    ''' <summary>
    ''' The value stored for a weight that has not been set, so that its default is used instead.
    ''' </summary>
    Public Shared Function GetDefaultDouble() As Double
        Return Double.MinValue
    End Function

    ''' <summary>
    ''' Returns dblDefault when dblValue is the unset marker of GetDefaultDouble, else dblValue.
    ''' </summary>
    Public Shared Function ValueForDefaultDouble(ByVal dblValue As Double, ByVal dblDefault As Double) As Double
        If dblValue = GetDefaultDouble() Then Return dblDefault
        Return dblValue
    End Function

    ''' <summary>
    ''' Opens the file geodatabase folder strPath.
    ''' </summary>
    Public Shared Function GetFileWorkspace(ByVal strPath As String) As IWorkspace
        Dim objIWorkspaceFactory As IWorkspaceFactory = New FileGDBWorkspaceFactoryClass
        GetFileWorkspace = objIWorkspaceFactory.OpenFromFile(strPath, 0)
        clsGeneral.ReleaseComObject(objIWorkspaceFactory)
    End Function

    ''' <summary>
    ''' Finds a table (or, with blnFC, a feature class) of the workspace by name, ignoring case;
    ''' Nothing when there is none.
    ''' </summary>
    Public Shared Function FindTableName(ByVal aoIWorkspace As IWorkspace, ByVal strTableName As String, ByVal blnFC As Boolean) As ITable
        Return frm00Main.FindTableByName(aoIWorkspace, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), blnFC)
    End Function

End Class
