Partial Class frm00Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets this form's methods take these controls' events through Handles clauses.
    ''' This button, label and text box hold the file geodatabase choice.
    ''' </summary>
    Friend WithEvents btnGeodatabase As System.Windows.Forms.Button
    Friend WithEvents lblGeodatabase As System.Windows.Forms.Label
    Friend WithEvents txtGeodatabase As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Button, label and text box for the results location; the text box holds the chosen path as
    ''' text.
    ''' </summary>
    Friend WithEvents btnResultsLocation As System.Windows.Forms.Button
    Friend WithEvents lblResultsLocation As System.Windows.Forms.Label
    Friend WithEvents txtResultsLocation As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnFeatureLayerAnalysisArea As System.Windows.Forms.Button
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents btnLoadDefaultLayers As System.Windows.Forms.Button
    Friend WithEvents cboFeatureLayerAnalysisArea As System.Windows.Forms.ComboBox
    Friend WithEvents cboDefaultWeighting As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' There is one grid for each weighted category: Flooding, Water Quality and Watershed Health.
    ''' General Data, category 1 in clsCategory.GetCategories, has no grid here. StoreData loops
    ''' over mobjGrids and takes each grid's category id from column 0 of its first row.
    ''' </summary>
    Friend WithEvents dgrdFlooding As System.Windows.Forms.DataGridView
    Friend WithEvents dgrdWaterQuality As System.Windows.Forms.DataGridView
    Friend WithEvents dgrdWatershedHealth As System.Windows.Forms.DataGridView
    Friend WithEvents grpData As System.Windows.Forms.GroupBox
    Friend WithEvents lblCategoryWeightingFactorFlooding As System.Windows.Forms.Label
    Friend WithEvents lblCategoryWeightingFactorWaterQuality As System.Windows.Forms.Label
    Friend WithEvents lblCategoryWeightingFactorWatershedHealth As System.Windows.Forms.Label
    ''' <summary>
    ''' The total label, with lblTotalUnderscore drawn above it, sits apart from the three
    ''' per-category weighting labels.
    ''' </summary>
    Friend WithEvents lblCategoryWeightingFactorTotal As System.Windows.Forms.Label
    Friend WithEvents lblCategoryWeightingFactors As System.Windows.Forms.Label
    Friend WithEvents lblDatasetInputs As System.Windows.Forms.Label
    Friend WithEvents lblFeatureLayerAnalysisArea As System.Windows.Forms.Label
    Friend WithEvents lblDefaultWeighting As System.Windows.Forms.Label
    ''' <summary>
    ''' Each geoprocessing helper and StoreData set this label's text and then call DoEvents, so it
    ''' repaints while a run is still going.
    ''' </summary>
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents lblSponsorZalnerio As System.Windows.Forms.Label
    Friend WithEvents lblTotalUnderscore As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents picPen As System.Windows.Forms.PictureBox
    Friend WithEvents picSponsorZalnerio As System.Windows.Forms.PictureBox
    Friend WithEvents picSponsorSellano As System.Windows.Forms.PictureBox
    Friend WithEvents tabDatasetInputs As System.Windows.Forms.TabControl
    Friend WithEvents tblData As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tblMain As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tblSponsorLogos As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' Each category has a pair of text boxes: the editable factor and its ...Default partner. This
    ''' matches clsCategorySetting, which keeps a weight and a default weight and uses the default
    ''' whenever the weight is unset.
    ''' </summary>
    Friend WithEvents txtCategoryWeightingFactorFlooding As System.Windows.Forms.TextBox
    Friend WithEvents txtCategoryWeightingFactorFloodingDefault As System.Windows.Forms.TextBox
    Friend WithEvents txtCategoryWeightingFactorWaterQuality As System.Windows.Forms.TextBox
    Friend WithEvents txtCategoryWeightingFactorWaterQualityDefault As System.Windows.Forms.TextBox
    Friend WithEvents txtCategoryWeightingFactorWatershedHealth As System.Windows.Forms.TextBox
    Friend WithEvents txtCategoryWeightingFactorWatershedHealthDefault As System.Windows.Forms.TextBox
End Class
