' Turns source GIS layers into per-watershed indicator values for the main form. Each routine runs
' ArcToolbox helpers that write intermediate datasets into the given workspace, named from an
' input layer plus a suffix such as _Z, _1 or _2. It then reads those datasets and deletes them
' afterwards. Raster layers go through zonal statistics, point layers through GeneratePointCount,
' and polygon layers through intersection with area sums or area-weighted values, while
' GetSumFieldMapping builds a field mapping that sums one field. Results reach the indicator
' picked by category and indicator id, either through LoadValues or by filling its DataValues
' dictionary directly, and the shared objErrors list is passed to every helper.
Imports System.Data.OleDb
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.SpatialAnalystTools

Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

#Region "Preprocess Source Data Layers"
    ''' <summary>
    ''' Runs zonal statistics of the target raster over the watershed working raster into a
    ''' temporary table, then hands that table to LoadValues. Only RasterCalculateAverageValue
    ''' (MEAN) and RasterCalculateSum (SUM) are handled.
    ''' </summary>
    Private Function PreprocessZonalItem(ByRef aoIWorkspace As IWorkspace, _
                                         ByVal intCategoryId As Integer, _
                                         ByVal intIndicatorId As Integer, _
                                         ByVal objFcInfoWatershedWorkingRaster As clsFeaturePathInfo, _
                                         ByVal objFcInfoTargetRaster As clsFeaturePathInfo, _
                                         ByVal intRasterCalculationType As RasterCalculationType, _
                                         ByRef objErrors As List(Of clsErrorMsg)) As Boolean

        WriteLogMsgDetail(True, "PreprocessZonalItem")
        WriteLogMsgDetail(True, "        Watershed Working Raster Layer = " & objFcInfoWatershedWorkingRaster.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Raster Layer = " & objFcInfoTargetRaster.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        RasterCalculationType = " & intRasterCalculationType)
        WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
        WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)

        Dim bolRetVal As Boolean
        bolRetVal = False

        Dim strStatisticsType As String
        strStatisticsType = ""
        If intRasterCalculationType = RasterCalculationType.RasterCalculateAverageValue Then
            strStatisticsType = "MEAN"
        ElseIf intRasterCalculationType = RasterCalculationType.RasterCalculateSum Then
            strStatisticsType = "SUM"
        End If

        ' An empty statistic marks any other calculation type; the method then returns False
        ' without running a tool.
        If strStatisticsType.Length > 0 Then

            Dim objFcInfoZ As clsFeaturePathInfo
            ' The temporary table is named after the target raster with _Z appended, and it is
            ' deleted once its values are loaded.
            objFcInfoZ = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoTargetRaster.FeatureNameNoSuffix & "_Z")
            If ArcToolboxSpatialAnalystToolsZonalStatisticsAsTable(aoIWorkspace, objFcInfoWatershedWorkingRaster, objFcInfoTargetRaster, objFcInfoZ, objErrors) Then

                ' The statistic name also serves as the column to read, since the zonal statistics
                ' table names its MEAN and SUM columns after the statistic, and VALUE holds the
                ' zone value.
                LoadValues(aoIWorkspace, objFcInfoZ, False, "VALUE", strStatisticsType, intCategoryId, intIndicatorId, objErrors)

                ' True here means the zonal tool ran; the delete below is attempted only on this
                ' path.
                bolRetVal = True

                Call ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoZ, esriDatasetType.esriDTTable)

            End If
        End If

        Return bolRetVal
    End Function


    ''' <summary>
    ''' Loads per-watershed point results made by GeneratePointCount, filtered by strWhere and
    ''' aggregated by the given field mapping, into the given category and indicator.
    ''' </summary>
    Private Function PreprocessPointCountItem(ByRef aoIWorkspace As IWorkspace, _
                                              ByVal intCategoryId As Integer, _
                                              ByVal intIndicatorId As Integer, _
                                              ByVal objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                              ByVal objFcInfoPointLayer As clsFeaturePathInfo, _
                                              ByVal strWhere As String, ByVal strValueFieldName As String, _
                                              ByVal aoGPFieldMappingClass As GPFieldMappingClass, _
                                              ByRef objErrors As List(Of clsErrorMsg)) As Boolean

        WriteLogMsgDetail(True, "PreprocessPointCountItem")
        WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoPointLayer.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Where = " & strWhere)
        WriteLogMsgDetail(True, "        WhereValueFieldName = " & strWhere)
        WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
        WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)

        Dim bolRetVal As Boolean
        bolRetVal = False

        Dim objFcInfoZ As clsFeaturePathInfo
        ' Unlike PreprocessZonalItem, the _Z result is named after the watershed working layer
        ' rather than the target layer, and it is a feature class rather than a table.
        objFcInfoZ = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoWatershedWorking.FeatureNameNoSuffix & "_Z")


        ' When GeneratePointCount fails, the empty branch leaves bolRetVal False, and nothing is
        ' loaded or deleted.
        If Not GeneratePointCount(aoIWorkspace, objFcInfoWatershedWorking, objFcInfoPointLayer, objFcInfoZ, strWhere, aoGPFieldMappingClass, objErrors) Then

        Else

            ' Rows are keyed by their TARGET_FID column, and strValueFieldName picks which column
            ' supplies the stored value.
            Call LoadValues(aoIWorkspace, objFcInfoZ, True, "TARGET_FID", strValueFieldName, intCategoryId, intIndicatorId, objErrors)

            bolRetVal = True

            Call ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoZ, esriDatasetType.esriDTFeatureClass)

        End If

        Return bolRetVal
    End Function

    ''' <summary>
    ''' Builds a field mapping over the join layer that keeps a single output field named strField,
    ''' a double with precision 12 and scale 2, whose value is the sum of strField over all input
    ''' rows merged into one output row. For example, three merged rows holding 2, 3 and 5 give 10.
    ''' </summary>
    Private Function GetSumFieldMapping(ByRef aoIWorkspace As IWorkspace, _
                                        ByRef objFcInfoTarget As clsFeaturePathInfo, _
                                        ByRef objFcInfoJoin As clsFeaturePathInfo, _
                                        ByRef strField As String) As GPFieldMappingClass

        Dim objGPUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
        Dim objGPFieldMap As GPFieldMapClass
        Dim objGPFieldMappingClass As GPFieldMappingClass
        Dim objIDETable As ESRI.ArcGIS.Geodatabase.IDETable
        Dim objGPArray As ESRI.ArcGIS.esriSystem.IArray
        Dim objIField As ESRI.ArcGIS.Geodatabase.IField
        Dim objIFieldEdit As ESRI.ArcGIS.Geodatabase.IFieldEdit

        objGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        objGPArray = New ESRI.ArcGIS.esriSystem.Array
        objIDETable = CType(objGPUtilities.MakeDataElement(objFcInfoJoin.FullPathDefaultWorkspace(aoIWorkspace), Nothing, Nothing), ESRI.ArcGIS.Geodatabase.IDETable)
        objGPArray.Add(objIDETable)
        objGPFieldMappingClass = New GPFieldMappingClass
        ' Initializing from the join table creates one default field map per field; they serve
        ' only to locate strField's input field and are discarded below.
        objGPFieldMappingClass.Initialize(objGPArray, Nothing)

        '
        ' Create a new field.
        '
        objIFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
        objIFieldEdit.Name = strField
        objIFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        objIFieldEdit.Precision = 12
        objIFieldEdit.Scale = 2
        '
        ' Create the input field
        '
        Dim objGPFieldMapInput1 As ESRI.ArcGIS.Geoprocessing.IGPFieldMap
        Dim intFieldMapIndex, intInputFieldIndex As Integer
        ' Looks up the default map named strField and takes its input field, so strField must
        ' exist in the join layer.
        intFieldMapIndex = objGPFieldMappingClass.FindFieldMap(strField)
        objGPFieldMapInput1 = objGPFieldMappingClass.GetFieldMap(intFieldMapIndex)
        intInputFieldIndex = objGPFieldMapInput1.FindInputField(objIDETable, strField)
        objIField = objGPFieldMapInput1.GetField(intInputFieldIndex)

        objGPFieldMap = New GPFieldMapClass
        ' The new map draws from this single input field of the join table only.
        Call objGPFieldMap.AddInputField(objIDETable, objIField, 0, 0)

        '
        ' Set the output.
        '
        objGPFieldMap.OutputField = CType(objIFieldEdit, ESRI.ArcGIS.Geodatabase.IField)
        ' The sum merge rule adds up all input values that land in one output row.
        objGPFieldMap.MergeRule = esriGPFieldMapMergeRule.esriGPFieldMapMergeRuleSum

        ' Clearing the defaults before adding the new map leaves strField as the only output
        ' field.
        objGPFieldMappingClass.RemoveAll()
        objGPFieldMappingClass.AddFieldMap(objGPFieldMap)

        Return objGPFieldMappingClass
    End Function

    ''' <summary>
    ''' Sums, for each target feature, the area of the join layer that lies inside it, optionally
    ''' limiting the join layer to features matching strWhere. The totals are stored in the
    ''' indicator's DataValues, keyed by target feature id. Targets with no overlapping join
    ''' features get no entry.
    ''' </summary>
    Private Function PreprocessArea(ByRef aoIWorkspace As IWorkspace, _
                                    ByRef objFcInfoTarget As clsFeaturePathInfo, _
                                    ByRef objFcInfoJoin As clsFeaturePathInfo, _
                                    ByRef strWhere As String, _
                                    ByRef intCategoryId As Integer, _
                                    ByRef intIndicatorId As Integer, _
                                    ByRef objErrors As List(Of clsErrorMsg)) As Boolean

        Dim objFcInfoS1 As clsFeaturePathInfo
        Dim objFcInfoS2 As clsFeaturePathInfo
        Dim objFClass As IFeatureClass = Nothing
        Dim objFeatureCursor As IFeatureCursor = Nothing
        Dim objFeature As IFeature = Nothing

