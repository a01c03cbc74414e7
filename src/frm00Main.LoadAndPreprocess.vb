' Prepares and runs the watershed analysis form: on load it sets button images, fills the
' analysis-area combo with polygon layers and fills one indicator grid per category.
' FormSettingsLoad copies saved user settings into the combos, weight boxes and grids, and
' FormSettingsReset blanks them; both then recompute the totals. mobjGrids and mobjCategories, set
' in the Load handler, are shared by every later method, so Load must run first. Preprocessing
' walks the fixed population and stream steps, then every grid row that has a layer and a positive
' weight, dispatching by indicator id and sharing one temporary watershed raster that is deleted
' at the end. AddCalculatedFields creates the per-indicator and per-category output fields and
' caches their ordinals on those objects. Long runs are stopped through mblnCancel and report
' progress on pbProgress.
Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent builds the controls, and it must run before the Load handler, which sets
    ''' their images and items.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs once when the form opens and sets up images, grids, combo items, categories and the
    ''' geodatabase. The steps are in this order because DatagridSetup needs both the layer list and
    ''' mobjCategories.
    ''' </summary>
    Private Sub frm00Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim obj As System.Drawing.Bitmap
        Dim objComboLayers As Dictionary(Of String, clsComboLayerItem)

        obj = My.Resources.bmpAddLayer
        ' The colour of the top-left pixel is taken as the background, so every pixel of that
        ' colour becomes transparent.
        obj.MakeTransparent(obj.GetPixel(0, 0))
        btnFeatureLayerAnalysisArea.Image = obj

        obj = My.Resources.FileOpen
        obj.MakeTransparent(obj.GetPixel(0, 0))
        btnGeodatabase.Image = obj
        ' One bitmap object is shared by both browse buttons.
        btnResultsLocation.Image = obj

        ' The error label and icon start hidden, and the exclamation bitmap is loaded in advance
        ' for when an error is shown.
        lblError.Visible = False
        picError.Visible = False
        obj = My.Resources.Exclamation
        obj.MakeTransparent(obj.GetPixel(0, 0))
        picError.Image = obj

        ' This fixed array is the only list of grids that FormSettingsLoad, FormSettingsReset and
        ' PreProcessData loop over, so a new grid must be added here too.
        mobjGrids = New DataGridView() {dgrdFlooding, dgrdWaterQuality, dgrdWatershedHealth}

        '---Populate the comboboxes with active feature layers---
        objComboLayers = GetLayers()
        Call cboFeatureLayerAnalysisArea.Items.Clear()
        For Each objComboLayerItem As clsComboLayerItem In objComboLayers.Values
            ' Only polygon layers are offered as analysis areas, and layers of any other geometry
            ' are left out.
            If objComboLayerItem.GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then cboFeatureLayerAnalysisArea.Items.Add(objComboLayerItem)
        Next

        ' Categories are looked up by integer key. Key 1 holds the watershed, population and
        ' stream indicators, and keys 2, 4 and 3 feed the three grids.
        mobjCategories = clsCategory.GetCategories()
        ' The default weighting combo is only emptied here, and this handler never refills it.
        Call cboDefaultWeighting.Items.Clear()

        '---Populate the grids---
        Call DatagridSetup(dgrdFlooding, objComboLayers, mobjCategories(2).Indicators)
        Call DatagridSetup(dgrdWaterQuality, objComboLayers, mobjCategories(4).Indicators)
        Call DatagridSetup(dgrdWatershedHealth, objComboLayers, mobjCategories(3).Indicators)

        Me.Text = MiraTro.ApplicationTitle

        ' Opens the geodatabase saved in the user settings.
        Call InitiateFileGeodatabase(MiraTro.UserSettingGeodatabasePath, False)

        Call EnableForm(True)

        ' Runs after EnableForm so that control states reflect the values just loaded.
        Call UpdateControlState()

    End Sub

    ''' <summary>
    ''' Copies saved user settings into the controls, but only when a workspace is given. The
    ''' category totals are recomputed either way, so a Nothing workspace still refreshes the total
    ''' cells from whatever the controls hold.
    ''' </summary>
    Private Sub FormSettingsLoad(ByVal aoIWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace)
        Dim dblWeight As Double
        Dim intCategoryId As Integer
        Dim intIndicatorId As Integer
        Dim objIndicator As clsIndicator
        Dim objIndicatorSetting As clsIndicatorSetting
        Dim objDatagrid As DataGridView
        Dim intI As Integer

        If aoIWorkspace IsNot Nothing Then
            Call SetGeodatabasePath(MiraTro.UserSettingGeodatabasePath)

            '---Determine command button status---
            objIndicator = clsIndicator.GetIndicator(mobjCategories, clsIndicator.Indicators.Category01Other.Type01Watershed)
            ' When the watershed indicator has a non-empty default path, that path is written over
            ' the saved watershed setting, with weight -1, before the combo is matched. The
            ' default therefore takes precedence over the user's earlier choice.
            If objIndicator.DefaultFeaturePathInfo.FullPath.Length > 0 Then
                Call MiraTro.SetUserIndicatorSetting(1, clsIndicator.Indicators.Category01Other.Type01Watershed, objIndicator.DefaultFeaturePathInfo, -1)
            End If
            Call clsComboLayerItem.SetComboItem(1, clsIndicator.Indicators.Category01Other.Type01Watershed, cboFeatureLayerAnalysisArea)

            ' When no combo item matches, an item built from the saved path is added and the
            ' selection is retried, but only if the setting is populated.
            If cboFeatureLayerAnalysisArea.SelectedIndex = -1 Then
                objIndicatorSetting = MiraTro.GetUserIndicatorSetting(1, clsIndicator.Indicators.Category01Other.Type01Watershed)
                If objIndicatorSetting.FeaturePathInfo.IsPopulated Then
                    Call cboFeatureLayerAnalysisArea.Items.Add(New clsComboLayerItem(objIndicatorSetting.FeaturePathInfo, clsIndicator.enuLayerType.Feature, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon))
                    Call clsComboLayerItem.SetComboItem(1, clsIndicator.Indicators.Category01Other.Type01Watershed, cboFeatureLayerAnalysisArea)
                Else
                    Call clsComboLayerItem.SetComboItem(1, clsIndicator.Indicators.Category01Other.Type01Watershed, cboFeatureLayerAnalysisArea)
                End If
            End If

            ' An empty or missing saved results location falls back to a RESULTS folder under the
            ' workspace path. For example, a workspace at D:\gis\w.gdb gives D:\gis\w.gdb\RESULTS.
            If MiraTro.UserSettingResultsLocation IsNot Nothing AndAlso MiraTro.UserSettingResultsLocation.Length > 0 Then
                Call SetResultsLocationPath(MiraTro.UserSettingResultsLocation)
            Else
                Call SetResultsLocationPath(aoIWorkspace.PathName & "\RESULTS")
            End If

            ' A saved weighting id of 0 or less is treated as unset, and item 1 is selected
            ' instead.
            If MiraTro.UserSettingDefaultWeightId > 0 Then
                Call clsComboItemData.SetComboItem(MiraTro.UserSettingDefaultWeightId, cboDefaultWeighting)
            Else
                Call clsComboItemData.SetComboItem(1, cboDefaultWeighting)
            End If

            '---Category weights---
            dblWeight = MiraTro.GetUserCategorySetting(2).Weight
            ' The "N1" format gives one decimal place with group separators that follow the
            ' current culture. For example, 1234.56 is shown as "1,234.6" in an English culture.
            txtCategoryWeightingFactorFlooding.Text = dblWeight.ToString("N1")

            dblWeight = MiraTro.GetUserCategorySetting(4).Weight
            txtCategoryWeightingFactorWaterQuality.Text = dblWeight.ToString("N1")

            dblWeight = MiraTro.GetUserCategorySetting(3).Weight
            txtCategoryWeightingFactorWatershedHealth.Text = dblWeight.ToString("N1")
            txtCategoryWeightingFactorTotal.Text = dblWeight.ToString("N1")

            '---Set the grids---
            For Each objDatagrid In mobjGrids
                ' The loop stops one row short of RowCount, so the grid's last row is left out.
                ' When adding rows is enabled, that last row is the empty new-entry row.
                ' PreProcessData and FormSettingsReset use the same bound.
                For intI = 0 To objDatagrid.RowCount - 2
                    ' Each row carries its own category and indicator ids in hidden columns, and
                    ' these are used to look up the saved setting.
                    intCategoryId = CInt(objDatagrid.Item(DatagridColumns.Col00CategoryId, intI).Value)
                    intIndicatorId = CInt(objDatagrid.Item(DatagridColumns.Col01IndicatorId, intI).Value)
                    objIndicatorSetting = MiraTro.GetUserIndicatorSetting(intCategoryId, intIndicatorId)
                    ' A row without a populated path gets weight 0 and an empty layer.
                    ' PreProcessData skips such a row because it needs layer text and a weight
                    ' above 0.
                    If objIndicatorSetting.FeaturePathInfo Is Nothing OrElse objIndicatorSetting.FeaturePathInfo.IsPopulated = False Then
                        objDatagrid.Item(DatagridColumns.Col03Weight, intI).Value = 0
                        objDatagrid.Item(DatagridColumns.Col05Layer, intI).Value = ""
                    Else
                        objDatagrid.Item(DatagridColumns.Col03Weight, intI).Value = objIndicatorSetting.Weight
                        objDatagrid.Item(DatagridColumns.Col05Layer, intI).Value = objIndicatorSetting.FeaturePathInfo.FullPath
                    End If
                Next
            Next
        End If

        ' The totals are recalculated last, after every weight cell and text box has been filled.
        Call CalculateCategoryOverallTotal()
        Call CalculateCategoryItemTotal(dgrdFlooding)
        Call CalculateCategoryItemTotal(dgrdWaterQuality)
        Call CalculateCategoryItemTotal(dgrdWatershedHealth)

    End Sub

    ''' <summary>
    ''' Clears both paths, the area selection, the weight boxes and the grid cells, then recomputes
    ''' the totals from the empty values. Grid weights become empty strings, not 0.
    ''' </summary>
    Private Sub FormSettingsReset()
        Dim objDatagrid As DataGridView
        Dim intI As Integer

        Call SetGeodatabasePath("")
        Call SetResultsLocationPath("")

        ' Setting the index to -1 only deselects, so the combo keeps its items.
        cboFeatureLayerAnalysisArea.SelectedIndex = -1

        txtCategoryWeightingFactorFlooding.Text = ""
        txtCategoryWeightingFactorWaterQuality.Text = ""
        txtCategoryWeightingFactorWatershedHealth.Text = ""
        txtCategoryWeightingFactorTotal.Text = ""
        For Each objDatagrid In mobjGrids
            For intI = 0 To objDatagrid.RowCount - 2
                objDatagrid.Item(DatagridColumns.Col03Weight, intI).Value = ""
                objDatagrid.Item(DatagridColumns.Col05Layer, intI).Value = ""
            Next
        Next

        Call CalculateCategoryOverallTotal()
        Call CalculateCategoryItemTotal(dgrdFlooding)
        Call CalculateCategoryItemTotal(dgrdWaterQuality)
        Call CalculateCategoryItemTotal(dgrdWatershedHealth)

    End Sub

    ''' <summary>
    ''' Adds output fields to the working watershed feature class for every category key except 1.
    ''' Each indicator gets four double fields and each category gets three, and each new field's
    ''' ordinal is stored on its object for later writes. The keys come from objIndicators, but the
    ''' indicators and categories are read from mobjCategories, so every key must also exist there.
    ''' The first failure or cancel stops the method and returns False, and any fields already
    ''' created stay in place.
    ''' </summary>
    Private Function AddCalculatedFields(ByRef objIndicators As Dictionary(Of Integer, nsSellanoDst.clsCategory), ByRef aoIFeatureClassWatershedWorking As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef objErrors As List(Of clsErrorMsg)) As Boolean
        Dim intCategoryId As Integer
        Dim intIndicatorId As Integer
        Dim objIndicator As clsIndicator
        Dim strField As String
        Dim intType As Integer

        ' The result stays False unless the run reaches the end without a jump to Finish.
        AddCalculatedFields = False

        For Each intCategoryId In objIndicators.Keys
            ' Category 1 holds only inputs such as the watershed and population, so it gets no
            ' calculated fields.
            If intCategoryId <> 1 Then
                For Each intIndicatorId In mobjCategories.Item(intCategoryId).Indicators.Keys
                    objIndicator = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId)

                    ' Field names are the indicator's FieldName plus a two-letter suffix. For
                    ' example, FieldName "ABC" yields ABCUN, ABCWD, ABCWA and ABCRS.
                    strField = objIndicator.FieldName & "UN"
                    intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                    ' mblnCancel is tested first, and OrElse then skips CreateField entirely once
                    ' a cancel is pending.
                    If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                    ' FindField returns -1 when the name is absent, so the cached ordinal is only
                    ' valid if CreateField really added the field.
                    objIndicator.FieldOrdinalUN = aoIFeatureClassWatershedWorking.FindField(strField)

                    strField = objIndicator.FieldName & "WD"
                    intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                    If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                    objIndicator.FieldOrdinalWD = aoIFeatureClassWatershedWorking.FindField(strField)

                    strField = objIndicator.FieldName & "WA"
                    intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                    If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                    objIndicator.FieldOrdinalWA = aoIFeatureClassWatershedWorking.FindField(strField)

                    strField = objIndicator.FieldName & "RS"
                    intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                    If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                    objIndicator.FieldOrdinalRS = aoIFeatureClassWatershedWorking.FindField(strField)
                Next

                ' The category-level fields are created after all of that category's indicator
                ' fields.
                strField = mobjCategories.Item(intCategoryId).FieldName & "WD"
                intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                mobjCategories.Item(intCategoryId).FieldOrdinalWD = aoIFeatureClassWatershedWorking.FindField(strField)

                strField = mobjCategories.Item(intCategoryId).FieldName & "WA"
                intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                mobjCategories.Item(intCategoryId).FieldOrdinalWA = aoIFeatureClassWatershedWorking.FindField(strField)

                strField = mobjCategories.Item(intCategoryId).FieldName & "RS"
                intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish
                mobjCategories.Item(intCategoryId).FieldOrdinalRS = aoIFeatureClassWatershedWorking.FindField(strField)
            End If
        Next

        ' DstResult and DstDate are added once for the whole feature class, after every category,
        ' and their ordinals are not cached.
        strField = "DstResult"
        intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish

        strField = "DstDate"
        intType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        If mblnCancel = True OrElse CreateField(aoIFeatureClassWatershedWorking, strField, intType, objErrors) = False Then GoTo Finish

        AddCalculatedFields = True

' Both the cancel and failure jumps land here with the result still False.
Finish:

    End Function


    ''' <summary>
    ''' Fills values on the working watershed copy. The category 1 population and stream steps run
    ''' first, and each must succeed before the next. After that, each eligible grid row is
    ''' dispatched by indicator id. A failed row adds an error summary but does not stop the loop or
    ''' turn the result False. Progress advances once after each of the two fixed steps and once for
    ''' every visited grid row.
    ''' </summary>
    Private Function PreProcessData(ByRef aoIWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace,
                                    ByRef aoIFeatureClassWatershedWorking As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef intWatershedWorkingOid As Integer, ByRef strWatershedWorkingOidFieldName As String, ByRef objFcInfoWatershedWorking As clsFeaturePathInfo,
                                    ByRef aoIFeatureClassWatershed As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal intFieldOid As Integer,
                                    ByRef objAllErrors As List(Of clsErrorMsg)) As Boolean
        Dim objFieldMapping As ESRI.ArcGIS.Geoprocessing.GPFieldMappingClass
        Dim blnSuccess As Boolean
        Dim blnRasterFound As Boolean
        Dim dblW As Double
        Dim intCategoryId As Integer
        Dim intIndicatorId As Integer
        Dim objComboItemData As clsComboLayerItem
        Dim objErrors As List(Of clsErrorMsg)
        Dim objInput As clsFeaturePathInfo
        Dim objWorking As clsFeaturePathInfo
        Dim objIndicator As clsIndicator
        Dim objDatagrid As DataGridView
        Dim intJ As Integer
        Dim objErr As clsErrorMsg

        PreProcessData = False

        objIndicator = clsIndicator.GetIndicator(mobjCategories, clsIndicator.Indicators.Category01Other.Type03Population)
        ' Population is computed with the indicator's default layer and first field. It uses the
        ' same weighted-polygon routine as the flooding risk indicators further down.
        PreProcessData = PreprocessCalculateWeightedPolygonValue(aoIWorkspace, objFcInfoWatershedWorking, objIndicator.DefaultFeaturePathInfo, objIndicator.Fields(0), 1, clsIndicator.Indicators.Category01Other.Type03Population, objAllErrors)
        ' Cancel is checked before the result, so a cancel leaves without adding an error message.
        If mblnCancel Then GoTo Finish
        If PreProcessData = False Then
            Call PrependError(objAllErrors, 2, "Error processing " & objIndicator.DefaultFeaturePathInfo.FeatureNameNoSuffix)
        Else
            ' The increment is capped at Maximum, because setting a ProgressBar Value above
            ' Maximum throws.
            If pbProgress.Value + 1 <= pbProgress.Maximum Then pbProgress.Value += 1

            objIndicator = clsIndicator.GetIndicator(mobjCategories, clsIndicator.Indicators.Category01Other.Type04Streams)
            ' The stream step uses the same feet-length routine that is later used for the TMDL
            ' indicator.
            PreProcessData = PreprocessCalculateLinearLengthInFeet(aoIWorkspace, objFcInfoWatershedWorking, objIndicator.DefaultFeaturePathInfo, 1, clsIndicator.Indicators.Category01Other.Type04Streams, objAllErrors)
            If mblnCancel Then GoTo Finish
            If PreProcessData = False Then
                Call PrependError(objAllErrors, 2, "Error processing " & objIndicator.DefaultFeaturePathInfo.FullPathDefaultWorkspace(aoIWorkspace))
            Else
                If pbProgress.Value + 1 <= pbProgress.Maximum Then pbProgress.Value += 1

                objComboItemData = Nothing

                blnRasterFound = False
                objWorking = Nothing
                objErrors = Nothing

                For Each objDatagrid In mobjGrids
                    ' A grid whose category weight is 0 or less is skipped entirely. Its rows are
                    ' neither processed nor counted in progress.
                    dblW = GetIndicatorCategoryWeight(objDatagrid, 0)
                    If dblW > 0 Then
                        For intJ = 0 To objDatagrid.RowCount - 2
                            ' A row needs both layer text and a weight above 0. A row that fails
                            ' this test still advances progress and checks for cancel below.
                            If DatagridCellHasData(objDatagrid, intJ, DatagridColumns.Col05Layer) AndAlso DatagridCellValueDouble(objDatagrid, intJ, DatagridColumns.Col03Weight) > 0 Then
                                intCategoryId = CInt(objDatagrid.Item(DatagridColumns.Col00CategoryId, intJ).Value)
                                intIndicatorId = CInt(objDatagrid.Item(DatagridColumns.Col01IndicatorId, intJ).Value)
                                ' The indicator is found by its id alone, across all categories.
                                objIndicator = clsIndicator.GetIndicator(mobjCategories, intIndicatorId)
                                objInput = New clsFeaturePathInfo(objDatagrid.Item(DatagridColumns.Col05Layer, intJ).Value.ToString)

                                '---Process the layers---
                                blnSuccess = False

                                '---Raster processing---
                                If objIndicator.LayerType = 1 AndAlso blnRasterFound = False Then
                                    '---Convert the working feature class to a raster---
                                    '---Determine the layers---
                                    objWorking = New clsFeaturePathInfo(aoIWorkspace.PathName, CType(cboFeatureLayerAnalysisArea.SelectedItem, clsComboLayerItem).Name & "_R")

                                    ' The working watershed is rasterised at most once, on the
                                    ' first row whose indicator has LayerType 1. The raster is
                                    ' named after the selected area item plus "_R", so "Basins"
                                    ' becomes Basins_R in the workspace. If conversion fails, the
                                    ' next LayerType 1 row tries again.
                                    If ArcToolboxConvertWatershedWorkingToRaster(aoIWorkspace,
                                                                                  objFcInfoWatershedWorking, strWatershedWorkingOidFieldName,
                                                                                  objInput, objWorking,
                                                                                  objErrors) Then
                                        ' From here on, every zonal row reuses objWorking instead
                                        ' of converting again.
                                        blnRasterFound = True
                                    End If
                                End If

                                ' An indicator id that matches no case leaves blnSuccess False,
                                ' and it is reported as not processed.
                                Select Case intIndicatorId
                                    Case clsIndicator.Indicators.Category03WatershedHealth.Type02PopulationDensity
                                        ' Population density needs no geoprocessing here and is
                                        ' simply marked successful.
                                        blnSuccess = True

                                    Case clsIndicator.Indicators.Category02Flooding.Type01NfipClaimsperSquareMile, _
                                         clsIndicator.Indicators.Category02Flooding.Type06RepetitiveLossPropertiesperSquareMile, _
                                         clsIndicator.Indicators.Category03WatershedHealth.Type13ActiveDamsPerSquareMile, _
                                         clsIndicator.Indicators.Category04WaterQuality.Type06LegacyDamsPerSquareMile
                                        ' These count all points in each watershed, with no filter
                                        ' and no field mapping, and read the result from
                                        ' Join_Count.
                                        blnSuccess = PreprocessPointCountItem(aoIWorkspace, intCategoryId, intIndicatorId,
                                                                              objFcInfoWatershedWorking, objInput, "",
                                                                              "Join_Count", Nothing, objErrors)

                                    Case clsIndicator.Indicators.Category04WaterQuality.Type11WaterDegradationSources
                                        ' Only points whose first field is DEGRADATION or
                                        ' PROTECTION are counted. For a field named TYPE, the
                                        ' filter becomes TYPE = 'DEGRADATION' OR TYPE =
                                        ' 'PROTECTION'.
                                        blnSuccess = PreprocessPointCountItem(aoIWorkspace, intCategoryId, intIndicatorId,
                                                                              objFcInfoWatershedWorking, objInput, objIndicator.Fields(0) & " = 'DEGRADATION' OR " & objIndicator.Fields(0) & " = 'PROTECTION'",
                                                                              "Join_Count", Nothing, objErrors)

                                    Case clsIndicator.Indicators.Category03WatershedHealth.Type01PercentImpervious, _
                                         clsIndicator.Indicators.Category03WatershedHealth.Type06PercentofWatershedwithTreeCover, _
                                         clsIndicator.Indicators.Category03WatershedHealth.Type07PercentWithCriticalHabitat, _
                                         clsIndicator.Indicators.Category03WatershedHealth.Type10PercentageOfTotalAreaConvertedToImperviousCover

                                        '---Process raster datasets---
                                        If blnRasterFound Then
                                            ' These zonal items average the raster values per
                                            ' zone. Without a raster they stay unprocessed and are
                                            ' reported.
                                            blnSuccess = PreprocessZonalItem(aoIWorkspace, intCategoryId, intIndicatorId, objWorking, objInput, RasterCalculationType.RasterCalculateAverageValue, objErrors)
                                        End If

                                    Case clsIndicator.Indicators.Category04WaterQuality.Type01EstimatedSedimentLoading, _
                                         clsIndicator.Indicators.Category04WaterQuality.Type02EstimatedNitrogenLoading, _
                                         clsIndicator.Indicators.Category04WaterQuality.Type03EstimatedPhosphorousLoading

                                        '---Process raster datasets---
                                        If blnRasterFound Then
                                            ' These loading indicators sum the raster values per
                                            ' zone instead of averaging them.
                                            blnSuccess = PreprocessZonalItem(aoIWorkspace, intCategoryId, intIndicatorId, objWorking, objInput, RasterCalculationType.RasterCalculateSum, objErrors)
                                        End If

                                    Case clsIndicator.Indicators.Category02Flooding.Type07SiteSpecificFloodingIssuesPerSqMile, _
                                         clsIndicator.Indicators.Category03WatershedHealth.Type09SiteSpecificWatershedHealthIssuesPerSquareMile, _
                                         clsIndicator.Indicators.Category04WaterQuality.Type08SiteSpecificWaterQualityIssues

                                        '---Determine the field map---
                                        objFieldMapping = GetSumFieldMapping(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0))

                                        ' The indicator's own field is passed as the count field,
                                        ' together with the mapping built by GetSumFieldMapping,
                                        ' in place of Join_Count.
                                        blnSuccess = PreprocessPointCountItem(aoIWorkspace, intCategoryId, intIndicatorId,
                                                                              objFcInfoWatershedWorking, objInput, "",
                                                                              objIndicator.Fields(0), objFieldMapping, objErrors)

                                    Case clsIndicator.Indicators.Category02Flooding.Type05ErosionPotential
                                        ' Only areas whose first field holds one of the two
                                        ' erodible-land values are measured.
                                        blnSuccess = PreprocessArea(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0) & " = 'Potentially highly erodible land' OR " & objIndicator.Fields(0) & " = 'Highly erodible land'", intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category03WatershedHealth.Type03PercentofWatershedasWetlands
                                        ' No filter is applied, so every wetland polygon counts
                                        ' towards the area.
                                        blnSuccess = PreprocessArea(aoIWorkspace, objFcInfoWatershedWorking, objInput, "", intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category03WatershedHealth.Type04PercentAsHydricSoils
                                        ' Only polygons whose first field equals 'Yes' are
                                        ' measured.
                                        blnSuccess = PreprocessArea(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0) & " = 'Yes'", intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category04WaterQuality.Type09AgriculturalConsiderations
                                        ' The filter compares the first field with the text
                                        ' '10000', not a number.
                                        blnSuccess = PreprocessArea(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0) & " = '10000'", intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category02Flooding.Type02FemaRiskDeciles, _
                                         clsIndicator.Indicators.Category02Flooding.Type03AverageAnnualizedFloodLoss, _
                                         clsIndicator.Indicators.Category02Flooding.Type04PopulationinFloodplain

                                        ' These three use the same weighted-polygon routine as the
                                        ' population step.
                                        blnSuccess = PreprocessCalculateWeightedPolygonValue(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0), intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category04WaterQuality.Type07PercentofWatershedwithSSOs
                                        ' This variant also receives the watershed OID field
                                        ' ordinal that was passed in.
                                        blnSuccess = PreprocessCalculateWeightedPolygonValueSpecial(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0), intCategoryId, intIndicatorId, objErrors, intFieldOid)

                                    Case clsIndicator.Indicators.Category03WatershedHealth.Type05PercentofStreamMileswithRiparianBuffer
                                        blnSuccess = PreprocessRiparian(aoIWorkspace, objFcInfoWatershedWorking, objInput, objErrors)

                                    Case clsIndicator.Indicators.Category04WaterQuality.Type05PercentofStreamMileswithTMDL
                                        blnSuccess = PreprocessCalculateLinearLengthInFeet(aoIWorkspace, objFcInfoWatershedWorking, objInput, intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category03WatershedHealth.Type08PercentOfStreamMilesWithHighValueDesignation
                                        ' Stream length where the first field is EV or HQ is taken
                                        ' against the total stream length.
                                        blnSuccess = PreprocessCalculateLinearVal1VsTotal(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0), {"EV", "HQ"}, intCategoryId, intIndicatorId, objErrors)

                                    Case clsIndicator.Indicators.Category04WaterQuality.Type04PercentofStreamMilesImpaired
                                        ' Two fields of the input layer are passed, so this
                                        ' routine works with both values.
                                        blnSuccess = PreprocessCalculateLinearVal1VsVal2(aoIWorkspace, objFcInfoWatershedWorking, objInput, objIndicator.Fields(0), objIndicator.Fields(1), intCategoryId, intIndicatorId, objErrors)

                                End Select

                                '---Add the error---
                                If blnSuccess = False Then
                                    ' The indicator's own errors move into objAllErrors after a
                                    ' summary line. They are then cleared so the next indicator
                                    ' starts with an empty list.
                                    Call AddError(objAllErrors, 1, objIndicator.IndicatorName & " not processed.")
                                    For Each objErr In objErrors
                                        Call objAllErrors.Add(objErr)
                                    Next
                                    Call objErrors.Clear()
                                End If

                            End If

                            ' Lets pending window messages run, including any that set mblnCancel,
                            ' which is tested two lines below.
                            Call System.Windows.Forms.Application.DoEvents()
                            ' Progress counts every visited row, whether it was processed, skipped
                            ' or failed.
                            If pbProgress.Value + 1 <= pbProgress.Maximum Then pbProgress.Value += 1
                            ' A cancel skips the remaining rows and goes straight to the raster clean-up.
                            If mblnCancel Then GoTo RasterCleanUp

                        Next

                    End If
                Next

                ' This line is reached only when all grids finish without a cancel jump.
                PreProcessData = True
RasterCleanUp:
                ' Both normal completion and a cancel pass through here, so a raster created
                ' earlier is always deleted before returning.
                If blnRasterFound Then
                    '---Do raster clean-up---
                    Call ArcToolboxDataManagementDelete(aoIWorkspace, objWorking, ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset)
                End If

            End If

        End If

' The jump here comes from the two fixed steps, before any raster can exist, so there is nothing
' to clean up.
Finish:

    End Function

End Class
