Imports System.Globalization
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports nsSellanoDst

''' <summary>
''' Running the analysis, and the preprocessing and rendering it rests on, on the sample geodatabase.
''' Expected values are worked out by hand from the sample.
''' </summary>
Public Class AnalysisTests

    ''' <summary>
    ''' Decimal places for xUnit's Assert.Equal(Double, Double, Integer), which rounds both values
    ''' to this many digits before comparing them.
    ''' </summary>
    Private Const Tolerance As Integer = 6

    <Fact>
    Public Sub RunRefusesWithoutSpatialAnalystLicence()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowCustomRun(strGdb)
        Dim btnRun As Button = Control(Of Button)(frm, "btnRun")
        ' The button is enabled, so the refusal checked below happens after the click rather than
        ' through a disabled control.
        Assert.True(btnRun.Enabled)

        Dim objTexts As New List(Of String)
        AnswerMessage(objTexts)
        btnRun.PerformClick()
        AssertAnswered()

        ' The licence manager here refuses every product and extension, so the licence message
        ' must be the only one.
        Assert.Equal({"A Spatial Analyst license is required."}, objTexts)
        ' Neither the results dataset nor the log beside the geodatabase may exist, so the run
        ' stops before it writes any output.
        Assert.False(File.Exists(Path.Combine(strGdb, "RESULTS.tsv")))
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(strGdb), "RESULTS.log")))
        frm.Close()
    End Sub

    <Fact>
    Public Sub RunAnalysisScoresStoresLogsAndDrawsTheResults()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowCustomRun(strGdb)
        Dim objDialogs As New List(Of String)
        ' The timer closes result dialogs only while RunAnalysis runs; disposing it at End Using
        ' stops the watching.
        Using tmr As Timer = WatchResultDialogs(objDialogs)
            CallPrivate(frm, "RunAnalysis")
        End Using
        ' WatchResultDialogs records each dialog it closes, so an empty list means no result
        ' dialog opened during the run.
        Assert.Empty(objDialogs)

        ' Results, read through the stand-in's workspace as ArcMap would.
        Dim objWs As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(strGdb, 0), IFeatureWorkspace)
        Dim objFc As IFeatureClass = objWs.OpenFeatureClass("RESULTS")
        Dim objRows As New List(Of IFeature)
        ' Recycling is off, so each IFeature kept in objRows stays valid after NextFeature moves
        ' on to the next row.
        Dim objCursor As IFeatureCursor = objFc.Search(Nothing, False)
        Dim objRow As IFeature = objCursor.NextFeature
        Do Until objRow Is Nothing
            objRows.Add(objRow)
            objRow = objCursor.NextFeature
        Loop
        Assert.Equal(3, objRows.Count)
        ' fnValue(i, f) reads the value of field f, found by name, from the i-th row in cursor
        ' order.
        Dim fnValue As Func(Of Integer, String, Object) = Function(i, f) objRows(i).Value(objFc.FindField(f))

        ' Scores are rounded to two decimals so the hand-worked figures compare exactly; the order
        ' is the order in which the cursor returned the rows.
        Assert.Equal({65.3, 44.8, 54.6}, objRows.Select(Function(r) Math.Round(CDbl(r.Value(objFc.FindField("DstResult"))), 2)))
        For i As Integer = 0 To 2
            Assert.IsNotType(Of DBNull)(fnValue(i, "DstDate"))
        Next
        ' Indicator fields of 201 (NFIP): value, default and used weight, score.
        Assert.Equal(5.179976221, CDbl(fnValue(0, "NFIPUN")), Tolerance)
        Assert.Equal(25.0, CDbl(fnValue(0, "NFIPWD")))
        Assert.Equal(25.0, CDbl(fnValue(0, "NFIPWA")))
        Assert.Equal({50.0, 25.0, 100.0}, Enumerable.Range(0, 3).Select(Function(i) CDbl(fnValue(i, "NFIPRS"))))
        ' Category fields, named after clsCategory.FieldName.
        Dim objCategories As Dictionary(Of Integer, clsCategory) = clsCategory.GetCategories()
        ' Keys 2, 4 and 3 give the flood, quality and health categories; their field prefixes come
        ' from FieldName, not hard-coded text, and take the suffixes RS, WD and WA.
        Dim strFlood As String = objCategories(2).FieldName, strQuality As String = objCategories(4).FieldName, strHealth As String = objCategories(3).FieldName
        Assert.Equal({80.0, 40.0, 45.0}, Enumerable.Range(0, 3).Select(Function(i) Math.Round(CDbl(fnValue(i, strFlood & "RS")), 1)))
        Assert.Equal({55.0, 38.0, 76.0}, Enumerable.Range(0, 3).Select(Function(i) Math.Round(CDbl(fnValue(i, strQuality & "RS")), 1)))
        Assert.Equal({56.0, 58.0, 46.0}, Enumerable.Range(0, 3).Select(Function(i) Math.Round(CDbl(fnValue(i, strHealth & "RS")), 1)))
        Assert.Equal(40.0, CDbl(fnValue(0, strFlood & "WD")))
        Assert.Equal(30.0, CDbl(fnValue(0, strQuality & "WA")))
        Assert.Equal(30.0, CDbl(fnValue(0, strHealth & "WA")))

        ' Detail log beside the geodatabase: statistics per indicator (min, max of the computed values) and the time.
        Dim strLog As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(strGdb), "RESULTS.log"))
        Assert.Contains("Processsing Statistics:", strLog)
        ' Split on line feeds only; the trailing \s* in the pattern below absorbs a carriage
        ' return if the log uses CRLF line ends.
        Dim strLine201 As String = strLog.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("201 "))
        ' Each statistic is written with four decimals and any spacing between columns, and
        ' nothing may follow the second number.
        Assert.Matches("^201 NFIP Claims per Square Mile\s+2\.5900\s+15\.5399\s*$", strLine201)
        Assert.Contains("Elapsed time", strLog)

        ' The results layer in the map, drawn by class breaks on DstResult: 3 distinct values give 3 classes.
        Dim objRenderer As IClassBreaksRenderer = ResultsRenderer("RESULTS")
        Assert.Equal("DstResult", objRenderer.Field)
        Assert.Equal(3, objRenderer.BreakCount)
        ' With three classes, MinimumBreak is the lowest score, 44.8, and break 2, the last, is
        ' the highest, 65.3.
        Assert.Equal(44.8, objRenderer.MinimumBreak)
        Assert.Equal(65.3, objRenderer.get_Break(2))
        ' A label runs from the previous break to its own with two decimals: break 1 is 54.6, so
        ' class 2 reads 54.60 - 65.30.
        Assert.Equal("54.60 - 65.30", objRenderer.get_Label(2))
        frm.Close()
    End Sub

    <Fact>
    Public Sub CheckFieldsErrorStopsTheRunBeforeAnyResult()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowCustomRun(strGdb)
        ' The third indicator grid, which must hold a row whose column 1 is 303, or First throws.
        Dim grd As DataGridView = Grids(frm)(2)
        ' RowCount - 1 leaves out the empty new-row line at the end of the grid.
        Dim intRow As Integer = Enumerable.Range(0, grd.RowCount - 1).First(Function(r) CInt(grd(1, r).Value) = 303)
        ' Clearing column 5, the row's dataset, is what makes the field check fail for Percent
        ' Wetlands.
        grd(5, intRow).Value = Nothing

        Dim objTexts As New List(Of String)
        AnswerResult(objTexts)
        CallPrivate(frm, "RunAnalysis")
        AssertAnswered()

        ' Single requires exactly one result text, and that text names the indicator and the
        ' missing layer.
        Assert.Contains("Percent Wetlands:  Layer not specified", objTexts.Single())
        ' The working feature class is what writes RESULTS, so its absence shows the check stopped
        ' the run before that step.
        Assert.False(File.Exists(Path.Combine(strGdb, "RESULTS.tsv")))
        frm.Close()
    End Sub

    <Fact>
    Public Sub CancelWhileStoringKeepsNoScores()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowCustomRun(strGdb)
        Dim lbl As Label = Control(Of Label)(frm, "lblProgress")
        Dim btnClose As Button = Control(Of Button)(frm, "btnClose")
        Dim blnClicked As Boolean = False
        ' The user clicks Close once StoreData shows "Data Save"; the click is handled in the run's DoEvents.
        AddHandler lbl.TextChanged, Sub()
                                        If Not blnClicked AndAlso lbl.Text.StartsWith("Data Save") Then
                                            blnClicked = True
                                            ' The click is posted rather than made inside
                                            ' TextChanged, so it runs only when the run next
                                            ' processes messages.
                                            frm.BeginInvoke(New MethodInvoker(Sub() btnClose.PerformClick()))
                                        End If
                                    End Sub
        Dim objTexts As New List(Of String)
        AnswerMessage(objTexts, "Yes")
        CallPrivate(frm, "RunAnalysis")
        AssertAnswered()

        Assert.True(blnClicked)
        Assert.Equal({"Cancel processing?"}, objTexts)
        ' Cancelling stops the run but keeps the main form open.
        Assert.True(frm.Visible)
        ' RESULTS exists with its three rows and a DstResult field, yet every score and indicator
        ' value is DBNull: a cancel during the save keeps none of them.
        Dim objResults As TsvTable = TsvTable.Load(Path.Combine(strGdb, "RESULTS.tsv"))
        Assert.Equal(3, objResults.Rows.Count)
        Dim intResult As Integer = objResults.FieldIndex("DstResult")
        Assert.True(intResult >= 0)
        Assert.All(objResults.Rows, Sub(r) Assert.IsType(Of DBNull)(r(intResult)))
        Assert.All(objResults.Rows, Sub(r) Assert.IsType(Of DBNull)(r(objResults.FieldIndex("NFIPUN"))))
        frm.Close()
    End Sub

    <Fact>
    Public Sub WorkingFeatureClassAndEveryPreprocessingBranch()
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowCustomRun(strGdb)
        Dim objErrors As Object = Nothing
        Assert.True(Preprocess(frm, strGdb, objErrors))
        Assert.Empty(Messages(objErrors))

        ' The working feature class: the watersheds clipped to the project area, W3 cut in half.
        Dim objResults As TsvTable = TsvTable.Load(Path.Combine(strGdb, "RESULTS.tsv"))
        Assert.Equal(3, objResults.Rows.Count)
        Dim intShape As Integer = objResults.ShapeIndex
        ' Areas are rounded to three decimals to absorb the small errors of clipping: 1,000,000
        ' for each whole watershed and 500,000 for the halved one.
        Assert.Equal({1000000.0, 1000000.0, 500000.0}, objResults.Rows.Select(Function(r) Math.Round(CType(r(intShape), NetTopologySuite.Geometries.Geometry).Area, 3)))
        ' ObjectId_ carries the source watershed OIDs 1 to 3 in order; Preprocess hands this
        ' field's index to PreProcessData.
        Assert.Equal({1, 2, 3}, objResults.Rows.Select(Function(r) CInt(r(objResults.FieldIndex("ObjectId_")))))
        ' One field of each kind: an indicator's value, weights and score, the category weight and
        ' score fields, and the overall result and date.
        For Each strField As String In {"NFIPUN", "NFIPWD", "NFIPWA", "NFIPRS", "FLOODWD", "QUALITYWA", "HEALTHRS", "DstResult", "DstDate"}
            Assert.True(objResults.FieldIndex(strField) >= 0, strField & " missing")
        Next

        ' Every branch's stored values per working OID 1, 2, 3.
        Dim objCategories As Dictionary(Of Integer, clsCategory) = CType(GetField(frm, "mobjCategories"), Dictionary(Of Integer, clsCategory))
        Dim objExpected As New Dictionary(Of Integer, Double()) From {
            {103, {2000, 1500, 500}},
            {104, {5741.469816273, 6561.679790026, 1640.419947507}},
            {201, {2, 1, 3}},
            {202, {14, 2, 1}},
            {205, {500000, 250000, 150000}},
            {207, {5, 4, 1}},
            {301, {10, 30, 50}},
            {303, {90000, 60000, 60000}},
            {305, {2.571428571, 2.125, 4}},
            {308, {0.285714286, 0.5, 0}},
            {401, {160, 24, 160}},
            {404, {0.133333333, 0.555555556, 0.333333333}},
            {405, {3280.839895013, 1640.419947507, 1640.419947507}},
            {407, {4, 3, 1}},
            {411, {2, 0, 2}}}
        For Each kv As KeyValuePair(Of Integer, Double()) In objExpected
            ' Looks the indicator up by its ID in the form's own categories, so the values read
            ' are the ones PreProcessData stored.
            Dim objIndicator As clsIndicator = clsIndicator.GetIndicator(objCategories, kv.Key)
            For intOid As Integer = 1 To 3
                Dim dblActual As Double = objIndicator.GetDataValue(intOid)
                ' The check allows an absolute difference below 1e-6, looser than the nine
                ' decimals written above, so rounding in the hand figures passes.
                Assert.True(Math.Abs(kv.Value(intOid - 1) - dblActual) < 0.000001,
                            String.Format("{0} OID {1}: expected {2}, got {3}", kv.Key, intOid, kv.Value(intOid - 1), dblActual))
            Next
        Next
        ' Temporaries are gone: only RESULTS is new.
        Assert.Empty(Directory.GetFiles(strGdb).Select(Function(f) Path.GetFileNameWithoutExtension(f)).Where(Function(n) n.EndsWith("_1") OrElse n.EndsWith("_2") OrElse n.EndsWith("_Z") OrElse n.EndsWith("_R")))
        frm.Close()
    End Sub

    <Fact>
    Public Sub MissingDatasetFailsTheToolWithItsErrorListed()
        ' Through PreProcessData, one weighted row whose dataset was removed: Intersect (area and linear routines),
        ' Select and SpatialJoin (filtered point count) fail, and the row's errors follow its "not processed." line.
        Dim objProblems As New List(Of String)
        ' Each call builds a new form, and problems are collected rather than asserted, so all
        ' three IDs are checked and reported together.
        CheckMissingDataset(303, "Percent Wetlands", objProblems)
        CheckMissingDataset(405, "Percent of Stream Miles with TMDL", objProblems)
        CheckMissingDataset(411, "Water Degradation Sources per Square Mile", objProblems)
        ' On failure, the message lists each problem on its own line.
        Assert.True(objProblems.Count = 0, String.Join(vbLf, objProblems))
    End Sub

    <Fact>
    Public Sub RenderAnalysisLayerMakesFiveNaturalBreaksClasses()
        Dim strSample As String = Nothing
        Dim frm As frm00Main = ShowFormWithSample(strSample)
        AssertAnswered()
        ' A results feature class with 8 distinct values; 5-class Jenks: [1.004, 2] [4] [10, 11] [20, 21] [35.456].
        Dim strGdb As String = Path.Combine(NewTempFolder(), "Render.gdb")
        Directory.CreateDirectory(strGdb)
        ' The header line gives each column as name:type, separated by tabs: the OID, the polygon
        ' shape and the scored field.
        Dim objLines As New List(Of String) From {"OBJECTID:OID" & vbTab & "Shape:Polygon" & vbTab & "DstResult:Double"}
        Dim dblValues As Double() = {1.004, 2, 4, 10, 11, 20, 21, 35.456}
        For i As Integer = 0 To dblValues.Length - 1
            ' Row i is a 10 by 10 square from x = 10i to 10i + 10, so OID 2 spans 10 to 20; the
            ' invariant culture keeps the decimal point in 1.004 and 35.456.
            objLines.Add(String.Format(CultureInfo.InvariantCulture, "{0}{1}POLYGON (({2} 0, {3} 0, {3} 10, {2} 10, {2} 0)){1}{4}", i + 1, vbTab, i * 10, i * 10 + 10, dblValues(i)))
        Next
        File.WriteAllText(Path.Combine(strGdb, "BREAKS.tsv"), String.Join(vbLf, objLines) & vbLf)

        Dim objErrors As Object = Nothing
        CallPrivate(frm, "RenderAnalysisLayer", clsDbFunctions.GetFileWorkspace(strGdb), New clsFeaturePathInfo(strGdb & "\BREAKS"), objErrors)

        Dim objRenderer As IClassBreaksRenderer = ResultsRenderer("BREAKS")
        Assert.Equal("DstResult", objRenderer.Field)
        Assert.Equal(5, objRenderer.BreakCount)
        ' Breaks are rounded to two decimals: the minimum 1.004 becomes 1.0 and the top value
        ' 35.456 becomes 35.46, and each class's upper value is its break.
        Assert.Equal(1.0, objRenderer.MinimumBreak)
        Assert.Equal({2.0, 4.0, 11.0, 21.0, 35.46}, Enumerable.Range(0, 5).Select(Function(i) objRenderer.get_Break(i)))
        ' Each label runs from the previous break to its own, and the first starts at the minimum.
        Assert.Equal({"1.00 - 2.00", "2.00 - 4.00", "4.00 - 11.00", "11.00 - 21.00", "21.00 - 35.46"}, Enumerable.Range(0, 5).Select(Function(i) objRenderer.get_Label(i)))

        ' A results feature class that cannot be opened is listed, not drawn.
        objErrors = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(GetType(frm00Main).GetNestedType("clsErrorMsg", Reflection.BindingFlags.NonPublic)))
        CallPrivate(frm, "RenderAnalysisLayer", clsDbFunctions.GetFileWorkspace(strGdb), New clsFeaturePathInfo(strGdb & "\MISSING"), objErrors)
        ' Single requires exactly one error, and that error names the dataset that could not be
        ' opened.
        Assert.Contains("MISSING", Messages(objErrors).Single())

        ' Drawn also when the project area's layer (in the General Data group) has left the map.
        Host.Map.DeleteLayer(Enumerable.Range(0, Host.Map.LayerCount).Select(Function(i) Host.Map.Layer(i)).First(Function(l) l.Name = "General Data"))
        CallPrivate(frm, "RenderAnalysisLayer", clsDbFunctions.GetFileWorkspace(strGdb), New clsFeaturePathInfo(strGdb & "\BREAKS"), objErrors)
        Assert.Equal(5, ResultsRenderer("BREAKS").BreakCount)
        frm.Close()
    End Sub