#Region " Create intersect shape with target and join"
        '
        ' Create the intersect layer - Intersecting layer with junction.
        '
        WriteLogMsgDetail(True, "PreprocessCalculateLinearLengthInFeet")
        WriteLogMsgDetail(True, "        Join Layer = " & objFcInfoJoin.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Where = " & strWhere)
        WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
        WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)

        Dim bolRetVal As Boolean
        bolRetVal = False

        ' A non-empty where clause selects the matching join features into a _1 copy; with an
        ' empty one, the join layer itself is intersected.
        If strWhere.Length > 0 Then
            objFcInfoS1 = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoJoin.FeatureNameNoSuffix & "_1")
            If Not ArcToolboxAnalysisToolsSelect(aoIWorkspace, objFcInfoJoin, objFcInfoS1, strWhere, objErrors) Then
                GoTo ExitFunction
            End If
        Else
            ' Because the source layer is reused here, cleanup deletes the _1 layer only when
            ' strWhere is non-empty.
            objFcInfoS1 = objFcInfoJoin
        End If

        ' The intersection of the target with the selection is written to a _2 feature class named
        ' after the join layer.
        objFcInfoS2 = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoJoin.FeatureNameNoSuffix & "_2")
        If Not ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoTarget, objFcInfoS1, objFcInfoS2, objErrors) Then
            GoTo ExitFunction
        End If

