' Stand-in for ArcMap (ArcMap is not available here): the host window (one button per registered command) and the program's entry point.
Imports System.Windows.Forms

Public Class HostWindow
    Inherits Form

    Public Sub New(objHost As ArcMapHost)
        Text = "ArcMap (stand-in)"
        Width = 480
        Height = 160
        Dim pnlCommands As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}
        ' Each command becomes one button, in registration order; ArcMap places commands on
        ' toolbars and menus instead.
        For Each objCommand In objHost.Commands
            Dim strCaption As String = objCommand.Caption
            ' Buttons stay clickable whatever Enabled says, and ClickCommand then skips a disabled
            ' command; ArcMap greys disabled commands out.
            Dim btnCommand As New Button With {.Text = strCaption, .AutoSize = True}
            AddHandler btnCommand.Click, Sub() objHost.ClickCommand(strCaption)
            pnlCommands.Controls.Add(btnCommand)
        Next
        Controls.Add(pnlCommands)
        AddHandler FormClosed, Sub() objHost.Close()
    End Sub
End Class

Public Module Program
    ''' <summary>ArcMap.exe &lt;plug-in dll&gt; [&lt;document file&gt;]</summary>
    <STAThread>
    Public Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: ArcMap.exe <plug-in dll> [<document file>]")
            Return 2
        End If
        Application.EnableVisualStyles()
        Dim objHost As New ArcMapHost()
        objHost.Register(args(0))
        objHost.Start(If(args.Length > 1, args(1), Nothing))
        Application.Run(New HostWindow(objHost))
        Return 0
    End Function
End Module