#Region "Helpers"

    ''' <summary>The sample's layers on a second form, the Custom Weighting chosen and every weighted row's dataset set.</summary>
    Private Shared Function ShowCustomRun(ByRef strGdb As String) As frm00Main
        Dim frm As frm00Main = ShowFormWithSampleLayers(strGdb)
        SelectWeighting(frm, "Custom Weighting")
        ' SampleDatasets maps each indicator ID to the base name of its dataset's files in the
        ' sample geodatabase.
        SetDatasets(frm, strGdb, SampleDatasets)
        Return frm
    End Function

    ''' <summary>The steps Run takes before scoring: statistics reset, the working feature class, then PreProcessData.</summary>
    Private Shared Function Preprocess(frm As frm00Main, strGdb As String, ByRef objErrors As Object) As Boolean
        Dim objCategories As Dictionary(Of Integer, clsCategory) = CType(GetField(frm, "mobjCategories"), Dictionary(Of Integer, clsCategory))
        ' Statistics are reset first, as in a run, so values from earlier calls on this form
        ' cannot carry over into the checks.
        For Each objCategory As clsCategory In objCategories.Values
            For Each objIndicator As clsIndicator In objCategory.Indicators.Values
                objIndicator.ResetStatistics()
            Next
        Next
        Dim objWs As IWorkspace = clsDbFunctions.GetFileWorkspace(strGdb)
        Dim objItem As Object = Control(Of ComboBox)(frm, "cboFeatureLayerAnalysisArea").SelectedItem
        ' The combo item is typed Object, so its FcInfoFeature path is read by reflection.
        Dim objFcInfoIn As clsFeaturePathInfo = CType(objItem.GetType().GetProperty("FcInfoFeature").GetValue(objItem), clsFeaturePathInfo)
        Dim objFcInfoOut As New clsFeaturePathInfo(strGdb & "\RESULTS")
        Dim objArgs As Object() = {objWs, objFcInfoIn, objFcInfoOut, objCategories, objErrors}
        Dim objWorking As IFeatureClass = CType(CallPrivate(frm, "GetWorkingWatershedFeatureClass", objArgs), IFeatureClass)
        ' ByRef arguments come back through the argument array, so objErrors is read again from
        ' index 4 after the call.
        objErrors = objArgs(4)
        Assert.NotNull(objWorking)
        objArgs = {objWs, objFcInfoIn, objErrors}
        Dim objWatershed As IFeatureClass = CType(CallPrivate(frm, "GetFeatureClass", objArgs), IFeatureClass)
        ' The arguments follow PreProcessData's parameters; the errors list comes back through the
        ' last one, index 7.
        objArgs = {objWs, objWorking, 0, objWorking.OIDFieldName, objFcInfoOut, objWatershed, objWorking.FindField("ObjectId_"), objErrors}
        Dim blnResult As Boolean = CBool(CallPrivate(frm, "PreProcessData", objArgs))
        objErrors = objArgs(7)
        Return blnResult
    End Function

    ''' <summary>PreProcessData with only this indicator's row set and its dataset removed from the geodatabase; what
    ''' differs from "&lt;name&gt; not processed." followed by an error naming the dataset goes into objProblems.</summary>
    Private Shared Sub CheckMissingDataset(intId As Integer, strName As String, objProblems As List(Of String))
        Dim strGdb As String = Nothing
        Dim frm As frm00Main = ShowCustomRun(strGdb)
        Try
            For Each grd As DataGridView In Grids(frm)
                For intRow As Integer = 0 To grd.RowCount - 2
                    ' Rows 0 to RowCount - 2 leave out the new-row line; clearing column 5 unsets
                    ' the dataset of every row except this ID's.
                    If CInt(grd(1, intRow).Value) <> intId Then grd(5, intRow).Value = Nothing
                Next
            Next
            ' Removes every file of the dataset, whatever its extension, so the dataset no longer
            ' exists in the geodatabase.
            For Each strFile As String In Directory.GetFiles(strGdb, SampleDatasets(intId) & ".*")
                File.Delete(strFile)
            Next
            Dim objErrors As Object = Nothing
            Dim blnResult As Boolean = Preprocess(frm, strGdb, objErrors)
            Dim objMessages As List(Of String) = Messages(objErrors)
            ' The return must still be True: a missing dataset has to be listed as an error, not
            ' stop preprocessing.
            If Not blnResult OrElse objMessages.Count < 2 OrElse objMessages(0) <> strName & " not processed." OrElse
               Not objMessages.Skip(1).Any(Function(m) m.Contains(SampleDatasets(intId))) Then
                objProblems.Add(intId & ": returned " & blnResult & ", errors: " & String.Join(" | ", objMessages))
            End If
        Catch ex As Exception
            objProblems.Add(intId & ": threw " & ex.GetType().Name & ": " & ex.Message)
        Finally
            ' The form is closed whatever the outcome, so it cannot affect the next call.
            frm.Close()
        End Try
    End Sub

    ''' <summary>The messages of a List(Of clsErrorMsg) (a private class of the form); none for Nothing.</summary>
    Private Shared Function Messages(objErrors As Object) As List(Of String)
        Dim lst As New List(Of String)
        ' Nothing means no list was ever created, which counts as no errors.
        If objErrors Is Nothing Then Return lst
        For Each objError As Object In CType(objErrors, IEnumerable)
            ' Message is read by reflection because the error type is private to the form.
            lst.Add(CStr(objError.GetType().GetProperty("Message").GetValue(objError)))
        Next
        Return lst
    End Function

    ''' <summary>The class-breaks renderer of the map's layer of this name.</summary>
    Private Shared Function ResultsRenderer(strName As String) As IClassBreaksRenderer
        Dim objMap As IMap = Host.Map
        Dim objLayer As ILayer = Nothing
        For i As Integer = 0 To objMap.LayerCount - 1
            ' Later matches overwrite earlier ones, so when several layers share the name, the
            ' last one in layer order is used.
            If objMap.Layer(i).Name = strName Then objLayer = objMap.Layer(i)
        Next
        Assert.NotNull(objLayer)
        ' The CType throws if the layer is not a feature layer, and the assertion fails the test
        ' if its renderer does not draw class breaks.
        Return Assert.IsAssignableFrom(Of IClassBreaksRenderer)(CType(objLayer, IGeoFeatureLayer).Renderer)
    End Function

    ''' <summary>Closes any result dialog that opens (keeping its text), so an unexpected one cannot block the test.</summary>
    Private Shared Function WatchResultDialogs(objTexts As List(Of String)) As Timer
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 ' ToArray copies the visible dialogs first, because closing one
                                 ' changes Application.OpenForms during the loop.
                                 For Each f As Form In Application.OpenForms.OfType(Of frmResult)().Where(Function(x) x.Visible).ToArray()
                                     ' Keeps the text of the dialog's first RichTextBox before
                                     ' closing it.
                                     objTexts.Add(f.Controls.OfType(Of RichTextBox)().First().Text)
                                     f.Close()
                                 Next
                             End Sub
        tmr.Start()
        Return tmr
    End Function

#End Region

End Class
