' Runs a watershed analysis through ArcToolbox geoprocessing tools and writes the scored results
' back to a feature class, as part of the main form. Each tool wrapper shows a progress label,
' writes a log line and pumps window messages. It then fills one geoprocessing tool's parameters
' from clsFeaturePathInfo paths and hands the tool to ArcToolboxRunGeoProcessor, which runs it
' against the workspace and records any failure in the shared error list. StoreData walks the
' working watershed features inside an edit session and computes indicator values and weighted
' category and overall scores from the form's grids. It stores them per feature and keeps or
' discards the edits depending on the form-level cancel flag.
Option Strict On
Option Explicit On

Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.ConversionTools

Partial Public Class frm00Main
  Inherits System.Windows.Forms.Form

#Region "Class Level Variables"

#End Region

#Region "Additional Geoprocessing Procedures"

  ''' <summary>
  ''' Returns True only when the geoprocessor ran without throwing; on failure objErrors holds the
  ''' tool messages followed by a level-2 context message naming both inputs.
  ''' </summary>
  Private Function ArcToolboxAnalysisClip(ByRef aoIWorkspace As IWorkspace, ByRef objFcInfoIn As clsFeaturePathInfo, _
                                          ByRef objFcInfoClip As clsFeaturePathInfo, ByRef objFcInfoOut As clsFeaturePathInfo, _
                                          ByRef objErrors As List(Of clsErrorMsg)) As Boolean
    '----------------------------------------------------------------------
    'Purpose:  Use ArcToolbox Analysis Tools to Clip input feature class with clipping objFcInfo
    '           and create output clipped objFcInfo.
    '----------------------------------------------------------------------
    Dim aoClipTool As ESRI.ArcGIS.AnalysisTools.Clip
    Dim blnSuccess As Boolean = False

    'write message to form and progress file
    lblProgress.Text = "Clip:  " & objFcInfoIn.FeatureNameNoSuffix & " to " & objFcInfoClip.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Clip:  " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace) & " to " & _
                            objFcInfoClip.FullPathDefaultWorkspace(aoIWorkspace))
    ' Processing window messages here lets the label repaint and a cancel click register before
    ' the tool blocks the UI thread; every wrapper below does the same before its tool runs.
    System.Windows.Forms.Application.DoEvents()

    aoClipTool = New ESRI.ArcGIS.AnalysisTools.Clip
    aoClipTool.in_features = objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace)
    aoClipTool.clip_features = objFcInfoClip.FullPathDefaultWorkspace(aoIWorkspace)
    ' Only the output path uses the WithDataset variant, so the clipped result can be placed
    ' differently from the inputs, which are resolved by FullPathDefaultWorkspace.
    aoClipTool.out_feature_class = objFcInfoOut.FullPathDefaultWorkspaceWithDataset(aoIWorkspace)
    ' False asks for a plain COM release of the tool result rather than a final release.
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoClipTool, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, False)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error clipping feature class " & _
                                        objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace) & " to " & _
                                        objFcInfoClip.FullPathDefaultWorkspace(aoIWorkspace))

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Copies the features of objFcInfoIn that satisfy strWhereClause into objFcInfoOut; returns
  ''' False with a level-2 context error appended after the tool messages on failure.
  ''' </summary>
  Private Function ArcToolboxAnalysisToolsSelect( _
                                          ByRef aoIWorkspace As IWorkspace, _
                                          ByRef objFcInfoIn As clsFeaturePathInfo, _
                                          ByRef objFcInfoOut As clsFeaturePathInfo, _
                                          ByRef strWhereClause As String, _
                                          ByRef objErrors As List(Of clsErrorMsg) _
                                          ) As Boolean
    '----------------------------------------------------------------------
    'Purpose: Use ArcToolbox Select Features to create output objFcInfo filtering input objFcInfo.
    '----------------------------------------------------------------------
    Dim blnSuccess As Boolean = False

    'write message to form and progress file
    lblProgress.Text = "Filter:  " & objFcInfoIn.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Filter:  " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))
    System.Windows.Forms.Application.DoEvents()

    Dim aoSelectTool As New ESRI.ArcGIS.AnalysisTools.Select
    aoSelectTool.in_features = objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace)
    aoSelectTool.out_feature_class = objFcInfoOut.FullPathDefaultWorkspace(aoIWorkspace)
    ' The clause is passed to the tool unchanged, so it must use the field-name syntax of the
    ' workspace's data source.
    aoSelectTool.where_clause = strWhereClause
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoSelectTool, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, False)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error on feature filtering records on " & _
                                        objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Builds objFcInfoOut holding each target feature of objFcInfoIn with the attributes of the
  ''' objFcInfoJoin features it intersects; objFieldMap controls which joined fields appear and how
  ''' several matches are merged.
  ''' </summary>
  Private Function ArcToolboxAnalysisToolsSpatialJoin(ByRef aoIWorkspace As IWorkspace, _
                                                      ByRef objFcInfoIn As clsFeaturePathInfo, _
                                                      ByRef objFcInfoJoin As clsFeaturePathInfo, _
                                                      ByRef objFcInfoOut As clsFeaturePathInfo, _
                                                      ByRef objFieldMap As ESRI.ArcGIS.Geoprocessing.GPFieldMappingClass, _
                                                      ByRef objErrors As List(Of clsErrorMsg)) As Boolean
    '----------------------------------------------------------------------
    'Purpose: Use ArcToolbox Spatial Join Tool to currently join objFcInfoIn and objFcInfoJoin and 
    '         insert into objFcInfoOut. Normally used to add additional field to objFcInfoL
    '----------------------------------------------------------------------
    Dim blnSuccess As Boolean = False

    lblProgress.Text = "Spatial Join:  " & objFcInfoIn.FeatureNameNoSuffix & " - " & objFcInfoJoin.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Spatial Join:  " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace) & " - " & _
                            objFcInfoJoin.FullPathDefaultWorkspace(aoIWorkspace))
    System.Windows.Forms.Application.DoEvents()

    Dim aoSpatialJoinTool As New SpatialJoin
    aoSpatialJoinTool.target_features = objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace)
    aoSpatialJoinTool.join_features = objFcInfoJoin.FullPathDefaultWorkspace(aoIWorkspace)
    ' One-to-one keeps a single output row per target feature even when several join features
    ' match, merging their attributes according to the field mapping.
    aoSpatialJoinTool.join_operation = "JOIN_ONE_TO_ONE"
    aoSpatialJoinTool.out_feature_class = objFcInfoOut.FullPathDefaultWorkspace(aoIWorkspace)

    'pass in GpFieldMappings if use supplied them, otherwise use default
    ' from Arc documentaiton for Python usage "" for default to for field_mapping argument object to mean default
    If objFieldMap Is Nothing Then
      aoSpatialJoinTool.field_mapping = ""
    Else
      aoSpatialJoinTool.field_mapping = objFieldMap
    End If

    ' Intersect with a zero search radius means only features that actually touch or overlap are
    ' matched; nearby but separate features are not joined.
    aoSpatialJoinTool.match_option = "INTERSECT"
    aoSpatialJoinTool.search_radius = 0
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoSpatialJoinTool, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, False)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error on spatial join between " & _
                                        objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace) & " and " & _
                                        objFcInfoJoin.FullPathDefaultWorkspace(aoIWorkspace))

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Calculates strField for every row of the input table in place with strExpression; no output
  ''' dataset is created, so a failure can leave the input partly untouched and is reported only
  ''' through objErrors.
  ''' </summary>
  Private Function ArcToolboxDataManagementToolsCalculateField(ByRef aoIWorkspace As IWorkspace, _
                                                               ByRef objFcInfoIn As clsFeaturePathInfo, _
                                                               ByRef strField As String, _
                                                               ByRef strExpression As String, _
                                                               ByRef objErrors As List(Of clsErrorMsg)) _
                                                               As Boolean
    '----------------------------------------------------------------------
    'Purpose:  Use ArcToolbox Calculate Field on input objFcInfo to strField with strExpression.
    '----------------------------------------------------------------------
    Dim aoCalcFld As CalculateField
    Dim blnSuccess As Boolean = False

    'write message to form and progress file
    lblProgress.Text = "Add Calculated Field:  " & objFcInfoIn.FeatureNameNoSuffix & " - " & strField
    WriteLogMsgDetail(True, "    Add Calculated Field:  " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace) & " - " & strField)
    System.Windows.Forms.Application.DoEvents()

    aoCalcFld = New CalculateField
    aoCalcFld.in_table = objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace)
    aoCalcFld.Field = strField
    aoCalcFld.expression = strExpression
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoCalcFld, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, False)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error updating calculated field " & _
                                        strField & " in " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Deletes a table, feature class or raster by name if it exists; returns False both when the
  ''' item is absent and when deletion fails, and records no errors.
  ''' </summary>
  Private Function ArcToolboxDataManagementDelete(ByRef aoIWorkspace As IWorkspace, _
                                                  ByRef objfcInfoIn As clsFeaturePathInfo, _
                                                  ByRef intType As esriDatasetType) _
                                                  As Boolean
    '----------------------------------------------------------------------
    'Purpose:  Use ArcToolbox Delete Management Tool on input objFcInfoIn. Error list not passed since
    '          errors here not significant.
    '----------------------------------------------------------------------
    Dim aoDeleteTool As Delete
    Dim blnSuccess As Boolean = False

    'write message to form and progress file
    lblProgress.Text = "Delete Item:  " & objfcInfoIn.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Delete Item:  " & objfcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))
    System.Windows.Forms.Application.DoEvents()

    'check if stored table still there and delete any appropriate table
    If TableExists(aoIWorkspace, objfcInfoIn.FeatureNameNoSuffix, intType) Then
      aoDeleteTool = New Delete
      ' Only the bare name is passed; the tool finds it because ArcToolboxRunGeoProcessor sets the
      ' geoprocessing workspace environment to aoIWorkspace.
      aoDeleteTool.in_data = objfcInfoIn.FeatureNameNoSuffix
      ' Feature classes are deleted with the Table data type as well; for any other dataset type
      ' data_type is left unset.
      Select Case intType
        Case esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTTable 'esriDTTable for standalone tables
          aoDeleteTool.data_type = "Table"
        Case esriDatasetType.esriDTRasterDataset 'rasters
          aoDeleteTool.data_type = "Raster"
      End Select
      'this tool does not seem to recognize output list so pass in Nothing
      blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoDeleteTool, ESRI.ArcGIS.Geoprocessor.IGPProcess), Nothing, False)
    End If

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Rasterizes the working watershed polygons so each cell carries the value of strOidField, using
  ''' the cell size of the reference raster so the output aligns in resolution with the data it will
  ''' be compared against.
  ''' </summary>
  Private Function ArcToolboxConvertWatershedWorkingToRaster(ByRef aoIWorkspace As IWorkspace, ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                                              ByRef strOidField As String, _
                                                              ByRef objFcInfoRasterRef As clsFeaturePathInfo,
                                                              ByRef objFcInfoAnalysisRasterOut As clsFeaturePathInfo, _
                                                              ByRef objErrors As List(Of clsErrorMsg)) As Boolean
    '----------------------------------------------------------------------
    'Purpose: Use ArcToolbox Polygon to Raster Conversion Tool to convert polygon objFcInfoIn to 
    '         raster objFcInfoOut.
    '----------------------------------------------------------------------
    Dim aoPolygonToRaster As PolygonToRaster
    Dim aoGridObject As IRaster
    Dim blnSuccess As Boolean = False
    Dim dblCellSize As Double

    lblProgress.Text = "Convert to Raster:  " & objFcInfoWatershedWorking.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Convert to Raster:  " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
    System.Windows.Forms.Application.DoEvents()

    'get cell size from first reference Raster value
    aoGridObject = GetRaster(aoIWorkspace, objFcInfoRasterRef, objErrors)
    ' Only the X component of the mean cell size is used, so cells are square even if the
    ' reference raster's cells are not; e.g. a reference raster with 30 by 30 cells gives cellsize
    ' 30.
    dblCellSize = CType(aoGridObject, IRasterProps).MeanCellSize.X

    'OID field typically 2nd field in shapefile based on creation routine bu better to retrieve dynamically
    aoPolygonToRaster = New PolygonToRaster
    aoPolygonToRaster.in_features = objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace)
    aoPolygonToRaster.out_rasterdataset = objFcInfoAnalysisRasterOut.FullPathDefaultWorkspace(aoIWorkspace)
    ' Using the OID field makes every cell value identify the watershed polygon it came from,
    ' which later zonal statistics use as zones.
    aoPolygonToRaster.value_field = strOidField
    aoPolygonToRaster.cellsize = dblCellSize
    aoPolygonToRaster.priority_field = ""
    ' Each cell takes the value of the polygon covering its center, so a small polygon that covers
    ' no cell center gets no cells at all.
    aoPolygonToRaster.cell_assignment = "CELL_CENTER"
    ' True forces a final COM release of the result, as the raster conversion and zonal statistics
    ' wrappers also do.
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoPolygonToRaster, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, True)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error converting polygon layer " & _
                                        objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace) & " to raster")

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Turns the cell values named by strField into polygons written to objFcInfoOut; adjacent cells
  ''' with the same value become one polygon.
  ''' </summary>
  Private Function ArcToolboxConversionToolsRasterToPolygon(ByRef aoIWorkspace As IWorkspace, _
                                                            ByRef objFcInfoIn As clsFeaturePathInfo, _
                                                            ByRef strField As String,
                                                            ByRef objFcInfoOut As clsFeaturePathInfo, _
                                                            ByRef objErrors As List(Of clsErrorMsg)) As Boolean
    '----------------------------------------------------------------------
    'Purpose:  Use ArcToolbox Raster to Polygon Conversion Tool to convert raster objFcInfoIn to 
    '          polygon objFcInfoOut.
    '----------------------------------------------------------------------
    Dim aoRasterToPolygon As RasterToPolygon
    Dim blnSuccess As Boolean = False

    'write message to form and progress file
    lblProgress.Text = "Convert to Polygon:  " & objFcInfoIn.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Convert to Polygon:  " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))
    System.Windows.Forms.Application.DoEvents()

    aoRasterToPolygon = New RasterToPolygon
    aoRasterToPolygon.in_raster = objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace)
    aoRasterToPolygon.out_polygon_features = objFcInfoOut.FullPathDefaultWorkspace(aoIWorkspace)
    aoRasterToPolygon.raster_field = strField
    ' The string "True" asks the tool to smooth the stair-step cell edges into simplified polygon
    ' outlines.
    aoRasterToPolygon.simplify = "True"
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoRasterToPolygon, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, True)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error converting raster layer " & _
                                        objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace) & " to polygon layer")

    Return blnSuccess
  End Function

  ''' <summary>
  ''' Summarizes the value raster objFcInfoIn within each zone of objFcInfoZone and writes one table
  ''' row per zone to objFcInfoOut.
  ''' </summary>
  Private Function ArcToolboxSpatialAnalystToolsZonalStatisticsAsTable(ByRef aoIWorkspace As IWorkspace, _
                                                                      ByRef objFcInfoZone As clsFeaturePathInfo, _
                                                                      ByRef objFcInfoIn As clsFeaturePathInfo, _
                                                                      ByRef objFcInfoOut As clsFeaturePathInfo, _
                                                                      ByRef objErrors As List(Of clsErrorMsg)) _
                                                                      As Boolean
    '----------------------------------------------------------------------
    'Purpose:  Use ArcToolbox Zonal Statistics as Table on input objFcInfo
    '----------------------------------------------------------------------
    Dim aoZonalStatistic As ZonalStatisticsAsTable
    Dim blnSuccess As Boolean = False

    lblProgress.Text = "Zonal Statistics:  " & objFcInfoIn.FeatureNameNoSuffix
    WriteLogMsgDetail(True, "    Zonal Statistics:  " & objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))
    System.Windows.Forms.Application.DoEvents()

    aoZonalStatistic = New ZonalStatisticsAsTable
    aoZonalStatistic.in_zone_data = objFcInfoZone.FullPathDefaultWorkspace(aoIWorkspace)
    ' "Value" is the cell value field of an integer raster; for a raster made by
    ' ArcToolboxConvertWatershedWorkingToRaster those values are the watershed OIDs.
    aoZonalStatistic.zone_field = "Value"
    aoZonalStatistic.in_value_raster = objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace)
    aoZonalStatistic.out_table = objFcInfoOut.FullPathDefaultWorkspace(aoIWorkspace)
    ' ALL produces every statistic the tool offers, for example mean, minimum, maximum, sum and
    ' standard deviation, as columns of the output table.
    aoZonalStatistic.statistics_type = "ALL"
    blnSuccess = ArcToolboxRunGeoProcessor(aoIWorkspace, CType(aoZonalStatistic, ESRI.ArcGIS.Geoprocessor.IGPProcess), objErrors, True)
    If Not blnSuccess Then PrependError(objErrors, 2, "Error creating zonal statistics on " & _
                                        objFcInfoIn.FullPathDefaultWorkspace(aoIWorkspace))

    Return blnSuccess
  End Function

#End Region

#Region "Geoprocessor related"

  ''' <summary>
  ''' Executes one configured tool synchronously and returns True if Execute did not throw; on an
  ''' exception it adds a level-3 error built from the geoprocessor messages and the exception text,
  ''' and the calling wrapper then adds its own context.
  ''' </summary>
  Private Function ArcToolboxRunGeoProcessor(ByRef aoIWorkspace As IWorkspace, _
                                             ByRef aoIGPProcess As ESRI.ArcGIS.Geoprocessor.IGPProcess, _
                                             ByRef objErrors As List(Of clsErrorMsg), _
                                             ByVal blnFullRelease As Boolean) As Boolean

    Dim aoIGeoprocessor As ESRI.ArcGIS.Geoprocessor.Geoprocessor
    Dim aoIGPResult As IGeoProcessorResult
    Dim blnSuccess As Boolean = False
    aoIGPResult = Nothing
    ' A fresh geoprocessor is created for each call, so environment settings and messages never
    ' carry over from one tool run to the next.
    aoIGeoprocessor = New ESRI.ArcGIS.Geoprocessor.Geoprocessor

    'always overwrite output
    aoIGeoprocessor.SetEnvironmentValue("workspace", aoIWorkspace.PathName)
    aoIGeoprocessor.OverwriteOutput = True
    ' Outputs are not added to the ArcMap document, so intermediate datasets do not appear as map
    ' layers.
    aoIGeoprocessor.AddOutputsToMap = False

    ' Clearing first makes GetMessages in the Catch block report only this run's messages.
    aoIGeoprocessor.ClearMessages()
    Try
      ' The returned result object is not examined; success is judged solely by the absence of an
      ' exception.
      aoIGPResult = CType(aoIGeoprocessor.Execute(aoIGPProcess, Nothing), IGeoProcessorResult)
      blnSuccess = True
    Catch errGP As Exception
      'return any error messages when fault encountered
      AddError(objErrors, 3, aoIGeoprocessor.GetMessages(Nothing) & ControlChars.NewLine & errGP.Message)
    End Try

    'release resources
    If blnFullRelease Then
      clsGeneral.FinalReleaseComObject(aoIGPResult) 'force a full release associated with geoprocessing on occasion
    Else
      clsGeneral.ReleaseComObject(aoIGPResult)
    End If

    Return blnSuccess
  End Function

