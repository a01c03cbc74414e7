Imports ArcMap
Imports ESRI.ArcGIS.Carto
Imports nsSellanoDst

Public Class FormTests

    <Fact>
    Public Sub Job4_ValidGeodatabaseLoadsWeightingsAreasDefaultsAndLayers()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strGdb)
        AssertAnswered()
        Dim cboWeighting As ComboBox = Control(Of ComboBox)(frm, "cboDefaultWeighting")
        Assert.Equal(2, cboWeighting.Items.Count)
        Assert.Equal(1, Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea").Items.Count)
        Assert.Equal(strGdb & "\RESULTS", Control(Of TextBox)(frm, "txtResultsLocation").Tag)
        Dim objMap As IMap = Host.Map
        Assert.Equal(4, objMap.LayerCount)
        frm.Close()
    End Sub

End Class
