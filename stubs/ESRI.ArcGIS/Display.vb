' Stand-in for ArcObjects (ArcMap is not available here): colours, line and fill symbols and the algorithmic colour ramp; nothing is drawn.

Namespace ESRI.ArcGIS.Display

    ''' <summary>RGB packs red in the low byte: red + green * 256 + blue * 65536.</summary>
    Public Interface IColor
        Property RGB As Integer
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Public Class RgbColorClass
        Implements IRgbColor

        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue

        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return Red + Green * 256 + Blue * 65536
            End Get
            Set(value As Integer)
                Red = value And &HFF
                Green = (value >> 8) And &HFF
                Blue = (value >> 16) And &HFF
            End Set
        End Property
    End Class

    Public Class RgbColor
        Inherits RgbColorClass
    End Class

    Public Interface ISymbol
    End Interface

    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
    End Interface

    Public Class SimpleLineSymbolClass
        Implements ISimpleLineSymbol
        ''' <summary>
        ''' A new line symbol here starts with Color set to Nothing, whereas an ArcObjects
        ''' SimpleLineSymbol starts with a default colour, so code that reads Color before setting
        ''' it fails only against this stub.
        ''' </summary>
        Public Property Color As IColor Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
    End Class

    Public Enum esriSimpleFillStyle
        esriSFSSolid = 0
        esriSFSNull = 1
    End Enum

    Public Interface ISimpleFillSymbol
        Inherits ISymbol
        Property Style As esriSimpleFillStyle
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Class SimpleFillSymbolClass
        Implements ISimpleFillSymbol
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
        ''' <summary>
        ''' The fill Color also starts as Nothing in this stub, unlike ArcObjects, whose new
        ''' SimpleFillSymbol already carries a colour; the default outline from the next line
        ''' likewise has no colour.
        ''' </summary>
        Public Property Color As IColor Implements ISimpleFillSymbol.Color
        Public Property Outline As ILineSymbol = New SimpleLineSymbolClass() Implements ISimpleFillSymbol.Outline
    End Class

    Public Class SimpleFillSymbol
        Inherits SimpleFillSymbolClass
    End Class

    Public Enum esriColorRampAlgorithm
        esriHSVAlgorithm = 0
    End Enum

    Public Interface IAlgorithmicColorRamp
        Property FromColor As IColor
        Property ToColor As IColor
        Property Algorithm As esriColorRampAlgorithm
        Property Size As Integer
        Sub CreateRamp(ByRef ok As Boolean)
        ReadOnly Property Color(index As Integer) As IColor
    End Interface

    ''' <summary>Size colours from FromColor to ToColor, interpolated in hue, saturation and value.</summary>
    Public Class AlgorithmicColorRamp
        Implements IAlgorithmicColorRamp
        Private mobjColors As New List(Of IColor)

        Public Property FromColor As IColor Implements IAlgorithmicColorRamp.FromColor
        Public Property ToColor As IColor Implements IAlgorithmicColorRamp.ToColor
        Public Property Algorithm As esriColorRampAlgorithm Implements IAlgorithmicColorRamp.Algorithm
        Public Property Size As Integer Implements IAlgorithmicColorRamp.Size

        Public ReadOnly Property Color(index As Integer) As IColor Implements IAlgorithmicColorRamp.Color
            Get
                Return mobjColors(index)
            End Get
        End Property

        Public Sub CreateRamp(ByRef ok As Boolean) Implements IAlgorithmicColorRamp.CreateRamp
            mobjColors.Clear()
            ok = FromColor IsNot Nothing AndAlso ToColor IsNot Nothing AndAlso Size > 0
            If Not ok Then Return
            Dim h1, s1, v1, h2, s2, v2 As Double
            ToHsv(FromColor.RGB, h1, s1, v1)
            ToHsv(ToColor.RGB, h2, s2, v2)
            If s1 = 0 Then h1 = h2
            If s2 = 0 Then h2 = h1
            For i As Integer = 0 To Size - 1
                Dim t As Double = If(Size = 1, 0.0, i / (Size - 1))
                mobjColors.Add(FromHsv(h1 + (h2 - h1) * t, s1 + (s2 - s1) * t, v1 + (v2 - v1) * t))
            Next
        End Sub

        Private Shared Sub ToHsv(intRgb As Integer, ByRef h As Double, ByRef s As Double, ByRef v As Double)
            Dim r As Double = (intRgb And &HFF) / 255.0, g As Double = ((intRgb >> 8) And &HFF) / 255.0, b As Double = ((intRgb >> 16) And &HFF) / 255.0
            Dim dblMax As Double = Math.Max(r, Math.Max(g, b)), dblMin As Double = Math.Min(r, Math.Min(g, b))
            Dim d As Double = dblMax - dblMin
            v = dblMax
            s = If(dblMax = 0, 0.0, d / dblMax)
            If d = 0 Then
                h = 0
            ElseIf dblMax = r Then
                h = 60 * (((g - b) / d + 6) Mod 6)
            ElseIf dblMax = g Then
                h = 60 * ((b - r) / d + 2)
            Else
                h = 60 * ((r - g) / d + 4)
            End If
        End Sub

        Private Shared Function FromHsv(h As Double, s As Double, v As Double) As IColor
            Dim c As Double = v * s
            Dim x As Double = c * (1 - Math.Abs((h / 60) Mod 2 - 1))
            Dim m As Double = v - c
            Dim r, g, b As Double
            Select Case CInt(Math.Floor(h / 60)) Mod 6
                Case 0 : r = c : g = x : b = 0
                Case 1 : r = x : g = c : b = 0
                Case 2 : r = 0 : g = c : b = x
                Case 3 : r = 0 : g = x : b = c
                Case 4 : r = x : g = 0 : b = c
                Case Else : r = c : g = 0 : b = x
            End Select
            Return New RgbColorClass With {.Red = CInt(Math.Round((r + m) * 255)), .Green = CInt(Math.Round((g + m) * 255)), .Blue = CInt(Math.Round((b + m) * 255))}
        End Function
    End Class

End Namespace
