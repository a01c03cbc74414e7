' Computes per-watershed indicator values from line layers by overlaying them with the watershed
' working polygons through ArcToolbox geoprocessing. Each routine writes intermediate feature
' classes into the workspace, named after the input with a suffix from _1 to _4. It reads them
' back through cursors, builds dictionaries keyed by watershed FID, and stores the final figure in
' an indicator's DataValues under that FID. Every overlay goes through
' ArcToolboxAnalysisIntersect, and callers read its source FIDs by position, so the argument order
' of each call decides which column holds which FID. Any failed step jumps to a Cleanup block that
' deletes the intermediates, releases COM objects and returns False, with details left in
' objErrors.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcCatalog
Imports VB = Microsoft.VisualBasic

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.interop
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalystTools

Imports System.Text
Imports System.Runtime.InteropServices

Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

#Region "Preprocessing Functions"

	''' <summary>
	''' Scores stream length by riparian raster class. The raster becomes polygons, which are
	''' clipped to the project area, then intersected with streams and then with the watershed
	''' polygons. Each watershed gets the length-weighted mean grid_code of its stream pieces.
	''' Returns False if any geoprocessing step fails, and all four intermediates are passed to the
	''' delete calls in either case.
	''' </summary>
	Private Function PreprocessRiparian(ByRef aoIWorkspace As IWorkspace, _
                                        ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                        ByRef objFcInfoInput As clsFeaturePathInfo, _
                                        ByRef objErrors As List(Of clsErrorMsg)) As Boolean

		Dim blnReturn As Boolean
		Dim dblLength As Double
		Dim dblScore As Double
		Dim intGridCodeField As Integer
		Dim intPieceFid As Integer
		Dim intWorkingFid As Integer
		Dim objFcInfoDissolve As clsFeaturePathInfo = Nothing
		Dim objFcInfoIntersect As clsFeaturePathInfo = Nothing
		Dim objFcInfoWatershedWorkingIntersect As clsFeaturePathInfo = Nothing
		Dim objFcInfoWatershedWorkingIntersectTable As clsFeaturePathInfo = Nothing
		Dim objFeatureClass As IFeatureClass = Nothing
		Dim objFeatureCursor As IFeatureCursor = Nothing
		Dim objFeature As IFeature = Nothing
		Dim objIndicator As clsIndicator

		Dim dicWorkingPieces As Dictionary(Of Integer, List(Of MeasureValue))

		WriteLogMsgDetail(True, "PreProcessRiparian")
		WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
		WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoInput.FullPathDefaultWorkspace(aoIWorkspace))


        blnReturn = False
		System.Windows.Forms.Application.DoEvents()
		objFcInfoDissolve = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoInput.FeatureNameNoSuffix & "_1")
		' Converting on the raster Value field yields polygons whose score the load loop below
		' reads by the field name grid_code. FindField returns -1 if that field is absent, so the
		' polygon output must carry it.
		If Not ArcToolboxConversionToolsRasterToPolygon(aoIWorkspace, objFcInfoInput, "Value", objFcInfoDissolve, objErrors) Then GoTo Cleanup
        objFcInfoIntersect = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoInput.FeatureNameNoSuffix & "_2")
        ' Clipping to the layer held under Category01Other.Type02ProjectArea limits scoring to
        ' polygons inside that area before any stream overlay is done.
        If Not ArcToolboxAnalysisClip(aoIWorkspace, objFcInfoDissolve, mobjCategories(1).Indicators(clsIndicator.Indicators.Category01Other.Type02ProjectArea).DefaultFeaturePathInfo, objFcInfoIntersect, objErrors) Then GoTo Cleanup

		'DATA LOADS
		lblProgress.Text = "Data Load:  " & objFcInfoIntersect.FeatureNameNoSuffix
		WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoIntersect.FullPathDefaultWorkspace(aoIWorkspace))
		System.Windows.Forms.Application.DoEvents()
		objFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfoIntersect, objErrors)
		' The cursor is a recycling cursor, so the feature object is reused by each NextFeature
		' call. Values are copied into the dictionary before advancing.
		objFeatureCursor = objFeatureClass.Search(Nothing, True)
		objFeature = objFeatureCursor.NextFeature()
        ' Maps each clipped polygon OID to its score. CInt rounds grid_code to a whole number
        ' before it is stored as Double, and polygons with a null grid_code are left out.
        Dim dicPolygonScores As New Dictionary(Of Integer, Double)
		intGridCodeField = objFeatureClass.Fields.FindField("grid_code")

        Do While Not objFeature Is Nothing
            If Not objFeature.Value(intGridCodeField) Is System.DBNull.Value Then
                dicPolygonScores.Add(objFeature.OID, CInt(objFeature.Value(intGridCodeField)))
            End If
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature()
        Loop

        objFcInfoWatershedWorkingIntersect = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoInput.FeatureNameNoSuffix & "_3")
        ' The clipped polygons are the first input, so each stream piece in _3 carries its source
        ' polygon FID at field 2.
        If Not ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoIntersect, mobjCategories(1).Indicators(clsIndicator.Indicators.Category01Other.Type04Streams).DefaultFeaturePathInfo, objFcInfoWatershedWorkingIntersect, objErrors) _
            Then GoTo Cleanup

        'DATA LOADS
        lblProgress.Text = "Data Load:  " & objFcInfoWatershedWorkingIntersect.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoWatershedWorkingIntersect.FullPathDefaultWorkspace(aoIWorkspace))
        System.Windows.Forms.Application.DoEvents()
        ' Releasing the old cursor and class before reopening on the new layer means the COM
        ' references to _2 are not held while _3 is read.
        clsGeneral.ReleaseComObject(objFeatureCursor)
        clsGeneral.ReleaseComObject(objFeatureClass)
        objFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfoWatershedWorkingIntersect, objErrors)
        objFeatureCursor = objFeatureClass.Search(Nothing, True)
        objFeature = objFeatureCursor.NextFeature()
        ' Maps each stream piece OID in _3 to the score of the polygon it lies in, so the next
        ' intersect can carry the score through FID alone.
        Dim dicResults As New Dictionary(Of Integer, Double)

        Do While Not objFeature Is Nothing

            ' Value(2) is the FID of the clipped polygon this piece came from; every such FID must
            ' be in dicPolygonScores or the lookup throws KeyNotFoundException.
            dicResults.Add(objFeature.OID, dicPolygonScores(objFeature.Value(2)))
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature()
        Loop

        ' The second overlay splits the scored stream pieces by watershed. _3 is the first input,
        ' so its piece FID lands at field 2 and the watershed FID at field 3.
        objFcInfoWatershedWorkingIntersectTable = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoInput.FeatureNameNoSuffix & "_4")
        'GeoProcess - Intersect
        If Not ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoWatershedWorkingIntersect, objFcInfoWatershedWorking, objFcInfoWatershedWorkingIntersectTable, objErrors) _
            Then GoTo Cleanup
        'DATA LOADS
        lblProgress.Text = "Data Load:  " & objFcInfoWatershedWorkingIntersectTable.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoWatershedWorkingIntersectTable.FullPathDefaultWorkspace(aoIWorkspace))
        System.Windows.Forms.Application.DoEvents()
        clsGeneral.ReleaseComObject(objFeatureCursor)
        clsGeneral.ReleaseComObject(objFeatureClass)
        objFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfoWatershedWorkingIntersectTable, objErrors)
        objFeatureCursor = objFeatureClass.Search(Nothing, True)
        objFeature = objFeatureCursor.NextFeature()
        dicWorkingPieces = New Dictionary(Of Integer, List(Of MeasureValue))

        Do While Not objFeature Is Nothing
            ' Here intPieceFid holds the FID of the piece in the _3 layer and intWorkingFid the FID
            ' of the watershed feature, both from the intersect's ONLY_FID columns.
            intPieceFid = objFeature.Value(2)
            intWorkingFid = objFeature.Value(3)
            ' Every piece FID here comes from _3, and every _3 OID was added to dicResults above,
            ' so this lookup finds a score.
            dblScore = dicResults(intPieceFid)
            ' Length is in the units of the _4 layer. It is used only as a weight, so the units
            ' cancel in the ratio computed below.
            dblLength = DirectCast(objFeature.Shape, ICurve).Length

            If Not dicWorkingPieces.ContainsKey(intWorkingFid) Then
                dicWorkingPieces.Add(intWorkingFid, New List(Of MeasureValue))
            End If

            ' Measure holds the piece length and Value1 the score; Value2 is not used by this
            ' routine.
            dicWorkingPieces(intWorkingFid).Add(New MeasureValue(dblLength, dblScore, 0))

            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature()
        Loop

        ' The indicator is fetched by its category and type, and entries are added keyed by
        ' watershed FID without clearing DataValues first.
        objIndicator = clsIndicator.GetIndicator(mobjCategories, clsIndicator.Indicators.Category03WatershedHealth.Type05PercentofStreamMileswithRiparianBuffer)
        ' Only watersheds that received at least one stream piece appear in dicWorkingPieces, so
        ' watersheds without streams get no entry.
        For Each intWorkingFid In dicWorkingPieces.Keys
            Dim dblTotalLength As Double = 0
            Dim dblScoreSum As Double = 0


            ' The first pass totals the length, and the second weights each score by its piece's
            ' share of that total. Example: lengths 300 and 100 with scores 2 and 4 give 0.75*2 +
            ' 0.25*4 = 2.5. If every piece has zero length, the division is 0/0 and the value is
            ' NaN.
            For Each oMeasureValue In dicWorkingPieces(intWorkingFid)
                dblTotalLength += oMeasureValue.Measure
            Next
            dblScoreSum = 0
            For Each oMeasureValue In dicWorkingPieces(intWorkingFid)
                dblScoreSum += oMeasureValue.Measure / dblTotalLength * oMeasureValue.Value1
            Next
            objIndicator.DataValues.Add(intWorkingFid, dblScoreSum)
        Next


        blnReturn = True
        'clean up
Cleanup:
		' Reached both on success and on every GoTo, so the delete is called for all four
		' intermediates whichever step failed.
		ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoDissolve, esriDatasetType.esriDTFeatureClass)
		ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoIntersect, esriDatasetType.esriDTFeatureClass)


        ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoWatershedWorkingIntersect, esriDatasetType.esriDTFeatureClass)
        ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoWatershedWorkingIntersectTable, esriDatasetType.esriDTFeatureClass)

		clsGeneral.ReleaseComObject(objFeatureCursor)
		clsGeneral.ReleaseComObject(objFeatureClass)
		clsGeneral.ReleaseComObject(objFeature)

		PreprocessRiparian = blnReturn
	End Function
	''' <summary>
	''' Totals, per watershed, the length of target lines lying within it, converted to feet. The
	''' result is stored in the indicator chosen by intCategoryId and intIndicatorId, and watersheds
	''' without target lines get no entry.
	''' </summary>
	Private Function PreprocessCalculateLinearLengthInFeet(ByRef aoIWorkspace As IWorkspace, _
                                                           ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                                           ByRef objFcInfoTarget As clsFeaturePathInfo, _
                                                           ByRef intCategoryId As Integer, _
                                                           ByRef intIndicatorId As Integer, _
                                                           ByRef objErrors As List(Of clsErrorMsg)) As Boolean
		Dim blnReturn As Boolean = False
		Dim objFeatureClass As IFeatureClass = Nothing
		Dim objFeatureCursor As IFeatureCursor = Nothing
		Dim objFeature As IFeature = Nothing
		Dim objFcIntersect As clsFeaturePathInfo
		Dim sngDistance As Double
		Dim intWorkingFid As Integer
		Dim objIndicator As clsIndicator
		Dim dicIntersectValues As Dictionary(Of Integer, Double)

		WriteLogMsgDetail(True, "PreprocessCalculateLinearLengthInFeet")
		WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
		WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
		WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
		WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)

        objFcIntersect = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoTarget.FeatureNameNoSuffix & "_1")

        ' The watershed working layer is the first input, so field 2 of each output piece holds
        ' the watershed FID.
        If Not ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoWatershedWorking, objFcInfoTarget, objFcIntersect, objErrors) Then GoTo Cleanup

        'DATA LOADS
        lblProgress.Text = "Data Load:  " & objFcIntersect.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcIntersect.FullPathDefaultWorkspace(aoIWorkspace))
        System.Windows.Forms.Application.DoEvents()
        objFeatureClass = GetFeatureClass(aoIWorkspace, objFcIntersect, objErrors)
        objFeatureCursor = objFeatureClass.Search(Nothing, True)
        objFeature = objFeatureCursor.NextFeature()
        dicIntersectValues = New Dictionary(Of Integer, Double)

        Do While Not objFeature Is Nothing
            intWorkingFid = objFeature.Value(2)
            ' A target line that crosses several watersheds is split by the intersect, and each
            ' piece adds to its own watershed's total.
            If dicIntersectValues.ContainsKey(intWorkingFid) Then
                dicIntersectValues(intWorkingFid) += DirectCast(objFeature.Shape, ICurve).Length
            Else
                dicIntersectValues.Add(intWorkingFid, DirectCast(objFeature.Shape, ICurve).Length)
            End If
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature()
        Loop

        ' Clearing DataValues first makes a rerun replace, rather than add to, earlier values for
        ' this indicator.
        objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
        objIndicator.DataValues.Clear()

        For Each intWorkingFid In dicIntersectValues.Keys
            sngDistance = dicIntersectValues(intWorkingFid)
            ' Conversion is done once per watershed total, after summing in native units.
            ' ConvertToFeet is handed the intersect feature class, which is the layer the lengths
            ' were measured in.
            sngDistance = ConvertToFeet(objFeatureClass, sngDistance)
            objIndicator.DataValues.Add(intWorkingFid, sngDistance)
        Next

        blnReturn = True


        'clean up
