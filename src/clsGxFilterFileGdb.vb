Option Explicit On

Imports ESRI.ArcGIS.Catalog

''' <summary>
''' Browse filter of the geodatabase button: only a file geodatabase can be chosen.
''' </summary>
Public Class clsGxFilterFileGdb
    Implements IGxObjectFilter

    Public Function CanChooseObject(ByVal objIGxObject As IGxObject, ByRef eResult As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
        Return String.Compare(objIGxObject.Category, "File Geodatabase", True) = 0
    End Function

End Class
