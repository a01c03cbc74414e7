Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports nsSellanoDst

''' <summary>The extension as the host registers, starts and persists it, and the main form as the host's
''' command opens it.</summary>
Public Class HostTests

    ' The CLSIDs of the ComClass attributes of MiraTro and clsCommandMain.
    Private Shared ReadOnly ExtensionClsid As New Guid("7f788c44-bec7-49dc-ab79-cba1bdc34092")
    Private Shared ReadOnly CommandClsid As New Guid("4b1f6a52-8f0e-4c3d-9a57-2d6c1e8b7f31")

    ''' <summary>
    ''' Looks up the extension the shared host already started, by its display name, so every test
    ''' works on that one running instance rather than on a new object.
    ''' </summary>
    Private Shared Function Extension() As MiraTro
        Return CType(Host.Application.FindExtensionByName("SELLANO DST"), MiraTro)
    End Function

    <Fact>
    Public Sub RegisterFunctionsPutTheClsidsInAndOutOfTheCategories()
        Dim objHost As ArcMap.ArcMapHost = Host
        ' Unregistering first means the Contains checks after Register show that Register itself
        ' adds both CLSIDs, not entries left from when the host started.
        Try
            objHost.Unregister()
            Assert.DoesNotContain(ExtensionClsid, MxExtension.Registered)
            Assert.DoesNotContain(CommandClsid, MxCommands.Registered)

            objHost.Register(GetType(MiraTro).Assembly.Location)
            Assert.Contains(ExtensionClsid, MxExtension.Registered)
            Assert.Contains(CommandClsid, MxCommands.Registered)
        Finally
            ' Re-registers only when a CLSID is missing, so a failed assert still leaves the
            ' registration in place for the other tests, which share this host.
            If Not MxExtension.Registered.Contains(ExtensionClsid) OrElse Not MxCommands.Registered.Contains(CommandClsid) Then
                objHost.Register(GetType(MiraTro).Assembly.Location)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub StartedExtensionWiresDocumentEventsAndAnswersTheExtensionsDialog()
        Dim objExtension As MiraTro = Extension()
        Assert.NotNull(objExtension)
        ' AppHandle is shared; Same requires it to be the host's own application object, not an
        ' equal one.
        Assert.Same(Host.Application, MiraTro.AppHandle)

        ' The private state field is set through reflection, because the public State setter is
        ' the thing under test and cannot put the extension into Unavailable.
        Dim fldState As FieldInfo = GetType(MiraTro).GetField("mintExtensionState", BindingFlags.Instance Or BindingFlags.NonPublic)
        Try
            Assert.Equal(esriExtensionState.esriESEnabled, objExtension.State)
            objExtension.State = esriExtensionState.esriESDisabled
            Assert.Equal(esriExtensionState.esriESDisabled, objExtension.State)
            objExtension.State = esriExtensionState.esriESEnabled
            Assert.Equal(esriExtensionState.esriESEnabled, objExtension.State)

            ' With the field forced to Unavailable, asking to enable must throw a COMException and
            ' leave the state unchanged.
            fldState.SetValue(objExtension, esriExtensionState.esriESUnavailable)
            Assert.Throws(Of COMException)(Sub() objExtension.State = esriExtensionState.esriESEnabled)
            Assert.Equal(esriExtensionState.esriESUnavailable, objExtension.State)
        Finally
            ' Put back to Enabled even when an assert fails, since later tests use the same
            ' started extension.
            fldState.SetValue(objExtension, esriExtensionState.esriESEnabled)
        End Try
    End Sub

    <Fact>
    Public Sub CommandOpensTheFormWithGridsMapLayersAndTheSavedGeodatabase()
        ' A fresh document keeps layers left by earlier tests out of the form's lists.
        OpenDocument()
        Dim strGdb As String = SampleCopy()
        Dim objWorkspace As IFeatureWorkspace = CType(New FileGDBWorkspaceFactoryClass().OpenFromFile(strGdb, 0), IFeatureWorkspace)
        ' Only this one layer is in the map, so each grid's Feature Layer list is expected to hold
        ' exactly its path.
        Host.Map.AddLayer(New FeatureLayer With {.FeatureClass = objWorkspace.OpenFeatureClass("Soils_ErodableLand")})
        MiraTro.UserSettingGeodatabasePath = strGdb
        MiraTro.UserSettingDefaultWeightId = 2

        ' What the modal form shows, read while it is open.
        Dim objGridIds As New List(Of List(Of Integer))
        Dim objGridTotals As New List(Of String)
        Dim objGridLayers As New List(Of List(Of String))
        Dim objAreas As New List(Of String)
        Dim strArea As String = Nothing, strTag As String = Nothing, strWeighting As String = Nothing
        Dim objWeightings As New List(Of String)
        ' The form opens modally, so it can only be read from a timer answer that runs inside its
        ' modal loop. Values are copied into locals, and the form is closed in Finally so
        ' ClickCommand returns even if a read throws.
        Answer(Function(f) TypeOf f Is frm00Main,
               Sub(f)
                   Try
                       For Each grd As DataGridView In Grids(CType(f, frm00Main))
                           ' RowCount - 1 leaves out the last row, which is the Total row read
                           ' next. For example, a category with three indicators gives four rows,
                           ' and ids are read from rows 0 to 2 of column 1.
                           objGridIds.Add(Enumerable.Range(0, grd.RowCount - 1).Select(Function(i) CInt(grd(1, i).Value)).ToList())
                           objGridTotals.Add(CStr(grd(2, grd.RowCount - 1).Value))
                           ' Column 5 is the Feature Layer combo column, and its items are
                           ' compared by full path.
                           objGridLayers.Add(CType(grd.Columns(5), DataGridViewComboBoxColumn).Items.Cast(Of Object)().Select(Function(o) FullPathOf(o)).ToList())
                       Next
                       Dim cboArea As ComboBox = Control(Of ComboBox)(f, "cboFeatureLayerAnalysisArea")
                       objAreas.AddRange(cboArea.Items.Cast(Of Object)().Select(Function(o) FullPathOf(o)))
                       strArea = cboArea.Text
                       strTag = CStr(Control(Of TextBox)(f, "txtGeodatabase").Tag)
                       Dim cboWeighting As ComboBox = Control(Of ComboBox)(f, "cboDefaultWeighting")
                       objWeightings.AddRange(cboWeighting.Items.Cast(Of Object)().Select(Function(o) o.ToString()))
                       strWeighting = cboWeighting.Text
                   Finally
                       f.Close()
                   End Try
               End Sub)
        ' AssertAnswered fails if the form never opened, because its queued answer would still be
        ' waiting.
        Host.ClickCommand("SELLANO DST")
        AssertAnswered()

        ' Flooding, Water Quality, Watershed Health: one row per indicator of the category, then Total.
        Dim intCategories As Integer() = {2, 4, 3}
        ' The category ids 2, 4 and 3 follow the grid order of Flooding, Water Quality and
        ' Watershed Health. Grid i must list the indicator keys of intCategories(i) in the same
        ' order.
        For i As Integer = 0 To 2
            Assert.Equal(clsIndicator.GetIndicators(intCategories(i)).Keys.ToList(), objGridIds(i))
            Assert.Equal("Total", objGridTotals(i))
            Assert.Equal({strGdb & "\Soils_ErodableLand"}, objGridLayers(i))
        Next
        ' With a saved geodatabase, the analysis-area list holds only that geodatabase's
        ' watersheds layer, not the soils layer that is in the map.
        Assert.Equal({strGdb & "\Watersheds_ERRI_Small_2009"}, objAreas)
        Assert.Equal("Watersheds_ERRI_Small_2009", strArea)
        Assert.Equal(strGdb, strTag)
        Assert.Equal({"Custom Weighting", "Equal Weighting"}, objWeightings) ' the list is sorted
        ' Weight id 2, set above, is shown as Custom Weighting.
        Assert.Equal("Custom Weighting", strWeighting)

        ' With no saved geodatabase the analysis areas are the map's polygon layers.
        MiraTro.UserSettingGeodatabasePath = ""
        ' The streams layer is added next to the soils layer but must not show up, so only polygon
        ' layers of the map are offered.
        Host.Map.AddLayer(New FeatureLayer With {.FeatureClass = objWorkspace.OpenFeatureClass("Total_streams")})
        ' Cleared because the list still holds the first opening's areas.
        objAreas.Clear()
        Answer(Function(f) TypeOf f Is frm00Main,
               Sub(f)
                   objAreas.AddRange(Control(Of ComboBox)(f, "cboFeatureLayerAnalysisArea").Items.Cast(Of Object)().Select(Function(o) FullPathOf(o)))
                   f.Close()
               End Sub)
        Host.ClickCommand("SELLANO DST")
        AssertAnswered()
        Assert.Equal({strGdb & "\Soils_ErodableLand"}, objAreas)
    End Sub

    <Fact>
    Public Sub SettingsComeBackWithTheDocumentFileAndCloseWithIt()
        ' A document with a file, so that closing it saves the settings into that file.
        Dim strDoc As String = Path.Combine(NewTempFolder(), "Settings.dstdoc")
        OpenDocument(strDoc)
        Dim frm As New frm00Main
        ' Shown modeless so the test can click its buttons directly; DoEvents lets its load
        ' handlers run first.
        frm.Show()
        Application.DoEvents()
        Dim strGdb As String = SampleCopy()
        ' Answers are used in queue order, so the first browse window gets the geodatabase and the
        ' second gets the results folder inside it.
        AnswerBrowse(strGdb)
        Control(Of Button)(frm, "btnGeodatabase").PerformClick()
        AnswerBrowse(strGdb & "\MyResults")
        Control(Of Button)(frm, "btnResultsLocation").PerformClick()
        AssertAnswered()
        SelectWeighting(frm, "Custom Weighting")
        ' The weight passes through the box's validation events as typed input would, and True
        ' means it was accepted.
        Assert.True(EnterCategoryWeight(frm, "Flooding", "45.5"))
        Dim grd As DataGridView = Control(Of DataGridView)(frm, "dgrdFlooding")
        ' Indicator 201 is a Flooding row; column 3 is its weight and column 5 its feature-layer
        ' path.
        Dim intRow As Integer = RowOf(grd, 201)
        grd(3, intRow).Value = 37.5
        grd(5, intRow).Value = strGdb & "\NFIP_Insurance_Claims_2009"
        frm.Close()

        ' Saved into the file and closed: every setting is cleared.
        OpenDocument(Nothing)
        ' Closing saved to strDoc, and the new document reset every shared setting: geodatabase
        ' and results empty, weight id -1, and no path for indicator 201.
        Assert.True(File.Exists(strDoc))
        Assert.Equal("", MiraTro.UserSettingGeodatabasePath)
        Assert.True(String.IsNullOrEmpty(MiraTro.UserSettingResultsLocation), "results location left after closing: " & MiraTro.UserSettingResultsLocation)
        Assert.Equal(-1, MiraTro.UserSettingDefaultWeightId)
        Assert.False(MiraTro.GetUserIndicatorSetting(2, 201).FeaturePathInfo.IsPopulated)

        ' Reopening the file must bring back every value entered on the form, including the
        ' category weight of 45.5 and the row's 37.5.
        OpenDocument(strDoc)
        Assert.Equal(strGdb, MiraTro.UserSettingGeodatabasePath)
        Assert.Equal(strGdb & "\MyResults", MiraTro.UserSettingResultsLocation)
        Assert.Equal(2, MiraTro.UserSettingDefaultWeightId)
        Assert.Equal(45.5, MiraTro.GetUserCategorySetting(2).Weight)
        Assert.Equal(37.5, MiraTro.GetUserIndicatorSetting(2, 201).Weight)
        Assert.Equal(strGdb & "\NFIP_Insurance_Claims_2009", MiraTro.GetUserIndicatorSetting(2, 201).FeaturePathInfo.FullPath())

        ' A form opened on the re-opened document shows them.
        frm = New frm00Main
        frm.Show()
        Application.DoEvents()
        Try
            ' The chosen paths are kept in the boxes' Tag, which is why Tag is checked rather than
            ' Text.
            Assert.Equal(strGdb, Control(Of TextBox)(frm, "txtGeodatabase").Tag)
            Assert.Equal(strGdb & "\MyResults", Control(Of TextBox)(frm, "txtResultsLocation").Tag)
            Assert.Equal("Custom Weighting", Control(Of ComboBox)(frm, "cboDefaultWeighting").Text)
            ' The category weight comes back as the text 45.5, not as a reformatted number.
            Assert.Equal("45.5", Control(Of TextBox)(frm, "txtCategoryWeightingFactorFlooding").Text)
            grd = Control(Of DataGridView)(frm, "dgrdFlooding")
            intRow = RowOf(grd, 201)
            Assert.Equal(37.5, CDbl(grd(3, intRow).Value))
            Assert.Equal(strGdb & "\NFIP_Insurance_Claims_2009", CStr(grd(5, intRow).Value))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Settings_LoadResetsAnEmptyStreamAndMergesARepeatedCategory()
        Dim objExtension As MiraTro = Extension()
        OpenDocument()

        ' A stream holding Nothing: weighting 1, no results location, no categories.
        MiraTro.UserSettingResultsLocation = "C:\old.gdb\RESULTS"
        ' Values are set beforehand, so the asserts show that Load cleared them rather than
        ' finding them empty already.
        MiraTro.UserSettingDefaultWeightId = 2
        MiraTro.SetUserIndicatorSetting(2, 201, 10, New clsFeaturePathInfo("C:\old.gdb\NFIP"), 0)
        objExtension.Load(New VariantStream(New Object() {Nothing}))
        Assert.Equal(1, MiraTro.UserSettingDefaultWeightId)
        Assert.Equal("", MiraTro.UserSettingResultsLocation)
        Assert.False(MiraTro.GetUserIndicatorSetting(2, 201).FeaturePathInfo.IsPopulated)

        ' A category listed twice: the later weight wins and the indicators of both are kept.
        Dim strXml As String = "<Data><ApplicationData><Geodatabase Path=""C:\a.gdb"" /><ResultsLocation>C:\a.gdb\R</ResultsLocation>" &
            "<DefaultWeighting ID=""2"" /><Categories>" &
            "<Category ID=""2"" Weight=""40""><Indicators><Indicator IndicatorID=""201"" Weight=""30"" Path=""C:\a.gdb\A"" /></Indicators></Category>" &
            "<Category ID=""2"" Weight=""60""><Indicators><Indicator IndicatorID=""202"" Weight=""70"" Path=""C:\a.gdb\B"" /></Indicators></Category>" &
            "</Categories></ApplicationData></Data>"
        ' Category 2 appears twice, with weights 40 and 60. The later 60 is kept, while indicator
        ' 201 from the first entry and 202 from the second are both present, so a repeat adds to
        ' the category instead of replacing it.
        objExtension.Load(New VariantStream(New Object() {strXml}))
        Assert.Equal(60.0, MiraTro.GetUserCategorySetting(2).Weight)
        Assert.Equal("C:\a.gdb\A", MiraTro.GetUserIndicatorSetting(2, 201).FeaturePathInfo.FullPath())
        Assert.Equal(70.0, MiraTro.GetUserIndicatorSetting(2, 202).Weight)
        ' A new document afterwards clears the shared settings this Load filled in, so later tests
        ' start empty.
        OpenDocument()
    End Sub

End Class