Cleanup:
        ArcToolboxDataManagementDelete(aoIWorkspace, objFcIntersect, esriDatasetType.esriDTFeatureClass)


		clsGeneral.ReleaseComObject(objFeatureCursor)
		clsGeneral.ReleaseComObject(objFeatureClass)
		clsGeneral.ReleaseComObject(objFeature)

		PreprocessCalculateLinearLengthInFeet = blnReturn
	End Function
	''' <summary>
	''' Computes, per watershed, the share of target-line length whose strField equals one of
	''' strValues, out of all target-line length in that watershed. Example: 2.0 units of line in a
	''' watershed, of which 0.5 matches, gives 0.25. A watershed with lines but none matching gets
	''' 0.
	''' </summary>
	Private Function PreprocessCalculateLinearVal1VsTotal(ByRef aoIWorkspace As IWorkspace, _
                                                          ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                                          ByRef objFcInfoTarget As clsFeaturePathInfo, _
                                                          ByRef strField As String, _
                                                          ByRef strValues() As String, _
                                                          ByRef intCategoryId As Integer, _
                                                          ByRef intIndicatorId As Integer, _
                                                          ByRef objErrors As List(Of clsErrorMsg)) As Boolean
		Dim blnReturn As Boolean
		Dim strValue As String
		Dim objFeatureClass As IFeatureClass
		Dim objFeatureCursor As IFeatureCursor
		Dim objFeature As IFeature
		Dim objQueryFilter As IQueryFilter
		Dim objFcIntersect As clsFeaturePathInfo
		Dim intWorkingFid As Integer
		Dim intTargetFid As Integer
		Dim objIndicator As clsIndicator
		Dim objFids As System.Collections.Generic.List(Of Integer)
		Dim dicIntersectValuesTotal As Dictionary(Of Integer, Double)
		Dim dicIntersectValues As Dictionary(Of Integer, Double)
		Dim sbWhere As System.Text.StringBuilder

		WriteLogMsgDetail(True, "PreprocessCalculateLinearVal1VsTotal")
		WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
		WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
		WriteLogMsgDetail(True, "        ValueList = " & String.Join(", ", strValues))
		WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
		WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)
		blnReturn = False


        ' Builds an OR list of string equalities with single quotes doubled. For example, field
        ' TYPE with values A and B's gives TYPE = 'A' OR TYPE = 'B''s'. Each value is always
        ' written as a quoted literal.
        sbWhere = New System.Text.StringBuilder()
        For Each strValue In strValues
            If sbWhere.Length > 0 Then sbWhere.Append(" OR ")
            sbWhere.Append(strField & " = '" & Replace(strValue, "'", "''") & "'")
        Next
        objQueryFilter = New QueryFilterClass
        objQueryFilter.WhereClause = sbWhere.ToString()

        lblProgress.Text = "Data Load:  " & objFcInfoTarget.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
        System.Windows.Forms.Application.DoEvents()
        objFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfoTarget, objErrors)

        ' This filtered search only collects the OIDs of matching target features. Their lengths
        ' come later from the intersect, matched by target FID.
        objFeatureCursor = objFeatureClass.Search(objQueryFilter, True)
        objFeature = objFeatureCursor.NextFeature()
        objFids = New System.Collections.Generic.List(Of Integer)

        Do While Not objFeature Is Nothing
            objFids.Add(objFeature.OID)
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature()
        Loop

        'Intersect
        objFcIntersect = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoTarget.FeatureNameNoSuffix & "_1")
        ' Watershed first and target second, so each piece has the watershed FID at field 2 and
        ' the target FID at field 3.
        If Not ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoWatershedWorking, objFcInfoTarget, objFcIntersect, objErrors) Then GoTo Cleanup

        'DATA LOADS
        lblProgress.Text = "Data Load:  " & objFcIntersect.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Date Load:  " & objFcIntersect.FullPathDefaultWorkspace(aoIWorkspace))
        System.Windows.Forms.Application.DoEvents()
        ' Releases the filtered cursor and class on the target layer before reopening on the
        ' intersect output.
        clsGeneral.ReleaseComObject(objFeatureCursor)
        clsGeneral.ReleaseComObject(objFeatureClass)
        objFeatureClass = GetFeatureClass(aoIWorkspace, objFcIntersect, objErrors)
        objFeatureCursor = objFeatureClass.Search(Nothing, True)
        objFeature = objFeatureCursor.NextFeature()
        dicIntersectValuesTotal = New Dictionary(Of Integer, Double)
        dicIntersectValues = New Dictionary(Of Integer, Double)

        Do While Not objFeature Is Nothing
            intWorkingFid = objFeature.Value(2)
            intTargetFid = objFeature.Value(3)
            ' Only pieces from selected target features add to the numerator, but every piece adds
            ' to the total, so each ratio falls between 0 and 1.
            If objFids.Contains(intTargetFid) Then
                If dicIntersectValues.ContainsKey(intWorkingFid) Then
                    dicIntersectValues(intWorkingFid) += DirectCast(objFeature.Shape, ICurve).Length
                Else
                    dicIntersectValues.Add(intWorkingFid, DirectCast(objFeature.Shape, ICurve).Length)
                End If
            End If
            If dicIntersectValuesTotal.ContainsKey(intWorkingFid) Then
                dicIntersectValuesTotal(intWorkingFid) += DirectCast(objFeature.Shape, ICurve).Length
            Else
                dicIntersectValuesTotal.Add(intWorkingFid, DirectCast(objFeature.Shape, ICurve).Length)
            End If
            System.Windows.Forms.Application.DoEvents()
            objFeature = objFeatureCursor.NextFeature()
        Loop
        objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
        objIndicator.DataValues.Clear()

        ' Iterating over the totals keeps watersheds that have lines but no matches, giving them 0
        ' instead of leaving them out.
        For Each intWorkingFid In dicIntersectValuesTotal.Keys
            If Not dicIntersectValues.ContainsKey(intWorkingFid) Then
                objIndicator.DataValues.Add(intWorkingFid, 0)
            Else
                objIndicator.DataValues.Add(intWorkingFid, dicIntersectValues(intWorkingFid) / dicIntersectValuesTotal(intWorkingFid))
            End If
        Next

        blnReturn = True

        'clean up