#End Region

#Region "Populate Data"

  ''' <summary>
  ''' Scores each working watershed feature and writes the results into its fields within one edit
  ''' session, returning how many features were entered; after a cancel that count includes the
  ''' feature in progress even though all edits are then discarded.
  ''' </summary>
  Private Function StoreData(ByRef aoIWorkspace As IWorkspace, ByRef aoIEditor As IEditor, ByRef aoIFeatureClassWatershed As IFeatureClass, _
                             ByRef aoIFeatureClassWatershedWorking As IFeatureClass, _
                             ByVal intFeaturesToBeProcessed As Integer, ByVal intWatershedWorkingFieldOid_ As Integer) As Integer
    Dim aoCursorWatershedWorking As IFeatureCursor
    Dim aoFeatureWatershedAnalysis As IFeature
    Dim aoFeatureWatershedWorking As IFeature
    Dim dblIndValue As Double
    Dim dblValue As Double
    Dim dblCatScoreWeighted As Double
    Dim dblOverall As Double
    Dim dblWatershedArea As Double
    Dim dblWaterShedAreaAnalysis As Double
    Dim dblPopulation As Double
    Dim dblIndWeight As Double
    Dim dblCatWeight As Double
    Dim dblIndWeightUsed As Double
    Dim dblIndValueNormalized As Double
    Dim intRow As Integer
    Dim intStoreIndex As Integer
    Dim aobjDatagridview As DataGridView
    Dim intIndex As Integer
    Dim intCategoryId As Integer
    Dim intIndicatorId As Integer
    Dim strIndValue As String = ""
    Dim objNormalization As clsNormalizationValue

    'start editing (required even though just updating values)
    objNormalization = New clsNormalizationValue(aoIWorkspace)
    aoIEditor.StartEditing(CType(aoIFeatureClassWatershed, IDataset).Workspace)

    'loop through watershed feature class and set minimum indicator values
    aoCursorWatershedWorking = aoIFeatureClassWatershedWorking.Search(Nothing, False)
    aoFeatureWatershedWorking = aoCursorWatershedWorking.NextFeature

    intRow = 0
    ' The cancel flag is tested both here and after Store, so a cancel set while events are
    ' processed stops before the next feature is read.
    Do Until aoFeatureWatershedWorking Is Nothing Or mblnCancel

      intRow = intRow + 1
      ' Row 1 shows the label without counts, after that only every 10th row updates it; e.g. row
      ' 20 of 57 shows "Data Save:  20 of 57".
      If intRow = 1 Then 'set marquee
        lblProgress.Text = "Data Save:  "
      ElseIf intRow Mod 10 = 0 Then
        lblProgress.Text = "Data Save:  " & intRow.ToString & " of " & intFeaturesToBeProcessed.ToString
      End If
      System.Windows.Forms.Application.DoEvents()

      'retrieve corresponding geometry in analysis watershed
      aoFeatureWatershedAnalysis = aoIFeatureClassWatershed.GetFeature(CInt(aoFeatureWatershedWorking.Value(intWatershedWorkingFieldOid_)))

      'get watershed areas (metric in sq. miles)
      dblOverall = 0
      ' dblWatershedArea comes from the feature fetched from aoIFeatureClassWatershed and
      ' dblWaterShedAreaAnalysis from the working feature; both are converted using the watershed
      ' feature class.
      dblWatershedArea = ConvertToSqMilesFeatureClass(aoIFeatureClassWatershed, CType(aoFeatureWatershedAnalysis.Shape, IArea).Area)
      dblWaterShedAreaAnalysis = ConvertToSqMilesFeatureClass(aoIFeatureClassWatershed, CType(aoFeatureWatershedWorking.Shape, IArea).Area)

      'get population in watershed and population density
      dblPopulation = mobjCategories.Item(1).Indicators.Item(clsIndicator.Indicators.Category01Other.Type03Population).GetDataValue(aoFeatureWatershedWorking.OID)

      WriteLogMsgDetail(True, "        Processing Watershed " & intRow.ToString & " of " & intFeaturesToBeProcessed.ToString)
      WriteLogMsgDetail(True, "                         OID = " & aoFeatureWatershedWorking.OID.ToString & _
                                "  (ObjectId = " & aoFeatureWatershedAnalysis.OID.ToString & ")")
      WriteLogMsgDetail(True, "                         Watershed Area (SqMi) = " & dblWatershedArea.ToString("0.00"))
      ' Logs the working area as a share of the whole; e.g. 2.5 sq mi of a 10 sq mi watershed logs
      ' "2.50  25.00%".
      WriteLogMsgDetail(True, "                         Analysis  Area (SqMi) = " & dblWaterShedAreaAnalysis.ToString("0.00") & _
                                "  " & (dblWaterShedAreaAnalysis / dblWatershedArea * 100).ToString("0.00") & "%")
      WriteLogMsgDetail(True, "                         Population = " & dblPopulation.ToString("0.00"))
      WriteLogMsgDetail(True, "                         Population Density = " & (dblPopulation / dblWaterShedAreaAnalysis).ToString("0.00"))

      'identify category rows
      For Each aobjDatagridview In mobjGrids
        intCategoryId = CInt(aobjDatagridview(DatagridColumns.Col00CategoryId, 0).Value)
        For intIndex = 0 To aobjDatagridview.RowCount - 2
          If DatagridCellValueDouble(aobjDatagridview, intIndex, DatagridColumns.Col03Weight) > 0 Then intIndicatorId = CInt(aobjDatagridview(DatagridColumns.Col01IndicatorId, intIndex).Value)
        Next
      Next

      'loop and store values
      For Each aobjDatagridview In mobjGrids

        'initialize
        dblCatScoreWeighted = 0
        intCategoryId = CInt(aobjDatagridview(DatagridColumns.Col00CategoryId, 0).Value)

        'get weight category and assign to watershed
        dblCatWeight = MiraTro.GetUserCategorySetting(intCategoryId).DefaultWeight

        'calculate category weight minus the weight of any indicator missing data per unique watershed
        dblIndWeightUsed = GetIndicatorCategoryWeight(aobjDatagridview, 0)

        ' The loop ends at RowCount - 2, so the grid's last row is never scored.
        For intIndex = 0 To aobjDatagridview.RowCount - 2
          If dblIndWeightUsed > 0 Then
            intIndicatorId = CInt(aobjDatagridview(DatagridColumns.Col01IndicatorId, intIndex).Value)
            'get indicator weight
            dblIndWeight = MiraTro.GetUserIndicatorSetting(intCategoryId, intIndicatorId).DefaultWeight
            ' Column 3 holds a percentage, so 25 becomes 0.25 for scoring and is written back as
            ' 25.0 through FieldOrdinalWA.
            dblValue = CDbl(aobjDatagridview(DatagridColumns.Col03Weight, intIndex).Value) / 100
            ' Rows whose grid weight is 0 are skipped, leaving their indicator fields on the
            ' feature unchanged.
            If dblValue > 0 Then
              WriteLogMsgDetail(True, "        Processing " & intIndicatorId.ToString & " " & _
                                    aobjDatagridview(DatagridColumns.Col02IndicatorName, intIndex).Value.ToString)

              ' The indicator is computed from the working geometry, both OIDs, the layer chosen
              ' in column 5, population and analysis area; the raw value is stored and then
              ' normalized.
              dblIndValue = GetIndicatorValue(aoIWorkspace, aoFeatureWatershedWorking.Shape, _
                                                aoFeatureWatershedWorking.OID, aoFeatureWatershedAnalysis.OID, _
                                                GetGridComboLayerItemByDelimitedValue(aobjDatagridview(DatagridColumns.Col05Layer, intIndex).Value.ToString), _
                                                intCategoryId, intIndicatorId, objNormalization, dblPopulation, _
                                                 dblWaterShedAreaAnalysis)
              dblIndValueNormalized = objNormalization.GetNormalizationValue(intIndicatorId, dblIndValue)

              WriteLogMsgDetail(True, "            Indicator=" & intIndicatorId.ToString & _
                                    "  Value=" & dblIndValue.ToString("0.0000") & _
                                    "  Normalized Value=" & dblIndValueNormalized.ToString)
              ' With a grid weight of 25 (0.25), a normalized value of 80 and a used weight of
              ' 0.5, the category score gains 20 and the overall score gains 80 * 0.5 * 0.25 = 10.
              dblCatScoreWeighted = dblCatScoreWeighted + dblIndValueNormalized * dblValue
              dblOverall = dblOverall + (dblIndValueNormalized * dblIndWeightUsed * dblValue)

              'save values for specified FIELDNAME_INDICATOR_xx_x
              intStoreIndex = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId).FieldOrdinalUN
              aoFeatureWatershedWorking.Value(intStoreIndex) = dblIndValue
              intStoreIndex = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId).FieldOrdinalWD
              ' The weight is rounded to one decimal, while FieldOrdinalUN above keeps the
              ' unrounded indicator value.
              aoFeatureWatershedWorking.Value(intStoreIndex) = Math.Round(dblIndWeight, 1)
              intStoreIndex = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId).FieldOrdinalWA
              aoFeatureWatershedWorking.Value(intStoreIndex) = Math.Round(dblValue * 100, 1)
              intStoreIndex = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId).FieldOrdinalRS
              ' The normalized score is rounded to a whole number for storage, while the unrounded
              ' value is what enters the category and overall sums.
              aoFeatureWatershedWorking.Value(intStoreIndex) = Math.Round(dblIndValueNormalized, 0)
            End If
          End If
        Next
        'save FIELDNAME_CAT_xx_x
        intStoreIndex = mobjCategories.Item(intCategoryId).FieldOrdinalWD
        aoFeatureWatershedWorking.Value(intStoreIndex) = Math.Round(dblCatWeight, 1)
        intStoreIndex = mobjCategories.Item(intCategoryId).FieldOrdinalWA
        ' The used weight is stored as a percentage; e.g. 0.5 is written as 50.0. The category
        ' default weight stored above does not enter the overall score.
        aoFeatureWatershedWorking.Value(intStoreIndex) = Math.Round(dblIndWeightUsed * 100, 1)
        intStoreIndex = mobjCategories.Item(intCategoryId).FieldOrdinalRS
        aoFeatureWatershedWorking.Value(intStoreIndex) = Math.Round(dblCatScoreWeighted, 1)
      Next

      'save SUM_RESULT (DstResult)
      intStoreIndex = aoFeatureWatershedWorking.Fields.FindField("DstResult")
      ' Formatting to "0.00" and converting back stores the overall score rounded to two decimals,
      ' e.g. 12.345 becomes 12.35 or 12.34 by the formatter's rounding.
      aoFeatureWatershedWorking.Value(intStoreIndex) = CDbl(dblOverall.ToString("0.00"))

      'save time
      intStoreIndex = aoFeatureWatershedWorking.Fields.FindField("DstDate")
      ' The timestamp is written as text in year-month-day 24-hour form, not as a date value.
      aoFeatureWatershedWorking.Value(intStoreIndex) = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

      'store record
      aoFeatureWatershedWorking.Store()

      'move to next record
      aoFeatureWatershedWorking = aoCursorWatershedWorking.NextFeature()

      If mblnCancel Then Exit Do

    Loop

    'stop editing (and cancel if requested)
    If mblnCancel Then
      aoIEditor.StopEditing(False)
    Else
      aoIEditor.StopEditing(True)

      'refresh view and get out of edit mode
      Dim uidReload As UID = New UIDClass
      uidReload.Value = "{59D2AFD2-9EA2-11D1-9165-0080C718DF97}"
      Dim aoCommandItem As ICommandItem = MiraTro.AppHandle.Document.CommandBars.Find(uidReload, False, False)
      aoCommandItem.Execute()
    End If

    clsGeneral.ReleaseComObject(aoCursorWatershedWorking)
    clsGeneral.ReleaseComObject(aoFeatureWatershedWorking)
    clsGeneral.ReleaseComObject(aoCursorWatershedWorking)
    clsGeneral.ReleaseComObject(aoFeatureWatershedAnalysis)
    clsGeneral.ReleaseComObject(aoFeatureWatershedWorking)

    'return number processed
    Return intRow
  End Function

#End Region

End Class