#End Region

#Region " Calculate Area"

        lblProgress.Text = "Data Load:  " & objFcInfoJoin.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoJoin.FeatureNameNoSuffix)

        objFClass = GetFeatureClass(aoIWorkspace, objFcInfoS2, objErrors)

        Dim intTargetFidOrdinal As Integer = 2 '  This order is dependent upon the target feature layers schema.
        Dim intTargetFid As Integer
        ' This is a recycling cursor, which reuses the same feature object on each NextFeature, so
        ' each feature's values are read before advancing.
        objFeatureCursor = objFClass.Search(Nothing, True)

        Dim dblAreaInSquareUnits As Double
        objFeature = objFeatureCursor.NextFeature
        Dim objIndicator As clsIndicator
        objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
        ' Earlier values of this indicator are discarded, so DataValues holds only this run's
        ' totals.
        objIndicator.DataValues.Clear()
        Do Until objFeature Is Nothing

            intTargetFid = CType(objFeature.Value(intTargetFidOrdinal), Integer)
            dblAreaInSquareUnits = CType(objFeature.Shape, IArea).Area

            ' A target split into several intersect pieces gets their areas added: pieces of 30
            ' and 45 square units give 75, in the units of the layer's spatial reference.
            If objIndicator.DataValues.ContainsKey(intTargetFid) Then
                objIndicator.DataValues(intTargetFid) += dblAreaInSquareUnits
            Else
                objIndicator.DataValues.Add(intTargetFid, dblAreaInSquareUnits)
            End If

            objFeature = objFeatureCursor.NextFeature
        Loop

        bolRetVal = True