Cleanup:
        clsGeneral.ReleaseComObject(objFeatureCursor)
        clsGeneral.ReleaseComObject(objFeatureClass)
        ArcToolboxDataManagementDelete(aoIWorkspace, objFcIntersect, esriDatasetType.esriDTFeatureClass)

		PreprocessCalculateLinearVal1VsTotal = blnReturn
	End Function
	''' <summary>
	''' Apportions two numeric attributes of target lines to watersheds by length, then stores
	''' Value1 / (Value1 + Value2) per watershed. Example: a 1000-long line with values 40 and 60,
	''' of which 250 lies in a watershed, adds 10 and 15 there. With no other pieces, the result is
	''' 10 / 25 = 0.4.
	''' </summary>
	Private Function PreprocessCalculateLinearVal1VsVal2(ByRef aoIWorkspace As IWorkspace, _
                                                         ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                                         ByRef objFcInfoTarget As clsFeaturePathInfo, _
                                                         ByRef strField1 As String, _
                                                         ByRef strField2 As String, _
                                                         ByRef intCategoryId As Integer, _
                                                         ByRef intIndicatorId As Integer, _
                                                         ByRef objErrors As List(Of clsErrorMsg)) As Boolean
		Dim blnReturn As Boolean
		Dim objFeatureClass As IFeatureClass
		Dim objFeatureCursor As IFeatureCursor
		Dim objFeature As IFeature
		Dim objFcIntersect As clsFeaturePathInfo
		Dim sngLength As Double
		Dim sngValue1 As Double
		Dim sngValue2 As Double
		Dim intWorkingFid As Integer
		Dim intTargetFid As Integer
		Dim objIndicator As clsIndicator
		Dim intField1Index As Integer
		Dim intField2Index As Integer
		Dim dicTarget As Dictionary(Of Integer, MeasureValue)
		Dim oMeasureValue As MeasureValue
		Dim dicResults As Dictionary(Of Integer, MeasureValue)

		WriteLogMsgDetail(True, "PreprocessCalculateLinearVal1VsVal2")
        WriteLogMsgDetail(True, "        Watershed Working Layer = " & objFcInfoWatershedWorking.FullPathDefaultWorkspace(aoIWorkspace))
        WriteLogMsgDetail(True, "        Target Layer = " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
		WriteLogMsgDetail(True, "        Field1 = " & strField1)
		WriteLogMsgDetail(True, "        Field2 = " & strField2)
		WriteLogMsgDetail(True, "        CategoryId = " & intCategoryId)
		WriteLogMsgDetail(True, "        IndicatorId = " & intIndicatorId)
		lblProgress.Text = "Data Load:  " & objFcInfoTarget.FeatureNameNoSuffix
		WriteLogMsgDetail(True, "    Date Load:  " & objFcInfoTarget.FullPathDefaultWorkspace(aoIWorkspace))
		System.Windows.Forms.Application.DoEvents()

		blnReturn = False
		objFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfoTarget, objErrors)
		objFeatureCursor = objFeatureClass.Search(Nothing, True)
		objFeature = objFeatureCursor.NextFeature()
        dicTarget = New Dictionary(Of Integer, MeasureValue)
		' Both fields must exist on the target class, since a -1 index from FindField would make
		' the Value reads below fail.
		intField1Index = objFeatureClass.FindField(strField1)
		intField2Index = objFeatureClass.FindField(strField2)

		Do While Not objFeature Is Nothing
			' A null attribute counts as 0 toward its sum.
			sngValue1 = 0
			If Not objFeature.Value(intField1Index) Is System.DBNull.Value Then sngValue1 = CDbl(objFeature.Value(intField1Index))
			sngValue2 = 0
			If Not objFeature.Value(intField2Index) Is System.DBNull.Value Then sngValue2 = CDbl(objFeature.Value(intField2Index))
			sngLength = DirectCast(objFeature.Shape, ICurve).Length
            ' Keeps each target feature's full length, which later serves as the denominator when
            ' the pieces the intersect cuts from it are prorated.
            dicTarget.Add(objFeature.OID, New MeasureValue(sngLength, sngValue1, sngValue2))

			System.Windows.Forms.Application.DoEvents()
			objFeature = objFeatureCursor.NextFeature()
		Loop

		objFcIntersect = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoTarget.FeatureNameNoSuffix & "_1")
		If Not ArcToolboxAnalysisIntersect(aoIWorkspace, objFcInfoWatershedWorking, objFcInfoTarget, objFcIntersect, objErrors) Then GoTo Cleanup

		'DATA LOADS
		lblProgress.Text = "Data Load:  " & objFcIntersect.FeatureNameNoSuffix
		WriteLogMsgDetail(True, "    Date Load:  " & objFcIntersect.FullPathDefaultWorkspace(aoIWorkspace))
		System.Windows.Forms.Application.DoEvents()
		clsGeneral.ReleaseComObject(objFeatureCursor)
		clsGeneral.ReleaseComObject(objFeatureClass)
		objFeatureClass = GetFeatureClass(aoIWorkspace, objFcIntersect, objErrors)
		objFeatureCursor = objFeatureClass.Search(Nothing, True)
		objFeature = objFeatureCursor.NextFeature()
		dicResults = New Dictionary(Of Integer, MeasureValue)

		Do While Not objFeature Is Nothing
			' intWorkingFid holds the watershed FID and intTargetFid the target feature FID, from the
			' ONLY_FID columns.
			intWorkingFid = objFeature.Value(2)
			intTargetFid = objFeature.Value(3)
			sngLength = DirectCast(objFeature.Shape, ICurve).Length
            ' Pieces are matched back to their target feature by FID to recover its full length
            ' and attribute values.
            If dicTarget.ContainsKey(intTargetFid) Then
                oMeasureValue = dicTarget(intTargetFid)
                ' Each value is scaled by piece length over full feature length; a zero-length
                ' target feature would divide by zero here.
                sngValue1 = sngLength / oMeasureValue.Measure * oMeasureValue.Value1
                sngValue2 = sngLength / oMeasureValue.Measure * oMeasureValue.Value2
                If dicResults.ContainsKey(intWorkingFid) Then
                    ' The += updates the stored object in place, which works because MeasureValue
                    ' is a reference type. Measure stays 0 and is not used in the result.
                    dicResults(intWorkingFid).Value1 += sngValue1
                    dicResults(intWorkingFid).Value2 += sngValue2
                Else
                    dicResults.Add(intWorkingFid, New MeasureValue(0, sngValue1, sngValue2))
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
			objFeature = objFeatureCursor.NextFeature()
		Loop
        objIndicator = mobjCategories(intCategoryId).Indicators(intIndicatorId)
        objIndicator.DataValues.Clear()
        For Each intWorkingFid In dicResults.Keys
            ' When both sums are 0 the division gives NaN. Only watersheds crossed by target lines
            ' receive an entry.
            sngValue1 = dicResults(intWorkingFid).Value1 / (dicResults(intWorkingFid).Value1 + dicResults(intWorkingFid).Value2)
            objIndicator.DataValues.Add(intWorkingFid, sngValue1)
        Next


        blnReturn = True

        'clean up
