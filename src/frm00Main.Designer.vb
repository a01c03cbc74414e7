Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile

Partial Class frm00Main
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm00Main))
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.dgrdFlooding = New System.Windows.Forms.DataGridView()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.dgrdWatershedHealth = New System.Windows.Forms.DataGridView()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.dgrdWaterQuality = New System.Windows.Forms.DataGridView()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnGeodatabase = New System.Windows.Forms.Button()
        Me.lblGeodatabase = New System.Windows.Forms.Label()
        Me.txtGeodatabase = New System.Windows.Forms.TextBox()
        Me.btnResultsLocation = New System.Windows.Forms.Button()
        Me.lblResultsLocation = New System.Windows.Forms.Label()
        Me.txtResultsLocation = New System.Windows.Forms.TextBox()
        Me.btnFeatureLayerAnalysisArea = New System.Windows.Forms.Button()
        Me.btnLoadDefaultLayers = New System.Windows.Forms.Button()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.cboFeatureLayerAnalysisArea = New System.Windows.Forms.ComboBox()
        Me.cboDefaultWeighting = New System.Windows.Forms.ComboBox()
        Me.grpData = New System.Windows.Forms.GroupBox()
        Me.tblData = New System.Windows.Forms.TableLayoutPanel()
        Me.tblSponsorLogos = New System.Windows.Forms.TableLayoutPanel()
        Me.picSponsorSellano = New System.Windows.Forms.PictureBox()
        Me.picPen = New System.Windows.Forms.PictureBox()
        Me.lblSponsorZalnerio = New System.Windows.Forms.Label()
        Me.picSponsorZalnerio = New System.Windows.Forms.PictureBox()
        Me.lblFeatureLayerAnalysisArea = New System.Windows.Forms.Label()
        Me.lblDefaultWeighting = New System.Windows.Forms.Label()
        Me.lblCategoryWeightingFactors = New System.Windows.Forms.Label()
        Me.lblCategoryWeightingFactorFlooding = New System.Windows.Forms.Label()
        Me.txtCategoryWeightingFactorFlooding = New System.Windows.Forms.TextBox()
        Me.txtCategoryWeightingFactorFloodingDefault = New System.Windows.Forms.TextBox()
        Me.lblCategoryWeightingFactorWatershedHealth = New System.Windows.Forms.Label()
        Me.txtCategoryWeightingFactorWatershedHealth = New System.Windows.Forms.TextBox()
        Me.txtCategoryWeightingFactorWatershedHealthDefault = New System.Windows.Forms.TextBox()
        Me.lblCategoryWeightingFactorWaterQuality = New System.Windows.Forms.Label()
        Me.txtCategoryWeightingFactorWaterQuality = New System.Windows.Forms.TextBox()
        Me.txtCategoryWeightingFactorWaterQualityDefault = New System.Windows.Forms.TextBox()
        Me.lblTotalUnderscore = New System.Windows.Forms.Label()
        Me.lblCategoryWeightingFactorTotal = New System.Windows.Forms.Label()
        Me.txtCategoryWeightingFactorTotal = New System.Windows.Forms.TextBox()
        Me.lblDatasetInputs = New System.Windows.Forms.Label()
        Me.tabDatasetInputs = New System.Windows.Forms.TabControl()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.tblMain = New System.Windows.Forms.TableLayoutPanel()
        Me.lblError = New System.Windows.Forms.Label()
        Me.picError = New System.Windows.Forms.PictureBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TabPage2.SuspendLayout()
        CType(Me.dgrdFlooding, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        CType(Me.dgrdWatershedHealth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        CType(Me.dgrdWaterQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpData.SuspendLayout()
        Me.tblData.SuspendLayout()
        Me.tblSponsorLogos.SuspendLayout()
        CType(Me.picSponsorSellano, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSponsorZalnerio, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabDatasetInputs.SuspendLayout()
        Me.tblMain.SuspendLayout()
        CType(Me.picError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.dgrdFlooding)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(626, 261)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Flooding"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'dgrdFlooding
        '
        Me.dgrdFlooding.AllowUserToAddRows = False
        Me.dgrdFlooding.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgrdFlooding.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgrdFlooding.Location = New System.Drawing.Point(3, 3)
        Me.dgrdFlooding.MultiSelect = False
        Me.dgrdFlooding.Name = "dgrdFlooding"
        Me.dgrdFlooding.Size = New System.Drawing.Size(620, 255)
        Me.dgrdFlooding.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.dgrdWatershedHealth)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(626, 261)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Watershed Health"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'dgrdWatershedHealth
        '
        Me.dgrdWatershedHealth.AllowUserToAddRows = False
        Me.dgrdWatershedHealth.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgrdWatershedHealth.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgrdWatershedHealth.Location = New System.Drawing.Point(3, 3)
        Me.dgrdWatershedHealth.MultiSelect = False
        Me.dgrdWatershedHealth.Name = "dgrdWatershedHealth"
        Me.dgrdWatershedHealth.Size = New System.Drawing.Size(620, 255)
        Me.dgrdWatershedHealth.TabIndex = 1
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.dgrdWaterQuality)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(626, 261)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Water Quality"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'dgrdWaterQuality
        '
        Me.dgrdWaterQuality.AllowUserToAddRows = False
        Me.dgrdWaterQuality.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgrdWaterQuality.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgrdWaterQuality.Location = New System.Drawing.Point(3, 3)
        Me.dgrdWaterQuality.MultiSelect = False
        Me.dgrdWaterQuality.Name = "dgrdWaterQuality"
        Me.dgrdWaterQuality.Size = New System.Drawing.Size(620, 255)
        Me.dgrdWaterQuality.TabIndex = 2
        '
        'btnClose
        '
        Me.btnClose.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnClose.Location = New System.Drawing.Point(574, 554)
        Me.btnClose.Name = "btnClose"
        Me.tblMain.SetRowSpan(Me.btnClose, 3)
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.btnClose, "Close or Cancel")
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnGeodatabase
        '
        Me.btnGeodatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGeodatabase.Location = New System.Drawing.Point(368, 3)
        Me.btnGeodatabase.MinimumSize = New System.Drawing.Size(21, 21)
        Me.btnGeodatabase.Name = "btnGeodatabase"
        Me.btnGeodatabase.Size = New System.Drawing.Size(21, 21)
        Me.btnGeodatabase.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.btnGeodatabase, "Select Project Geodatabase")
        Me.btnGeodatabase.UseVisualStyleBackColor = True
        '
        'lblGeodatabase
        '
        Me.lblGeodatabase.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblGeodatabase.AutoSize = True
        Me.lblGeodatabase.Location = New System.Drawing.Point(3, 6)
        Me.lblGeodatabase.Name = "lblGeodatabase"
        Me.lblGeodatabase.Size = New System.Drawing.Size(74, 13)
        Me.lblGeodatabase.TabIndex = 0
        Me.lblGeodatabase.Text = "Geodatabase:"
        '
        'txtGeodatabase
        '
        Me.txtGeodatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblData.SetColumnSpan(Me.txtGeodatabase, 3)
        Me.txtGeodatabase.Location = New System.Drawing.Point(150, 3)
        Me.txtGeodatabase.Name = "txtGeodatabase"
        Me.txtGeodatabase.ReadOnly = True
        Me.txtGeodatabase.Size = New System.Drawing.Size(212, 20)
        Me.txtGeodatabase.TabIndex = 1
        '
        'btnResultsLocation
        '
        Me.btnResultsLocation.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnResultsLocation.Location = New System.Drawing.Point(368, 53)
        Me.btnResultsLocation.MinimumSize = New System.Drawing.Size(21, 21)
        Me.btnResultsLocation.Name = "btnResultsLocation"
        Me.btnResultsLocation.Size = New System.Drawing.Size(21, 21)
        Me.btnResultsLocation.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.btnResultsLocation, "Select Results Featureclass")
        Me.btnResultsLocation.UseVisualStyleBackColor = True
        '
        'lblResultsLocation
        '
        Me.lblResultsLocation.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblResultsLocation.AutoSize = True
        Me.lblResultsLocation.Location = New System.Drawing.Point(3, 56)
        Me.lblResultsLocation.Name = "lblResultsLocation"
        Me.lblResultsLocation.Size = New System.Drawing.Size(89, 13)
        Me.lblResultsLocation.TabIndex = 6
        Me.lblResultsLocation.Text = "Results Location:"
        '
        'txtResultsLocation
        '
        Me.txtResultsLocation.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblData.SetColumnSpan(Me.txtResultsLocation, 3)
        Me.txtResultsLocation.Location = New System.Drawing.Point(150, 53)
        Me.txtResultsLocation.Name = "txtResultsLocation"
        Me.txtResultsLocation.ReadOnly = True
        Me.txtResultsLocation.Size = New System.Drawing.Size(212, 20)
        Me.txtResultsLocation.TabIndex = 7
        '
        'btnFeatureLayerAnalysisArea
        '
        Me.btnFeatureLayerAnalysisArea.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFeatureLayerAnalysisArea.Location = New System.Drawing.Point(368, 28)
        Me.btnFeatureLayerAnalysisArea.MinimumSize = New System.Drawing.Size(21, 21)
        Me.btnFeatureLayerAnalysisArea.Name = "btnFeatureLayerAnalysisArea"
        Me.btnFeatureLayerAnalysisArea.Size = New System.Drawing.Size(21, 21)
        Me.btnFeatureLayerAnalysisArea.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.btnFeatureLayerAnalysisArea, "Select Analysis Area Feature Class")
        Me.btnFeatureLayerAnalysisArea.UseVisualStyleBackColor = True
        '
        'btnLoadDefaultLayers
        '
        Me.btnLoadDefaultLayers.AutoSize = True
        Me.btnLoadDefaultLayers.Location = New System.Drawing.Point(150, 3)
        Me.btnLoadDefaultLayers.MinimumSize = New System.Drawing.Size(21, 21)
        Me.btnLoadDefaultLayers.Name = "btnLoadDefaultLayers"
        Me.btnLoadDefaultLayers.Size = New System.Drawing.Size(104, 21)
        Me.btnLoadDefaultLayers.TabIndex = 2
        Me.btnLoadDefaultLayers.Text = "Load Default Data"
        Me.btnLoadDefaultLayers.UseVisualStyleBackColor = True
        '
        'btnRun
        '
        Me.btnRun.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnRun.Location = New System.Drawing.Point(493, 554)
        Me.btnRun.Name = "btnRun"
        Me.tblMain.SetRowSpan(Me.btnRun, 3)
        Me.btnRun.Size = New System.Drawing.Size(75, 23)
        Me.btnRun.TabIndex = 4
        Me.btnRun.Text = "&Run"
        Me.ToolTip1.SetToolTip(Me.btnRun, "Run Analysis")
        Me.btnRun.UseVisualStyleBackColor = True
        '
        'cboFeatureLayerAnalysisArea
        '
        Me.cboFeatureLayerAnalysisArea.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblData.SetColumnSpan(Me.cboFeatureLayerAnalysisArea, 3)
        Me.cboFeatureLayerAnalysisArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFeatureLayerAnalysisArea.FormattingEnabled = True
        Me.cboFeatureLayerAnalysisArea.Location = New System.Drawing.Point(150, 28)
        Me.cboFeatureLayerAnalysisArea.Name = "cboFeatureLayerAnalysisArea"
        Me.cboFeatureLayerAnalysisArea.Size = New System.Drawing.Size(212, 21)
        Me.cboFeatureLayerAnalysisArea.Sorted = True
        Me.cboFeatureLayerAnalysisArea.TabIndex = 4
        '
        'cboDefaultWeighting
        '
        Me.cboDefaultWeighting.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tblData.SetColumnSpan(Me.cboDefaultWeighting, 3)
        Me.cboDefaultWeighting.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDefaultWeighting.FormattingEnabled = True
        Me.cboDefaultWeighting.Location = New System.Drawing.Point(150, 78)
        Me.cboDefaultWeighting.Name = "cboDefaultWeighting"
        Me.cboDefaultWeighting.Size = New System.Drawing.Size(212, 21)
        Me.cboDefaultWeighting.Sorted = True
        Me.cboDefaultWeighting.TabIndex = 10
        '
        'grpData
        '
        Me.tblMain.SetColumnSpan(Me.grpData, 5)
        Me.grpData.Controls.Add(Me.tblData)
        Me.grpData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpData.Location = New System.Drawing.Point(3, 3)
        Me.grpData.Name = "grpData"
        Me.grpData.Size = New System.Drawing.Size(646, 542)
        Me.grpData.TabIndex = 0
        Me.grpData.TabStop = False
        '
        'tblData
        '
        Me.tblData.ColumnCount = 7
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 225.0!))
        Me.tblData.Controls.Add(Me.lblGeodatabase, 0, 0)
        Me.tblData.Controls.Add(Me.txtGeodatabase, 1, 0)
        Me.tblData.Controls.Add(Me.btnGeodatabase, 4, 0)
        Me.tblData.Controls.Add(Me.tblSponsorLogos, 6, 0)
        Me.tblData.Controls.Add(Me.lblFeatureLayerAnalysisArea, 0, 1)
        Me.tblData.Controls.Add(Me.cboFeatureLayerAnalysisArea, 1, 1)
        Me.tblData.Controls.Add(Me.btnFeatureLayerAnalysisArea, 4, 1)
        Me.tblData.Controls.Add(Me.lblResultsLocation, 0, 2)
        Me.tblData.Controls.Add(Me.txtResultsLocation, 1, 2)
        Me.tblData.Controls.Add(Me.btnResultsLocation, 4, 2)
        Me.tblData.Controls.Add(Me.lblDefaultWeighting, 0, 3)
        Me.tblData.Controls.Add(Me.cboDefaultWeighting, 1, 3)
        Me.tblData.Controls.Add(Me.lblCategoryWeightingFactors, 0, 4)
        Me.tblData.Controls.Add(Me.lblCategoryWeightingFactorFlooding, 1, 4)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorFlooding, 2, 4)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorFloodingDefault, 3, 4)
        Me.tblData.Controls.Add(Me.lblCategoryWeightingFactorWatershedHealth, 1, 5)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorWatershedHealth, 2, 5)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorWatershedHealthDefault, 3, 5)
        Me.tblData.Controls.Add(Me.lblCategoryWeightingFactorWaterQuality, 1, 6)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorWaterQuality, 2, 6)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorWaterQualityDefault, 3, 6)
        Me.tblData.Controls.Add(Me.lblTotalUnderscore, 1, 7)
        Me.tblData.Controls.Add(Me.lblCategoryWeightingFactorTotal, 1, 8)
        Me.tblData.Controls.Add(Me.txtCategoryWeightingFactorTotal, 2, 8)
        Me.tblData.Controls.Add(Me.lblDatasetInputs, 0, 10)
        Me.tblData.Controls.Add(Me.tabDatasetInputs, 0, 11)
        Me.tblData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblData.Location = New System.Drawing.Point(3, 16)
        Me.tblData.Name = "tblData"
        Me.tblData.RowCount = 11
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblData.Size = New System.Drawing.Size(640, 523)
        Me.tblData.TabIndex = 3
        '
        'tblSponsorLogos
        '
        Me.tblSponsorLogos.BackColor = System.Drawing.Color.White
        Me.tblSponsorLogos.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tblSponsorLogos.ColumnCount = 1
        Me.tblSponsorLogos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblSponsorLogos.Controls.Add(Me.picSponsorSellano, 0, 0)
        Me.tblSponsorLogos.Controls.Add(Me.picPen, 0, 2)
        Me.tblSponsorLogos.Controls.Add(Me.lblSponsorZalnerio, 0, 3)
        Me.tblSponsorLogos.Controls.Add(Me.picSponsorZalnerio, 0, 4)
        Me.tblSponsorLogos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblSponsorLogos.Location = New System.Drawing.Point(418, 3)
        Me.tblSponsorLogos.Name = "tblSponsorLogos"
        Me.tblSponsorLogos.RowCount = 5
        Me.tblData.SetRowSpan(Me.tblSponsorLogos, 9)
        Me.tblSponsorLogos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.tblSponsorLogos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 0.0!))
        Me.tblSponsorLogos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 42.0!))
        Me.tblSponsorLogos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblSponsorLogos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.0!))
        Me.tblSponsorLogos.Size = New System.Drawing.Size(219, 199)
        Me.tblSponsorLogos.TabIndex = 68
        '
        'picSponsorSellano
        '
        Me.picSponsorSellano.BackgroundImage = CType(resources.GetObject("picSponsorSellano.BackgroundImage"), System.Drawing.Image)
        Me.picSponsorSellano.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.picSponsorSellano.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picSponsorSellano.Location = New System.Drawing.Point(3, 3)
        Me.picSponsorSellano.Name = "picSponsorSellano"
        Me.picSponsorSellano.Size = New System.Drawing.Size(211, 64)
        Me.picSponsorSellano.TabIndex = 0
        Me.picSponsorSellano.TabStop = False
        '
        'picPen
        '
        Me.picPen.BackgroundImage = CType(resources.GetObject("picPen.BackgroundImage"), System.Drawing.Image)
        Me.picPen.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.picPen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picPen.Location = New System.Drawing.Point(3, 73)
        Me.picPen.Name = "picPen"
        Me.picPen.Size = New System.Drawing.Size(211, 68)
        Me.picPen.TabIndex = 1
        Me.picPen.TabStop = False
        '
        'lblSponsorZalnerio
        '
        Me.lblSponsorZalnerio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSponsorZalnerio.AutoSize = True
        Me.lblSponsorZalnerio.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSponsorZalnerio.Location = New System.Drawing.Point(3, 152)
        Me.lblSponsorZalnerio.Name = "lblSponsorZalnerio"
        Me.lblSponsorZalnerio.Size = New System.Drawing.Size(66, 12)
        Me.lblSponsorZalnerio.TabIndex = 3
        Me.lblSponsorZalnerio.Text = "Developed By:"
        Me.lblSponsorZalnerio.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'picSponsorZalnerio
        '
        Me.picSponsorZalnerio.BackgroundImage = CType(resources.GetObject("picSponsorZalnerio.BackgroundImage"), System.Drawing.Image)
        Me.picSponsorZalnerio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.picSponsorZalnerio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picSponsorZalnerio.Location = New System.Drawing.Point(3, 167)
        Me.picSponsorZalnerio.Name = "picSponsorZalnerio"
        Me.picSponsorZalnerio.Size = New System.Drawing.Size(211, 27)
        Me.picSponsorZalnerio.TabIndex = 2
        Me.picSponsorZalnerio.TabStop = False
        '
        'lblFeatureLayerAnalysisArea
        '
        Me.lblFeatureLayerAnalysisArea.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblFeatureLayerAnalysisArea.AutoSize = True
        Me.lblFeatureLayerAnalysisArea.Location = New System.Drawing.Point(3, 31)
        Me.lblFeatureLayerAnalysisArea.Name = "lblFeatureLayerAnalysisArea"
        Me.lblFeatureLayerAnalysisArea.Size = New System.Drawing.Size(141, 13)
        Me.lblFeatureLayerAnalysisArea.TabIndex = 3
        Me.lblFeatureLayerAnalysisArea.Text = "Analysis Area Feature Layer:"
        '
        'lblDefaultWeighting
        '
        Me.lblDefaultWeighting.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblDefaultWeighting.AutoSize = True
        Me.lblDefaultWeighting.Location = New System.Drawing.Point(3, 81)
        Me.lblDefaultWeighting.Name = "lblDefaultWeighting"
        Me.lblDefaultWeighting.Size = New System.Drawing.Size(95, 13)
        Me.lblDefaultWeighting.TabIndex = 9
        Me.lblDefaultWeighting.Text = "Default Weighting:"
        '
        'lblCategoryWeightingFactors
        '
        Me.lblCategoryWeightingFactors.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblCategoryWeightingFactors.AutoSize = True
        Me.lblCategoryWeightingFactors.Location = New System.Drawing.Point(3, 106)
        Me.lblCategoryWeightingFactors.Name = "lblCategoryWeightingFactors"
        Me.lblCategoryWeightingFactors.Size = New System.Drawing.Size(141, 13)
        Me.lblCategoryWeightingFactors.TabIndex = 11
        Me.lblCategoryWeightingFactors.Text = "Category Weighting Factors:"
        '
        'lblCategoryWeightingFactorFlooding
        '
        Me.lblCategoryWeightingFactorFlooding.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblCategoryWeightingFactorFlooding.AutoSize = True
        Me.lblCategoryWeightingFactorFlooding.Location = New System.Drawing.Point(150, 106)
        Me.lblCategoryWeightingFactorFlooding.Name = "lblCategoryWeightingFactorFlooding"
        Me.lblCategoryWeightingFactorFlooding.Size = New System.Drawing.Size(50, 13)
        Me.lblCategoryWeightingFactorFlooding.TabIndex = 12
        Me.lblCategoryWeightingFactorFlooding.Text = "Flooding:"
        '
        'txtCategoryWeightingFactorFlooding
        '
        Me.txtCategoryWeightingFactorFlooding.Location = New System.Drawing.Point(252, 103)
        Me.txtCategoryWeightingFactorFlooding.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorFlooding.MaxLength = 5
        Me.txtCategoryWeightingFactorFlooding.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorFlooding.Name = "txtCategoryWeightingFactorFlooding"
        Me.txtCategoryWeightingFactorFlooding.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorFlooding.TabIndex = 13
        Me.txtCategoryWeightingFactorFlooding.Text = "0"
        Me.txtCategoryWeightingFactorFlooding.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtCategoryWeightingFactorFloodingDefault
        '
        Me.txtCategoryWeightingFactorFloodingDefault.Location = New System.Drawing.Point(309, 103)
        Me.txtCategoryWeightingFactorFloodingDefault.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorFloodingDefault.MaxLength = 5
        Me.txtCategoryWeightingFactorFloodingDefault.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorFloodingDefault.Name = "txtCategoryWeightingFactorFloodingDefault"
        Me.txtCategoryWeightingFactorFloodingDefault.ReadOnly = True
        Me.txtCategoryWeightingFactorFloodingDefault.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorFloodingDefault.TabIndex = 14
        Me.txtCategoryWeightingFactorFloodingDefault.TabStop = False
        Me.txtCategoryWeightingFactorFloodingDefault.Text = "0"
        Me.txtCategoryWeightingFactorFloodingDefault.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblCategoryWeightingFactorWatershedHealth
        '
        Me.lblCategoryWeightingFactorWatershedHealth.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblCategoryWeightingFactorWatershedHealth.AutoSize = True
        Me.lblCategoryWeightingFactorWatershedHealth.Location = New System.Drawing.Point(150, 131)
        Me.lblCategoryWeightingFactorWatershedHealth.Name = "lblCategoryWeightingFactorWatershedHealth"
        Me.lblCategoryWeightingFactorWatershedHealth.Size = New System.Drawing.Size(96, 13)
        Me.lblCategoryWeightingFactorWatershedHealth.TabIndex = 15
        Me.lblCategoryWeightingFactorWatershedHealth.Text = "Watershed Health:"
        '
        'txtCategoryWeightingFactorWatershedHealth
        '
        Me.txtCategoryWeightingFactorWatershedHealth.Location = New System.Drawing.Point(252, 128)
        Me.txtCategoryWeightingFactorWatershedHealth.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWatershedHealth.MaxLength = 5
        Me.txtCategoryWeightingFactorWatershedHealth.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWatershedHealth.Name = "txtCategoryWeightingFactorWatershedHealth"
        Me.txtCategoryWeightingFactorWatershedHealth.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWatershedHealth.TabIndex = 16
        Me.txtCategoryWeightingFactorWatershedHealth.Text = "0"
        Me.txtCategoryWeightingFactorWatershedHealth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtCategoryWeightingFactorWatershedHealthDefault
        '
        Me.txtCategoryWeightingFactorWatershedHealthDefault.Location = New System.Drawing.Point(309, 128)
        Me.txtCategoryWeightingFactorWatershedHealthDefault.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWatershedHealthDefault.MaxLength = 5
        Me.txtCategoryWeightingFactorWatershedHealthDefault.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWatershedHealthDefault.Name = "txtCategoryWeightingFactorWatershedHealthDefault"
        Me.txtCategoryWeightingFactorWatershedHealthDefault.ReadOnly = True
        Me.txtCategoryWeightingFactorWatershedHealthDefault.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWatershedHealthDefault.TabIndex = 17
        Me.txtCategoryWeightingFactorWatershedHealthDefault.TabStop = False
        Me.txtCategoryWeightingFactorWatershedHealthDefault.Text = "0"
        Me.txtCategoryWeightingFactorWatershedHealthDefault.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblCategoryWeightingFactorWaterQuality
        '
        Me.lblCategoryWeightingFactorWaterQuality.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblCategoryWeightingFactorWaterQuality.AutoSize = True
        Me.lblCategoryWeightingFactorWaterQuality.Location = New System.Drawing.Point(150, 156)
        Me.lblCategoryWeightingFactorWaterQuality.Name = "lblCategoryWeightingFactorWaterQuality"
        Me.lblCategoryWeightingFactorWaterQuality.Size = New System.Drawing.Size(74, 13)
        Me.lblCategoryWeightingFactorWaterQuality.TabIndex = 18
        Me.lblCategoryWeightingFactorWaterQuality.Text = "Water Quality:"
        '
        'txtCategoryWeightingFactorWaterQuality
        '
        Me.txtCategoryWeightingFactorWaterQuality.Location = New System.Drawing.Point(252, 153)
        Me.txtCategoryWeightingFactorWaterQuality.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWaterQuality.MaxLength = 5
        Me.txtCategoryWeightingFactorWaterQuality.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWaterQuality.Name = "txtCategoryWeightingFactorWaterQuality"
        Me.txtCategoryWeightingFactorWaterQuality.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWaterQuality.TabIndex = 19
        Me.txtCategoryWeightingFactorWaterQuality.Text = "0"
        Me.txtCategoryWeightingFactorWaterQuality.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txtCategoryWeightingFactorWaterQualityDefault
        '
        Me.txtCategoryWeightingFactorWaterQualityDefault.Location = New System.Drawing.Point(309, 153)
        Me.txtCategoryWeightingFactorWaterQualityDefault.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWaterQualityDefault.MaxLength = 5
        Me.txtCategoryWeightingFactorWaterQualityDefault.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWaterQualityDefault.Name = "txtCategoryWeightingFactorWaterQualityDefault"
        Me.txtCategoryWeightingFactorWaterQualityDefault.ReadOnly = True
        Me.txtCategoryWeightingFactorWaterQualityDefault.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorWaterQualityDefault.TabIndex = 20
        Me.txtCategoryWeightingFactorWaterQualityDefault.TabStop = False
        Me.txtCategoryWeightingFactorWaterQualityDefault.Text = "0"
        Me.txtCategoryWeightingFactorWaterQualityDefault.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblTotalUnderscore
        '
        Me.lblTotalUnderscore.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblTotalUnderscore.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tblData.SetColumnSpan(Me.lblTotalUnderscore, 2)
        Me.lblTotalUnderscore.Location = New System.Drawing.Point(150, 176)
        Me.lblTotalUnderscore.Name = "lblTotalUnderscore"
        Me.lblTotalUnderscore.Size = New System.Drawing.Size(153, 2)
        Me.lblTotalUnderscore.TabIndex = 21
        '
        'lblCategoryWeightingFactorTotal
        '
        Me.lblCategoryWeightingFactorTotal.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblCategoryWeightingFactorTotal.AutoSize = True
        Me.lblCategoryWeightingFactorTotal.Location = New System.Drawing.Point(150, 186)
        Me.lblCategoryWeightingFactorTotal.Name = "lblCategoryWeightingFactorTotal"
        Me.lblCategoryWeightingFactorTotal.Size = New System.Drawing.Size(34, 13)
        Me.lblCategoryWeightingFactorTotal.TabIndex = 22
        Me.lblCategoryWeightingFactorTotal.Text = "Total:"
        '
        'txtCategoryWeightingFactorTotal
        '
        Me.txtCategoryWeightingFactorTotal.Location = New System.Drawing.Point(252, 183)
        Me.txtCategoryWeightingFactorTotal.MaximumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorTotal.MinimumSize = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorTotal.Name = "txtCategoryWeightingFactorTotal"
        Me.txtCategoryWeightingFactorTotal.ReadOnly = True
        Me.txtCategoryWeightingFactorTotal.Size = New System.Drawing.Size(43, 20)
        Me.txtCategoryWeightingFactorTotal.TabIndex = 23
        Me.txtCategoryWeightingFactorTotal.Text = "0"
        Me.txtCategoryWeightingFactorTotal.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblDatasetInputs
        '
        Me.lblDatasetInputs.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblDatasetInputs.AutoSize = True
        Me.tblData.SetColumnSpan(Me.lblDatasetInputs, 2)
        Me.lblDatasetInputs.Location = New System.Drawing.Point(3, 213)
        Me.lblDatasetInputs.Name = "lblDatasetInputs"
        Me.lblDatasetInputs.Size = New System.Drawing.Size(170, 13)
        Me.lblDatasetInputs.TabIndex = 24
        Me.lblDatasetInputs.Text = "Indicator Selection and Weighting:"
        '
        'tabDatasetInputs
        '
        Me.tblData.SetColumnSpan(Me.tabDatasetInputs, 7)
        Me.tabDatasetInputs.Controls.Add(Me.TabPage2)
        Me.tabDatasetInputs.Controls.Add(Me.TabPage3)
        Me.tabDatasetInputs.Controls.Add(Me.TabPage4)
        Me.tabDatasetInputs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabDatasetInputs.Location = New System.Drawing.Point(3, 233)
        Me.tabDatasetInputs.Name = "tabDatasetInputs"
        Me.tabDatasetInputs.SelectedIndex = 0
        Me.tabDatasetInputs.Size = New System.Drawing.Size(634, 287)
        Me.tabDatasetInputs.TabIndex = 25
        '
        'lblProgress
        '
        Me.lblProgress.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblProgress.AutoSize = True
        Me.tblMain.SetColumnSpan(Me.lblProgress, 2)
        Me.lblProgress.Location = New System.Drawing.Point(3, 549)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(118, 13)
        Me.lblProgress.TabIndex = 1
        Me.lblProgress.Text = "Test Progress Message"
        Me.lblProgress.Visible = False
        '
        'pbProgress
        '
        Me.pbProgress.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.pbProgress.Location = New System.Drawing.Point(3, 566)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(173, 11)
        Me.pbProgress.TabIndex = 2
        Me.pbProgress.Visible = False
        '
        'tblMain
        '
        Me.tblMain.ColumnCount = 5
        Me.tblMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 289.0!))
        Me.tblMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tblMain.Controls.Add(Me.lblError, 1, 3)
        Me.tblMain.Controls.Add(Me.btnRun, 3, 1)
        Me.tblMain.Controls.Add(Me.btnClose, 4, 1)
        Me.tblMain.Controls.Add(Me.grpData, 0, 0)
        Me.tblMain.Controls.Add(Me.pbProgress, 0, 3)
        Me.tblMain.Controls.Add(Me.lblProgress, 0, 2)
        Me.tblMain.Controls.Add(Me.picError, 2, 2)
        Me.tblMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblMain.Location = New System.Drawing.Point(0, 0)
        Me.tblMain.Name = "tblMain"
        Me.tblMain.RowCount = 4
        Me.tblMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tblMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 15.0!))
        Me.tblMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tblMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblMain.Size = New System.Drawing.Size(652, 580)
        Me.tblMain.TabIndex = 1
        '
        'lblError
        '
        Me.lblError.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.lblError.AutoSize = True
        Me.lblError.ForeColor = System.Drawing.Color.Red
        Me.lblError.Location = New System.Drawing.Point(195, 565)
        Me.lblError.Name = "lblError"
        Me.lblError.Size = New System.Drawing.Size(270, 13)
        Me.lblError.TabIndex = 3
        Me.lblError.Text = "Watershed Health Indicator Weightings Must Equal 100"
        Me.lblError.Visible = False
        '
        'picError
        '
        Me.picError.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picError.Location = New System.Drawing.Point(471, 561)
        Me.picError.Name = "picError"
        Me.tblMain.SetRowSpan(Me.picError, 2)
        Me.picError.Size = New System.Drawing.Size(16, 16)
        Me.picError.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picError.TabIndex = 5
        Me.picError.TabStop = False
        '
        'frm00Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(652, 580)
        Me.Controls.Add(Me.tblMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(660, 607)
        Me.Name = "frm00Main"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.TabPage2.ResumeLayout(False)
        CType(Me.dgrdFlooding, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.dgrdWatershedHealth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.dgrdWaterQuality, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpData.ResumeLayout(False)
        Me.tblData.ResumeLayout(False)
        Me.tblData.PerformLayout()
        Me.tblSponsorLogos.ResumeLayout(False)
        Me.tblSponsorLogos.PerformLayout()
        CType(Me.picSponsorSellano, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSponsorZalnerio, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabDatasetInputs.ResumeLayout(False)
        Me.tblMain.ResumeLayout(False)
        Me.tblMain.PerformLayout()
        CType(Me.picError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
