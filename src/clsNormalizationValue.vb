' Loads step tables that turn a raw indicator value into a score, then answers lookups from them.
' The constructor reads every row of the first table in the workspace named Normalization, matched
' in any case. It stores them in a dictionary keyed by indicator id, whose values are SortedList
' maps from lower limit to score. GetNormalizationValue then returns the score of the highest
' lower limit that does not exceed the requested value.
Option Explicit On
Imports System.Collections.Generic

Public Class clsNormalizationValue
    Private mobjNormalizationValues As Dictionary(Of Integer, SortedList(Of Double, Double))

    Public Sub New(ByRef objIWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace)
        Dim dblLowerLimit As Double
        Dim dblScore As Double
        Dim intIndicatorIdSource As Integer
        Dim intIndicatorIdOrdinal As Integer
        Dim intLowerLimitOrdinal As Integer
        Dim intScoreOrdinal As Integer

        Dim objIDataset As ESRI.ArcGIS.Geodatabase.IDataset = Nothing
        Dim objICursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim objIEnumDatasets As ESRI.ArcGIS.Geodatabase.IEnumDataset

        Dim objIRow As ESRI.ArcGIS.Geodatabase.IRow = Nothing
        Dim objITable As ESRI.ArcGIS.Geodatabase.ITable = Nothing

        mobjNormalizationValues = New Dictionary(Of Integer, SortedList(Of Double, Double))

        Try
            objIEnumDatasets = objIWorkspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable)
            If objIEnumDatasets IsNot Nothing Then
                Call objIEnumDatasets.Reset()
                objIDataset = objIEnumDatasets.Next()
                Do Until objIDataset Is Nothing
                    ' Only the first matching table is read; Exit Do ends the search, and if no
                    ' table matches, every later lookup returns 0.
                    If String.Compare(objIDataset.Name, "Normalization", True) = 0 Then
                        objITable = objIDataset
                        intIndicatorIdOrdinal = objITable.Fields.FindField("IndicatorId")
                        intLowerLimitOrdinal = objITable.Fields.FindField("LowerLimit")
                        intScoreOrdinal = objITable.Fields.FindField("Score")
                        ' With no query filter the search returns every row, and a non-recycling
                        ' cursor gives a separate row object on each NextRow.
                        objICursor = objITable.Search(Nothing, False)

                        objIRow = objICursor.NextRow()
                        Do Until objIRow Is Nothing
                            ' A null cell makes CInt or CDbl throw InvalidCastException, which
                            ' leaves the constructor once the Finally block has run.
                            intIndicatorIdSource = CInt(objIRow.Value(intIndicatorIdOrdinal))
                            dblLowerLimit = CDbl(objIRow.Value(intLowerLimitOrdinal))
                            dblScore = CDbl(objIRow.Value(intScoreOrdinal))
                            If Not mobjNormalizationValues.ContainsKey(intIndicatorIdSource) Then mobjNormalizationValues.Add(intIndicatorIdSource, New SortedList(Of Double, Double))
                            ' When two rows give the same lower limit for one indicator, the first
                            ' row's score is kept.
                            If Not mobjNormalizationValues.Item(intIndicatorIdSource).ContainsKey(dblLowerLimit) Then mobjNormalizationValues.Item(intIndicatorIdSource).Add(dblLowerLimit, dblScore)
                            objIRow = objICursor.NextRow()
                        Loop
                        Exit Do
                    End If
                    objIDataset = objIEnumDatasets.Next()
                Loop
            End If
        Finally
            ' Releases whatever COM objects are still held, whether the loop ended normally or by
            ' an exception.
            clsGeneral.ReleaseComObject(objIDataset)
            clsGeneral.ReleaseComObject(objIEnumDatasets)
            clsGeneral.ReleaseComObject(objITable)
            clsGeneral.ReleaseComObject(objICursor)
            clsGeneral.ReleaseComObject(objIRow)
        End Try
    End Sub


    ''' <summary>
    ''' Unknown ids, and values below the smallest limit, give 0. With limits {0: 1, 10: 2, 25: 3},
    ''' a value of 17 returns 2 because 25 is the first key above it, and 25 itself returns 3.
    ''' </summary>
    Public Function GetNormalizationValue(ByRef intIndicatorId As Integer, ByRef dblRequestedValue As Double) As Double
        Dim dblReturnedValue As Double = Nothing
        Dim objIndicatorValues As SortedList(Of Double, Double)
        Dim dblTestValue As Double

        dblReturnedValue = 0

        If mobjNormalizationValues.ContainsKey(intIndicatorId) Then
            objIndicatorValues = mobjNormalizationValues.Item(intIndicatorId)
            For Each dblTestValue In objIndicatorValues.Keys
                If dblTestValue > dblRequestedValue Then Exit For
                dblReturnedValue = objIndicatorValues.Item(dblTestValue)
            Next
        End If
        Return dblReturnedValue
    End Function

End Class
