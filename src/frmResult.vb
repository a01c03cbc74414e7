''' <summary>
''' Modal dialog that lists messages, such as the errors DisplayError collects.
''' </summary>
Public Class frmResult
    Inherits System.Windows.Forms.Form

    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox

    Public Sub New()
        RichTextBox1 = New System.Windows.Forms.RichTextBox()
        RichTextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        RichTextBox1.ReadOnly = True
        Me.Controls.Add(RichTextBox1)
        Me.ClientSize = New System.Drawing.Size(520, 320)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = MiraTro.ApplicationTitle
    End Sub

End Class