#End Region


' Both the failure jumps and the normal path end here, so intermediate layers are deleted and COM
' references released after a failed step too.
ExitFunction:
#Region " Clean up workspace"
        If strWhere.Length > 0 Then
            Call ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoS1, esriDatasetType.esriDTFeatureClass)
        End If

        Call ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoS2, esriDatasetType.esriDTFeatureClass)

#End Region

        Call clsGeneral.ReleaseComObject(objFClass)
        Call clsGeneral.ReleaseComObject(objFeatureCursor)
        Call clsGeneral.ReleaseComObject(objFeature)

        Return bolRetVal
    End Function

    ''' <summary>
    ''' Spreads a per-polygon value of the target layer over the watershed features by area. Each
    ''' intersect piece gets value × piece area / whole polygon area, and these shares are summed
    ''' per watershed feature id into the indicator's DataValues. For example, a 1000 square-unit
    ''' polygon with value 50 that has a 200 square-unit piece in watershed 7 adds 10 to watershed
    ''' 7.
    ''' </summary>
    Private Function PreprocessCalculateWeightedPolygonValue(ByRef aoIWorkspace As IWorkspace, _
                  ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                  ByRef objFcInfoTarget As clsFeaturePathInfo, _
                  ByRef strField As String, _
                  ByRef intCategoryId As Integer, _
                  ByRef intIndicatorId As Integer, _
                  ByRef objErrors As List(Of clsErrorMsg)) As Boolean

        WriteLogMsgDetail(True, "PreprocessCalculateWeightedPolygonValue")
        WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Field = " & strField)
        WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
        WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)

        Dim bolReturn As Boolean
        bolReturn = False

#Region " Create dictionary from target layer"

        lblProgress.Text = "Data Load:  " & objFcInfoTarget.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoTarget.FeatureNameNoSuffix)
        ' DoEvents lets the form repaint the progress label and stay responsive during the long
        ' cursor loops.
        System.Windows.Forms.Application.DoEvents()
        '
        ' Make dictionary from target layer
        '
        Dim objFClass As IFeatureClass
        Dim objFeatureCursor As IFeatureCursor
        Dim objFeature As IFeature
        Dim intField As Integer
        objFClass = GetFeatureClass(aoIWorkspace, objFcInfoTarget, objErrors)
        objFeatureCursor = objFClass.Search(Nothing, True)
        objFeature = objFeatureCursor.NextFeature
        ' The field index is looked up once and then used for every feature in the loop.
        intField = objFClass.Fields.FindField(strField)

        Dim dblArea As Double
        Dim dblValue As Double
        Dim dictValues As Dictionary(Of Integer, MeasureValue)
        dictValues = New Dictionary(Of Integer, MeasureValue)
        Do Until objFeature Is Nothing
            ' Only polygons with a non-null, positive value and a positive area enter the
            ' dictionary. The later division by Measure therefore never divides by zero, and null
            ' or non-positive values contribute nothing.
            If objFeature.Value(intField) IsNot DBNull.Value Then
                dblArea = CType(objFeature.Shape, IArea).Area
                dblValue = CType(objFeature.Value(intField), Double)
                If dblArea > 0 And dblValue > 0 Then
                    ' Keyed by OID so that intersect pieces can find their source polygon;
                    ' MeasureValue keeps the whole polygon's area as Measure and the field value
                    ' as Value1.
                    dictValues.Add(objFeature.OID, New MeasureValue(dblArea, dblValue, 0))
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature
        Loop
#End Region

        Dim objFcInfo1 As clsFeaturePathInfo

        '
        ' Create the intersect layer - Intersecting layer with junction.
        '
        objFcInfo1 = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoTarget.FeatureNameNoSuffix & "_1")
        ' If the intersect fails, nothing is written, the indicator keeps its previous DataValues,
        ' and False is returned.
        If ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoTarget, objFcInfoWatershedWorking, objFcInfo1, objErrors) Then


#Region " Calculate Area"


            lblProgress.Text = "Data Load:  " & objFcInfo1.FeatureNameNoSuffix
            WriteLogMsgDetail(True, "    Date Load:  " & objFcInfo1.FullPathDefaultWorkspace(aoIWorkspace))
            System.Windows.Forms.Application.DoEvents()

            ' The target layer's cursor and class are released before the same variables are
            ' reused for the intersect output.
            Call clsGeneral.ReleaseComObject(objFeatureCursor)
            Call clsGeneral.ReleaseComObject(objFClass)
            objFClass = GetFeatureClass(aoIWorkspace, objFcInfo1, objErrors)
            objFeatureCursor = objFClass.Search(Nothing, True)

            Dim dblValue1 As Double
            Dim intTargetFid As Integer
            Dim intWorkingFid As Integer
            objFeature = objFeatureCursor.NextFeature
            Dim objIndicator As clsIndicator
            objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
            objIndicator.DataValues.Clear()
            Do Until objFeature Is Nothing

                ' Ordinals 2 and 3 are read as the target polygon id and the watershed feature id,
                ' so the intersect output's field order must place them there.
                intTargetFid = CType(objFeature.Value(2), Integer)
                intWorkingFid = CType(objFeature.Value(3), Integer)
                ' Pieces of polygons left out of the dictionary are skipped, as are zero-area
                ' slivers.
                If dictValues.ContainsKey(intTargetFid) Then
                    dblArea = CType(objFeature.Shape, IArea).Area
                    If dblArea > 0 Then
                        Dim objMeasureValue As MeasureValue
                        objMeasureValue = dictValues(intTargetFid)
                        ' The share is proportional to area: a piece covering a quarter of its
                        ' polygon takes a quarter of that polygon's value.
                        dblValue1 = dblArea / objMeasureValue.Measure * objMeasureValue.Value1
                        ' A watershed that receives pieces of several polygons accumulates all of
                        ' their shares.
                        If objIndicator.DataValues.ContainsKey(intWorkingFid) Then
                            objIndicator.DataValues(intWorkingFid) += dblValue1
                        Else
                            objIndicator.DataValues.Add(intWorkingFid, dblValue1)
                        End If
                    End If
                End If

                System.Windows.Forms.Application.DoEvents()
                objFeature = objFeatureCursor.NextFeature
            Loop

            bolReturn = True

#End Region

            Call ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfo1, esriDatasetType.esriDTFeatureClass)

        End If

        ' Releases whichever class and cursor are current: the intersect output on success, or the
        ' target layer when the intersect failed.
        Call clsGeneral.ReleaseComObject(objFeatureCursor)
        Call clsGeneral.ReleaseComObject(objFClass)
        Call clsGeneral.ReleaseComObject(objFeature)

        Return bolReturn

    End Function

    ''' <summary>
    ''' Follows the same steps as PreprocessCalculateWeightedPolygonValue. It builds a dictionary of
    ''' positive values by target OID, intersects the target with the watershed layer, and sums
    ''' area-weighted shares per watershed id into the indicator's DataValues.
    ''' </summary>
    Private Function PreprocessCalculateWeightedPolygonValueSpecial(ByRef aoIWorkspace As IWorkspace, _
              ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
              ByRef objFcInfoTarget As clsFeaturePathInfo, _
              ByRef strField As String, _
              ByRef intCategoryId As Integer, _
              ByRef intIndicatorId As Integer, _
              ByRef objErrors As List(Of clsErrorMsg), _
              ByVal intFieldOid As Integer) As Boolean

        WriteLogMsgDetail(True, "PreprocessCalculateWeightedPolygonValue")
        WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Field = " & strField)
        WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
        WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)

        Dim bolReturn As Boolean
        bolReturn = False

