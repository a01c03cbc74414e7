' Stand-in for ArcObjects (ArcMap is not available here): the editor's edit session (rows stored during it are written or dropped at the end).
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Editor

    Public Interface IEditor
        Sub StartEditing(objWorkspace As IWorkspace)
        Sub StopEditing(blnSaveEdits As Boolean)
    End Interface

    Public Class Editor
        Implements IEditor
        Private mstrWorkspacePath As String

        Public Sub StartEditing(objWorkspace As IWorkspace) Implements IEditor.StartEditing
            mstrWorkspacePath = objWorkspace.PathName
            EditSessions.StartSession(mstrWorkspacePath)
        End Sub

        Public Sub StopEditing(blnSaveEdits As Boolean) Implements IEditor.StopEditing
            If mstrWorkspacePath Is Nothing Then Return
            EditSessions.StopSession(mstrWorkspacePath, blnSaveEdits)
            mstrWorkspacePath = Nothing
        End Sub
    End Class

End Namespace