Cleanup:

        clsGeneral.ReleaseComObject(objFeatureCursor)
        clsGeneral.ReleaseComObject(objFeatureClass)
        ArcToolboxDataManagementDelete(aoIWorkspace, objFcIntersect, esriDatasetType.esriDTFeatureClass)

		PreprocessCalculateLinearVal1VsVal2 = blnReturn
    End Function
    ''' <summary>
    ''' Runs the ArcToolbox Intersect tool on two inputs into objFcInfoOut and returns whether it
    ''' succeeded. On failure it prepends a message naming both inputs to objErrors.
    ''' </summary>
    Private Function ArcToolboxAnalysisIntersect(ByRef aoIWorkspace As IWorkspace, ByRef objFcInfoIn1 As clsFeaturePathInfo, ByRef objFcInfoIn2 As clsFeaturePathInfo, ByRef objFcInfoOut As clsFeaturePathInfo, ByRef objErrors As List(Of clsErrorMsg)) As Boolean

        Dim blnReturn As Boolean = False
        Dim apIntersect As ESRI.ArcGIS.AnalysisTools.Intersect

        lblProgress.Text = "Intersect:  " & objFcInfoIn1.FeatureNameNoSuffix & " - " & objFcInfoIn2.FeatureNameNoSuffix
        WriteLogMsgDetail(True, "    Intersect:  " & objFcInfoIn1.FullPathDefaultWorkspace(aoIWorkspace) & " - " & objFcInfoIn2.FullPathDefaultWorkspace(aoIWorkspace))

        System.Windows.Forms.Application.DoEvents()
        apIntersect = New ESRI.ArcGIS.AnalysisTools.Intersect
        With apIntersect
            ' Each path is wrapped in double quotes and the two are joined with a semicolon to
            ' form the tool's value list. Their order sets which source FID column comes first in
            ' the output.
            .in_features = """" & objFcInfoIn1.FullPathDefaultWorkspace(aoIWorkspace) & """;""" & objFcInfoIn2.FullPathDefaultWorkspace(aoIWorkspace) & """"
            ' ONLY_FID keeps just the source FID of each input as attributes, which is what lets
            ' callers read the two FIDs by position at fields 2 and 3.
            .join_attributes = "ONLY_FID"
            .out_feature_class = objFcInfoOut.FullPathDefaultWorkspace(aoIWorkspace)
            ' INPUT gives the output the lowest geometry dimension among the inputs, so lines
            ' overlaid with polygons come back as lines, which callers cast to ICurve.
            .output_type = "INPUT"
        End With
        blnReturn = ArcToolboxRunGeoProcessor(aoIWorkspace, apIntersect, objErrors, False)

        If Not blnReturn Then
            PrependError(objErrors, 2, "Error intersecting " & objFcInfoIn1.FullPathDefaultWorkspace(aoIWorkspace) & " with " & objFcInfoIn2.FullPathDefaultWorkspace(aoIWorkspace))
        End If

ExitCleanup:
        ArcToolboxAnalysisIntersect = blnReturn
    End Function
#End Region

End Class
