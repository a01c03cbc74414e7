' Runs the watershed analysis from the main form, and manages the map layers and saved settings
' that feed it. Pressing Run saves the form's choices and takes the Spatial Analyst licence.
' RunAnalysis then checks fields, builds a working copy of the analysis-area features,
' preprocesses indicator data, stores scores and renders the result; GetIndicatorValue turns each
' indicator's raw figure into a density, a percentage or a plain value. LoadLayers rebuilds the
' focus map as one group layer per category, styled by the rendering helpers. The shared flag
' mblnCancel is set from the close prompt and polled between steps, so a run or a layer load can
' stop early.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Text the close button shows while it acts as a cancel button. FormClosing compares the
    ''' button text with this value, ignoring case, to decide whether to ask about cancelling or to
    ''' save the settings and close.
    ''' </summary>
    Private Const cstrCloseButtonCancel As String = "&Cancel"

#Region "Mapping"
    ''' <summary>
    ''' Computes one watershed's value for one indicator from the raw figure GetDataValue returns
    ''' for the working-feature OID, and picks the normalisation by indicator id. Counts and loads
    ''' are divided by the area in square miles; for example, 30 claims over 12 sq mi gives 2.5.
    ''' Area measures are divided by the geometry's own area and multiplied by 100 to give a
    ''' percentage. Other values are returned as they are or scaled by 100. An id with no matching
    ''' case returns 0.
    ''' </summary>
    Private Function GetIndicatorValue(ByRef aoIWorkspace As IWorkspace, _
                                       ByRef aoIGeometryWatershed As IGeometry, _
                                       ByRef intWatershedWorkingOid As Integer, _
                                       ByRef intWatershedOid As Integer, _
                                       ByRef strLayer As String, _
                                       ByRef intCategoryId As Integer, _
                                       ByRef intIndicatorId As Integer, _
                                       ByRef objNormalizationValues As clsNormalizationValue, _
                                       ByRef dblPopulation As Double, _
                                       ByRef dblWatershedAreaInSqMiles As Double) As Double
        Dim dtTimeStart As DateTime
        Dim dtTimeEnd As DateTime
        Dim objIndicator As clsIndicator
        Dim dblCalculatedValue As Double
        Dim dblStreamLength As Double
        Dim dblTmdlLength As Double


        ' The start time is taken before the lookup so that the duration passed to AddStatistic
        ' covers the whole computation.
        dtTimeStart = System.DateTime.Now
        dblCalculatedValue = 0
        ' The indicator is fetched before the Select, so every id, including one with no case,
        ' records a statistic at the end. The category and indicator ids must exist in
        ' mobjCategories for this lookup to succeed.
        objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
        Select Case intIndicatorId
            Case clsIndicator.Indicators.Category02Flooding.Type01NfipClaimsperSquareMile
                'Loss of WQ or WS Functions
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                ' This is a density per square mile. Because this is Double arithmetic, a zero
                ' area gives Infinity, or NaN when the value is also 0, and no exception is
                ' thrown.
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category02Flooding.Type02FemaRiskDeciles
                'Alteration of WQ or WS Functions
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
            Case clsIndicator.Indicators.Category02Flooding.Type03AverageAnnualizedFloodLoss
                'Dredge Disposal Sites in the Shoreline Zone
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category02Flooding.Type04PopulationinFloodplain
                'Permitted Toxic Discharges
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                ' Gives the share of the population as a percentage; for example, 1,500 people out
                ' of 20,000 gives 7.5.
                dblCalculatedValue = dblCalculatedValue / dblPopulation * 100
            Case clsIndicator.Indicators.Category02Flooding.Type05ErosionPotential
                'Brownfields--Superfund and State Sites
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid) / _
                                     DirectCast(aoIGeometryWatershed, IArea).Area * 100
            Case clsIndicator.Indicators.Category02Flooding.Type06RepetitiveLossPropertiesperSquareMile
                'Loss of Industrial Facilities
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category02Flooding.Type07SiteSpecificFloodingIssuesPerSqMile
                'Loss of Coastal Recreation or Natural Areas
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category03WatershedHealth.Type01PercentImpervious
                'Alteration of Coastal Recreation and Natural Areas layer
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
            Case clsIndicator.Indicators.Category03WatershedHealth.Type02PopulationDensity
                'Estimated Population Density
                dblCalculatedValue = dblPopulation / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category03WatershedHealth.Type03PercentofWatershedasWetlands
                'Post-development Impervious Cover
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid) / DirectCast(aoIGeometryWatershed, IArea).Area * 100
            Case clsIndicator.Indicators.Category03WatershedHealth.Type04PercentAsHydricSoils
                'Cumulative Pre-Alteration Wetlands Loss/Alteration
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid) / DirectCast(aoIGeometryWatershed, IArea).Area * 100
            Case clsIndicator.Indicators.Category03WatershedHealth.Type05PercentofStreamMileswithRiparianBuffer
                'Endangered Species
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
            Case clsIndicator.Indicators.Category03WatershedHealth.Type06PercentofWatershedwithTreeCover
                '303 D listed waterbodies
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
            Case clsIndicator.Indicators.Category03WatershedHealth.Type07PercentWithCriticalHabitat
                'Dredging Windows Areas
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
            Case clsIndicator.Indicators.Category03WatershedHealth.Type08PercentOfStreamMilesWithHighValueDesignation
                'Hazardous Coastal Barrier Areas
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid) * 100
            Case clsIndicator.Indicators.Category03WatershedHealth.Type09SiteSpecificWatershedHealthIssuesPerSquareMile
                'Scenic Rivers or Coastal Shoreline Zone Uses
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category03WatershedHealth.Type10PercentageOfTotalAreaConvertedToImperviousCover
                'Critical Habitat for Federally Listed Species or Federally Designated Critical Habitat
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
            Case clsIndicator.Indicators.Category03WatershedHealth.Type13ActiveDamsPerSquareMile
                'Likelihood of Invasive Species Establishment
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category04WaterQuality.Type01EstimatedSedimentLoading
                'Historic facilities in the Shoreline Zone
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category04WaterQuality.Type02EstimatedNitrogenLoading
                'Coastal Water Interface and Water Control Structures
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category04WaterQuality.Type03EstimatedPhosphorousLoading
                'Fills in the Shoreline Zone
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category04WaterQuality.Type04PercentofStreamMilesImpaired
                'Presence of Beach Management Structures
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid) * 100
            Case clsIndicator.Indicators.Category04WaterQuality.Type05PercentofStreamMileswithTMDL
                'Percent Armoring along the Shoreline
                dblCalculatedValue = 0
                dblTmdlLength = objIndicator.GetDataValue(intWatershedWorkingOid)
                ' Stream length comes from the Streams indicator of category 1 for the same
                ' working OID, so that indicator must be present in category 1 whenever this case
                ' runs.
                dblStreamLength = mobjCategories(1).Indicators(clsIndicator.Indicators.Category01Other.Type04Streams) _
                                   .GetDataValue(intWatershedWorkingOid)
                If (dblStreamLength <> 0) Then
                    ' Gives TMDL length as a percentage of stream length; for example, 3.2 over 16
                    ' gives 20.
                    dblCalculatedValue = (dblTmdlLength / dblStreamLength) * 100
                End If
            Case clsIndicator.Indicators.Category04WaterQuality.Type06LegacyDamsPerSquareMile
                'Density of Water Control Structures
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category04WaterQuality.Type07PercentofWatershedwithSSOs
                'Average Vulnerability Analysis
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles

            Case clsIndicator.Indicators.Category04WaterQuality.Type08SiteSpecificWaterQualityIssues
                'Density of non-cave subsurface drains
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
            Case clsIndicator.Indicators.Category04WaterQuality.Type09AgriculturalConsiderations
                'Storage Capacity Analysis based on the Inverse 25-year Storm
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid) / DirectCast(aoIGeometryWatershed, IArea).Area * 100
            Case clsIndicator.Indicators.Category04WaterQuality.Type11WaterDegradationSources
                'Wetlands density
                dblCalculatedValue = objIndicator.GetDataValue(intWatershedWorkingOid)
                dblCalculatedValue = dblCalculatedValue / dblWatershedAreaInSqMiles
        End Select
        dtTimeEnd = System.DateTime.Now
        ' Records the elapsed TimeSpan and the result on the indicator. RunAnalysis clears these
        ' with ResetStatistics before each run, and WriteIndicatorStatistics reports them
        ' afterwards.
        objIndicator.AddStatistic(dtTimeEnd - dtTimeStart, dblCalculatedValue)

        Return dblCalculatedValue
    End Function

#End Region

    ''' <summary>
    ''' Works in two modes. While the close button reads "&amp;Cancel", closing is always refused;
    ''' answering Yes only sets mblnCancel, so the running work stops at its next check and the form
    ''' stays open. Otherwise the settings are saved and the form closes.
    ''' </summary>
    Private Sub frm00Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If String.Compare(btnClose.Text, cstrCloseButtonCancel, True) = 0 Then
            ' Cancel is set before the prompt, so both answers keep the form open during
            ' processing.
            e.Cancel = True
            If MsgBox("Cancel processing?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Me.Text) = MsgBoxResult.Yes Then
                mblnCancel = True

            End If
        Else
            ' The settings go to the extension, which keeps them with the document.
            Call SettingsSave()
            e.Cancel = False
        End If
    End Sub
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        ' Goes through FormClosing, so while processing is under way this button acts as a cancel
        ' request rather than closing the form.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves the settings and runs the analysis only while the Spatial Analyst licence is held.
    ''' </summary>
    Private Sub btnRun_Click(sender As System.Object, e As System.EventArgs) Handles btnRun.Click
        ' Settings are saved even when the licence cannot be obtained and the analysis does not
        ' run.
        Call SettingsSave()
        If GetSpatialAnalystLicense() Then
            Call RunAnalysis()
            ' The licence is released only after RunAnalysis returns.
            Call ReleaseSpatialAnalystLicense()
        End If
    End Sub

    ''' <summary>
    ''' Clips the analysis area into the results location, preprocesses every weighted indicator,
    ''' scores and stores every watershed and draws the result, logging each step. Errors are shown
    ''' together at the end.
    ''' </summary>
    Private Sub RunAnalysis()
        Dim aoIWorkspace As IWorkspace
        Dim aoIFeatureClassWatershed As IFeatureClass
        Dim aoIFeatureClassWatershedWorking As IFeatureClass
        Dim objFcInfoWatershed As clsFeaturePathInfo
        Dim objFcInfoWatershedWorking As clsFeaturePathInfo
        Dim objErrors As List(Of clsErrorMsg) = Nothing
        Dim objCategory As clsCategory
        Dim objIndicator As clsIndicator
        Dim objDatagrid As DataGridView
        Dim intFieldOid As Integer
        Dim dtStart As DateTime = DateTime.Now

        ' Controls stay disabled for the whole run and are re-enabled after the log is closed.
        Call EnableForm(False)
        pbProgress.Value = 0
        ' The maximum is four fixed steps plus one step per grid row, not counting each grid's
        ' last row, which SettingsSave also skips. For example, grids of 8 and 12 rows give 4 + 7
        ' + 11 = 22.
        pbProgress.Maximum = 4
        For Each objDatagrid In mobjGrids
            pbProgress.Maximum += objDatagrid.RowCount - 1
        Next
        pbProgress.Visible = True
        lblProgress.Visible = True

        ' Both paths are read from the text boxes' Tag values, so each Tag must be set before a
        ' run, or ToString fails.
        aoIWorkspace = clsDbFunctions.GetFileWorkspace(txtGeodatabase.Tag.ToString)
        objFcInfoWatershedWorking = New clsFeaturePathInfo(txtResultsLocation.Tag.ToString)
        ' The detail log is opened before the field check so that its outcome is logged.
        ' CloseLogDetail runs whether or not the check passes.
        Call OpenLogDetail()
        ' objErrors starts as Nothing and is tested for Nothing at the end, so errors are
        ' displayed only if a called routine has created the list and added to it.
        If CheckFields(aoIWorkspace, objErrors) Then
            For Each objCategory In mobjCategories.Values
                For Each objIndicator In objCategory.Indicators.Values
                    ' Clearing every indicator's statistics means the report written later covers
                    ' this run only.
                    objIndicator.ResetStatistics()
                Next
            Next

            objFcInfoWatershed = CType(cboFeatureLayerAnalysisArea.SelectedItem, clsComboLayerItem).FcInfoFeature
            ' Builds the working feature class in the results location from the chosen analysis
            ' area. A return of Nothing stops the run, and the errors are gathered into objErrors.
            aoIFeatureClassWatershedWorking = GetWorkingWatershedFeatureClass(aoIWorkspace, objFcInfoWatershed, objFcInfoWatershedWorking, mobjCategories, objErrors)
            If aoIFeatureClassWatershedWorking IsNot Nothing AndAlso Not mblnCancel Then
                aoIFeatureClassWatershed = GetFeatureClass(aoIWorkspace, objFcInfoWatershed, objErrors)
                ' FindField returns the index of the field named "ObjectId_" in the working class,
                ' or -1 if it is absent. That index is passed to both PreProcessData and StoreData
                ' together with both feature classes.
                intFieldOid = aoIFeatureClassWatershedWorking.FindField("ObjectId_")
                ' StoreData runs only if preprocessing reports success and no cancel has been
                ' requested.
                If PreProcessData(aoIWorkspace, aoIFeatureClassWatershedWorking, 0, aoIFeatureClassWatershedWorking.OIDFieldName, objFcInfoWatershedWorking, _
                                  aoIFeatureClassWatershed, intFieldOid, objErrors) AndAlso Not mblnCancel Then
                    ' StoreData receives the editor extension, looked up by name on the
                    ' application, and the working class's total feature count; a Nothing filter
                    ' counts every feature.
                    Call StoreData(aoIWorkspace, CType(MiraTro.AppHandle.FindExtensionByName("ESRI Object Editor"), ESRI.ArcGIS.Editor.IEditor), _
                                   aoIFeatureClassWatershed, aoIFeatureClassWatershedWorking, aoIFeatureClassWatershedWorking.FeatureCount(Nothing), intFieldOid)
                    ' Each stage checks mblnCancel. A cancel skips the remaining stages, but the
                    ' statistics and the elapsed time are still written and the log is still
                    ' closed.
                    If Not mblnCancel Then Call RenderAnalysisLayer(aoIWorkspace, objFcInfoWatershedWorking, objErrors)
                End If
            End If

            ' Reached after a failure or a cancel too, provided the field check passed, so partial
            ' runs are still reported.
            Call WriteIndicatorStatistics()
            Call WriteLogMsgDetail(True, "Elapsed time: " & FormatTimeSpan(DateTime.Now - dtStart))
        End If
        Call CloseLogDetail()

        pbProgress.Visible = False
        lblProgress.Visible = False
        Call EnableForm(True)
        ' Errors are shown only after the form has been re-enabled and the progress controls
        ' hidden.
        If objErrors IsNot Nothing AndAlso objErrors.Count > 0 Then
            Call DisplayError("The following errors occurred:", objErrors)
        End If
        Call UpdateControlState()
    End Sub

#Region "Settings"
    ''' <summary>
    ''' Stores the combo's selected dataset as the user setting for one indicator. The setting is
    ''' first written with an empty path, so a combo with no selection leaves an empty path rather
    ''' than the previously stored one.
    ''' </summary>
    Private Sub SettingsSaveComboItem(ByVal intIndicatorCategory As Integer, ByVal intIndicatorId As Integer, ByRef cboX As ComboBox)
        Dim objFcInfo As clsFeaturePathInfo

        objFcInfo = New clsFeaturePathInfo("", "")
        MiraTro.SetUserIndicatorSetting(intIndicatorCategory, intIndicatorId, objFcInfo, 0)
        If cboX.SelectedIndex > -1 Then
            objFcInfo = DirectCast(cboX.Items.Item(cboX.SelectedIndex), clsComboLayerItem).FcInfoFeature
            MiraTro.SetUserIndicatorSetting(intIndicatorCategory, intIndicatorId, objFcInfo, 0)
        End If
    End Sub
    ''' <summary>
    ''' Copies the form's state into MiraTro's user settings in this order: the analysis area, the
    ''' default weighting, the geodatabase and results paths, the three category weights, and then
    ''' one setting per grid row that names a layer.
    ''' </summary>
    Private Sub SettingsSave()
        Dim intStatus As Integer
        Dim intIndicatorId As Integer
        Dim dblValue As Double
        Dim strIndicatorTableName As String
        Dim dataGrid As DataGridView
        Dim intRow As Integer

        Dim intCategoryId As Integer

        SettingsSaveComboItem(1, clsIndicator.Indicators.Category01Other.Type01Watershed, cboFeatureLayerAnalysisArea)

        ' -1 marks "no default weighting"; it is overwritten only when a weighting is selected.
        MiraTro.UserSettingDefaultWeightId = -1
        If cboDefaultWeighting.SelectedItem IsNot Nothing Then
            MiraTro.UserSettingDefaultWeightId = DirectCast(cboDefaultWeighting.SelectedItem, clsComboItemData).Value
        End If

        ' A missing Tag, or one holding only spaces, is stored as an empty path instead of
        ' throwing.
        If (txtGeodatabase.Tag IsNot Nothing) AndAlso (txtGeodatabase.Tag.ToString.Trim.Length > 0) Then
            MiraTro.UserSettingGeodatabasePath = txtGeodatabase.Tag.ToString()
        Else
            MiraTro.UserSettingGeodatabasePath = ""
        End If

        If (txtResultsLocation.Tag IsNot Nothing) AndAlso (txtResultsLocation.Tag.ToString.Trim.Length > 0) Then
            MiraTro.UserSettingResultsLocation = txtResultsLocation.Tag.ToString()
        Else
            MiraTro.UserSettingResultsLocation = ""
        End If

        ' Category ids 2, 4 and 3 are paired with the flooding, water quality and watershed health
        ' boxes. TextToDouble converts the text typed into each box.
        MiraTro.UserSettingSetCategory(2, clsGeneral.TextToDouble(txtCategoryWeightingFactorFlooding.Text))
        MiraTro.UserSettingSetCategory(4, clsGeneral.TextToDouble(txtCategoryWeightingFactorWaterQuality.Text))
        MiraTro.UserSettingSetCategory(3, clsGeneral.TextToDouble(txtCategoryWeightingFactorWatershedHealth.Text))

        For Each dataGrid In mobjGrids
            ' Stops at RowCount - 2, so each grid's last row is never saved.
            For intRow = 0 To dataGrid.RowCount - 2
                ' Rows with no layer are skipped, so this loop writes no setting for them.
                If DatagridCellHasData(dataGrid, intRow, DatagridColumns.Col05Layer) Then
                    intCategoryId = CInt(dataGrid.Item(DatagridColumns.Col00CategoryId, intRow).Value)
                    intIndicatorId = CInt(dataGrid.Item(DatagridColumns.Col01IndicatorId, intRow).Value)
                    ' CDbl requires the weight cell to hold a value convertible to Double.
                    dblValue = CDbl(dataGrid.Item(DatagridColumns.Col03Weight, intRow).Value)

                    strIndicatorTableName = dataGrid.Item(DatagridColumns.Col05Layer, intRow).Value.ToString()

                    'save
                    MiraTro.SetUserIndicatorSetting(intCategoryId, intIndicatorId, dblValue, New clsFeaturePathInfo(strIndicatorTableName), intStatus)
                End If
            Next
        Next

    End Sub
#End Region

    ''' <summary>
    ''' Choosing another analysis area only refreshes the control state.
    ''' </summary>
    Private Sub cboWatershedDataset_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboFeatureLayerAnalysisArea.SelectedIndexChanged
        UpdateControlState()
    End Sub
    ''' <summary>
    ''' Lets the user pick a polygon feature class from the current geodatabase and selects the
    ''' matching combo entry. Nothing happens when no geodatabase is set.
    ''' </summary>
    Private Sub btnFeatureLayerWatersheds_Click(sender As System.Object, e As System.EventArgs) Handles btnFeatureLayerAnalysisArea.Click
        Dim objChosenLayer As clsComboLayerItem
        Dim intIndex As Integer
        Dim strFileGeodatabasePath As String

        If (txtGeodatabase.Tag IsNot Nothing) AndAlso (txtGeodatabase.Tag.ToString.Length > 0) Then
            strFileGeodatabasePath = txtGeodatabase.Tag.ToString()
            objChosenLayer = UserSelectFeatureClass("Select " + lblFeatureLayerAnalysisArea.Text + "Dataset", clsIndicator.enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, strFileGeodatabasePath, False, mobjCategories(1).CategoryName)
            ' Entries are matched on the full delimited path, ignoring case. A chosen dataset that
            ' is not already in the list leaves the selection unchanged.
            If (Not objChosenLayer Is Nothing) AndAlso (cboFeatureLayerAnalysisArea.Items.Count > 0) Then
                For intIndex = 0 To cboFeatureLayerAnalysisArea.Items.Count - 1
                    If String.Compare(DirectCast(cboFeatureLayerAnalysisArea.Items.Item(intIndex), clsComboLayerItem).FullPathDelimited, objChosenLayer.FullPathDelimited, True) = 0 Then
                        cboFeatureLayerAnalysisArea.SelectedIndex = intIndex
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each weight box follows the same pair of handlers: PreValidate runs on Validating and
    ''' receives the event arguments, and PostValidate runs on Validated.
    ''' </summary>
    Private Sub txtCategoryWeightingFactorFlooding_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtCategoryWeightingFactorFlooding.Validating
        PreValidate(txtCategoryWeightingFactorFlooding, e)
    End Sub

    Private Sub txtCategoryWeightingFactorFlooding_Validated(sender As Object, e As System.EventArgs) Handles txtCategoryWeightingFactorFlooding.Validated
        PostValidate(txtCategoryWeightingFactorFlooding)
    End Sub
    Private Sub txtCategoryWeightingFactorWatershedHealth_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtCategoryWeightingFactorWatershedHealth.Validating
        PreValidate(txtCategoryWeightingFactorWatershedHealth, e)
    End Sub

    Private Sub txtCategoryWeightingFactorWatershedHealth_Validated(sender As Object, e As System.EventArgs) Handles txtCategoryWeightingFactorWatershedHealth.Validated
        PostValidate(txtCategoryWeightingFactorWatershedHealth)
    End Sub
    ''' <summary>
    ''' Despite its name, this handler is attached to the water quality box's Validating event, like
    ''' the other two PreValidate handlers.
    ''' </summary>
    Private Sub txtCategoryWeightingFactorWaterQuality_TextChanged(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles txtCategoryWeightingFactorWaterQuality.Validating
        PreValidate(txtCategoryWeightingFactorWaterQuality, e)
    End Sub

    Private Sub txtCategoryWeightingFactorWaterQuality_Validated(sender As Object, e As System.EventArgs) Handles txtCategoryWeightingFactorWaterQuality.Validated
        PostValidate(txtCategoryWeightingFactorWaterQuality)
    End Sub

    ''' <summary>
    ''' Shared by both buttons. It opens the catalog dialog, filtered by clsGxFilterFileGdb, to pick
    ''' a single file geodatabase, then passes its full name to InitiateFileGeodatabase. Any
    ''' exception is shown in a message box, and cleanup, re-enabling and the control-state refresh
    ''' follow in every case.
    ''' </summary>
    Private Sub btnGeodatabase_Click(sender As System.Object, e As System.EventArgs) Handles btnLoadDefaultLayers.Click, btnGeodatabase.Click
        Dim objGxDialog As IGxDialog
        Dim objGxFilter As IGxObjectFilter
        Dim objIEnumGxObject As IEnumGxObject
        Dim objIGxObject As IGxObject
        Dim objIWorkspace As IWorkspace
        Dim objIWorkspaceFactory As IWorkspaceFactory
        Dim intNumberOfIndicators As Integer
        Dim intCategoryId As Integer
        Dim intIndicatorId As Integer

        objGxDialog = Nothing
        objIEnumGxObject = Nothing
        objIGxObject = Nothing
        objIWorkspaceFactory = Nothing
        objIWorkspace = Nothing
        Try
            objGxDialog = New GxDialogClass
            With objGxDialog
                .AllowMultiSelect = False
                .Title = "Select " + MiraTro.ApplicationTitle + " File Geodatabase"
                objGxFilter = New clsGxFilterFileGdb
                .ObjectFilter = objGxFilter
            End With
            objIEnumGxObject = Nothing
            ' DoModalOpen returns False when the dialog is dismissed, and then nothing is loaded.
            If (objGxDialog.DoModalOpen(0, objIEnumGxObject)) Then
                EnableForm(False)

                intNumberOfIndicators = 0
                For Each intCategoryId In mobjCategories.Keys
                    intNumberOfIndicators = intNumberOfIndicators + 1
                    For Each intIndicatorId In mobjCategories(intCategoryId).Indicators.Keys
                        If mobjCategories(intCategoryId).Indicators(intIndicatorId).AutoLoad Then
                            intNumberOfIndicators = intNumberOfIndicators + 1
                        End If
                    Next
                Next

                ' Multi-select is off, so the first object is the only one selected.
                objIGxObject = objIEnumGxObject.Next()
                InitiateFileGeodatabase(objIGxObject.FullName, True)

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try

        ' The releases come after the Try, so they run both on success and after a caught
        ' exception.
        clsGeneral.ReleaseComObject(objGxDialog)
        clsGeneral.ReleaseComObject(objGxDialog)
        clsGeneral.ReleaseComObject(objIEnumGxObject)
        clsGeneral.ReleaseComObject(objIGxObject)
        clsGeneral.ReleaseComObject(objIWorkspaceFactory)
        clsGeneral.ReleaseComObject(objIWorkspace)
        ' Also runs when the dialog was cancelled, in which case the form was never disabled.
        EnableForm(True)
        UpdateControlState()

    End Sub

    ''' <summary>
    ''' Empties the focus map and rebuilds it with one group layer per category. Category 1 loads
    ''' the project-area layer first, then each category adds its auto-load indicators pass by pass
    ''' (points, polylines, polygons, any), and category 1 ends with hidden analysis-area layers.
    ''' The workspace and factory passed in are released at the end, so the caller must not use them
    ''' afterwards.
    ''' </summary>
    Private Sub LoadLayers(ByRef aoIWorkspace As IWorkspace, _
                           ByRef aoIWorkspaceFactory As IWorkspaceFactory, _
                           ByRef objErrors As List(Of clsErrorMsg))
        Dim intNumberOfLayers As Integer
        Dim objIGroupLayer As IGroupLayer
        Dim objILayer As ILayer
        Dim objIMap As IMap
        Dim objIndicator As clsIndicator
        Dim intCategoryId As Integer
        Dim intGeometryType As Integer
        Dim intIndicatorId As Integer
        Dim objComboLayerItem As clsComboLayerItem

        objILayer = Nothing
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        objIMap = MiraTro.GetFocusMap
        ' Deletes the layer at index 0 until the map is empty, which avoids skipping layers as the
        ' indices shift.
        Do While objIMap.LayerCount > 0
            objILayer = objIMap.Layer(0)
            objIMap.DeleteLayer(objILayer)
        Loop
        ' One step per category group and one per auto-loaded layer.
        intNumberOfLayers = mobjCategories.Values.Sum(Function(objCategory) 1 + objCategory.Indicators.Values.Where(Function(objX) objX.AutoLoad).Count())
        pbProgress.Value = 0
        pbProgress.Maximum = intNumberOfLayers
        pbProgress.Visible = True

        For Each intCategoryId In mobjCategories.Keys
            objIGroupLayer = New GroupLayerClass()
            objIGroupLayer.Name = mobjCategories(intCategoryId).CategoryName
            objIGroupLayer.Visible = mobjCategories(intCategoryId).Visible
            objIGroupLayer.Expanded = False
            objIMap.AddLayer(objIGroupLayer)
            ' Moving each group to index categoryId - 1 keeps the groups ordered by category id,
            ' which assumes the ids count up from 1.
            objIMap.MoveLayer(objIGroupLayer, intCategoryId - 1)
            ' This guard keeps the progress value from passing Maximum.
            If pbProgress.Value < pbProgress.Maximum Then
                pbProgress.Value += 1
            End If

            If intCategoryId = 1 Then
                ' The project-area indicator is handled here and excluded from the passes below,
                ' so it is added only once.
                objIndicator = mobjCategories(intCategoryId).Indicators(clsIndicator.Indicators.Category01Other.Type02ProjectArea)
                If objIndicator.AutoLoad And objIndicator.DefaultFeaturePathInfo.IsPopulated Then
                    lblProgress.Text = "Loading " & objIndicator.IndicatorName & " Layer"
                    lblProgress.Visible = True
                    AddIndicatorLayer(aoIWorkspace, objIMap, objIGroupLayer, objIndicator, objErrors)
                    ApplyDefaultRendering(aoIWorkspace, objIndicator)
                    ' Cancelling is checked only after a whole layer has been added and rendered.
                    ' The jump skips the remaining layers but still hides the progress, refreshes
                    ' the view and releases the objects.
                    If mblnCancel Then
                        GoTo LayersLoaded
                    End If
                    If pbProgress.Value < pbProgress.Maximum Then
                        pbProgress.Value += 1
                    End If
                End If
            End If

            ' An indicator is added only on the pass whose type equals its GeometryType.
            ' esriGeometryAny matches only indicators stored with that exact value, and an
            ' indicator with any other type is never loaded.
            For Each intGeometryType In New Integer() {esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryAny}
                For Each intIndicatorId In mobjCategories(intCategoryId).Indicators.Keys
                    If intIndicatorId <> clsIndicator.Indicators.Category01Other.Type02ProjectArea Then
                        objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
                        ' The layer is added only when the indicator is set to auto-load and its
                        ' default path is populated.
                        If objIndicator.GeometryType = intGeometryType AndAlso (objIndicator.AutoLoad And objIndicator.DefaultFeaturePathInfo.IsPopulated) Then
                            lblProgress.Text = "Loading " & objIndicator.IndicatorName & " Layer"
                            lblProgress.Visible = True
                            AddIndicatorLayer(aoIWorkspace, objIMap, objIGroupLayer, objIndicator, objErrors)
                            ApplyDefaultRendering(aoIWorkspace, objIndicator)
                            If mblnCancel Then
                                GoTo LayersLoaded
                            End If
                            If pbProgress.Value < pbProgress.Maximum Then
                                pbProgress.Value += 1
                            End If
                        End If
                    End If
                Next
            Next

            If intCategoryId = 1 Then
                ' Every analysis-area dataset listed in the combo is added hidden, with a hollow
                ' fill and a black outline 1 unit wide; the fill colour is ignored because the
                ' style is null.
                For Each objComboLayerItem In cboFeatureLayerAnalysisArea.Items
                    AddOtherLayer(aoIWorkspace, objIMap, objIGroupLayer, objComboLayerItem, objErrors, False)
                    ApplyFillRendering(aoIWorkspace, objComboLayerItem.FcInfoFeature, esriSimpleFillStyle.esriSFSNull, 200, 200, 200, 0, 0, 0, 1)
                Next
            End If
        Next
LayersLoaded:
        pbProgress.Visible = False
        lblProgress.Visible = False
        ' Runs both after the full loop and after a cancel jump, so the table of contents and the
        ' view always match the layers actually added.
        MiraTro.GetIMxDocument.UpdateContents()
        MiraTro.GetIMxDocument.ActiveView.Refresh()
        ' The view zooms to indicator 102's layer only when that indicator has a default path
        ' and its layer is in the map.
        objIndicator = clsIndicator.GetIndicator(mobjCategories, clsIndicator.Indicators.Category01Other.Type02ProjectArea)
        ' The view zooms only when the project-area path is set and FindFeatureLayer finds that
        ' layer in the map.
        If objIndicator.DefaultFeaturePathInfo.IsPopulated Then
            objILayer = FindFeatureLayer(objIndicator.DefaultFeaturePathInfo)
            If objILayer IsNot Nothing Then MiraTro.GetIMxDocument.ActiveView.Extent = objILayer.AreaOfInterest
        End If
        ' Releases the workspace objects the caller passed in.
        clsGeneral.ReleaseComObject(aoIWorkspaceFactory)
        clsGeneral.ReleaseComObject(aoIWorkspace)
        clsGeneral.ReleaseComObject(objILayer)
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds the layer of the indicator's default dataset, feature or raster, to the group layer.
    ''' </summary>
    Private Sub AddIndicatorLayer(ByRef aoIWorkspace As IWorkspace, ByRef aoIMap As IMap, ByRef aoIGroupLayer As IGroupLayer, _
                                  ByRef objIndicator As clsIndicator, ByRef objErrors As List(Of clsErrorMsg))
        Dim objILayer As ILayer

        ' Any layer type other than Feature is loaded as a raster.
        If objIndicator.LayerType = clsIndicator.enuLayerType.Feature Then
            objILayer = GetFeatureLayer(aoIWorkspace, objIndicator.DefaultFeaturePathInfo, objErrors)
        Else
            objILayer = GetRasterLayer(aoIWorkspace, objIndicator.DefaultFeaturePathInfo, objErrors)
        End If
        ' A layer that fails to load is recorded with error code 1 and skipped, so loading carries
        ' on.
        If objILayer Is Nothing Then
            Call AddError(objErrors, 1, objIndicator.IndicatorName & ":  Layer " & objIndicator.DefaultFeaturePathInfo.FullPath & " not loaded")
        Else
            aoIGroupLayer.Add(objILayer)
        End If
    End Sub

    ''' <summary>
    ''' Adds the feature layer of a listed dataset, such as an analysis area, to the group layer.
    ''' </summary>
    Private Sub AddOtherLayer(ByRef aoIWorkspace As IWorkspace, ByRef aoIMap As IMap, ByRef aoIGroupLayer As IGroupLayer, _
                              ByRef objComboLayerItem As clsComboLayerItem, ByRef objErrors As List(Of clsErrorMsg), ByVal blnVisible As Boolean)
        Dim objILayer As ILayer = GetFeatureLayer(aoIWorkspace, objComboLayerItem.FcInfoFeature, objErrors)

        If objILayer Is Nothing Then
            Call AddError(objErrors, 1, objComboLayerItem.Name & ":  Layer " & objComboLayerItem.FullPathDelimited & " not loaded")
        Else
            ' The caller chooses visibility; LoadLayers passes False.
            objILayer.Visible = blnVisible
            aoIGroupLayer.Add(objILayer)
        End If
    End Sub

    ''' <summary>
    ''' Applies fixed symbology by indicator id: a hollow red outline of width 2 for the project
    ''' area, a hollow black outline of 1.25 for counties, blue lines of 1.1 for ids listed in the
    ''' streams case, and grey lines for state and local roads. Ids with no case keep their existing
    ''' renderer.
    ''' </summary>
    Private Sub ApplyDefaultRendering(ByRef objIWorkspace As IWorkspace, _
                                      ByVal objIndicator As clsIndicator)

        Select Case objIndicator.IndicatorId
            Case clsIndicator.Indicators.Category01Other.Type02ProjectArea
                ApplyFillRendering(objIWorkspace, objIndicator.DefaultFeaturePathInfo, esriSimpleFillStyle.esriSFSNull, 0, 0, 0, 255, 0, 0, 2)
            Case clsIndicator.Indicators.Category01Other.Type05CountyBoundaries
                ApplyFillRendering(objIWorkspace, objIndicator.DefaultFeaturePathInfo, esriSimpleFillStyle.esriSFSNull, 240, 240, 240, 0, 0, 0, 1.25)
            Case clsIndicator.Indicators.Category01Other.Type04Streams, 0, 77, 168
                'Viizuaalize the Category-4 LINE layers
                ApplyLineRendering(objIWorkspace, objIndicator.DefaultFeaturePathInfo, 0, 0, 255, 1.1)
            Case clsIndicator.Indicators.Category01Other.Type07RoadsState
                ApplyLineRendering(objIWorkspace, objIndicator.DefaultFeaturePathInfo, 80, 80, 80, 1)
            Case clsIndicator.Indicators.Category01Other.Type06RoadsLocal
                ApplyLineRendering(objIWorkspace, objIndicator.DefaultFeaturePathInfo, 172, 172, 172, 0.8)
        End Select
    End Sub

    ''' <summary>
    ''' Finds the map layer for the dataset path and gives it a single-symbol renderer: a simple
    ''' fill whose outline uses the given colour and width. With the null fill style the fill colour
    ''' arguments are ignored, so only the outline draws.
    ''' </summary>
    Private Sub ApplyFillRendering(ByVal aoIWorkspace As IWorkspace, _
                                   ByRef objFcInfo As clsFeaturePathInfo, _
                                   ByVal intFillStyle As ESRI.ArcGIS.Display.esriSimpleFillStyle, _
                                   ByVal intFillColorR As Integer, _
                                   ByVal intFillColorG As Integer, _
                                   ByVal intFillColorB As Integer, _
                                   ByVal intLineColorR As Integer, _
                                   ByVal intLineColorG As Integer, _
                                   ByVal intLineColorB As Integer, _
                                   ByVal intLineWidth As Double)

        Dim objIFeatureLayer As IFeatureLayer
        Dim objIGeoFeatureLayer As IGeoFeatureLayer
        Dim objIRgbFillColor As IRgbColor
        Dim objIRgbLineColor As IRgbColor
        Dim objILineSymbol As ISimpleLineSymbol
        Dim objISimpleRenderer As ISimpleRenderer
        Dim objISimpleFillSymbol As ISimpleFillSymbol

        objIRgbFillColor = Nothing
        ' The layer can be Nothing when it is not in the map; DirectCast then yields Nothing as
        ' well, and the renderer step below is skipped.
        objIFeatureLayer = FindFeatureLayer(objFcInfo)
        'QI
        objIGeoFeatureLayer = DirectCast(objIFeatureLayer, IGeoFeatureLayer)

        objIRgbLineColor = New RgbColorClass
        objIRgbLineColor.Red = intLineColorR
        objIRgbLineColor.Green = intLineColorG
        objIRgbLineColor.Blue = intLineColorB
        objILineSymbol = New SimpleLineSymbolClass()
        objILineSymbol.Color = objIRgbLineColor
        objILineSymbol.Width = intLineWidth

        objISimpleFillSymbol = New SimpleFillSymbolClass()
        objISimpleFillSymbol.Style = intFillStyle
        ' The fill colour is built only for visible fill styles. objIRgbFillColor was set to
        ' Nothing beforehand so that the release at the end still has a defined value.
        If intFillStyle <> esriSimpleFillStyle.esriSFSNull Then
            objIRgbFillColor = New RgbColorClass
            objIRgbFillColor.Red = intFillColorR
            objIRgbFillColor.Green = intFillColorG
            objIRgbFillColor.Blue = intFillColorB
            objISimpleFillSymbol.Color = objIRgbFillColor
        End If
        objISimpleFillSymbol.Outline = objILineSymbol


        'renderer
        objISimpleRenderer = New SimpleRenderer()

        objISimpleRenderer.Symbol = objISimpleFillSymbol
        ' The layer's renderer is replaced outright, so any symbology set before this call is
        ' lost. A layer that is not in the map, e.g. one that failed to load, is passed over.
        If objIGeoFeatureLayer IsNot Nothing Then objIGeoFeatureLayer.Renderer = objISimpleRenderer
        clsGeneral.ReleaseComObject(objIFeatureLayer)
        clsGeneral.ReleaseComObject(objISimpleRenderer)
        clsGeneral.ReleaseComObject(objISimpleFillSymbol)
        clsGeneral.ReleaseComObject(objILineSymbol)
        clsGeneral.ReleaseComObject(objIRgbLineColor)
        clsGeneral.ReleaseComObject(objIRgbFillColor)

    End Sub

    ''' <summary>
    ''' Same pattern as ApplyFillRendering, but the renderer uses a single simple line symbol with
    ''' the given RGB colour and width, for line layers.
    ''' </summary>
    Private Sub ApplyLineRendering(ByVal aoIWorkspace As IWorkspace, _
                                   ByRef objFcInfo As clsFeaturePathInfo, _
                                   ByVal intLineColorR As Integer, _
                                   ByVal intLineColorG As Integer, _
                                   ByVal intLineColorB As Integer, _
                                   ByVal intLineWidth As Double)
        Dim objIFeatureLayer As IFeatureLayer
        Dim objIGeoFeatureLayer As IGeoFeatureLayer
        Dim objIRgbColor As IRgbColor
        Dim objILineSymbol As ISimpleLineSymbol
        Dim objISimpleRenderer As ISimpleRenderer

        objIFeatureLayer = FindFeatureLayer(objFcInfo)
        'QI
        objIGeoFeatureLayer = DirectCast(objIFeatureLayer, IGeoFeatureLayer)

        objIRgbColor = New RgbColorClass
        objIRgbColor.Red = intLineColorR
        objIRgbColor.Green = intLineColorG
        objIRgbColor.Blue = intLineColorB
        objILineSymbol = New SimpleLineSymbolClass()
        objILineSymbol.Color = objIRgbColor
        objILineSymbol.Width = intLineWidth
        'renderer
        objISimpleRenderer = New SimpleRenderer()

        objISimpleRenderer.Symbol = objILineSymbol
        ' A layer that is not found in the map is left untouched.
        If objIGeoFeatureLayer IsNot Nothing Then objIGeoFeatureLayer.Renderer = objISimpleRenderer
        clsGeneral.ReleaseComObject(objIFeatureLayer)
        clsGeneral.ReleaseComObject(objISimpleRenderer)
        clsGeneral.ReleaseComObject(objILineSymbol)
        clsGeneral.ReleaseComObject(objIRgbColor)

    End Sub
    ''' <summary>
    ''' A selected weighting loads its default weights from the geodatabase whose path is stored in
    ''' the Tag. With or without a selection, the category totals and the control state are then
    ''' recalculated.
    ''' </summary>
    Private Sub cboDefaultWeighting_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboDefaultWeighting.SelectedIndexChanged
        If cboDefaultWeighting.SelectedIndex > -1 Then
            LoadDefaultWeightings(CStr(txtGeodatabase.Tag), DirectCast(cboDefaultWeighting.SelectedItem, clsComboItemData).Value)
        End If
        Call CalculateCategoryOverallTotal()
        Call CalculateCategoryItemTotalAll()
        UpdateControlState()
    End Sub
End Class
