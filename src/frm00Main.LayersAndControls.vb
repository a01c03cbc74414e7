' Code for the main form that collects the feature and raster layers of the focus map into layer
' items keyed by dataset path, and lets the user browse for a dataset, add it hidden to the map
' and offer it in the layer pickers. The weighting text boxes go through PreValidate in their
' Validating handling and PostValidate afterwards. PostValidate then calls UpdateControlState,
' which recomputes which controls are enabled and which message the error label shows. Other
' helpers log indicator statistics, add fields to a feature class, obtain the ArcEditor or ArcInfo
' plus Spatial Analyst licenses, and convert lengths and areas from a projected spatial reference
' into feet and square miles.
Option Strict Off
Option Explicit On

Imports nsSellanoDst.clsGeneral
Imports nsSellanoDst.MiraTro
Imports System.Collections.Generic
Imports System.ComponentModel

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster

Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the list of layers offered in the pickers. It visits the top-level layers of the
    ''' focus map and the direct children of each top-level group layer, in table-of-contents order.
    ''' Layers nested two groups deep, and layers that are neither feature nor raster layers, are
    ''' not included. An empty dictionary is returned when there is no focus map or it has no
    ''' layers.
    ''' </summary>
    Private Function GetLayers() As Dictionary(Of String, clsComboLayerItem)

#Region "procedure variable declarations"
        'objects
        Dim lngLayerCount As Integer
        Dim pFLayer As IFeatureLayer
        Dim pGroupLayer As ICompositeLayer
        Dim pRLayer As IRasterLayer
        Dim dictReturn As New Dictionary(Of String, clsComboLayerItem)
#End Region

        Dim map As IMap = GetFocusMap()
        'enumerate layers in the active data frame
        If Not map Is Nothing AndAlso map.LayerCount > 0 Then
            For lngLayerCount = 0 To map.LayerCount - 1
                If TypeOf map.Layer(lngLayerCount) Is IFeatureLayer Then
                    pFLayer = map.Layer(lngLayerCount)
                    ' Entries are keyed by the dataset's full path, so two layers that point at
                    ' the same dataset produce a single entry, and the first one met wins.
                    GetFeatureLayerInfo(dictReturn, pFLayer)
                ElseIf TypeOf map.Layer(lngLayerCount) Is IRasterLayer Then
                    pRLayer = map.Layer(lngLayerCount)
                    GetRasterLayerInfo(dictReturn, pRLayer)
                ElseIf TypeOf map.Layer(lngLayerCount) Is IGroupLayer Then

                    'do layer group now
                    pGroupLayer = map.Layer(lngLayerCount)
                    If pGroupLayer.Count > 0 Then
                        ' Only one level of grouping is searched here; a group inside this group
                        ' is skipped because only feature and raster children are tested.
                        For lngGroupLayerIndex As Integer = 0 To pGroupLayer.Count - 1
                            If TypeOf pGroupLayer.Layer(lngGroupLayerIndex) Is IFeatureLayer Then
                                pFLayer = pGroupLayer.Layer(lngGroupLayerIndex)
                                GetFeatureLayerInfo(dictReturn, pFLayer)
                            ElseIf TypeOf pGroupLayer.Layer(lngGroupLayerIndex) Is IRasterLayer Then
                                pRLayer = pGroupLayer.Layer(lngGroupLayerIndex)
                                GetRasterLayerInfo(dictReturn, pRLayer)
                            End If
                        Next
                    End If
                End If
            Next lngLayerCount
        End If

        GetLayers = dictReturn

    End Function

    ''' <summary>
    ''' Adds a layer item for a raster layer unless its full path is already a key. The layer type 1
    ''' is the same value that UserSelectFeatureClass treats as a raster. The geometry is
    ''' esriGeometryAny because a raster has no shape type.
    ''' </summary>
    Private Sub GetRasterLayerInfo(ByRef objLayers As Dictionary(Of String, clsComboLayerItem), ByRef aoIRasterLayer As IRasterLayer)

        'description: Get information about the input raster dataset
        'arguments: objLayers - Layers dictionary object to add new layer info object to
        '           aoIRasterLayer - raster layer to get info about 

        Dim strRasterPath As String = GetRasterPath(aoIRasterLayer)
        Dim objPathInfo As New clsFeaturePathInfo(strRasterPath, aoIRasterLayer.Name)

        If Not objLayers.ContainsKey(objPathInfo.FullPath()) Then
            objLayers.Add(objPathInfo.FullPath(), New clsComboLayerItem(objPathInfo, 1, esriGeometryType.esriGeometryAny))
        End If

    End Sub

    ''' <summary>
    ''' Adds a layer item for a feature layer, keyed by the full path of its feature class. A layer
    ''' whose feature class is Nothing, such as one with a broken data source, is skipped without
    ''' adding anything.
    ''' </summary>
    Private Sub GetFeatureLayerInfo(ByRef objLayers As Dictionary(Of String, clsComboLayerItem), ByRef aoIFeatureLayer As IFeatureLayer)

        'description: Get information about the input feature dataset
        'arguments:  objLayers - Layers dictionary object to add new layer info object to
        '            aoIFeatureLayer - feature layer to get info about 

        Dim objPathInfo As clsFeaturePathInfo
        Dim objFeatureClass As IFeatureClass

        If Not aoIFeatureLayer.FeatureClass Is Nothing Then
            objFeatureClass = aoIFeatureLayer.FeatureClass
            objPathInfo = New clsFeaturePathInfo(objFeatureClass)

            If Not objLayers.ContainsKey(objPathInfo.FullPath()) Then
                objLayers.Add(objPathInfo.FullPath(), New clsComboLayerItem(objPathInfo, clsIndicator.enuLayerType.Feature, objFeatureClass.ShapeType))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the first feature layer, in table-of-contents order, whose feature class
    ''' objFcInfo.IsFeatureClassAMatch accepts. Only top-level layers and the direct children of
    ''' top-level group layers are searched. The result is Nothing when no layer matches or there is
    ''' no focus map.
    ''' </summary>
    Private Function FindFeatureLayer(ByRef objFcInfo As clsFeaturePathInfo) As IFeatureLayer

        Dim intLayerIndex As Integer
        Dim objFeatureLayer As IFeatureLayer
        Dim objMatchLayer As IFeatureLayer = Nothing
        Dim objFeatureClass As IFeatureClass
        Dim objGroupLayer As ICompositeLayer
        Dim intGroupLayerIndex As Integer
        Dim map As IMap = GetFocusMap()

        If Not map Is Nothing Then
            If map.LayerCount > 0 Then
                For intLayerIndex = 0 To map.LayerCount - 1
                    If TypeOf map.Layer(intLayerIndex) Is IFeatureLayer Then
                        objFeatureLayer = map.Layer(intLayerIndex)
                        If Not objFeatureLayer.FeatureClass Is Nothing Then
                            objFeatureClass = objFeatureLayer.FeatureClass
                            If objFcInfo.IsFeatureClassAMatch(objFeatureClass) = True Then
                                'match
                                objMatchLayer = objFeatureLayer
                                Exit For
                            End If
                        End If
                    ElseIf TypeOf map.Layer(intLayerIndex) Is IGroupLayer Then
                        'group layer check
                        objGroupLayer = map.Layer(intLayerIndex)
                        If objGroupLayer.Count > 0 Then
                            For intGroupLayerIndex = 0 To objGroupLayer.Count - 1
                                If TypeOf objGroupLayer.Layer(intGroupLayerIndex) Is IFeatureLayer Then
                                    objFeatureLayer = objGroupLayer.Layer(intGroupLayerIndex)
                                    If Not objFeatureLayer.FeatureClass Is Nothing Then
                                        objFeatureClass = objFeatureLayer.FeatureClass
                                        If objFcInfo.IsFeatureClassAMatch(objFeatureClass) = True Then
                                            'match
                                            objMatchLayer = objFeatureLayer
                                            ' This Exit For only leaves the loop over the group's
                                            ' children. The test after this loop is what ends the
                                            ' outer loop over the map's layers.
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next intGroupLayerIndex
                            'stop searching once the group held a match
                            If Not objMatchLayer Is Nothing Then Exit For
                        End If
                    End If
                Next intLayerIndex
            End If
        End If

        FindFeatureLayer = objMatchLayer

    End Function

    ''' <summary>
    ''' Normalises a weighting text box once it has passed PreValidate. An empty box becomes "0.0",
    ''' and any other value is reformatted to one decimal: "7" becomes "7.0" and "12.36" becomes
    ''' "12.4".
    ''' </summary>
    Private Sub PostValidate(ByRef txtX As TextBox)

        If txtX.Text.Length = 0 Then
            'default to zero
            txtX.Text = "0.0"
        Else
            txtX.Text = CDbl(txtX.Text).ToString("0.0")
        End If

        ' This runs before UpdateControlState, which reads the category total text box to decide
        ' whether Run is enabled. Keep this order if either call changes.
        CalculateCategoryOverallTotal()

        Call UpdateControlState()

    End Sub

    ''' <summary>
    ''' Validation step for a weighting text box. Setting e.Cancel keeps focus in the box until the
    ''' value is fixed. Blank text passes here, and PostValidate later turns it into "0.0".
    ''' </summary>
    Private Sub PreValidate(ByRef txtX As TextBox, e As CancelEventArgs)

        If txtX.Text.Trim.Length > 0 Then
            If Not IsNumeric(txtX.Text) Then
                MsgBox("Value must be numeric.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ApplicationTitle)
                e.Cancel = True
            ElseIf txtX.Text.IndexOf("-") > -1 Then
                MsgBox("Value must be a positive value.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ApplicationTitle)
                e.Cancel = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows a catalog browse dialog filtered to feature classes or raster datasets, according to
    ''' intLayerType. The chosen dataset is checked, added hidden to the map (at the top or inside
    ''' strGroupName) and appended to the layer pickers. The return value is the new layer item, or
    ''' Nothing when the dialog is cancelled or a check fails. A workspace check runs only when
    ''' blnRequireSameWorkSpace is True and strGdb is not empty, and it compares paths without
    ''' regard to case.
    ''' </summary>
    Private Function UserSelectFeatureClass(strDialogTitle As String, intLayerType As Integer, eRequestedType As esriGeometryType, ByRef strGdb As String, blnRequireSameWorkSpace As Boolean, ByRef strGroupName As String) As clsComboLayerItem

        'description: prompts the user to select a feature class
        'arguments: strDialogTitle - dialog box title
        '           eRequestedType - type of feature class to select
        '           strGdb - if the function should check to make sure the selected feature class is in this geodatabase
        'returns: layer item for the selected dataset, or nothing

#Region "procedure variable declarations"
        'objects
        Dim pGxDialog As IGxDialog 'dialog being displayed
        Dim pEnumGxObjects As IEnumGxObject 'selected objects
        Dim pGxObject As IGxObject = Nothing
        Dim pGxDataset As IGxDataset = Nothing
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFeatureLayer As IFeatureLayer = Nothing
        Dim pRasterLayer As IRasterLayer = Nothing
        Dim objFcInfo As clsFeaturePathInfo
        Dim objComboItem As clsComboLayerItem = Nothing
#End Region

        'bind to the selected layer
        pGxDialog = New GxDialog
        With pGxDialog
            .AllowMultiSelect = False
            .Title = strDialogTitle

            .AllowMultiSelect = False

            ' Any intLayerType other than the feature type or 1 leaves the dialog without an
            ' object filter, and neither branch below runs for it.
            If intLayerType = clsIndicator.enuLayerType.Feature Then
                .ObjectFilter = New GxFilterFeatureClasses
            ElseIf intLayerType = 1 Then
                .ObjectFilter = New GxFilterRasterDatasets
            End If
        End With 'pGxDialog

        pEnumGxObjects = Nothing

        Dim strTypePrefix As String
        Dim strRequestedType As String

        If pGxDialog.DoModalOpen(Me.Handle.ToInt32, pEnumGxObjects) = True Then
            'a feature class was selected

            'get the dataset
            pGxObject = pEnumGxObjects.Next
            ' Multi-select is off, so the enumeration holds a single object, and it is used as a
            ' dataset.
            pGxDataset = pGxObject

            If intLayerType = clsIndicator.enuLayerType.Feature Then
                pFeatureClass = CType(pGxDataset.Dataset, IFeatureClass)
                'make sure it is of the type requested
                If blnRequireSameWorkSpace = True Then
                    If strGdb.Length > 0 Then
                        'make sure the selected feature class is in the selected geodatabase
                        Dim pDataset As IDataset = pFeatureClass
                        If Not String.Compare(pDataset.Workspace.PathName, strGdb, True) = 0 Then
                            MsgBox("The requested feature class is not in the selected geodatabase " & vbCrLf & strGdb & ".", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ApplicationTitle)
                            GoTo CleanUp
                        End If
                    End If
                End If

                ' A requested type of esriGeometryAny skips the shape-type check and accepts any feature class.
                If ((Not eRequestedType = esriGeometryType.esriGeometryAny) AndAlso (Not pFeatureClass.ShapeType = eRequestedType)) Then
                    'type mis-match
                    strTypePrefix = "esriGeometry"
                    strRequestedType = [Enum].GetName(GetType(esriGeometryType), eRequestedType)
                    If strRequestedType.IndexOf(strTypePrefix) = 0 Then
                        strRequestedType = strRequestedType.Substring(strTypePrefix.Length).ToLower
                    End If
                    MsgBox("The requested feature class is not of type " & strRequestedType & ".", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ApplicationTitle)
                    ' objComboItem is still Nothing at this point, so jumping to CleanUp makes the
                    ' function return Nothing.
                    GoTo CleanUp
                End If

                'add dataset to combobox in the case that it is not already in the document
                objFcInfo = New clsFeaturePathInfo(pFeatureClass)
                objComboItem = New clsComboLayerItem(objFcInfo, intLayerType, pFeatureClass.ShapeType)

                'create layer
                pFeatureLayer = New FeatureLayer
                pFeatureLayer.FeatureClass = pFeatureClass
                pFeatureLayer.Name = pFeatureClass.AliasName
                pFeatureLayer.Visible = False

                If strGroupName.Length = 0 Then
                    'no group layer name provided.  Add layer to top of the table of contents
                    Call GetFocusMap().AddLayer(pFeatureLayer)
                Else
                    'group layer name provided
                    AddLayerToGroup(strGroupName, CType(pFeatureLayer, ILayer))
                End If

                With GetIMxDocument()
                    ' Refreshes the table of contents so the newly added layer shows there.
                    .UpdateContents()
                End With

                ' Only polygon datasets can serve as the analysis area, so only they go into that
                ' combobox. Every dataset goes into the layer column of all three indicator grids.
                If objComboItem.GeometryType = esriGeometryType.esriGeometryPolygon Then
                    'add polygon layer to combobox
                    cboFeatureLayerAnalysisArea.Items.Add(objComboItem)
                End If
                'add the layer to all comboboxes
                CType(dgrdFlooding.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items.Add(objComboItem)
                CType(dgrdWaterQuality.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items.Add(objComboItem)
                CType(dgrdWatershedHealth.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items.Add(objComboItem)

            ElseIf intLayerType = 1 Then

                If blnRequireSameWorkSpace = True Then
                    If strGdb.Length > 0 Then
                        'make sure the selected feature class is in the selected geodatabase
                        Dim pDataset As IDataset = pGxDataset.Dataset
                        If Not String.Compare(pDataset.Workspace.PathName, strGdb, True) = 0 Then
                            MsgBox("The requested feature class is not in the selected geodatabase " & vbCrLf & strGdb & ".", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ApplicationTitle)
                            GoTo CleanUp
                        End If
                    End If
                End If

                'create raster layer
                pRasterLayer = New RasterLayer
                ' The raster item's path comes from the new layer through GetRasterPath, the same
                ' way GetRasterLayerInfo builds items for rasters already in the map. This keeps
                ' the keys built for the same raster alike.
                pRasterLayer.CreateFromDataset(pGxDataset.Dataset)
                pRasterLayer.Visible = False

                objFcInfo = New clsFeaturePathInfo(GetRasterPath(pRasterLayer), pRasterLayer.Name)
                objComboItem = New clsComboLayerItem(objFcInfo, intLayerType, esriGeometryType.esriGeometryAny)

                If strGroupName.Length = 0 Then
                    'no group layer name provided.  Add layer to top of the table of contents
                    Call GetFocusMap().AddLayer(pRasterLayer)
                Else
                    'group layer name provided
                    AddLayerToGroup(strGroupName, CType(pRasterLayer, ILayer))
                End If

                With GetIMxDocument()
                    .UpdateContents()
                End With

                'add the layer to all comboboxes
                CType(dgrdFlooding.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items.Add(objComboItem)
                CType(dgrdWaterQuality.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items.Add(objComboItem)
                CType(dgrdWatershedHealth.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items.Add(objComboItem)

            End If

        End If

' Reached both by normal flow and by the GoTo on a failed check, so COM references are released on
' every path. The combo item is a managed object and is returned either way.
CleanUp:
        'release com objects
        ReleaseComObject(pGxDialog)
        ReleaseComObject(pEnumGxObjects)
        ReleaseComObject(pGxObject)
        ReleaseComObject(pGxDataset)
        ReleaseComObject(pFeatureClass)
        ReleaseComObject(pFeatureLayer)
        ReleaseComObject(pRasterLayer)

        UserSelectFeatureClass = objComboItem

    End Function


    ''' <summary>
    ''' Adds a layer to the first top-level group layer whose name equals strGroupName exactly, with
    ''' case counting. When no such group exists, a hidden, collapsed group with that name is
    ''' created and added to the top of the map first. Group layers nested inside other groups are
    ''' not searched.
    ''' </summary>
    Private Sub AddLayerToGroup(ByRef strGroupName As String, ByRef aoILayer As ILayer)
        Dim pGroupLayer As IGroupLayer = Nothing
        Dim map As IMap = GetFocusMap()
        If Not map Is Nothing AndAlso map.LayerCount > 0 Then
            Dim lyIndex As Integer

            For lyIndex = 0 To map.LayerCount - 1
                If TypeOf map.Layer(lyIndex) Is IGroupLayer AndAlso StrComp(CType(map.Layer(lyIndex), IGroupLayer).Name, strGroupName, vbBinaryCompare) = 0 Then
                    pGroupLayer = map.Layer(lyIndex)
                    Exit For
                End If
            Next
        End If
        If pGroupLayer Is Nothing Then
            pGroupLayer = New GroupLayer
            pGroupLayer.Name = strGroupName
            pGroupLayer.Visible = False
            pGroupLayer.Expanded = False
            If Not map Is Nothing Then
                map.AddLayer(pGroupLayer)
            End If
        End If
        pGroupLayer.Add(aoILayer)

    End Sub

    ''' <summary>
    ''' Recomputes the enabled state of the form and the single error message shown. The last row of
    ''' each indicator grid is read as that grid's weight total. A category whose weight is 0 needs
    ''' no indicator total, while any other weight needs its grid total to be exactly 100.
    ''' </summary>
    Private Sub UpdateControlState()

        Dim blnEnable As Boolean
        Dim dblFloodingCategoryWeight As Double = TextToDouble(txtCategoryWeightingFactorFlooding.Text)
        Dim dblWatershedHealthCategoryWeight As Double = TextToDouble(txtCategoryWeightingFactorWatershedHealth.Text)
        Dim dblWaterQualityCategoryWeight As Double = TextToDouble(txtCategoryWeightingFactorWaterQuality.Text)
        Dim dblTotalCategoryWeight As Double = TextToDouble(txtCategoryWeightingFactorTotal.Text)
        Dim dblTotalFloodingIndicatorWeight As Double
        Dim dblTotalWatershedHealthIndicatorWeight As Double
        Dim dblTotalWaterQualityIndicatorWeight As Double
        dblTotalFloodingIndicatorWeight = TextToDouble(dgrdFlooding.Item(DatagridColumns.Col03Weight, dgrdFlooding.RowCount - 1).Value.ToString)
        dblTotalWatershedHealthIndicatorWeight = TextToDouble(dgrdWatershedHealth.Item(DatagridColumns.Col03Weight, dgrdWatershedHealth.RowCount - 1).Value.ToString)
        dblTotalWaterQualityIndicatorWeight = TextToDouble(dgrdWaterQuality.Item(DatagridColumns.Col03Weight, dgrdWaterQuality.RowCount - 1).Value.ToString)

        ' The grids and the analysis-area combobox stay disabled until the geodatabase text box
        ' carries a non-empty Tag.
        blnEnable = Not (txtGeodatabase.Tag Is Nothing OrElse txtGeodatabase.Tag.ToString.Length <= 0)

        cboFeatureLayerAnalysisArea.Enabled = blnEnable
        dgrdFlooding.Enabled = blnEnable
        dgrdWaterQuality.Enabled = blnEnable
        dgrdWatershedHealth.Enabled = blnEnable

        'control run button enabled status
        btnRun.Enabled = cboFeatureLayerAnalysisArea.Text.Length > 0 AndAlso _
            txtGeodatabase.Text.Length > 0 AndAlso _
            dblTotalCategoryWeight = 100 AndAlso _
            ((dblFloodingCategoryWeight = 0 OrElse (dblFloodingCategoryWeight > 0 AndAlso dblTotalFloodingIndicatorWeight = 100)) AndAlso _
            (dblWatershedHealthCategoryWeight = 0 OrElse (dblWatershedHealthCategoryWeight > 0 AndAlso dblTotalWatershedHealthIndicatorWeight = 100)) AndAlso _
            (dblWaterQualityCategoryWeight = 0 OrElse (dblWaterQualityCategoryWeight > 0 AndAlso dblTotalWaterQualityIndicatorWeight = 100)))

        ' Conditions are tested in order and only the first failure is shown. The label and its
        ' icon are hidden when every check passes. Results location and default weighting appear
        ' in the message checks but not in the Run condition above.
        lblError.Text = ""
        If txtGeodatabase.Text.Length = 0 Then
            lblError.Text = GetLabelText(lblGeodatabase) & " is Required"
        ElseIf cboFeatureLayerAnalysisArea.Text.Length = 0 Then
            lblError.Text = GetLabelText(lblFeatureLayerAnalysisArea) & " is Required"
        ElseIf txtResultsLocation.Text.Length = 0 Then
            lblError.Text = GetLabelText(lblResultsLocation) & " is Required"
        ElseIf cboDefaultWeighting.Text.Length = 0 Then
            lblError.Text = GetLabelText(lblDefaultWeighting) & " is Required"
        ElseIf dblTotalCategoryWeight <> 100 Then
            lblError.Text = GetLabelText(lblCategoryWeightingFactors) & " Must Equal 100"
        ElseIf dblFloodingCategoryWeight <> 0 AndAlso dblTotalFloodingIndicatorWeight <> 100 Then
            lblError.Text = GetLabelText(lblCategoryWeightingFactorFlooding) & " Weighting Factors Must Equal 100"
        ElseIf dblWatershedHealthCategoryWeight <> 0 AndAlso dblTotalWatershedHealthIndicatorWeight <> 100 Then
            lblError.Text = GetLabelText(lblCategoryWeightingFactorWatershedHealth) & " Weighting Factors Must Equal 100"
        ElseIf dblWaterQualityCategoryWeight <> 0 AndAlso dblTotalWaterQualityIndicatorWeight <> 100 Then
            lblError.Text = GetLabelText(lblCategoryWeightingFactorWaterQuality) & " Weighting Factors Must Equal 100"
        End If

        If lblError.Text.Length > 0 Then
            lblError.Visible = True
            picError.Visible = True
        Else
            lblError.Visible = False
            picError.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Returns a label's caption without its trailing colon, for use inside messages. For example,
    ''' "Geodatabase:" gives "Geodatabase". A caption that is a lone ":" is returned unchanged
    ''' because of the length test.
    ''' </summary>
    Public Function GetLabelText(ByRef lblX As Label) As String

        If lblX.Text.Length > 1 AndAlso lblX.Text.EndsWith(":") Then
            GetLabelText = lblX.Text.Substring(0, lblX.Text.Length - 1)
        Else
            GetLabelText = lblX.Text
        End If

    End Function

    ''' <summary>
    ''' Looks up a layer item by its delimited full path, ignoring case, and returns its Name. Only
    ''' the items of the flooding grid's layer column are searched.
    ''' </summary>
    Private Function GetGridComboLayerItemByDelimitedValue(ByRef strDelimitedValue As String) As String

        Dim objReturn As clsComboLayerItem = Nothing
        Dim objCbo As clsComboLayerItem

        For Each objCbo In CType(dgrdFlooding.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn).Items
            If String.Compare(strDelimitedValue, objCbo.FullPathDelimited, True) = 0 Then
                objReturn = objCbo
                Exit For
            End If
        Next

        GetGridComboLayerItemByDelimitedValue = objReturn.Name

    End Function

    ''' <summary>
    ''' Switches the form between its idle and running states. The close button caption flips
    ''' between the close and cancel constants, and the data group is enabled or disabled.
    ''' mblnCancel is reset to False on every call, in either direction.
    ''' </summary>
    Private Sub EnableForm(blnEnable As Boolean)

        btnRun.Enabled = blnEnable
        btnClose.Text = IIf(blnEnable, cstrCloseButtonClose, cstrCloseButtonCancel)
        mblnCancel = False

        grpData.Enabled = blnEnable

    End Sub

    ''' <summary>
    ''' Returns the category weight of a grid row as a fraction of 1. Category ids 2, 3 and 4 read
    ''' the flooding, watershed health and water quality text boxes. Any other id gives 0. For
    ''' example, "40.0" in the flooding box gives 0.4.
    ''' </summary>
    Private Function GetIndicatorCategoryWeight(ByRef grdX As DataGridView, ByRef intRow As Integer) As Double

        Dim intCategory As Integer
        Dim dblWeight As Double = 0

        intCategory = grdX.Item(DatagridColumns.Col00CategoryId, intRow).Value

        Select Case intCategory
            Case 2 'flooding
                ' Option Strict is Off, so the text is converted to Double implicitly here.
                dblWeight = txtCategoryWeightingFactorFlooding.Text
            Case 4 'water quality
                dblWeight = txtCategoryWeightingFactorWaterQuality.Text
            Case 3 'watershed health
                dblWeight = txtCategoryWeightingFactorWatershedHealth.Text
        End Select

        dblWeight /= 100

        GetIndicatorCategoryWeight = dblWeight

    End Function

    ''' <summary>
    ''' Writes one log line per indicator of every category, in dictionary order. Each line holds
    ''' the id, the name padded to 45 characters, and the minimum and maximum with four decimals
    ''' right-aligned in 12 characters. For example, 0.5 is written as "      0.5000".
    ''' </summary>
    Private Sub WriteIndicatorStatistics()

        Dim objCategory As clsCategory
        Dim objIndicator As clsIndicator
        Dim intCategoryId As Integer

        WriteLogMsgDetail(False, "Processsing Statistics:")

        For Each intCategoryId In mobjCategories.Keys
            objCategory = mobjCategories.Item(intCategoryId)
            With objCategory
                For Each objIndicator In .Indicators.Values
                    WriteLogMsgDetail(False, _
                                        objIndicator.IndicatorId.ToString & " " & _
                                        objIndicator.IndicatorName.PadRight(45) & " " & _
                                        objIndicator.MinValue.ToString("0.0000").PadLeft(12) & "  " & _
                                        objIndicator.MaxValue.ToString("0.0000").PadLeft(12))
                Next
            End With 'objCategory
        Next

    End Sub

    ''' <summary>
    ''' Adds a field of the given type to the feature class unless FindField already finds that
    ''' name. An existing field is kept as it is, even if its type differs. Returns False after
    ''' recording two error entries, at levels 2 and 3, if adding the field throws an exception.
    ''' </summary>
    Private Function CreateField(ByRef aoIFeatureClassWatershed As IFeatureClass, ByRef strField As String, ByRef intType As Integer, ByRef objErrors As List(Of clsErrorMsg)) As Boolean

        Dim blnSuccess As Boolean = True
        Dim pNewFld As IField = Nothing
        Dim pNewFldEdit As IFieldEdit2 = Nothing

        Try
            If aoIFeatureClassWatershed.FindField(strField) = -1 Then
                Call WriteLogMsgDetail(True, "    Adding field:  " & strField)
                lblProgress.Text = "Add Field:  " & strField
                ' Lets the progress label repaint before a long-running schema change.
                System.Windows.Forms.Application.DoEvents()

                pNewFld = New Field
                pNewFldEdit = pNewFld
                With pNewFldEdit
                    .Name = strField
                    .Type = intType
                End With

                Call aoIFeatureClassWatershed.AddField(pNewFld)

            Else
                Call WriteLogMsgDetail(True, "    Field exists:  " & strField)
            End If
        Catch ex As Exception
            Call AddError(objErrors, 2, "Error adding field " & strField & " to " & aoIFeatureClassWatershed.AliasName)
            Call AddError(objErrors, 3, ex.Message)
            blnSuccess = False
        End Try

        ' Release happens after the Try, so both the success and the failure paths free the field
        ' objects.
        ReleaseComObject(pNewFld)
        ReleaseComObject(pNewFldEdit)

        CreateField = blnSuccess

    End Function

    ''' <summary>
    ''' Tries the ArcEditor product first and falls back to ArcInfo. For whichever product is
    ''' available, it checks that Spatial Analyst is available, initializes the product and checks
    ''' the extension out. A message is shown for whichever license is missing. The returned object
    ''' is what the caller keeps to release the licenses later.
    ''' </summary>
    Private Function LicenseManager() As IAoInitialize

        'description: aquires necessary product and extension licenses
        'arguments: none
        'returns: interface to the aoInitialize object to release licenses when finished

        'dim local variables
        Dim blnSuccess As Boolean = False
        Dim blnProduct As Boolean = False 'true if arceditor license is available
        Dim blnExtension As Boolean = False 'true if spatial analyst license is available
        Dim objAoInitialize As IAoInitialize = New AoInitializeClass 'Initialize arcgis components object
        Dim lngLicenseStatus As esriLicenseStatus = esriLicenseStatus.esriLicenseUnavailable 'status of license checked in or out
        Dim eProductCode As esriLicenseProductCode 'license level examined

        'arceditor license
        eProductCode = esriLicenseProductCode.esriLicenseProductCodeArcEditor
        lngLicenseStatus = objAoInitialize.IsProductCodeAvailable(eProductCode)
        blnProduct = (lngLicenseStatus = esriLicenseStatus.esriLicenseAvailable)

        If Not blnProduct Then
            eProductCode = esriLicenseProductCode.esriLicenseProductCodeArcInfo
            lngLicenseStatus = objAoInitialize.IsProductCodeAvailable(eProductCode)
            blnProduct = (lngLicenseStatus = esriLicenseStatus.esriLicenseAvailable)
        End If
        'spatial analyst license
        If blnProduct Then
            lngLicenseStatus = objAoInitialize.IsExtensionCodeAvailable(eProductCode, esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst)
            If lngLicenseStatus = esriLicenseStatus.esriLicenseAvailable Then
                lngLicenseStatus = objAoInitialize.Initialize(eProductCode)
                ' Initialization counts as successful when it checks the license out now or when
                ' the product is already initialized.
                If lngLicenseStatus = esriLicenseStatus.esriLicenseCheckedOut Or _
                    lngLicenseStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Then
                    lngLicenseStatus = objAoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCodeSpatialAnalyst)
                    If lngLicenseStatus = esriLicenseStatus.esriLicenseCheckedOut Or _
                        lngLicenseStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Then
                        blnExtension = True
                    Else
                        ' When the extension cannot be checked out after the product was
                        ' initialized, the object is released and Nothing is returned.
                        ReleaseComObject(objAoInitialize)
                        objAoInitialize = Nothing
                    End If
                End If
            End If
        End If

        If Not blnProduct Then
            'product license not aquired
            MsgBox("An ArcEditor license is required.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
        ElseIf Not blnExtension Then
            'spatial analyst license not aquired
            MsgBox("A Spatial Analyst license is required.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
        End If

        LicenseManager = objAoInitialize

    End Function

    ''' <summary>
    ''' Reads the spatial reference from the geometry definition of the class's shape field and
    ''' converts an area value in its units to square miles.
    ''' </summary>
    Private Function ConvertToSqMilesFeatureClass(ByRef aoIFeatureClass As IFeatureClass, ByRef dblValue As Double) As Double

        'returns converted value

        'description: converts from feature class spatial unit value to sq miles
        'arguments: aoIFeatureClass - feature class to convert value from
        '           dblValue - value to convert
        'returns: dblValue converted to sq miles

        ConvertToSqMilesFeatureClass = ConvertToSqMilesSpatialReference(aoIFeatureClass.Fields.Field(aoIFeatureClass.Fields.FindField(aoIFeatureClass.ShapeFieldName)).GeometryDef.SpatialReference, dblValue)

    End Function

    ''' <summary>
    ''' Converts an area to square miles. Dividing by the squared conversion factor turns square
    ''' source units into square feet, and dividing by 27,878,400 (5280 squared) turns square feet
    ''' into square miles. For example, 1,000,000 square metres divided by 0.09290304 is about
    ''' 10,763,910 square feet, or about 0.3861 square miles.
    ''' </summary>
    Private Function ConvertToSqMilesSpatialReference(ByRef aoISpatialReference As ISpatialReference, ByRef dblValue As Double) As Double

        'returns converted value

        'description: converts value from spatial units of input spatial reference to sq miles
        'arguments: aoISpatialReference - spatial reference of passed value
        'dblValue - value to be converted to sq miles
        'returns: dblValue converted to square miles

        'dim local variables
        Dim dblReturn As Double
        Dim dblConversionFactor As Double

        dblConversionFactor = GetConversionFactorToFeetSpatialReference(aoISpatialReference)

        'convert value to square feet
        dblReturn = dblValue / (dblConversionFactor * dblConversionFactor)

        'convert square feet to square miles (5280 squared)
        dblReturn /= 27878400.0#

        ConvertToSqMilesSpatialReference = dblReturn

    End Function

    ''' <summary>
    ''' Converts a length in the shape field's units to feet. For example, 100 metres divided by
    ''' 0.3048 gives about 328.08 feet.
    ''' </summary>
    Private Function ConvertToFeet(ByRef aoIFeatureClass As IFeatureClass, ByRef dblValue As Double) As Double

        'description: converts the passed input dblValue (which is in the same units as the feature classes shape field) to feet
        'arguments: aoIFeatureClass - feature class associated with dblValue
        '           dblValue - value to convert
        'returns: dblValue converted to feet
        Dim dblConvFactor As Double = GetConversionFactorToFeetFeatureClass(aoIFeatureClass)
        ConvertToFeet = dblValue / dblConvFactor

    End Function

    ''' <summary>
    ''' Uses the spatial reference of the shape field's geometry definition, the same source as
    ''' ConvertToSqMilesFeatureClass.
    ''' </summary>
    Private Function GetConversionFactorToFeetFeatureClass(ByRef aoIFeatureClass As IFeatureClass) As Double

        'description: returns a value that will convert a value from the passed feature classes shape unit to feet
        'arguments: aoIFeatureClass - feature class associated with value to be converted into feet
        'returns: unit value to be multiplied by value associated with passed pFeatureClass such that value is represented in feet

        GetConversionFactorToFeetFeatureClass = GetConversionFactorToFeetSpatialReference(aoIFeatureClass.Fields.Field(aoIFeatureClass.Fields.FindField(aoIFeatureClass.ShapeFieldName)).GeometryDef.SpatialReference)

    End Function

    ''' <summary>
    ''' The spatial reference is cast to a projected coordinate system so that its linear
    ''' CoordinateUnit can be read. For international feet, MetersPerUnit is 0.3048, which gives a
    ''' factor of 1 and leaves values unchanged.
    ''' </summary>
    Private Function GetConversionFactorToFeetSpatialReference(ByRef aoISpatialReference As ISpatialReference) As Double

        'description: returns the number of source units in one foot, from the linear unit of the spatial reference
        'arguments: aoISpatialReference - spatial reference of the value to be converted
        'returns: 0.3048 for metres; dividing a value by it gives feet

        GetConversionFactorToFeetSpatialReference = 0.3048 / CType(aoISpatialReference, IProjectedCoordinateSystem).CoordinateUnit.MetersPerUnit

    End Function

End Class