#Region " Create dictionary from target layer"

        lblProgress.Text = "Data Load:  " & objFcInfoTarget.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
        System.Windows.Forms.Application.DoEvents()

        '
        ' Make dictionary from target layer
        '
        Dim objFClass As IFeatureClass
        Dim objFeatureCursor As IFeatureCursor
        Dim objFeature As IFeature
        Dim intField As Integer
        objFClass = GetFeatureClass(aoIWorkspace, objFcInfoTarget, objErrors)
        objFeatureCursor = objFClass.Search(Nothing, True)
        objFeature = objFeatureCursor.NextFeature
        intField = objFClass.Fields.FindField(strField)

        Dim dblArea As Double
        Dim dblValue As Double
        Dim dictValues As Dictionary(Of Integer, MeasureValue)
        dictValues = New Dictionary(Of Integer, MeasureValue)
        Do Until objFeature Is Nothing
            ' Null, zero or negative values and zero-area polygons are left out, so every stored
            ' Measure is positive.
            If objFeature.Value(intField) IsNot DBNull.Value Then
                dblArea = CType(objFeature.Shape, IArea).Area
                dblValue = CType(objFeature.Value(intField), Double)
                If dblArea > 0 And dblValue > 0 Then
                    dictValues.Add(objFeature.OID, New MeasureValue(dblArea, dblValue, 0))
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature
        Loop
