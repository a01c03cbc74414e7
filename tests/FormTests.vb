Imports System.ComponentModel
Imports System.Reflection
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports nsSellanoDst

''' <summary>
''' The main form's work from choosing the geodatabase to closing the form (the load-default-layers
''' button runs the geodatabase button's handler), driven through frm00Main's buttons, lists, text boxes
''' and grids on the stand-in ArcMap, with a copy of the sample geodatabase (see README.md).
''' </summary>
Public Class FormTests

#Region "Private helpers"

    ''' <summary>The layers of a group layer of the map, by the group's name.</summary>
    Private Shared Function GroupMembers(strGroup As String) As List(Of ILayer)
        ' Scans every top-level layer, so if two have the group's name the last one wins; CType
        ' throws if the named layer is not composite, and the null check fails the test when no
        ' layer has the name. Members come back in the group's index order, which the callers
        ' compare with ordered arrays.
        Dim objGroup As ICompositeLayer = Nothing
        For intI As Integer = 0 To Host.Map.LayerCount - 1
            If Host.Map.Layer(intI).Name = strGroup Then objGroup = CType(Host.Map.Layer(intI), ICompositeLayer)
        Next
        Assert.NotNull(objGroup)
        Return Enumerable.Range(0, objGroup.Count).Select(Function(i) objGroup.Layer(i)).ToList()
    End Function

    ''' <summary>The single-symbol renderer's symbol of a feature layer.</summary>
    Private Shared Function RendererSymbol(objLayer As ILayer) As ISymbol
        ' CType throws for a layer that is not a feature layer, such as a raster; TryCast turns
        ' any renderer other than a simple one into Nothing, so the test fails on the assertion
        ' rather than on a NullReferenceException.
        Dim objRenderer As ISimpleRenderer = TryCast(CType(objLayer, IGeoFeatureLayer).Renderer, ISimpleRenderer)
        Assert.NotNull(objRenderer)
        Return objRenderer.Symbol
    End Function

    ''' <summary>
    ''' The three channels are compared as one array, so a failure shows the whole colour at once.
    ''' The width is compared to six decimal places, so 1.1 stored as 1.1000000001 still passes;
    ''' CType throws if the colour is not RGB.
    ''' </summary>
    Private Shared Sub AssertLine(objLine As ILineSymbol, intR As Integer, intG As Integer, intB As Integer, dblWidth As Double)
        Dim objColor As IRgbColor = CType(objLine.Color, IRgbColor)
        Assert.Equal({intR, intG, intB}, {objColor.Red, objColor.Green, objColor.Blue})
        Assert.Equal(dblWidth, objLine.Width, 6)
    End Sub

    ''' <summary>The weights of a grid's indicator rows (column 3) by indicator id, rounded to one decimal.</summary>
    Private Shared Function GridWeights(grd As DataGridView) As Dictionary(Of Integer, Double)
        Dim objWeights As New Dictionary(Of Integer, Double)
        ' The loop stops one row short because the last row is the Total row, which GridTotal
        ' reads. Column 1 holds the indicator id. Add throws on a repeated id. Rounding turns
        ' 100/7 = 14.2857 into 14.3.
        For intRow As Integer = 0 To grd.RowCount - 2
            objWeights.Add(CInt(grd(1, intRow).Value), Math.Round(CDbl(grd(3, intRow).Value), 1))
        Next
        Return objWeights
    End Function

    Private Shared Function GridTotal(grd As DataGridView) As Double
        ' Reads the weight column of the last row, the Total row, rounded to one decimal like the
        ' row weights.
        Return Math.Round(CDbl(grd(3, grd.RowCount - 1).Value), 1)
    End Function

    ''' <summary>Begins editing the Feature Layer cell (column 5) of an indicator's row; returns the drop-down.</summary>
    Private Shared Function BeginLayerEdit(grd As DataGridView, intIndicatorId As Integer) As ComboBox
        ' BeginEdit returns False when the cell is read-only or the edit is refused, which fails
        ' the test here. The cast assumes column 5 edits through a ComboBox.
        grd.CurrentCell = grd(5, RowOf(grd, intIndicatorId))
        Assert.True(grd.BeginEdit(True))
        Return CType(grd.EditingControl, ComboBox)
    End Function

    Private Shared Function ItemNames(cbo As ComboBox) As String()
        ' The items are sorted ordinally, so the test does not depend on the drop-down's own
        ' order: "WaterQuality_…" sorts before "Watershed_…" because 'Q' comes before 's'.
        Return cbo.Items.Cast(Of Object).Select(Function(o) o.ToString()).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>Types strText into the Weight cell of an indicator's row and leaves it, as a user does: the cell
    ''' made current, edited through its editing control, the edit ended. A refused value is given up with Escape
    ''' (CancelEdit). Returns whether it was accepted.</summary>
    Private Shared Function EnterGridWeight(grd As DataGridView, intIndicatorId As Integer, strText As String) As Boolean
        grd.CurrentCell = grd(3, RowOf(grd, intIndicatorId))
        Assert.True(grd.BeginEdit(True))
        grd.EditingControl.Text = strText
        ' EndEdit returns False when the grid's validation refuses the text.
        If grd.EndEdit() Then Return True
        ' CancelEdit puts the cell's old value back, and the second EndEdit leaves edit mode.
        ' Without it the grid would stay in edit on the refused cell, and the next BeginEdit on
        ' another cell would fail.
        grd.CancelEdit()
        grd.EndEdit()
        Return False
    End Function

