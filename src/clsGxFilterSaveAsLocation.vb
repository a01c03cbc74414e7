Option Explicit On

Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Browse filter of the results location: a feature class location inside a file geodatabase.
''' </summary>
Public Class clsGxFilterSaveAsLocation
    Implements IGxObjectFilter

    Public Function CanChooseObject(ByVal objIGxObject As IGxObject, ByRef eResult As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
        Dim objFcInfo As New clsFeaturePathInfo(objIGxObject.FullName)
        Return objFcInfo.IsPopulated AndAlso objFcInfo.RootPath.EndsWith(".gdb", StringComparison.InvariantCultureIgnoreCase) AndAlso System.IO.Directory.Exists(objFcInfo.RootPath)
    End Function

End Class
