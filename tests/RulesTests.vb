Imports nsSellanoDst

''' <summary>The scoring and lookup rules that the run rests on.</summary>
Public Class RulesTests

    <Fact>
    Public Sub NormalizationScoresByTheLargestLowerLimitNotAboveTheValue()
        ' Writes the table as tab-separated text with name:type headers into a folder that
        ' GetFileWorkspace opens.
        Dim strGdb As String = Path.Combine(NewTempFolder(), "n.gdb")
        Directory.CreateDirectory(strGdb)
        File.WriteAllText(Path.Combine(strGdb, "Normalization.tsv"),
            "OBJECTID:OID" & vbTab & "IndicatorId:Integer" & vbTab & "LowerLimit:Double" & vbTab & "Score:Double" & vbLf &
            "1" & vbTab & "201" & vbTab & "10" & vbTab & "2" & vbLf &
            "2" & vbTab & "201" & vbTab & "0" & vbTab & "1" & vbLf &
            "3" & vbTab & "201" & vbTab & "25" & vbTab & "3" & vbLf &
            "4" & vbTab & "201" & vbTab & "25" & vbTab & "9" & vbLf)
        ' Worked through: -5 is below every limit and scores 0, and 0 scores 1. Both 10 and 12
        ' take limit 10 and score 2. Both 25 and 1000 take limit 25, whose first row, OBJECTID 3,
        ' gives 3 rather than 9.
        Dim objNormalization As New clsNormalizationValue(clsDbFunctions.GetFileWorkspace(strGdb))

        ' Limits in any row order; the first row of a repeated limit wins.
        Assert.Equal({0.0, 1, 2, 2, 3, 3}, {-5.0, 0, 10, 12, 25, 1000}.Select(Function(v) objNormalization.GetNormalizationValue(201, v)))
        ' An indicator with no rows scores 0.
        Assert.Equal(0.0, objNormalization.GetNormalizationValue(202, 50))
    End Sub

    <Fact>
    Public Sub GetIndicatorFindsIdsStrictlyInsideTheirCategoryRange()
        Dim objCategories As Dictionary(Of Integer, clsCategory) = clsCategory.GetCategories()
        Assert.Equal("Analysis Area", clsIndicator.GetIndicator(objCategories, 101).IndicatorName)
        Assert.Equal("Active Dams per Square Mile", clsIndicator.GetIndicator(objCategories, 313).IndicatorName)
        ' The misses cover ids on hundreds boundaries and ids past a category's last indicator, so
        ' both ends of a range are checked.
        Assert.All({100, 199, 200, 410, 500}, Sub(intId) Assert.Null(clsIndicator.GetIndicator(objCategories, intId)))
    End Sub

End Class
