' Stand-in for ArcObjects (ArcMap is not available here): table histogram and natural-breaks (Jenks) classification.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Interface ITableHistogram
        Property Table As ITable
        Property Field As String
    End Interface

    Public Interface IBasicHistogram
        ' values: the distinct non-null values, ascending, as Double(); frequencies: their counts as Integer().
        Sub GetHistogram(ByRef doubleArrayValues As Object, ByRef longArrayFrequencies As Object)
    End Interface

    Public Class BasicTableHistogram
        Implements ITableHistogram, IBasicHistogram
        Public Property Table As ITable Implements ITableHistogram.Table
        Public Property Field As String Implements ITableHistogram.Field

        Public Sub GetHistogram(ByRef doubleArrayValues As Object, ByRef longArrayFrequencies As Object) Implements IBasicHistogram.GetHistogram
            Dim idx = Table.FindField(Field)
            ' A missing field throws ArgumentException in this stub, whereas ArcObjects reports
            ' its errors to .NET code as COMException, so a handler that catches only COMException
            ' will not see this error here.
            If idx < 0 Then Throw New ArgumentException("Field " & Field & " does not exist.")
            Dim counts As New SortedDictionary(Of Double, Integer)
            Dim cursor = Table.Search(Nothing, True)
            Dim row = cursor.NextRow()
            Do While row IsNot Nothing
                Dim v = row.Value(idx)
                If v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then
                    Dim d = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                    Dim n As Integer
                    counts.TryGetValue(d, n)
                    counts(d) = n + 1
                End If
                row = cursor.NextRow()
            Loop
            doubleArrayValues = counts.Keys.ToArray()
            longArrayFrequencies = counts.Values.ToArray()
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.esriSystem

    Public Interface IClassifyGEN
        Sub Classify(doubleArrayValues As Object, longArrayFrequencies As Object, ByRef numClasses As Integer)
        ReadOnly Property ClassBreaks As Object
    End Interface

    ' Jenks natural breaks over the weighted values: minimum total within-class sum of squared deviations.
    Public Class NaturalBreaks
        Implements IClassifyGEN
        Private mBreaks As Double() = {}

        ' Double() of numClasses + 1: the lowest value, then each class's upper bound.
        Public ReadOnly Property ClassBreaks As Object Implements IClassifyGEN.ClassBreaks
            Get
                Return mBreaks
            End Get
        End Property

        Public Sub Classify(doubleArrayValues As Object, longArrayFrequencies As Object, ByRef numClasses As Integer) Implements IClassifyGEN.Classify
            ' Distinct values ascending with their summed weights.
            Dim weights As New SortedDictionary(Of Double, Double)
            Dim vals = DirectCast(doubleArrayValues, System.Array), freqs = DirectCast(longArrayFrequencies, System.Array)
            For i = 0 To vals.Length - 1
                Dim x = CDbl(vals.GetValue(i)), w = CDbl(freqs.GetValue(i))
                If w <= 0 Then Continue For
                Dim prev As Double
                weights.TryGetValue(x, prev)
                weights(x) = prev + w
            Next
            Dim v = weights.Keys.ToArray(), wt = weights.Values.ToArray()
            Dim n = v.Length
            If numClasses > n Then numClasses = n
            Dim k = numClasses
            If k < 1 Then mBreaks = {} : Return

            ' cost(j, m): least within-class deviation of values 1..j in m classes; lower(j, m): first value of the last class.
            Dim cost(n, k) As Double, lower(n, k) As Integer
            For j = 1 To n
                For m = 2 To k
                    cost(j, m) = Double.PositiveInfinity
                Next
            Next
            For j = 1 To n
                Dim s1 As Double = 0, s2 As Double = 0, sw As Double = 0
                For i = j To 1 Step -1
                    Dim x = v(i - 1), w = wt(i - 1)
                    s1 += w * x : s2 += w * x * x : sw += w
                    Dim dev = Math.Max(0, s2 - s1 * s1 / sw)
                    If i = 1 Then
                        cost(j, 1) = dev : lower(j, 1) = 1
                    Else
                        For m = 2 To Math.Min(k, i)
                            If cost(i - 1, m - 1) + dev <= cost(j, m) Then
                                cost(j, m) = cost(i - 1, m - 1) + dev
                                lower(j, m) = i
                            End If
                        Next
                    End If
                Next
            Next

            Dim breaks(k) As Double
            breaks(0) = v(0)
            Dim last = n
            For m = k To 1 Step -1
                breaks(m) = v(last - 1)
                last = lower(last, m) - 1
            Next
            mBreaks = breaks
        End Sub
    End Class

End Namespace
