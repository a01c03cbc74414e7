Imports System.Reflection

''' <summary>
''' Shared test helpers: temp folders, a copy of the sample geodatabase, private members of the form,
''' and a timer that answers the next modal window.
''' </summary>
Public Module TestHelpers

    Public Function NewTempFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "dst-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

End Module
