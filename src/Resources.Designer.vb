Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images in Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("nsSellanoDst.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property bmpAddLayer() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bmpAddLayer"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Exclamation() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Exclamation"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FileOpen() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FileOpen"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
