#Region "Imports"

'System imports
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel

'ArcObjects imports
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor

Imports ESRI.ArcGIS

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Form dispose run even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtCategoryWeightingFactorTotal As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents picError As System.Windows.Forms.PictureBox
    Friend WithEvents lblError As System.Windows.Forms.Label

#Region "Properties Declarations"

    ''' <summary>
    ''' The ampersand marks the following letter as the button's access key, so the caption shows as
    ''' Close with an underlined C and Alt+C presses it.
    ''' </summary>
    Const cstrCloseButtonClose As String = "&Close"

    Dim mblnCancel As Boolean

    'Main data dictionary using the custom class, clsCategory and clsIndicator
    Dim mobjCategories As Dictionary(Of Integer, nsSellanoDst.clsCategory)

    'StreamWriter object to write to the detail log file.
    Dim mobjTextWriterDetail As TextWriter

    'DateTime object used for timing code execution
    Dim mobjDateTime As DateTime

    'Use a collection to access the dgrd objects.
    Dim mobjGrids As DataGridView()
    Dim mintX As Integer
    Dim mblnCheckinSpatialExtensionLicense As Boolean

#End Region

#Region "Methods Declarations DataGridViews for user inputs"


    ''' <summary>
    ''' Builds the seven columns of one indicator grid, loads every layer into the drop-down column,
    ''' then fills one row per indicator followed by a read-only Total row. Rows follow the order of
    ''' objIndicators.Values, so three indicators give RowCount 4: rows 0 to 2 hold indicators and
    ''' row 3 is Total. The same setup is applied to each grid, so the shared event handlers below
    ''' can rely on identical column positions.
    ''' </summary>
    Private Sub DatagridSetup(ByRef objDataGridView As DataGridView, _
                              ByRef objLayers As Dictionary(Of String, frm00Main.clsComboLayerItem), _
                               ByRef objIndicators As Dictionary(Of Integer, nsSellanoDst.clsIndicator))
        Dim intI As Integer
        Dim objIndicator As clsIndicator
        Dim intRowIndex As Integer

        ' Hiding row headers removes the row-selector strip, so column 0 is the first drawn column
        ' even though it is hidden.
        objDataGridView.RowHeadersVisible = False

        'Set row height
        'The Default: AutoSizeRowsMode = DataGridViewAutoSizeMode.AllCells
        '     AllCells    : rows will expand to accomodate content in all cells (visible or invisible)
        '     DisplayedCells    : rows will expand to accomodate content in visible cells
        'Can also be done programatically: myDataGridView.Rows(0).Height = 32
        objDataGridView.RowTemplate.Height = 20

        'CategoryId column
        Dim objColumn0CategoryId As New DataGridViewTextBoxColumn
        ' The hidden CategoryId and IndicatorId columns hold the keys into mobjCategories.
        ' EditingControlShowing and CellClick read them back as integers to find the row's
        ' indicator, with its LayerType and GeometryType.
        With objColumn0CategoryId
            .HeaderText = "CategoryId"
            .Name = "objColumn0CategoryId"
            .ReadOnly = True
            .Visible = False
        End With

        'IndicatorId column
        Dim objColumn1IndicatorId As New DataGridViewTextBoxColumn
        With objColumn1IndicatorId
            .HeaderText = "Indicator ID"
            .Name = "objColumn1IndicatorId"
            .ReadOnly = True
            .Visible = False
        End With

        'Name column
        Dim objColumn2IndicatorName As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn
        ' The name column is read-only and shaded ButtonFace so it reads as a label rather than an
        ' input.
        With objColumn2IndicatorName
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            .HeaderText = "Indicator"
            .Name = "objColumn2IndicatorName"
            .ReadOnly = True
            .SortMode = DataGridViewColumnSortMode.NotSortable
            'Header Cell Style
            Dim objDataGridViewCellStyleName0 As DataGridViewCellStyle = New DataGridViewCellStyle
            objDataGridViewCellStyleName0.Alignment = DataGridViewContentAlignment.BottomLeft
            .HeaderCell.Style = objDataGridViewCellStyleName0
            'Column Cell Style
            Dim objDataGridViewCellStyleName1 As DataGridViewCellStyle = New DataGridViewCellStyle
            objDataGridViewCellStyleName1.BackColor = System.Drawing.SystemColors.ButtonFace
            .DefaultCellStyle = objDataGridViewCellStyleName1

        End With

        'Weight
        Dim objColumn3Weight As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn
        ' Weight is the only free-text column the user edits. N1 shows one decimal place, so a
        ' stored 3 displays as 3.0 and 2.5 as 2.5. With NullValue set to Nothing an empty cell
        ' shows blank instead of a substituted default.
        With objColumn3Weight
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            .HeaderText = "Weight"
            .Name = "objColumn3Weight"
            .SortMode = DataGridViewColumnSortMode.NotSortable
            .MinimumWidth = 50
            'Header Cell Style
            Dim objDataGridViewCellStyle101 As DataGridViewCellStyle
            objDataGridViewCellStyle101 = New DataGridViewCellStyle
            objDataGridViewCellStyle101.Alignment = DataGridViewContentAlignment.BottomRight
            .HeaderCell.Style = objDataGridViewCellStyle101
            'Column Cell Style
            Dim objDataGridViewCellStyle1 As DataGridViewCellStyle
            objDataGridViewCellStyle1 = New DataGridViewCellStyle
            objDataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleRight
            objDataGridViewCellStyle1.Format = "N1"
            objDataGridViewCellStyle1.NullValue = Nothing
            .DefaultCellStyle = objDataGridViewCellStyle1
        End With

        'Default Weight
        Dim objColumn4DefaultWeight As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn
        ' Same display format as Weight but read-only and shaded, so the user can compare it with
        ' the editable Weight beside it.
        With objColumn4DefaultWeight
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            .HeaderText = "Default" & vbCrLf & "Weight"
            .Name = "objColumn4DefaultWeight"
            .SortMode = DataGridViewColumnSortMode.NotSortable
            .MinimumWidth = 50
            .ReadOnly = True
            'Header Cell Style
            Dim objDataGridViewCellStyle901 As DataGridViewCellStyle
            objDataGridViewCellStyle901 = New DataGridViewCellStyle
            objDataGridViewCellStyle901.Alignment = DataGridViewContentAlignment.BottomRight
            .HeaderCell.Style = objDataGridViewCellStyle901
            'Column Cell Style
            Dim objDataGridViewCellStyle4 As DataGridViewCellStyle
            objDataGridViewCellStyle4 = New DataGridViewCellStyle
            objDataGridViewCellStyle4.Alignment = DataGridViewContentAlignment.MiddleRight
            objDataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.ButtonFace
            objDataGridViewCellStyle4.Format = "N1"
            objDataGridViewCellStyle4.NullValue = Nothing
            .DefaultCellStyle = objDataGridViewCellStyle4
        End With

        'Layers Column
        Dim objColumn5Layer As DataGridViewComboBoxColumn = New DataGridViewComboBoxColumn
        ' Fill gives the layer drop-down whatever width the other columns leave, and Sorted orders
        ' its items by their display text rather than by insertion order.
        With objColumn5Layer
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .HeaderText = "Feature Layer"
            .Name = "objColumn5Layer"
            .Resizable = DataGridViewTriState.True
            .Sorted = True
            'Header Cell Style
            Dim objDataGridViewCellStyle3 As DataGridViewCellStyle
            objDataGridViewCellStyle3 = New DataGridViewCellStyle
            objDataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.BottomLeft
            .HeaderCell.Style = objDataGridViewCellStyle3

        End With

        'Poll User
        Dim objColumn6AddLayer As DataGridViewButtonColumn = New DataGridViewButtonColumn
        ' Width 22 leaves room for the add-layer bitmap that DataGridCellPainting draws 2 pixels
        ' in from the cell's top-left corner.
        With objColumn6AddLayer
            .FlatStyle = FlatStyle.System
            .HeaderText = "" 'plus sign
            .Name = "objColumn6AddLayer"
            .Width = 22
            Dim objDataGridViewCellStyle2 As DataGridViewCellStyle
            objDataGridViewCellStyle2 = New DataGridViewCellStyle
            objDataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.ButtonFace
            .DefaultCellStyle = objDataGridViewCellStyle2
        End With

        With objDataGridView.Columns
            ' This order fixes the column indexes used everywhere else in the form. Inserting or
            ' reordering a column here means updating DatagridColumns.
            .AddRange(objColumn0CategoryId, objColumn1IndicatorId, objColumn2IndicatorName, _
                       objColumn3Weight, objColumn4DefaultWeight, objColumn5Layer, objColumn6AddLayer)
        End With
        ' Must run after AddRange, because it finds the drop-down column by its index in the
        ' grid's column collection.
        DataGridViewSetupComboBoxColumn(objLayers, objDataGridView)


        'Add Iindicators to datagrid
        objDataGridView.RowCount = objIndicators.Count + 1
        ' Starting at -1 lets the increment at the top of the loop put the first indicator on row
        ' 0.
        intRowIndex = -1
        For Each objIndicator In objIndicators.Values
            intRowIndex += 1
            ' The ids are stored as text. Readers convert them back with Convert.ToInt32 or CInt
            ' before using them as dictionary keys.
            objDataGridView.Item(DatagridColumns.Col00CategoryId, intRowIndex).Value = objIndicator.CategoryId.ToString
            objDataGridView.Item(DatagridColumns.Col01IndicatorId, intRowIndex).Value = objIndicator.IndicatorId.ToString
            objDataGridView.Item(DatagridColumns.Col02IndicatorName, intRowIndex).Value = objIndicator.IndicatorName
        Next

        'Add Total row to datagrid
        intRowIndex += 1
        ' After the loop intRowIndex has been incremented once more, so it points at the last row.
        ' With three indicators that is row 3. The Total row's Weight starts at 0.
        objDataGridView.Item(DatagridColumns.Col02IndicatorName, intRowIndex).Value = "Total"
        objDataGridView.Item(DatagridColumns.Col03Weight, intRowIndex).Value = 0

        ' Swapping the button cell for a text cell removes the add-layer button from the Total row
        ' only. The other rows keep the column's button cells.
        objDataGridView.Rows.Item(intRowIndex).Cells(DatagridColumns.Col06AddLayer) = New DataGridViewTextBoxCell
        ' Loops over column indexes 2 through 6, which relies on DatagridColumns numbering those
        ' columns consecutively in the AddRange order.
        For intI = DatagridColumns.Col02IndicatorName To DatagridColumns.Col06AddLayer
            objDataGridView.Rows(intRowIndex).Cells(intI).ReadOnly = True
            objDataGridView.Rows(intRowIndex).Cells(intI).Style.BackColor = System.Drawing.SystemColors.ButtonFace
        Next

        'The total row does not have a Feature layer or add a feature layer button.
        'So, hide the combobox.
        With CType(objDataGridView.Rows(intRowIndex).Cells(DatagridColumns.Col05Layer), DataGridViewComboBoxCell)
            ' A display style of Nothing hides the drop-down arrow and box, so the Total row's
            ' layer cell appears empty.
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
        End With

    End Sub

    ''' <summary>
    ''' Fills the drop-down column's master item list from objLayers. DisplayMember and ValueMember
    ''' come from clsComboLayerItem, so each cell shows a layer's display text and stores its value.
    ''' DataGridEditingControlShowing later copies a filtered subset of this list into the editing
    ''' control for each row.
    ''' </summary>
    Private Sub DataGridViewSetupComboBoxColumn(ByRef objLayers As Dictionary(Of String, frm00Main.clsComboLayerItem), _
                             ByRef grdX As DataGridView)
        Dim cboColumn As DataGridViewComboBoxColumn = grdX.Columns.Item(DatagridColumns.Col05Layer)

        With cboColumn
            .DisplayMember = frm00Main.clsComboLayerItem.DisplayMember
            .ValueMember = frm00Main.clsComboLayerItem.ValueMember
        End With

        ' Items are added in dictionary order. The column's Sorted setting then orders them for
        ' display.
        For Each objLayer As frm00Main.clsComboLayerItem In objLayers.Values
            cboColumn.Items.Add(objLayer)
        Next

    End Sub

#Region "Data Grid Events"

    ''' <summary>
    ''' Each grid forwards its DataError to one shared routine, so all three grids react the same
    ''' way. The sender identifies which grid raised the event.
    ''' </summary>
    Private Sub dgrdFlooding_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgrdFlooding.DataError
        DataGridDataError(sender, e)
    End Sub

    Private Sub dgrdWaterQuality_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgrdWaterQuality.DataError
        DataGridDataError(sender, e)
    End Sub
    Private Sub dgrdWatershedHealth_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgrdWatershedHealth.DataError
        DataGridDataError(sender, e)
    End Sub

    ''' <summary>
    ''' A grid that parses an edited weight before CellValidating (Mono's) fails on text that is no
    ''' number: it is refused with CellValidating's message, and the user stays in the cell.
    ''' </summary>
    Private Sub DataGridDataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
        ' Context is a flags value, so the bitwise And tests for the Commit bit among any others
        ' that are set. Handling the event at all suppresses the grid's default error dialog, so
        ' errors in other columns or contexts pass without a message.
        If e.ColumnIndex = DatagridColumns.Col03Weight AndAlso (e.Context And DataGridViewDataErrorContexts.Commit) <> 0 Then
            MsgBox("Value must be numeric.", MsgBoxStyle.Exclamation, MiraTro.ApplicationTitle)
        End If
    End Sub

    ''' <summary>
    ''' All three grids route EditingControlShowing here, so drop-down filtering works the same in
    ''' each grid.
    ''' </summary>
    Private Sub dgrdFlooding_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgrdFlooding.EditingControlShowing
        DataGridEditingControlShowing(sender, e)
    End Sub
    Private Sub dgrdWaterQuality_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgrdWaterQuality.EditingControlShowing
        DataGridEditingControlShowing(sender, e)
    End Sub
    Private Sub dgrdWatershedHealth_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgrdWatershedHealth.EditingControlShowing
        DataGridEditingControlShowing(sender, e)
    End Sub

    ''' <summary>
    ''' Runs when a cell enters edit mode. For the layer column it refills the grid's shared combo
    ''' editing control with only the layers that fit the current row's indicator. The grid reuses
    ''' one editing control instance, which is why the handler is removed before it is added: the
    ''' control keeps exactly one subscription, and DataGridComboboxSelectedItemChanged fires once
    ''' per change.
    ''' </summary>
    Private Sub DataGridEditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        Dim grdX As DataGridView = CType(sender, DataGridView)
        Dim lngCategoryId As Integer
        Dim lngIndicatorId As Integer
        Dim intGeometryType As Integer
        Dim intLayerType As Integer

        ' Cells in other columns get their editing control unchanged.
        If grdX.CurrentCell.ColumnIndex = DatagridColumns.Col05Layer Then
            Dim colFeatureClass As DataGridViewComboBoxColumn = CType(grdX.Columns(DatagridColumns.Col05Layer), DataGridViewComboBoxColumn)
            Dim cboCell As DataGridViewComboBoxEditingControl = CType(e.Control, DataGridViewComboBoxEditingControl)
            RemoveHandler cboCell.SelectedIndexChanged, AddressOf DataGridComboboxSelectedItemChanged
            AddHandler cboCell.SelectedIndexChanged, AddressOf DataGridComboboxSelectedItemChanged
            'If setting items programatically you NEED to do this 
            cboCell.Items.Clear()
            'This should also probably change formatted value...
            cboCell.ValueMember = "FullPath"
            ' The editing control is emptied and refilled on every edit. Without that, items from
            ' the previous row's filter would remain in the reused control.
            cboCell.DisplayMember = "Name"
            ' Dictionary lookups with these keys throw if a category or indicator id is absent
            ' from mobjCategories.
            lngCategoryId = Convert.ToInt32(grdX.Item(DatagridColumns.Col00CategoryId, grdX.CurrentCell.RowIndex).Value)
            lngIndicatorId = Convert.ToInt32(grdX.Item(DatagridColumns.Col01IndicatorId, grdX.CurrentCell.RowIndex).Value)
            intLayerType = mobjCategories.Item(lngCategoryId).Indicators.Item(lngIndicatorId).LayerType
            ' In the filter below AndAlso binds tighter than OrElse. The test therefore reads as:
            ' (raster indicator and raster item) or (feature indicator, feature item and matching
            ' geometry). For example, a feature indicator with geometry g keeps only feature items
            ' whose GeometryType is g.
            intGeometryType = mobjCategories.Item(lngCategoryId).Indicators.Item(lngIndicatorId).GeometryType

            'Filter of the items that the combobox displays
            For Each objItem As frm00Main.clsComboLayerItem In colFeatureClass.Items
                'If the current indicator is of type Raster (1) then only add the raster layers to the layer list
                '   or if the current indicator is of type Feature Layer (2) and the object layer type matches
                '     the current indicator layer type and the geometry type of the layer matches the current indicator geometry type

                If intLayerType = 1 AndAlso objItem.LayerType = intLayerType OrElse _
                     intLayerType = clsIndicator.enuLayerType.Feature AndAlso objItem.LayerType = intLayerType AndAlso _
                     objItem.GeometryType = intGeometryType Then
                    If objItem.LayerType = intLayerType Then
                        cboCell.Items.Add(objItem)
                    End If
                End If
            Next objItem
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------------
    Private Sub DataGridComboboxSelectedItemChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Copies the selection into the current cell as soon as it changes. The cell then holds
        ' the layer's FullPathDelimited rather than the displayed text, and clearing the selection
        ' empties the cell.
        Dim cbo As ComboBox = CType(sender, ComboBox)
        ' The editing control knows its grid, wherever the grid hosts it.
        Dim grdX As DataGridView = CType(cbo, DataGridViewComboBoxEditingControl).EditingControlDataGridView

        ' Only the layer column's cell is written. The handler stays attached to the reused
        ' editing control between edits.
        If grdX.CurrentCell.ColumnIndex = DatagridColumns.Col05Layer Then
            If cbo.SelectedItem Is Nothing Then
                grdX.CurrentCell.Value = Nothing
            Else
                grdX.CurrentCell.Value = CType(cbo.SelectedItem, frm00Main.clsComboLayerItem).FullPathDelimited
            End If
        End If
    End Sub


    ''' <summary>
    ''' All three grids share one CellValueChanged routine.
    ''' </summary>
    Private Sub dgrdFlooding_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdFlooding.CellValueChanged
        DataGridCellValueChanged(sender, e)
    End Sub

    Private Sub dgrdWaterQuality_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdWaterQuality.CellValueChanged
        DataGridCellValueChanged(sender, e)
    End Sub
    Private Sub dgrdWatershedHealth_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdWatershedHealth.CellValueChanged
        DataGridCellValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' A value the user commits. A grid that stores it only after CellValidated (Mono's) has the
    ''' total worked out again here; one that stores a drop-down's shown name rather than its value
    ''' has the name turned back into the layer's FullPathDelimited.
    ''' </summary>
    Private Sub DataGridCellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        Dim grdX As DataGridView = CType(sender, DataGridView)

        ' Only changes made while the same cell is being edited are handled. Values written by
        ' code outside edit mode pass through untouched, such as those from DatagridSetup or
        ' CellClick.
        If grdX.IsCurrentCellInEditMode AndAlso grdX.CurrentCell.ColumnIndex = e.ColumnIndex Then
            If e.ColumnIndex = DatagridColumns.Col05Layer Then
                Dim objItem As frm00Main.clsComboLayerItem = CType(CType(grdX.EditingControl, ComboBox).SelectedItem, frm00Main.clsComboLayerItem)
                ' The cell is rewritten only when it holds the item's Name. When the assignment
                ' raises CellValueChanged again, the cell now holds the path, which differs from
                ' the name, so there is no second rewrite and no loop.
                If objItem IsNot Nothing AndAlso objItem.Name.Equals(grdX.CurrentCell.Value) Then
                    grdX.CurrentCell.Value = objItem.FullPathDelimited
                End If
            Else
                ' Any other edited column is passed on, and DataGridCellValidated itself acts only
                ' on Weight.
                DataGridCellValidated(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' All three grids share one CellValidating routine.
    ''' </summary>
    Private Sub dgrdFlooding_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgrdFlooding.CellValidating
        DataGridCellValidating(sender, e)
    End Sub
    Private Sub dgrdWaterQuality_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgrdWaterQuality.CellValidating
        DataGridCellValidating(sender, e)
    End Sub
    Private Sub dgrdWatershedHealth_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgrdWatershedHealth.CellValidating
        DataGridCellValidating(sender, e)
    End Sub

    Private Sub DataGridCellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs)
        ' Confirms that the value of the "Weight" column are positive numbers.
        If e.ColumnIndex = DatagridColumns.Col03Weight Then
            Dim grdX As DataGridView = CType(sender, DataGridView)

            ' Empty text is accepted. A blank weight later reads as 0 through
            ' DatagridCellValueDouble.
            If e.FormattedValue.ToString().Length > 0 Then
                ' Text such as abc is refused. Setting e.Cancel keeps the user in the cell until
                ' the value is corrected or cleared.
                If IsNumeric(e.FormattedValue) = False Then
                    MsgBox("Value must be numeric.", MsgBoxStyle.Exclamation, MiraTro.ApplicationTitle)
                    e.Cancel = True

                ElseIf e.FormattedValue.ToString().IndexOf("-") > -1 Then
                    MsgBox("Value must be a positive value.", MsgBoxStyle.Exclamation, MiraTro.ApplicationTitle)
                    e.Cancel = True
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' All three grids share one CellValidated routine.
    ''' </summary>
    Private Sub dgrdFlooding_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdFlooding.CellValidated
        DataGridCellValidated(sender, e)
    End Sub

    Private Sub dgrdWaterQuality_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdWaterQuality.CellValidated
        DataGridCellValidated(sender, e)
    End Sub
    Private Sub dgrdWatershedHealth_CellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdWatershedHealth.CellValidated
        DataGridCellValidated(sender, e)
    End Sub


    Private Sub DataGridCellValidated(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        ' Recalculates the category total after a "Weight" value has been validated.
        If e.ColumnIndex = DatagridColumns.Col03Weight Then
            Dim grdX As DataGridView = CType(sender, DataGridView)
            ' Excludes the header index -1 and the last row, which is Total. With four rows,
            ' editing rows 0 to 2 recalculates and row 3 does not. Because And does not
            ' short-circuit, both bounds are always evaluated.
            If e.RowIndex > -1 And e.RowIndex < grdX.RowCount - 1 Then
                ' The category total is recalculated from the grid first, then UpdateControlState
                ' runs.
                CalculateCategoryItemTotal(grdX)
                UpdateControlState()
            End If
        End If
    End Sub
    ''' <summary>
    ''' All three grids share one CellClick routine.
    ''' </summary>
    Private Sub dgrdFlooding_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgrdFlooding.CellClick
        DataGridCellClick(sender, e)
    End Sub

    Private Sub dgrdWaterQuality_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgrdWaterQuality.CellClick
        DataGridCellClick(sender, e)
    End Sub

    Private Sub dgrdWatershedHealth_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgrdWatershedHealth.CellClick
        DataGridCellClick(sender, e)
    End Sub

    ''' <summary>
    ''' Handles a click on an indicator row's add-layer button. It opens a dataset picker restricted
    ''' to the indicator's layer and geometry type and rooted at the chosen geodatabase, then stores
    ''' the result in that row's layer cell.
    ''' </summary>
    Private Sub DataGridCellClick(sender As Object, e As DataGridViewCellEventArgs)
        Dim grdX As DataGridView
        Dim objItem As frm00Main.clsComboLayerItem
        Dim lngCategoryId As Integer
        Dim lngIndicatorId As Integer

        ' The add-layer button does nothing in the header and Total rows, nor until a geodatabase
        ' has been chosen and its path is held in txtGeodatabase.Tag. That path is the browse
        ' location passed below.
        If e.ColumnIndex = DatagridColumns.Col06AddLayer AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < CType(sender, DataGridView).RowCount - 1 AndAlso Not txtGeodatabase.Tag Is Nothing AndAlso txtGeodatabase.Tag.ToString.Length > 0 Then
            'Add a layer
            grdX = CType(sender, DataGridView)
            ' The hidden id columns of the current row select the indicator whose LayerType,
            ' GeometryType and category name are passed to the picker.
            lngCategoryId = CInt(grdX.Item(DatagridColumns.Col00CategoryId, grdX.CurrentCell.RowIndex).Value)
            lngIndicatorId = CInt(grdX.Item(DatagridColumns.Col01IndicatorId, grdX.CurrentCell.RowIndex).Value)
            objItem = UserSelectFeatureClass("Select " & grdX.Item(DatagridColumns.Col02IndicatorName, e.RowIndex).Value.ToString & " Indicator Dataset", _
                                             mobjCategories.Item(lngCategoryId).Indicators.Item(lngIndicatorId).LayerType, _
                                             mobjCategories.Item(lngCategoryId).Indicators.Item(lngIndicatorId).GeometryType, _
                                             txtGeodatabase.Tag.ToString, _
                                             False, _
                                             mobjCategories.Item(lngCategoryId).CategoryName)
            ' When UserSelectFeatureClass returns Nothing, the layer cell keeps its previous
            ' value.
            If Not objItem Is Nothing Then
                'Add the the cbo for the indicator (the row, e.RowIndex)
                grdX.Item(DatagridColumns.Col05Layer, e.RowIndex).Value = objItem.FullPathDelimited
            End If
        End If
    End Sub

    ''' <summary>
    ''' All three grids share one CellPainting routine.
    ''' </summary>
    Private Sub dgrdFlooding_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgrdFlooding.CellPainting
        DataGridCellPainting(sender, e)
    End Sub

    Private Sub dgrdWaterQuality_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgrdWaterQuality.CellPainting
        DataGridCellPainting(sender, e)
    End Sub

    Private Sub dgrdWatershedHealth_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgrdWatershedHealth.CellPainting
        DataGridCellPainting(sender, e)
    End Sub

    ''' <summary>
    ''' For indicator rows the cell is painted normally and the add-layer bitmap is drawn on top.
    ''' Setting e.Handled stops the grid's own painting from drawing over the image. The header row
    ''' and Total row fall through to default painting.
    ''' </summary>
    Private Sub DataGridCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgrdFlooding.CellPainting
        ' Paint the add layer button image in every indicator row (not the total row).
        If e.ColumnIndex = DatagridColumns.Col06AddLayer AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < CType(sender, DataGridView).RowCount - 1 Then
            ' Paint the background, content, and borders.  
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            ' Get the image to be drawn.  
            Dim im As Bitmap = My.Resources.bmpAddLayer
            'Use the top left pixel color as the transparent color.
            im.MakeTransparent(im.GetPixel(0, 0))
            ' Draw the image in the cell.  
            e.Graphics.DrawImage(im, e.CellBounds.Left + 2, e.CellBounds.Top + 2)
            ' Reading a My.Resources image property returns a new Bitmap each time. That is why it
            ' is made transparent on every paint and disposed right after drawing.
            im.Dispose()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns False for Nothing or whitespace-only text, so "  " gives False while "0" gives True.
    ''' The parameters run row then column, the reverse of the grid's Item(column, row) order.
    ''' </summary>
    Private Function DatagridCellHasData(ByRef grdX As DataGridView, intRow As Integer, intCol As Integer) As Boolean
        If Not grdX.Item(intCol, intRow).Value Is Nothing AndAlso grdX.Item(intCol, intRow).Value.ToString.Trim.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A blank or missing value reads as 0, so "2.5" gives 2.5 and "" gives 0. CDbl parses with the
    ''' current culture and throws on text that is not numeric.
    ''' </summary>
    Private Function DatagridCellValueDouble(ByRef grdX As DataGridView, intRow As Integer, intCol As Integer) As Double
        If DatagridCellHasData(grdX, intRow, intCol) Then
            Return CDbl(grdX.Item(intCol, intRow).Value)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' A blank or missing value reads as an empty string rather than Nothing.
    ''' </summary>
    Private Function DatagridCellValueString(ByRef grdX As DataGridView, intRow As Integer, intCol As Integer) As String
        If DatagridCellHasData(grdX, intRow, intCol) Then
            Return grdX.Item(intCol, intRow).Value.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' All three grids share one CellFormatting routine.
    ''' </summary>
    Private Sub dgrdFlooding_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgrdFlooding.CellFormatting
        DataGridViewCellFormatting(sender, e)
    End Sub

    Private Sub dgrdWaterQuality_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgrdWaterQuality.CellFormatting
        DataGridViewCellFormatting(sender, e)
    End Sub


    Private Sub dgrdWatershedHealth_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgrdWatershedHealth.CellFormatting
        DataGridViewCellFormatting(sender, e)
    End Sub
    ''' <summary>
    ''' Leaves e untouched, so each cell keeps the Format and NullValue from its column's
    ''' DefaultCellStyle set in DatagridSetup.
    ''' </summary>
    Private Sub DataGridViewCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)

    End Sub

#End Region
#End Region

End Class
