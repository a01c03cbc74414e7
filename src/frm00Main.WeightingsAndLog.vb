' Holds the weighting, logging, input-checking and table-loading code of the main form, working on
' shared form state: mobjCategories for indicators, mobjGrids for one indicator grid per category,
' the category weight text boxes, and mobjTextWriterDetail for the detail log. The Populate
' methods read the configuration geodatabase to fill the weighting and analysis-area combos and
' each indicator's DefaultFeaturePathInfo. PopulateDefaultFeatureClasses must run before
' CheckFields and GetWorkingWatershedFeatureClass, because both read those default paths.
' LoadDefaultWeightings fills the live and default weights, and the Calculate methods total them
' and bold the ones that differ from their defaults. In every grid the last row holds the total,
' so indicator rows run from 0 to RowCount - 2.
#Region "Imports"
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.esriSystem.esriSRFaultToleranceEnum
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.DataManagementTools

#End Region
Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks up a raster layer in the focus map by name, ignoring case. The loop does not stop at a
    ''' match, so if several raster layers share the name the last one is returned; Nothing is
    ''' returned when there is no map or no match.
    ''' </summary>
    Private Function FindRasterLayer(ByRef strFullName As String) As IRasterLayer
        Dim lngIndex As Integer
        Dim objLayer As IRasterLayer
        Dim objReturn As IRasterLayer = Nothing
        Dim objMap As IMap = MiraTro.GetFocusMap
        If Not objMap Is Nothing Then
            If objMap.LayerCount > 0 Then
                For lngIndex = 0 To objMap.LayerCount - 1
                    If TypeOf objMap.Layer(lngIndex) Is IRasterLayer Then
                        objLayer = objMap.Layer(lngIndex)
                        ' String.Compare with ignoreCase True, so "Impervious" matches
                        ' "IMPERVIOUS".
                        If String.Compare(strFullName, objLayer.Name, True) = 0 Then
                            objReturn = objLayer
                        End If
                    End If
                Next
            End If
        End If
        Return objReturn
    End Function

    ''' <summary>
    ''' Writes a line to the detail log while one is open, after the time when blnWriteTime is set.
    ''' </summary>
    Private Sub WriteLogMsgDetail(ByVal blnWriteTime As Boolean, ByRef strMsg As String)
        If mobjTextWriterDetail Is Nothing Then Exit Sub
        ' The timestamp uses the 24-hour clock and is followed by two spaces, so timed lines line
        ' up in the log.
        If blnWriteTime Then mobjTextWriterDetail.Write(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  ")
        mobjTextWriterDetail.WriteLine(strMsg)
    End Sub

    ''' <summary>
    ''' Opens the detail log in the folder that holds the geodatabase, named after the results
    ''' feature class, e.g. "D:\gis\RESULTS.log" for "D:\gis\dst.gdb\RESULTS".
    ''' </summary>
    Private Sub OpenLogDetail()
        Dim objFcInfo As New clsFeaturePathInfo(txtResultsLocation.Tag.ToString)
        ' The results Tag holds a full feature class path; its RootPath is the geodatabase, and
        ' taking RootPath of that again gives the folder that contains the geodatabase.
        Dim strFolder As String = New clsFeaturePathInfo(objFcInfo.RootPath).RootPath

        ' Append is False, so each run overwrites any earlier log of the same name; the writer
        ' stays open until CloseLogDetail, and WriteLogMsgDetail does nothing before it is opened.
        mobjTextWriterDetail = New StreamWriter(strFolder & "\" & objFcInfo.FeatureNameNoSuffix & ".log", False)
        Call WriteLogMsgDetail(True, MiraTro.ApplicationTitle & " analysis of " & objFcInfo.FullPath)
    End Sub

    Private Sub WriteLogMsgIndicator(ByRef grdX As DataGridView, ByRef strIndicator As String)
    End Sub

    Private Sub CloseLogDetail()
        ' Safe to call when no log was opened; clearing the field afterwards makes later
        ' WriteLogMsgDetail calls no-ops.
        If mobjTextWriterDetail Is Nothing Then Exit Sub
        mobjTextWriterDetail.Close()
        mobjTextWriterDetail = Nothing
    End Sub

    ''' <summary>
    ''' Checks every input the analysis will read and collects one message per problem. objErrors is
    ''' replaced with a new list, and the caller sees it because it is passed ByRef. Returns True
    ''' only when nothing was added.
    ''' </summary>
    Private Function CheckFields(ByRef aoIWorkspace As IWorkspace, ByRef objErrors As List(Of clsErrorMsg)) As Boolean
        Dim dblWeight As Double, intCategoryId As Integer, intIndicatorId As Integer
        objErrors = New List(Of clsErrorMsg)
        Dim objIndicator As clsIndicator

        ' The watershed check uses the feature class chosen in the analysis-area combo, so an item
        ' must be selected before this runs.
        objIndicator = mobjCategories.Item(1).Indicators.Item(clsIndicator.Indicators.Category01Other.Type01Watershed)
        CheckFeatureClass(aoIWorkspace, objErrors, objIndicator, CType(cboFeatureLayerAnalysisArea.SelectedItem, clsComboLayerItem).FcInfoFeature)

        ' Project area and population are checked against the default paths set by
        ' PopulateDefaultFeatureClasses.
        objIndicator = mobjCategories.Item(1).Indicators.Item(clsIndicator.Indicators.Category01Other.Type02ProjectArea)
        CheckFeatureClass(aoIWorkspace, objErrors, objIndicator, objIndicator.DefaultFeaturePathInfo)

        objIndicator = mobjCategories.Item(1).Indicators.Item(clsIndicator.Indicators.Category01Other.Type03Population)
        CheckFeatureClass(aoIWorkspace, objErrors, objIndicator, objIndicator.DefaultFeaturePathInfo)

        Dim objGrid As DataGridView
        For Each objGrid In mobjGrids
            ' Only categories with a positive weight are checked, so a category set to 0 may leave
            ' its layers unset without raising errors.
            dblWeight = GetIndicatorCategoryWeight(objGrid, 0)
            If dblWeight > 0 Then
                ' loop through the indicator grid
                For lngIndex As Integer = 0 To objGrid.RowCount - 2
                    ' Inside a checked category, a row with weight 0 is skipped. A row with a
                    ' positive weight needs a layer, and its fields are checked only when the
                    ' indicator is a feature layer, not a raster.
                    If DatagridCellValueDouble(objGrid, lngIndex, DatagridColumns.Col03Weight) > 0 Then
                        If Not DatagridCellHasData(objGrid, lngIndex, DatagridColumns.Col05Layer) Then
                            Me.AddError(objErrors, 1, objGrid.Item(DatagridColumns.Col02IndicatorName, lngIndex).Value.ToString & ":  Layer not specified")
                        Else
                            ' The category and indicator ids are read from the row's hidden id
                            ' columns so the matching clsIndicator, with its required field list,
                            ' can be found.
                            intCategoryId = CInt(objGrid.Item(DatagridColumns.Col00CategoryId, lngIndex).Value)
                            intIndicatorId = CInt(objGrid.Item(DatagridColumns.Col01IndicatorId, lngIndex).Value)
                            objIndicator = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId)
                            If objIndicator.LayerType = clsIndicator.enuLayerType.Feature Then
                                CheckFeatureClass(aoIWorkspace, objErrors, objIndicator, New clsFeaturePathInfo(objGrid(DatagridColumns.Col05Layer, lngIndex).Value.ToString))
                            End If
                        End If
                    End If
                Next
            End If
        Next
        Return objErrors.Count = 0
    End Function

    ''' <summary>
    ''' Adds at most one error per feature class. If the class cannot be opened, that error is added
    ''' and no fields are checked. Otherwise all missing fields from the indicator's Fields list are
    ''' gathered into one message, e.g. "Roads:  Missing fields - Lanes, Surface".
    ''' </summary>
    Private Sub CheckFeatureClass(ByRef aoIWorkspace As IWorkspace, ByRef objErrors As List(Of clsErrorMsg), ByRef objIndicator As clsIndicator, ByRef objFcInfo As clsFeaturePathInfo)
        Dim objFc As IFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfo, objErrors)
        If objFc Is Nothing Then
            AddError(objErrors, 1, objFcInfo.FeatureNameNoSuffix & ":  Feature class not found in geodatabase")
        Else
            If Not objIndicator.Fields Is Nothing Then
                Dim blnFirst As Boolean = True
                Dim strError As String = ""
                Dim strField As String
                ' FindField returns -1 for a name the class does not have; blnFirst decides
                ' whether the message starts or a comma is appended.
                For Each strField In objIndicator.Fields
                    If objFc.FindField(strField) < 0 Then
                        If blnFirst Then
                            strError = objFcInfo.FeatureNameNoSuffix & ":  Missing fields - " & strField
                            blnFirst = False
                        Else
                            strError = strError & ", " & strField
                        End If
                    End If
                Next

                ' blnFirst is still True only when every field was found.
                If Not blnFirst Then AddError(objErrors, 1, strError)
            End If
        End If
        ReleaseComObject(objFc)
    End Sub

    ''' <summary>
    ''' Sets live and default weights for the three categories and every indicator row. Weighting 1
    ''' is an even split computed here. A higher id is read from the CategoryWeighting and
    ''' IndicatorWeighting tables of the file geodatabase at strDb, filtered by WeightingId. An id
    ''' below 1, or a folder that does not exist, changes nothing.
    ''' </summary>
    Private Sub LoadDefaultWeightings(ByRef strDb As String, ByRef intWeightingId As Integer)
        Dim objWorkspace As IWorkspace = Nothing
        Dim objTable As ITable = Nothing
        Dim objCursor As ICursor = Nothing
        Dim objQueryFilter As IQueryFilter = Nothing
        Dim objRow As IRow = Nothing
        Dim dblWeight As Double
        Dim objWeights As Dictionary(Of Integer, Double)
        Dim intCategoryId As Integer, intIndicatorId As Integer, lngIndex As Integer
        Dim lngIdxCategory As Integer, lngIdxIndicator As Integer, lngIdxWeighting As Integer
        Dim grdX As DataGridView

        If intWeightingId = 1 Then
            ' Example: 100 / 3 = 33.33, rounded to 33.3 for flooding and watershed health; water
            ' quality gets the remainder, 100 - 66.6 = 33.4, so the three still add up to 100.
            dblWeight = Math.Round(100 / 3, 1)
            ' these do not need updating: This would be a temporary setting of the weights
            ' They still need to be able to be changed by the user
            txtCategoryWeightingFactorFlooding.Text = dblWeight.ToString("N1")
            MiraTro.SetDefaultCategoryWeight(2, dblWeight)
            txtCategoryWeightingFactorFloodingDefault.Text = txtCategoryWeightingFactorFlooding.Text
            txtCategoryWeightingFactorWatershedHealth.Text = dblWeight.ToString("N1")
            MiraTro.SetDefaultCategoryWeight(3, dblWeight)
            txtCategoryWeightingFactorWatershedHealthDefault.Text = txtCategoryWeightingFactorWatershedHealth.Text
            txtCategoryWeightingFactorWaterQuality.Text = (100 - dblWeight * 2).ToString("N1")
            MiraTro.SetDefaultCategoryWeight(4, 100 - dblWeight * 2)
            txtCategoryWeightingFactorWaterQualityDefault.Text = txtCategoryWeightingFactorWaterQuality.Text
            For Each grdX In mobjGrids
                ' Each grid has RowCount - 1 indicator rows because the last row is the total.
                ' With RowCount 4 there are 3 indicators, each getting Math.Round(100 / 3, 1) =
                ' 33.3.
                dblWeight = Math.Round(100 / (grdX.RowCount - 1), 1)
                For lngIndex = 0 To grdX.RowCount - 2
                    intCategoryId = CInt(grdX(DatagridColumns.Col00CategoryId, lngIndex).Value)
                    intIndicatorId = CInt(grdX(DatagridColumns.Col01IndicatorId, lngIndex).Value)
                    ' Every indicator row except the last gets the rounded share. The last
                    ' indicator row gets what is left, so the grid total is 100; continuing the
                    ' example, 100 - 33.3 * 2 = 33.4. With a single indicator row, that row takes
                    ' the Else branch and gets 100.
                    If lngIndex < grdX.RowCount - 2 Then
                        grdX(DatagridColumns.Col03Weight, lngIndex).Value = dblWeight
                        grdX(DatagridColumns.Col04DefaultWeight, lngIndex).Value = Math.Round(dblWeight, 1)
                        MiraTro.SetDefaultIndicatorWeight(intCategoryId, intIndicatorId, dblWeight)
                    Else
                        grdX(DatagridColumns.Col03Weight, lngIndex).Value = 100 - dblWeight * (grdX.RowCount - 2)
                        grdX(DatagridColumns.Col04DefaultWeight, lngIndex).Value = grdX(DatagridColumns.Col03Weight, lngIndex).Value
                        MiraTro.SetDefaultIndicatorWeight(intCategoryId, intIndicatorId, 100 - dblWeight * (grdX.RowCount - 2))
                    End If
                Next
            Next
        ElseIf intWeightingId > 1 Then
            If Directory.Exists(strDb) Then
                objWorkspace = clsDbFunctions.GetFileWorkspace(strDb)
                objQueryFilter = New QueryFilter
                ' The same filter is reused for both tables, so each table must have a WeightingId
                ' field.
                objQueryFilter.WhereClause = "WeightingId = " & intWeightingId.ToString

                objWeights = New Dictionary(Of Integer, Double)
                objTable = clsDbFunctions.FindTableName(objWorkspace, "CategoryWeighting", False)
                If Not objTable Is Nothing Then
                    lngIdxCategory = objTable.FindField("CategoryId")
                    lngIdxWeighting = objTable.FindField("WeightingValue")

                    ' A recycling cursor reuses the row object, so values are copied out of each
                    ' row before NextRow is called.
                    objCursor = objTable.Search(objQueryFilter, True)
                    objRow = objCursor.NextRow
                    While Not objRow Is Nothing
                        intCategoryId = CInt(objRow.Value(lngIdxCategory))
                        dblWeight = CDbl(objRow.Value(lngIdxWeighting))
                        ' If a category appears more than once for this weighting, the text boxes
                        ' show its first row's value, while SetDefaultCategoryWeight is called for
                        ' every row.
                        If Not objWeights.ContainsKey(intCategoryId) Then
                            objWeights.Add(intCategoryId, dblWeight)
                        End If
                        MiraTro.SetDefaultCategoryWeight(intCategoryId, dblWeight)
                        objRow = objCursor.NextRow
                    End While
                End If
                ' Category ids 2, 3 and 4 are flooding, watershed health and water quality, the
                ' same mapping used in the weighting 1 branch; a category missing from the table
                ' leaves its text boxes as they were.
                If objWeights.ContainsKey(2) Then
                    txtCategoryWeightingFactorFlooding.Text = objWeights.Item(2).ToString("N1")
                    txtCategoryWeightingFactorFloodingDefault.Text = objWeights.Item(2).ToString("N1")
                End If
                If objWeights.ContainsKey(4) Then
                    txtCategoryWeightingFactorWaterQuality.Text = objWeights.Item(4).ToString("N1")
                    txtCategoryWeightingFactorWaterQualityDefault.Text = objWeights.Item(4).ToString("N1")
                End If
                If objWeights.ContainsKey(3) Then
                    txtCategoryWeightingFactorWatershedHealth.Text = objWeights.Item(3).ToString("N1")
                    txtCategoryWeightingFactorWatershedHealthDefault.Text = objWeights.Item(3).ToString("N1")
                End If

                ReleaseComObject(objCursor)
                ReleaseComObject(objTable)
                ' A new dictionary for the indicator weights, keyed by indicator id alone, which
                ' assumes indicator ids do not repeat across categories.
                objWeights = New Dictionary(Of Integer, Double)
                objTable = clsDbFunctions.FindTableName(objWorkspace, "IndicatorWeighting", False)
                If Not objTable Is Nothing Then
                    lngIdxCategory = objTable.FindField("CategoryId")
                    lngIdxIndicator = objTable.FindField("IndicatorId")
                    lngIdxWeighting = objTable.FindField("WeightingValue")

                    objCursor = objTable.Search(objQueryFilter, True)
                    objRow = objCursor.NextRow
                    While Not objRow Is Nothing
                        intCategoryId = CInt(objRow.Value(lngIdxCategory))
                        intIndicatorId = CInt(objRow.Value(lngIdxIndicator))
                        dblWeight = CDbl(objRow.Value(lngIdxWeighting))
                        If Not objWeights.ContainsKey(intIndicatorId) Then
                            objWeights.Add(intIndicatorId, dblWeight)
                        End If
                        MiraTro.SetDefaultIndicatorWeight(intCategoryId, intIndicatorId, dblWeight)
                        objRow = objCursor.NextRow
                    End While
                End If
                For Each grdX In mobjGrids
                    For lngIndex = 0 To grdX.RowCount - 2
                        intIndicatorId = CInt(grdX(DatagridColumns.Col01IndicatorId, lngIndex).Value)
                        ' A grid row whose indicator has no row for this weighting is set to 0 in
                        ' both the weight and the default column, rather than keeping an earlier
                        ' value.
                        If objWeights.ContainsKey(intIndicatorId) Then
                            grdX(DatagridColumns.Col03Weight, lngIndex).Value = objWeights.Item(intIndicatorId)
                            grdX(DatagridColumns.Col04DefaultWeight, lngIndex).Value = objWeights.Item(intIndicatorId)
                        Else
                            grdX(DatagridColumns.Col03Weight, lngIndex).Value = 0
                            grdX(DatagridColumns.Col04DefaultWeight, lngIndex).Value = 0
                        End If
                    Next
                Next
            End If
        End If
        ReleaseComObject(objCursor)
        ReleaseComObject(objQueryFilter)
        ReleaseComObject(objRow)
        ReleaseComObject(objTable)
        ReleaseComObject(objWorkspace)
    End Sub

    ''' <summary>
    ''' Sums the three category text boxes into the total box and bolds each one whose text differs
    ''' from its default box. A value that is not numeric adds nothing, so an empty box counts as 0.
    ''' </summary>
    Private Sub CalculateCategoryOverallTotal()
        Dim dblValue As Double = 0
        With txtCategoryWeightingFactorFlooding
            ' The Default text box holds the loaded default. The live value turns bold when its
            ' trimmed text differs. This is a text comparison, so "33.3" and "33.30" count as
            ' different.
            .Font = New Font(.Font, IIf(String.Compare(txtCategoryWeightingFactorFloodingDefault.Text.Trim, txtCategoryWeightingFactorFlooding.Text.Trim) = 0, FontStyle.Regular, FontStyle.Bold))
            If IsNumeric(.Text) Then dblValue += CDbl(.Text)
        End With
        With txtCategoryWeightingFactorWaterQuality
            .Font = New Font(.Font, IIf(String.Compare(txtCategoryWeightingFactorWaterQualityDefault.Text.Trim, txtCategoryWeightingFactorWaterQuality.Text.Trim) = 0, FontStyle.Regular, FontStyle.Bold))
            If IsNumeric(.Text) Then dblValue += CDbl(.Text)
        End With
        With txtCategoryWeightingFactorWatershedHealth
            .Font = New Font(.Font, IIf(String.Compare(txtCategoryWeightingFactorWatershedHealthDefault.Text.Trim, txtCategoryWeightingFactorWatershedHealth.Text.Trim) = 0, FontStyle.Regular, FontStyle.Bold))
            If IsNumeric(.Text) Then dblValue += CDbl(.Text)
        End With
        ' Example: 33.3 + 33.3 + 33.4 gives "100.0". The total is only shown here, not checked
        ' against 100.
        txtCategoryWeightingFactorTotal.Text = dblValue.ToString("N1")
    End Sub

    Private Sub CalculateCategoryItemTotalAll()
        Dim objGrid As DataGridView
        For Each objGrid In mobjGrids
            CalculateCategoryItemTotal(objGrid)
        Next
    End Sub

    ''' <summary>
    ''' Rounds each indicator weight and its default to one decimal, bolds the weight cell when the
    ''' rounded values differ, and writes the sum into the last, total row.
    ''' </summary>
    Private Sub CalculateCategoryItemTotal(ByRef grdX As DataGridView)
        Dim dblWeight As Double, dblDefaultWeight As Double, dblTotal As Double = 0
        For lngIndex As Integer = 0 To grdX.RowCount - 2
            ' Rounding before the comparison means 33.33 and 33.3 count as equal, unlike the text
            ' comparison used for the category boxes.
            dblWeight = Math.Round(DatagridCellValueDouble(grdX, lngIndex, DatagridColumns.Col03Weight), 1)
            dblDefaultWeight = Math.Round(DatagridCellValueDouble(grdX, lngIndex, DatagridColumns.Col04DefaultWeight), 1)
            With grdX.Rows(lngIndex).Cells(DatagridColumns.Col03Weight).Style
                .Font = New Font(grdX.DefaultCellStyle.Font, CType(IIf(dblWeight - dblDefaultWeight = 0, FontStyle.Regular, FontStyle.Bold), FontStyle))
            End With
            dblTotal += dblWeight
        Next
        ' Row RowCount - 1 is the total row; the loop above stops before it so the total is never
        ' added into itself.
        grdX.Item(DatagridColumns.Col03Weight, grdX.RowCount - 1).Value = dblTotal
    End Sub

    ''' <summary>
    ''' Fills the weighting combo from the coded value domain D_Weighting. Each item stores the code
    ''' as an integer id and the code's name as its text, and that id is what LoadDefaultWeightings
    ''' takes as intWeightingId.
    ''' </summary>
    Public Sub PopulateWeightingNames(ByRef aoIWorkspace As IWorkspace)
        Dim lngIndex As Integer
        Dim objWorkspaceDomains2 As IWorkspaceDomains2 = Nothing
        Dim objDomain As ICodedValueDomain = Nothing
        Dim strName As String

        If Not aoIWorkspace Is Nothing Then
            ' The combo is cleared only when a workspace is given; with Nothing the existing items
            ' stay.
            cboDefaultWeighting.Items.Clear()
            objWorkspaceDomains2 = aoIWorkspace
            objDomain = objWorkspaceDomains2.DomainByName("D_Weighting")

            If Not objDomain Is Nothing Then
                For lngIndex = 0 To objDomain.CodeCount - 1
                    strName = objDomain.Name(lngIndex)
                    cboDefaultWeighting.Items.Add(New clsComboItemData(CInt(objDomain.Value(lngIndex)), strName))
                Next
            End If
        End If

        ReleaseComObject(objDomain)
    End Sub

    ''' <summary>
    ''' The general table is read first and the indicator table second, so if both map the same id
    ''' to an indicator, the indicator table's feature class wins.
    ''' </summary>
    Public Sub PopulateDefaultFeatureClasses(ByRef aoIWorkspace As IWorkspace)
        Me.PopulateDefaultFeatureClassesFromTable(aoIWorkspace, "DefaultFeatureClassGeneral", "GeneralDataId")
        Me.PopulateDefaultFeatureClassesFromTable(aoIWorkspace, "DefaultFeatureClassIndicator", "IndicatorId")
    End Sub

    ''' <summary>
    ''' Sets DefaultFeaturePathInfo for each indicator named in strTable, joining the workspace path
    ''' with the row's FeatureClass name. A missing table changes nothing.
    ''' </summary>
    Public Sub PopulateDefaultFeatureClassesFromTable(ByRef aoIWorkspace As IWorkspace, ByRef strTable As String, ByRef strFieldId As String)
        Dim objTable As ITable = clsDbFunctions.FindTableName(aoIWorkspace, strTable, False)
        Dim objCursor As ICursor = Nothing
        Dim objRow As IRow = Nothing
        If Not objTable Is Nothing Then
            objCursor = objTable.Search(Nothing, True)
            objRow = objCursor.NextRow
            Dim intFieldId As Integer = objTable.Fields.FindField(strFieldId)
            Dim intFieldFeatureClass As Integer = objTable.Fields.FindField("FeatureClass")
            ' get each row from the table
            Dim intIndicatorId As Integer
            Dim objIndicator As clsIndicator
            While Not objRow Is Nothing
                ' Rows with a null id are skipped, as are ids that GetIndicator cannot match among
                ' mobjCategories.
                If Not objRow.Value(intFieldId) Is System.DBNull.Value Then
                    intIndicatorId = CInt(objRow.Value(intFieldId))
                    ' lookup the indicator for the table row
                    objIndicator = clsIndicator.GetIndicator(mobjCategories, intIndicatorId)
                    ' store the default feature path info
                    If Not objIndicator Is Nothing Then
                        objIndicator.DefaultFeaturePathInfo = New clsFeaturePathInfo(aoIWorkspace.PathName, objRow.Value(intFieldFeatureClass).ToString)
                    End If
                End If
                objRow = objCursor.NextRow
            End While
        End If
        ReleaseComObject(objTable)
        ReleaseComObject(objCursor)
        ReleaseComObject(objRow)

    End Sub

    ''' <summary>
    ''' Rebuilds the analysis-area combo with one polygon feature item per row of
    ''' AnalysisFeatureClass, located in this workspace.
    ''' </summary>
    Public Sub PopulateAnalysisAreaFeatureClasses(ByRef aoIWorkspace As IWorkspace)
        Dim objTable As ITable = clsDbFunctions.FindTableName(aoIWorkspace, "AnalysisFeatureClass", False)
        Dim objCursor As ICursor = Nothing
        Dim objRow As IRow = Nothing
        ' The combo is cleared before the table lookup, so a missing table leaves it empty rather
        ' than stale.
        cboFeatureLayerAnalysisArea.Items.Clear()

        If Not objTable Is Nothing Then
            ' get all the rows from the analysis feature class table
            objCursor = objTable.Search(Nothing, True)
            objRow = objCursor.NextRow
            Dim intFieldFeatureClass As Integer = objTable.Fields.FindField("FeatureClass")
            ' loop through all the rows and add analysis area features from the path in each row's feature class field
            While Not objRow Is Nothing
                cboFeatureLayerAnalysisArea.Items.Add(New clsComboLayerItem(New clsFeaturePathInfo(aoIWorkspace.PathName, objRow.Value(intFieldFeatureClass).ToString), _
                    clsIndicator.enuLayerType.Feature, clsFeaturePathInfo.enuFeatureType.Polygon))
                objRow = objCursor.NextRow
            End While
        End If

        ReleaseComObject(objTable)
        ReleaseComObject(objCursor)
        ReleaseComObject(objRow)
    End Sub

    ''' <summary>
    ''' Replaces one indicator's DataValues with the rows of a statistics table, keyed by the
    ''' strFieldOid value of each row. If the table is not found, DataValues is left empty.
    ''' </summary>
    Private Sub LoadValues(ByRef aoIWorkspace As IWorkspace, ByRef objFcInfoStatisticsTable As clsFeaturePathInfo, ByRef blnFc As Boolean, ByRef strFieldOid As String, ByRef strFieldValue As String, ByRef intCategoryId As Integer, ByRef intIndicatorId As Integer, ByRef objErrors As List(Of clsErrorMsg))
        Dim objTable As ITable = Nothing
        Dim objCursor As ICursor = Nothing
        Dim objRow As IRow = Nothing

        Dim intFieldOid As Integer, intFieldValue As Integer, objIndicator As clsIndicator

        ' get the indicator
        objIndicator = mobjCategories.Item(intCategoryId).Indicators.Item(intIndicatorId)
        objIndicator.DataValues.Clear()

        ' get the statistics table
        objTable = FindTableByName(aoIWorkspace, objFcInfoStatisticsTable, blnFc)
        If Not objTable Is Nothing Then
            ' get the field indexes so that they can be used to store the values
            intFieldOid = objTable.FindField(strFieldOid)
            ' loop through the table and load a data value for each polygon object
            intFieldValue = objTable.FindField(strFieldValue)
            objCursor = objTable.Search(Nothing, True)
            objRow = objCursor.NextRow
            While Not objRow Is Nothing
                'all below must be doubles in the database
                If objRow.Value(intFieldValue) Is System.DBNull.Value Then
                    ' A null value is stored as 0, so a feature with no statistic is treated as
                    ' scoring zero rather than being left out.
                    objIndicator.DataValues.Add(CInt(objRow.Value(intFieldOid)), 0)
                Else
                    objIndicator.DataValues.Add(CInt(objRow.Value(intFieldOid)), CDbl(objRow.Value(intFieldValue)))
                End If
                objRow = objCursor.NextRow
            End While
        End If

        ReleaseComObject(objTable)
        ReleaseComObject(objCursor)
        ReleaseComObject(objRow)
    End Sub

    ''' <summary>
    ''' Builds the working watershed feature class. It first copies the input's object id into a new
    ''' ObjectId_ field, so each clipped feature still carries its source id after the clip assigns
    ''' new ones. It then clips the input to the project area's default path, writes the result to
    ''' objFcInfoWatershedOut and adds the calculated fields for the indicators. It returns Nothing
    ''' when cancelled or when any step fails before the output is opened.
    ''' </summary>
    Private Function GetWorkingWatershedFeatureClass(ByRef aoIWorkspace As IWorkspace, ByRef objFcInfoWatershedIn As clsFeaturePathInfo, ByRef objFcInfoWatershedOut As clsFeaturePathInfo, ByRef objIndicators As Dictionary(Of Integer, clsCategory), ByRef objErrors As List(Of clsErrorMsg)) As IFeatureClass
        Dim objFc As IFeatureClass = Nothing
        Dim objFcWatershed As IFeatureClass = Nothing

        ' create the working watershed
        objFcWatershed = GetFeatureClass(aoIWorkspace, objFcInfoWatershedIn, objErrors)
        ' create an object id field
        If mblnCancel _
            OrElse Not CreateField(objFcWatershed, "ObjectId_", esriFieldType.esriFieldTypeInteger, objErrors) _
            OrElse Not Me.ArcToolboxDataManagementToolsCalculateField(aoIWorkspace, objFcInfoWatershedIn, "ObjectId_", "[" & objFcWatershed.OIDFieldName & "]", objErrors) Then
            ' Reached on cancel, on a failed field create or on a failed field calculation; OrElse
            ' stops at the first of these that is true.
            GoTo Done
        End If

        ' The guard keeps the progress bar from being set past Maximum, which would raise an
        ' exception.
        If pbProgress.Value + 1 <= pbProgress.Maximum Then pbProgress.Value += 1
        ' create the working watershed feature class
        If Not Me.ArcToolboxAnalysisClip(aoIWorkspace, objFcInfoWatershedIn, mobjCategories.Item(1).Indicators.Item(clsIndicator.Indicators.Category01Other.Type02ProjectArea).DefaultFeaturePathInfo, objFcInfoWatershedOut, objErrors) Then GoTo Done
        If pbProgress.Value + 1 <= pbProgress.Maximum Then pbProgress.Value += 1

        ' The output is opened only after a successful clip; its object is returned to the caller,
        ' while only the input object is released at Done.
        objFc = GetFeatureClass(aoIWorkspace, objFcInfoWatershedOut, objErrors)
        ' create the fields
        AddCalculatedFields(objIndicators, objFc, objErrors)
Done:
        ReleaseComObject(objFcWatershed)
        Return objFc
    End Function

    ''' <summary>
    ''' Formats elapsed time with the largest unit that applies. Examples: 1 h 5 min 7 s gives
    ''' "1:05:07 hour"; 3 min 9 s gives "3:09 minutes"; 45 s gives "45 seconds".
    ''' </summary>
    Private Function FormatTimeSpan(ByRef objTimeSpan As TimeSpan) As String
        Dim strReturn As String
        ' Hours come from TotalHours floored, so spans over a day keep counting, e.g. 26:00:00
        ' hours.
        If objTimeSpan.TotalHours >= 1 Then
            strReturn = String.Format("{0:0}:{1:00}:{2:00}", Math.Floor(objTimeSpan.TotalHours), objTimeSpan.Minutes, objTimeSpan.Seconds) & " hour" & IIf(Math.Floor(objTimeSpan.TotalHours) = 1, "", "s")
        ElseIf objTimeSpan.Minutes > 0 Then
            ' The format refers to argument 1 and argument 2 only, so the hours passed as argument
            ' 0 are ignored. Minutes is whole minutes here because TotalHours is below 1.
            strReturn = String.Format("{1:0}:{2:00}", objTimeSpan.TotalHours, objTimeSpan.Minutes, objTimeSpan.Seconds) & " minute" & IIf(objTimeSpan.Minutes = 1, "", "s")
        Else
            ' Under one minute only the seconds argument is printed, so 0.4 s shows as "0
            ' seconds".
            strReturn = String.Format("{2:0}", objTimeSpan.TotalHours, objTimeSpan.Minutes, objTimeSpan.Seconds) & " second" & IIf(objTimeSpan.Seconds = 1, "", "s")
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Writes the result to strTemp and leaves strOriginal unchanged; cells failing the where
    ''' clause keep their original value through the false branch.
    ''' </summary>
    Private Function FixImpervious(ByRef aoIWorkspace As IWorkspace, ByRef strOriginal As String, ByRef strTemp As String, ByRef objErrors As List(Of clsErrorMsg)) As Boolean
        Dim blnReturn As Boolean = False
        Dim objCon As ESRI.ArcGIS.SpatialAnalystTools.Con
        ' Sets all values greater than 0 in the impervious raster to 0.
        objCon = New ESRI.ArcGIS.SpatialAnalystTools.Con
        objCon.in_conditional_raster = strOriginal
        objCon.in_false_raster_or_constant = strOriginal
        objCon.in_true_raster_or_constant = 0
        objCon.out_raster = strTemp
        objCon.where_clause = "VALUE > 0"
        ' Returns the tool's success flag; on failure the message naming the raster is put ahead
        ' of the errors the tool run added.
        blnReturn = Me.ArcToolboxRunGeoProcessor(aoIWorkspace, objCon, objErrors, False)
        If Not blnReturn Then Me.PrependError(objErrors, 2, "Error running spatial analysis Con tool on " & strOriginal)
        Return blnReturn
    End Function

    ' this will reduce disk usage but could significantly increase processing time
    Private Function GeneratePointCount(ByRef aoIWorkspace As IWorkspace, ByRef objFcInfoTarget As clsFeaturePathInfo, ByRef objFcInfoJoin As clsFeaturePathInfo, ByRef objFcInfoOut As clsFeaturePathInfo, ByRef strWhere As String, ByRef objFieldMap As GPFieldMappingClass, ByRef objErrors As List(Of clsErrorMsg)) As Boolean
        Dim objFcInfoSelect As clsFeaturePathInfo
        ' With a where clause, the matching join features are first copied into a temporary class
        ' named after the join class plus "_1" in the working workspace, and that class is deleted
        ' after the join. Without one, the join class is used directly.
        If strWhere.Length > 0 Then
            objFcInfoSelect = New clsFeaturePathInfo(aoIWorkspace.PathName, objFcInfoJoin.FeatureNameNoSuffix & "_1")
            ArcToolboxAnalysisToolsSelect(aoIWorkspace, objFcInfoJoin, objFcInfoSelect, strWhere, objErrors)
        Else
            objFcInfoSelect = objFcInfoJoin
        End If
        lblProgress.Text = "Spatial Join:  " & objFcInfoJoin.FeatureNameNoSuffix
        ' DoEvents lets the label repaint before the spatial join, which can run for a long time.
        Application.DoEvents()
        GeneratePointCount = ArcToolboxAnalysisToolsSpatialJoin(aoIWorkspace, objFcInfoTarget, objFcInfoSelect, objFcInfoOut, objFieldMap, objErrors)
        ' The temporary selection is deleted whatever the join returned; the function's result is
        ' the spatial join's success flag only.
        If strWhere.Length > 0 Then Me.ArcToolboxDataManagementDelete(aoIWorkspace, objFcInfoSelect, esriDatasetType.esriDTFeatureClass)
    End Function

End Class