#End Region

    <Fact>
    Public Sub ValidGeodatabaseLoadsWeightingsAreasDefaultsLayersAndSettings()
        ' Starts as Nothing and receives the path of the geodatabase copy that the form loaded;
        ' every expected path below is built from it.
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strGdb)
        AssertAnswered()

        ' Weighting names from the D_Weighting domain, the first weighting selected; the analysis area list.
        Dim cboWeighting As ComboBox = Control(Of ComboBox)(frm, "cboDefaultWeighting")
        ' The items keep the domain's order rather than being sorted.
        Assert.Equal({"Custom Weighting", "Equal Weighting"}, cboWeighting.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToArray())
        ' Equal Weighting is selected although it is listed second; the later test gives it code
        ' 1, so the choice does not follow list position.
        Assert.Equal("Equal Weighting", cboWeighting.Text)
        Dim cboArea As ComboBox = Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea")
        Assert.Equal(1, cboArea.Items.Count)
        Assert.Equal("Watersheds_ERRI_Small_2009", cboArea.Text)

        ' Default datasets: 101-104 from DefaultFeatureClassGeneral, the sample's 14 from DefaultFeatureClassIndicator.
        Dim objDefaults As New Dictionary(Of Integer, String)(SampleDatasets)
        objDefaults.Add(101, "Watersheds_ERRI_Small_2009") : objDefaults.Add(102, "Project_Area_FINAL")
        objDefaults.Add(103, "Census_2010_Blocks") : objDefaults.Add(104, "Total_streams")
        Dim objCategories As Dictionary(Of Integer, clsCategory) = CType(GetField(frm, "mobjCategories"), Dictionary(Of Integer, clsCategory))
        For Each objIndicator As clsIndicator In objCategories.Values.SelectMany(Function(c) c.Indicators.Values)
            ' Indicators with no default row expect an empty path. Others expect "<gdb>\<name>",
            ' for example "<gdb>\Total_streams" for 104.
            Dim strExpected As String = If(objDefaults.ContainsKey(objIndicator.IndicatorId), strGdb & "\" & objDefaults(objIndicator.IndicatorId), "")
            Assert.Equal(strExpected, objIndicator.DefaultFeaturePathInfo.FullPath())
        Next

        ' One group layer per category, in category order, holding its auto-load layers.
        Assert.Equal({"General Data", "Flooding", "Watershed Health", "Water Quality"},
                     Enumerable.Range(0, Host.Map.LayerCount).Select(Function(i) Host.Map.Layer(i).Name).ToArray())
        ' Total_streams is also a member of Water Quality, so one dataset can be loaded into more
        ' than one group.
        Assert.Equal({"Project_Area_FINAL", "Total_streams", "Watersheds_ERRI_Small_2009"}, GroupMembers("General Data").Select(Function(l) l.Name).ToArray())
        Assert.Equal({"NFIP_Insurance_Claims_2009", "Site_Specific_Issues_Flooding_Sample", "FEMA_Flood_Risk_CensusBlockGroup_Deciles", "Soils_ErodableLand"},
                     GroupMembers("Flooding").Select(Function(l) l.Name).ToArray())
        Assert.Equal({"HighValueStreams_DesignatedUse2010", "Census_2010_Blocks", "NationalWetlandIndex", "Watershed_Health_Impervious20006", "Watershed_Health_RiparianBuffer_rblcrank"},
                     GroupMembers("Watershed Health").Select(Function(l) l.Name).ToArray())
        Assert.Equal({"Water_Resources_2011_07_Degradation_83", "Total_streams", "TMDL_Streams", "SSOs_Municipality", "WaterQuality_Sediment_tonsyr"},
                     GroupMembers("Water Quality").Select(Function(l) l.Name).ToArray())

        ' Renderers: project area hollow with a red 2-point outline, streams blue 1.1 points, the analysis area
        ' hidden and hollow with a black 1-point outline.
        Dim objGeneral As List(Of ILayer) = GroupMembers("General Data")
        ' By the order asserted above, member 0 is Project_Area_FINAL, member 1 Total_streams and
        ' member 2 Watersheds_ERRI_Small_2009.
        Dim objFill As ISimpleFillSymbol = CType(RendererSymbol(objGeneral(0)), ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSNull, objFill.Style)
        ' A hollow fill has no fill colour at all, not a transparent one.
        Assert.Null(objFill.Color)
        AssertLine(objFill.Outline, 255, 0, 0, 2)
        AssertLine(CType(RendererSymbol(objGeneral(1)), ILineSymbol), 0, 0, 255, 1.1)
        Assert.False(objGeneral(2).Visible)
        objFill = CType(RendererSymbol(objGeneral(2)), ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSNull, objFill.Style)
        AssertLine(objFill.Outline, 0, 0, 0, 1)

        ' Zoomed to the project area; the paths shown.
        Dim objExtent As IEnvelope = Host.Document.ActiveView.Extent
        ' Exact equality means the view's extent is the sample project area's own extent, with no
        ' margin added around it.
        Assert.Equal({0.0, 0.0, 2500.0, 1000.0}, {objExtent.XMin, objExtent.YMin, objExtent.XMax, objExtent.YMax})
        ' The full path is read from Tag rather than Text, which may show a different form of the
        ' path.
        Assert.Equal(strGdb, Control(Of TextBox)(frm, "txtGeodatabase").Tag)
        Assert.Equal(strGdb & "\RESULTS", Control(Of TextBox)(frm, "txtResultsLocation").Tag)
        frm.Close()
    End Sub

    <Fact>
    Public Sub InvalidGeodatabaseListsEveryErrorAndLoadsNothing()
        Dim frm As frm00Main = ShowForm()
        Dim strGdb As String = SampleCopy()
        ' Each edit below causes one of the expected errors: a deleted table, a deleted domain, a
        ' field with the wrong type, a renamed field, a missing default row and a wrong geometry
        ' type.
        File.Delete(Path.Combine(strGdb, "IndicatorWeighting.tsv"))
        File.Delete(Path.Combine(strGdb, "D_Weighting.domain"))
        Dim strFile As String = Path.Combine(strGdb, "CategoryWeighting.tsv")
        File.WriteAllText(strFile, File.ReadAllText(strFile).Replace("WeightingValue:Double", "WeightingValue:String"))
        strFile = Path.Combine(strGdb, "Normalization.tsv")
        File.WriteAllText(strFile, File.ReadAllText(strFile).Replace("Score:Double", "Points:Double"))
        strFile = Path.Combine(strGdb, "DefaultFeatureClassGeneral.tsv")
        ' The id is matched between tabs so that only the row whose id is 104 is dropped, not rows
        ' that merely contain "104". Census_2010_Blocks is then swapped for the line class
        ' Total_streams to break the polygon rule for Population.
        File.WriteAllLines(strFile, File.ReadAllLines(strFile).Where(Function(l) Not l.Contains(vbTab & "104" & vbTab)).
                                    Select(Function(l) l.Replace("Census_2010_Blocks", "Total_streams")))

        Dim objTexts As New List(Of String)
        AnswerBrowse(strGdb)
        AnswerResult(objTexts)
        Control(Of Button)(frm, "btnGeodatabase").PerformClick()
        AssertAnswered()

        ' Single proves that every error arrives in one result window, not one window per error.
        Dim strText As String = objTexts.Single()
        Assert.Contains("Invalid geodatabase selected.", strText)
        Assert.Contains("Missing table " & strGdb & "\IndicatorWeighting", strText)
        Assert.Contains("Incorrect field type WeightingValue in table CategoryWeighting, expected Double", strText)
        Assert.Contains("Missing field Score in table Normalization", strText)
        Assert.Contains("Feature class Total_streams defined for Population must be polygon geometry type", strText)
        Assert.Contains("Default Stream is not defined in table DefaultFeatureClassGeneral", strText)
        Assert.Contains("Missing domain D_Weighting", strText)

        ' After a refused geodatabase nothing is loaded: both lists are empty, the map has no
        ' layers and no path is stored.
        Assert.Empty(Control(Of ComboBox)(frm, "cboDefaultWeighting").Items)
        Assert.Empty(Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea").Items)
        Assert.Equal(0, Host.Map.LayerCount)
        Assert.True(String.IsNullOrEmpty(CStr(Control(Of TextBox)(frm, "txtGeodatabase").Tag)))
        frm.Close()
    End Sub

    <Fact>
    Public Sub LoadingErrorsAreShown()
        ' A default dataset that the geodatabase lacks: listed, and the rest still loads.
        Dim frm As frm00Main = ShowForm()
        Dim strGdb As String = SampleCopy()
        ' Appends a default row, id 105, naming a feature class the copy lacks. The error is
        ' listed under its label, and the later weighting check shows the load still finished.
        File.AppendAllText(Path.Combine(strGdb, "DefaultFeatureClassGeneral.tsv"), "5" & vbTab & "105" & vbTab & "PA_Counties" & vbLf)
        Dim objTexts As New List(Of String)
        AnswerBrowse(strGdb)
        AnswerResult(objTexts)
        Control(Of Button)(frm, "btnGeodatabase").PerformClick()
        AssertAnswered()
        Assert.Contains("County:  Layer " & strGdb & "\PA_Counties not loaded", objTexts.Single())
        Assert.Equal("Equal Weighting", Control(Of ComboBox)(frm, "cboDefaultWeighting").Text)

        ' A table that cannot be read: its error is shown.
        strGdb = SampleCopy()
        ' "x" in a numeric column makes the table unreadable. That failure comes as a message box,
        ' not a result window, hence AnswerMessage.
        File.AppendAllText(Path.Combine(strGdb, "DefaultFeatureClassIndicator.tsv"), "15" & vbTab & "x" & vbTab & "Total_streams" & vbLf)
        objTexts.Clear()
        AnswerBrowse(strGdb)
        AnswerMessage(objTexts)
        Control(Of Button)(frm, "btnGeodatabase").PerformClick()
        AssertAnswered()
        Assert.Single(objTexts)
        frm.Close()
    End Sub

    <Fact>
    Public Sub ReadOnlyFileRefusesTheGeodatabase()
        Dim frm As frm00Main = ShowForm()
        Dim strGdb As String = SampleCopy()
        ' Marking a single file read-only is enough to refuse the whole geodatabase.
        File.SetAttributes(Path.Combine(strGdb, "Normalization.tsv"), FileAttributes.ReadOnly)

        Dim objTexts As New List(Of String)
        AnswerBrowse(strGdb)
        AnswerResult(objTexts)
        Control(Of Button)(frm, "btnGeodatabase").PerformClick()
        AssertAnswered()

        Assert.Contains("One or more files in the geodatabase are set to read-only and must be changed to read-write prior to continuing.", objTexts.Single())
        Assert.Empty(Control(Of ComboBox)(frm, "cboDefaultWeighting").Items)
        Assert.Equal(0, Host.Map.LayerCount)
        frm.Close()
    End Sub

    <Fact>
    Public Sub AnalysisAreaPolygonIsListedSelectedAndAddedHiddenOtherGeometryRefused()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strGdb)
        AssertAnswered()
        Dim cboArea As ComboBox = Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea")
        Dim lblError As Label = Control(Of Label)(frm, "lblError")
        ' Clearing the selection alone shows the required-area error, with no button press.
        cboArea.SelectedIndex = -1
        Assert.Equal("Analysis Area Feature Layer is Required", lblError.Text)

        ' Census_2010_Blocks is a polygon class, so it is listed, selected and added hidden as the
        ' last member of General Data.
        AnswerBrowse(strGdb & "\Census_2010_Blocks")
        Control(Of Button)(frm, "btnFeatureLayerAnalysisArea").PerformClick()
        AssertAnswered()
        Assert.Equal(2, cboArea.Items.Count)
        Assert.Equal("Census_2010_Blocks", cboArea.Text)
        Assert.NotEqual("Analysis Area Feature Layer is Required", lblError.Text)
        Dim objAdded As ILayer = GroupMembers("General Data").Last()
        Assert.Equal("Census_2010_Blocks", objAdded.Name)
        Assert.False(objAdded.Visible)

        Dim objMessages As New List(Of String)
        ' Total_streams holds lines, so it is refused. The list, the selection and General Data's
        ' four members (three defaults plus Census_2010_Blocks) stay as they were.
        AnswerBrowse(strGdb & "\Total_streams")
        AnswerMessage(objMessages)
        Control(Of Button)(frm, "btnFeatureLayerAnalysisArea").PerformClick()
        AssertAnswered()
        Assert.Equal({"The requested feature class is not of type polygon."}, objMessages)
        Assert.Equal(2, cboArea.Items.Count)
        Assert.Equal("Census_2010_Blocks", cboArea.Text)
        Assert.Equal(4, GroupMembers("General Data").Count)
        frm.Close()

        ' The chosen area comes back on the next opening, also where the geodatabase names no default area.
        Dim strFile As String = Path.Combine(strGdb, "DefaultFeatureClassGeneral.tsv")
        ' With the 101 row removed the geodatabase names no default area. Census_2010_Blocks can
        ' then only come from what the closed form kept.
        File.WriteAllLines(strFile, File.ReadAllLines(strFile).Where(Function(l) Not l.Contains(vbTab & "101" & vbTab)))
        frm = New frm00Main
        frm.Show()
        ' DoEvents lets the work queued by Show run before the combo is read.
        Application.DoEvents()
        Assert.Equal("Census_2010_Blocks", Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea").Text)
        frm.Close()
    End Sub

    <Fact>
    Public Sub ResultsLocationIsSetInsideAGeodatabaseRefusedOutsideAndDefaultsToGdbResults()
        Dim strFirstGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strFirstGdb)
        AssertAnswered()
        Dim txtResults As TextBox = Control(Of TextBox)(frm, "txtResultsLocation")

        ' Any folder name under the .gdb is accepted, including one that does not exist yet.
        AnswerBrowse(strFirstGdb & "\MyResults")
        Control(Of Button)(frm, "btnResultsLocation").PerformClick()
        AssertAnswered()
        Assert.Equal(strFirstGdb & "\MyResults", txtResults.Tag)

        ' Outside a .gdb the browse window refuses and stays open; it is then cancelled and nothing changes.
        Dim strRefusal As String = Nothing
        AnswerBrowse(Path.GetDirectoryName(strFirstGdb) & "\Elsewhere")
        ' The predicate picks out the browse window by its txtPath control. The refusal keeps that
        ' window open, so this answer reads its message and cancels it.
        Answer(Function(f) f.Controls.Find("txtPath", True).Length > 0,
               Sub(f)
                   strRefusal = Control(Of Label)(f, "lblMessage").Text
                   Control(Of Button)(f, "btnCancel").PerformClick()
               End Sub)
        Control(Of Button)(frm, "btnResultsLocation").PerformClick()
        AssertAnswered()
        Assert.Equal("This item cannot be chosen here.", strRefusal)
        Assert.Equal(strFirstGdb & "\MyResults", txtResults.Tag)
        frm.Close()

        ' A new document: the location chosen in the closed one is not carried over; the default is <gdb>\RESULTS.
        Dim strGdb As String = Nothing
        ' A fresh form on a fresh copy falls back to <gdb>\RESULTS instead of the MyResults chosen
        ' before.
        frm = ShowFormWithSample(strGdb)
        AssertAnswered()
        Assert.Equal(strGdb & "\RESULTS", Control(Of TextBox)(frm, "txtResultsLocation").Tag)
        frm.Close()
    End Sub

    <Fact>
    Public Sub DefaultWeightingsSetCategoryAndIndicatorWeights()
        Dim frm As frm00Main = ShowFormWithSample()
        AssertAnswered()
        ' This grid order matches the order of the category text boxes read below.
        Dim objGrids As DataGridView() = Grids(frm)   ' Flooding, Water Quality, Watershed Health

        ' Custom Weighting (2): the sample's CategoryWeighting and IndicatorWeighting rows, other indicators 0.
        SelectWeighting(frm, "Custom Weighting")
        Assert.Equal({"40.0", "30.0", "30.0"}, {"Flooding", "WaterQuality", "WatershedHealth"}.Select(Function(s) Control(Of TextBox)(frm, "txtCategoryWeightingFactor" & s).Text).ToArray())
        For Each grd As DataGridView In objGrids
            For Each kv As KeyValuePair(Of Integer, Double) In GridWeights(grd)
                ' Example: indicator 201 has a sample dataset and an id under 300, so it expects
                ' 25. Indicators with datasets and ids of 300 or more expect 20, and those without
                ' datasets expect 0, so each grid totals 100.
                Dim dblExpected As Double = If(Not SampleDatasets.ContainsKey(kv.Key), 0, If(kv.Key < 300, 25, 20))
                Assert.Equal(dblExpected, kv.Value)
            Next
            Assert.Equal(100, GridTotal(grd))
        Next
        Assert.True(Control(Of Button)(frm, "btnRun").Enabled)

        ' Equal Weighting (1): 33.3 / 33.4 / 33.3; each grid splits 100 equally, the last row takes the remainder.
        SelectWeighting(frm, "Equal Weighting")
        ' 33.3 + 33.4 + 33.3 = 100.0, so the category total meets the rule.
        Assert.Equal({"33.3", "33.4", "33.3"}, {"Flooding", "WaterQuality", "WatershedHealth"}.Select(Function(s) Control(Of TextBox)(frm, "txtCategoryWeightingFactor" & s).Text).ToArray())
        ' The Flooding grid has 7 rows: 100/7 ≈ 14.2857 rounds to 14.3 for six rows (85.8), and
        ' the last row takes 14.2 to reach 100.0.
        Assert.Equal({14.3, 14.3, 14.3, 14.3, 14.3, 14.3, 14.2}, GridWeights(objGrids(0)).Values.ToArray())
        Assert.Equal(Enumerable.Repeat(10.0, 10).ToArray(), GridWeights(objGrids(1)).Values.ToArray())
        ' Watershed Health has 11 rows: 100/11 ≈ 9.09 gives 9.1 ten times (91.0), so the last row
        ' takes 9.0.
        Assert.Equal(Enumerable.Repeat(9.1, 10).Concat({9.0}).ToArray(), GridWeights(objGrids(2)).Values.ToArray())
        Assert.All(objGrids, Sub(g) Assert.Equal(100, GridTotal(g)))
        frm.Close()
    End Sub

    <Fact>
    Public Sub CategoryWeightRefusesBadValuesAndUpdatesTotalBoldStatusAndRun()
        Dim frm As frm00Main = ShowFormWithSample()
        AssertAnswered()
        SelectWeighting(frm, "Custom Weighting")
        Dim txtFlooding As TextBox = Control(Of TextBox)(frm, "txtCategoryWeightingFactorFlooding")
        Dim btnRun As Button = Control(Of Button)(frm, "btnRun")
        Dim lblError As Label = Control(Of Label)(frm, "lblError")

        Dim objMessages As New List(Of String)
        AnswerMessage(objMessages)
        ' Each refused value raises its own message box, so an answer is queued before each entry.
        Assert.False(EnterCategoryWeight(frm, "Flooding", "abc"))
        AnswerMessage(objMessages)
        Assert.False(EnterCategoryWeight(frm, "Flooding", "-5"))
        AssertAnswered()
        Assert.Equal({"Value must be numeric.", "Value must be a positive value."}, objMessages)

        Assert.True(EnterCategoryWeight(frm, "Flooding", "50"))
        ' An accepted value is shown with one decimal.
        Assert.Equal("50.0", txtFlooding.Text)
        ' 50 + 30 + 30 = 110.0.
        Assert.Equal("110.0", Control(Of TextBox)(frm, "txtCategoryWeightingFactorTotal").Text)
        ' Bold marks a value that differs from the selected weighting's default; WaterQuality
        ' still holds its default of 30.
        Assert.True(txtFlooding.Font.Bold)
        Assert.False(Control(Of TextBox)(frm, "txtCategoryWeightingFactorWaterQuality").Font.Bold)
        Assert.Equal("Category Weighting Factors Must Equal 100", lblError.Text)
        Assert.False(btnRun.Enabled)

        ' 50 + 30 + 20 = 100.0, which clears the status and enables Run.
        Assert.True(EnterCategoryWeight(frm, "WatershedHealth", "20"))
        Assert.Equal("100.0", Control(Of TextBox)(frm, "txtCategoryWeightingFactorTotal").Text)
        Assert.Equal("", lblError.Text)
        Assert.True(btnRun.Enabled)

        ' Typing the default (40) back is no change: the box is no longer bold.
        Assert.True(EnterCategoryWeight(frm, "Flooding", "40"))
        Assert.False(txtFlooding.Font.Bold)
        frm.Close()
    End Sub

    <Fact>
    Public Sub GridWeightRefusesBadValuesAndUpdatesTotalBoldStatusAndRun()
        Dim frm As frm00Main = ShowFormWithSample()
        AssertAnswered()
        SelectWeighting(frm, "Custom Weighting")
        Dim grd As DataGridView = Control(Of DataGridView)(frm, "dgrdFlooding")
        Dim btnRun As Button = Control(Of Button)(frm, "btnRun")
        Dim lblError As Label = Control(Of Label)(frm, "lblError")

        Dim objMessages As New List(Of String)
        AnswerMessage(objMessages)
        Assert.False(EnterGridWeight(grd, 201, "abc"))
        AnswerMessage(objMessages)
        Assert.False(EnterGridWeight(grd, 201, "-5"))
        AssertAnswered()
        Assert.Equal({"Value must be numeric.", "Value must be a positive value."}, objMessages)
        ' The refused entries left the old value of 25.
        Assert.Equal(25, GridWeights(grd)(201))

        ' 201: 25 -> 35: the total 110, the cell bold, the status names the flooding indicator rule.
        Assert.True(EnterGridWeight(grd, 201, "35"))
        ' 35 plus the other three flooding datasets at 25 each gives 35 + 75 = 110.
        Assert.Equal(110, GridTotal(grd))
        Assert.True(grd(3, RowOf(grd, 201)).Style.Font.Bold)
        Assert.False(grd(3, RowOf(grd, 202)).Style.Font.Bold)
        Assert.Equal("Flooding Weighting Factors Must Equal 100", lblError.Text)
        Assert.False(btnRun.Enabled)

        ' The category rule comes before the indicator rule; a category weighted 0 has its indicators unchecked.
        EnterCategoryWeight(frm, "Flooding", "50")
        Assert.Equal("Category Weighting Factors Must Equal 100", lblError.Text)
        EnterCategoryWeight(frm, "Flooding", "0")
        ' 0 + 30 + 70 = 100. The flooding grid still totals 110, yet the status clears because a
        ' category weighted 0 has its indicators unchecked.
        EnterCategoryWeight(frm, "WatershedHealth", "70")
        Assert.Equal("", lblError.Text)
        Assert.True(btnRun.Enabled)
        frm.Close()
    End Sub

    <Fact>
    Public Sub FeatureLayerDropDownIsFilteredAndAChoiceStoresThePath()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSampleLayers(strGdb)

        ' 301 (raster): only the raster layers of the map.
        Control(Of TabControl)(frm, "tabDatasetInputs").SelectedIndex = 1
        Dim cbo As ComboBox = BeginLayerEdit(Control(Of DataGridView)(frm, "dgrdWatershedHealth"), 301)
        Assert.Equal({"WaterQuality_Sediment_tonsyr", "Watershed_Health_Impervious20006", "Watershed_Health_RiparianBuffer_rblcrank"}, ItemNames(cbo))
        Control(Of DataGridView)(frm, "dgrdWatershedHealth").EndEdit()

        ' 201 (points): only the point feature layers; choosing one puts its path in the cell.
        Control(Of TabControl)(frm, "tabDatasetInputs").SelectedIndex = 0
        Dim grd As DataGridView = Control(Of DataGridView)(frm, "dgrdFlooding")
        cbo = BeginLayerEdit(grd, 201)
        ' The list covers point layers from every group, not only Flooding;
        ' Water_Resources_2011_07_Degradation_83 is loaded under Water Quality.
        Assert.Equal({"NFIP_Insurance_Claims_2009", "Site_Specific_Issues_Flooding_Sample", "Water_Resources_2011_07_Degradation_83"}, ItemNames(cbo))
        cbo.SelectedIndex = cbo.FindStringExact("Site_Specific_Issues_Flooding_Sample")
        Assert.True(grd.EndEdit())
        ' The cell stores the full path, not the layer name shown in the drop-down.
        Assert.Equal(strGdb & "\Site_Specific_Issues_Flooding_Sample", grd(5, RowOf(grd, 201)).Value)
        frm.Close()
    End Sub

    <Fact>
    Public Sub AddLayerButtonPutsTheBrowsedDatasetInTheRowEveryListAndTheMap()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strGdb)
        AssertAnswered()
        Dim grd As DataGridView = Control(Of DataGridView)(frm, "dgrdFlooding")
        Dim intRow As Integer = RowOf(grd, 202)
        Dim strPath As String = strGdb & "\Census_2010_Blocks"

        grd.CurrentCell = grd(6, intRow)
        AnswerBrowse(strPath)
        ' OnCellClick is protected, so it is called directly as a click on column 6, the add-layer
        ' button; setting CurrentCell first matches what a real click does.
        CallPrivate(grd, "OnCellClick", New DataGridViewCellEventArgs(6, intRow))
        AssertAnswered()

        Assert.Equal(strPath, grd(5, intRow).Value)
        For Each grdX As DataGridView In Grids(frm)
            ' FullPathOf turns each item into its path. Every grid's Feature Layer list gains the
            ' dataset, not only the grid that was clicked.
            Assert.Contains(strPath, CType(grdX.Columns(5), DataGridViewComboBoxColumn).Items.Cast(Of Object).Select(AddressOf FullPathOf))
        Next
        Assert.Contains(strPath, Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea").Items.Cast(Of Object).Select(AddressOf FullPathOf))
        Dim objAdded As ILayer = GroupMembers("Flooding").Last()
        Assert.Equal("Census_2010_Blocks", objAdded.Name)
        Assert.False(objAdded.Visible)

        ' The Total row has no add-layer button: a click there opens nothing.
        grd.CurrentCell = grd(6, grd.RowCount - 1)
        CallPrivate(grd, "OnCellClick", New DataGridViewCellEventArgs(6, grd.RowCount - 1))
        Assert.Equal(strPath, grd(5, intRow).Value)
        frm.Close()
    End Sub

    <Fact>
    Public Sub CloseWhenIdleClosesAndSavesTheSettings()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strGdb)
        AssertAnswered()
        SelectWeighting(frm, "Custom Weighting")
        ' -1 shows the settings are not written when the weighting changes; they are written when
        ' the form closes.
        Assert.Equal(-1, MiraTro.UserSettingDefaultWeightId)

        Control(Of Button)(frm, "btnClose").PerformClick()
        Application.DoEvents()
        Assert.True(frm.IsDisposed)
        ' Custom Weighting is weighting 2.
        Assert.Equal(2, MiraTro.UserSettingDefaultWeightId)
        Assert.Equal(strGdb, MiraTro.UserSettingGeodatabasePath)
        Assert.Equal(CStr(Control(Of TextBox)(frm, "txtResultsLocation").Tag), MiraTro.UserSettingResultsLocation)
        ' 40 is the Custom Weighting value of the category with id 2.
        Assert.Equal(40, MiraTro.GetUserCategorySetting(2).Weight)
    End Sub

    <Fact>
    Public Sub CloseWhileRunningAsksAndOnlyYesCancels()
        Dim frm As frm00Main = ShowForm()
        ' EnableForm(False) puts the form in its processing state, where the Close button becomes
        ' Cancel.
        CallPrivate(frm, "EnableForm", False)
        Dim btnClose As Button = Control(Of Button)(frm, "btnClose")
        Assert.Equal("&Cancel", btnClose.Text)

        Dim objMessages As New List(Of String)
        ' Answering No leaves both the form and the cancel flag unchanged.
        AnswerMessage(objMessages, "No")
        btnClose.PerformClick()
        AssertAnswered()
        Assert.Equal({"Cancel processing?"}, objMessages)
        Assert.True(frm.Visible)
        Assert.False(CBool(GetField(frm, "mblnCancel")))

        AnswerMessage(objMessages, "Yes")
        btnClose.PerformClick()
        AssertAnswered()
        ' The list is not cleared, so the Yes prompt is the second message.
        Assert.Equal(2, objMessages.Count)
        Assert.True(frm.Visible)
        ' Yes only sets the cancel flag; the form stays open until processing ends.
        Assert.True(CBool(GetField(frm, "mblnCancel")))

        ' The form is enabled again so that Close runs the idle path without asking.
        CallPrivate(frm, "EnableForm", True)
        frm.Close()
    End Sub

End Class
