Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' The ArcMap command that opens the main form. Registration places it in the ArcMap commands
''' category, as MiraTro places itself in the extension category.
''' </summary>
<ComClass("4b1f6a52-8f0e-4c3d-9a57-2d6c1e8b7f31", "0d9c2e74-5a61-4f8b-b3e2-7c4a9d1f6e05", "a6e3f1c8-2b47-4d95-8e0a-3f5b7c9d2e14"), System.Runtime.InteropServices.ProgId("nsSellanoDst.clsCommandMain")> _
Public NotInheritable Class clsCommandMain
    Inherits BaseCommand

    ''' <summary>
    ''' Runs when the assembly is registered for COM. The doubled braces in the format string print
    ''' literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid} for this class, and
    ''' MxCommands.Register files that key under the ArcMap commands category.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    ''' <summary>
    ''' This undoes RegisterFunction by building the same CLSID key text, so the two format strings
    ''' must stay identical.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Public Sub New()
        MyBase.New()
        ' The caption shares MiraTro's ApplicationTitle, so the command and the extension show the
        ' same name.
        m_caption = MiraTro.ApplicationTitle
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
    End Sub

    Public Overrides Sub OnClick()
        ' A new form is built on each click, and Using disposes of it once the modal ShowDialog
        ' returns.
        Using objForm As New frm00Main
            objForm.ShowDialog()
        End Using
    End Sub

End Class