#End Region

        Dim objFcInfo1 As clsFeaturePathInfo
        '
        ' Create the intersect layer - Intersecting layer with junction.
        '
        objFcInfo1 = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoTarget.FeatureNameNoSuffix & "_1")
        ' If the intersect fails, the indicator keeps its previous values and the method returns
        ' False.
        If ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoTarget, objFcInfoWatershedWorking, objFcInfo1, objErrors) Then


#Region " Calculate Area"


            '
            ' Calculate the values
            '
            lblProgress.Text = "Data Load:  " & objFcInfo1.FeatureNameNoSuffix
            WriteLogMsgDetail(True, "    Date Load:  " & objFcInfo1.FullPathDefaultWorkspace(aoIWorkspace))
            System.Windows.Forms.Application.DoEvents()

            Call clsGeneral.ReleaseComObject(objFeatureCursor)
            Call clsGeneral.ReleaseComObject(objFClass)
            objFClass = GetFeatureClass(aoIWorkspace, objFcInfo1, objErrors)
            objFeatureCursor = objFClass.Search(Nothing, True)

            Dim dblValue1 As Double
            Dim intTargetFid As Integer
            Dim intWorkingFid As Integer
            objFeature = objFeatureCursor.NextFeature
            Dim objIndicator As clsIndicator
            objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
            objIndicator.DataValues.Clear()
            Do Until objFeature Is Nothing

                ' The target and watershed ids are read by position, so this depends on the
                ' intersect output's field order.
                intTargetFid = CType(objFeature.Value(2), Integer)
                intWorkingFid = CType(objFeature.Value(3), Integer)
                If dictValues.ContainsKey(intTargetFid) Then
                    dblArea = CType(objFeature.Shape, IArea).Area
                    If dblArea > 0 Then
                        Dim objMeasureValue As MeasureValue
                        objMeasureValue = dictValues(intTargetFid)
                        ' This is the area-weighted share: a 200 square-unit piece of a 1000
                        ' square-unit polygon valued 50 yields 10.
                        dblValue1 = dblArea / objMeasureValue.Measure * objMeasureValue.Value1
                        If objIndicator.DataValues.ContainsKey(intWorkingFid) Then
                            objIndicator.DataValues(intWorkingFid) += dblValue1
                        Else
                            objIndicator.DataValues.Add(intWorkingFid, dblValue1)
                        End If
                    End If
                End If

                System.Windows.Forms.Application.DoEvents()
                objFeature = objFeatureCursor.NextFeature
            Loop

            bolReturn = True

#End Region

            ' The temporary intersect layer is removed once its values have been loaded.
            Call ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfo1, esriDatasetType.esriDTFeatureClass)

        End If
        ' Depending on whether the intersect succeeded, these references belong to either the
        ' intersect output or the target layer.
        Call clsGeneral.ReleaseComObject(objFeatureCursor)
        Call clsGeneral.ReleaseComObject(objFClass)
        Call clsGeneral.ReleaseComObject(objFeature)

        Return bolReturn
    End Function
#End Region

End Class
