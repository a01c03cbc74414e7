' Checks that a chosen geodatabase holds the tables, fields, default feature classes and coded
' domain the analysis reads, and draws the analysis result layer in graduated colours.
' ValidateGeodatabase drives the checks: ValidateTable finds each table through FindTableByName,
' then calls ValidateField for each field and ValidateFeatureClass for default feature classes.
' ValidateDomain also runs, and every check appends to one shared clsErrorMsg list that
' DisplayError shows in a single dialog. RenderAnalysisLayer classifies the DstResult field with
' natural breaks and hands the breaks and a colour ramp to SetClassBreaks. The path text boxes
' keep the full path in Tag and a width-shortened copy in Text; Option Compare Text makes the
' StrComp and InStr calls compare text without regard to case.
Option Compare Text

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ConversionTools
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.SpatialAnalystTools
Imports System.Data.OleDb
Imports System.IO
Imports VB = Microsoft.VisualBasic

Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

#Region " Modules "

    ''' <summary>
    ''' Returns True when a dataset of the given type matches strTableName, ignoring case; any other
    ''' dataset type, or a Nothing enumeration, gives False. Rasters match by prefix of
    ''' CompleteName, feature datasets by Name, and feature classes and tables by AliasName.
    ''' </summary>
    Public Shared Function TableExists(ByRef aoIWorkspace As IWorkspace, ByVal strTableName As String, ByVal intDatasetType As esriDatasetType) As Boolean
        Dim blnTableExists As Boolean = False
        Dim objTable As ITable = Nothing
        Dim objFeatureClass As IFeatureClass
        Dim objFeatureDatasets As IEnumDataset = Nothing
        Dim objFeatureDataset As IFeatureDataset
        Dim objRasterDatasets As IEnumDataset = Nothing
        Dim objRasterDataset As IRasterDataset
        Dim objUnknowns As IEnumDataset = Nothing
        Dim objUnknown As IDataset

        blnTableExists = False

        objUnknowns = aoIWorkspace.Datasets(intDatasetType)
        If objUnknowns IsNot Nothing Then

            ' A raster matches when its CompleteName starts with the name, so "elev" matches
            ' "elevation"; the length check keeps Substring from running past the end of a shorter
            ' name.
            If intDatasetType = esriDatasetType.esriDTRasterDataset Then  '12
                objUnknowns.Reset()

                objRasterDataset = objUnknowns.Next
                Do Until objRasterDataset Is Nothing
                    If objRasterDataset.CompleteName.Length >= strTableName.Length Then
                        If String.Compare(strTableName, objRasterDataset.CompleteName.Substring(0, strTableName.Length), True) = 0 Then
                            blnTableExists = True
                            Exit Do
                        End If
                    End If

                    objRasterDataset = objUnknowns.Next
                Loop
            ElseIf intDatasetType = esriDatasetType.esriDTFeatureDataset Then  '4
                objUnknowns.Reset()

                objFeatureDataset = objUnknowns.Next
                Do Until objFeatureDataset Is Nothing
                    If String.Compare(strTableName, objFeatureDataset.Name, True) = 0 Then
                        blnTableExists = True
                        Exit Do
                    End If

                    objFeatureDataset = objUnknowns.Next
                Loop
            ElseIf intDatasetType = esriDatasetType.esriDTFeatureClass Then  '5
                objUnknowns.Reset()

                objFeatureClass = objUnknowns.Next
                Do Until objFeatureClass Is Nothing
                    If String.Compare(strTableName, objFeatureClass.AliasName, True) = 0 Then
                        blnTableExists = True
                        Exit Do
                    End If

                    objFeatureClass = objUnknowns.Next
                Loop

                ' Feature classes held inside feature datasets are not returned at the workspace
                ' root, so each feature dataset's Subsets is searched too, stopping at the first
                ' match.
                If blnTableExists = False Then
                    objFeatureDatasets = aoIWorkspace.Datasets(esriDatasetType.esriDTFeatureDataset)
                    objFeatureDatasets.Reset()

                    objFeatureDataset = objFeatureDatasets.Next
                    Do Until objFeatureDataset Is Nothing
                        objUnknowns = objFeatureDataset.Subsets
                        objUnknowns.Reset()

                        objFeatureClass = objUnknowns.Next
                        Do Until objFeatureClass Is Nothing
                            If String.Compare(strTableName, objFeatureClass.AliasName, True) = 0 Then
                                blnTableExists = True
                                Exit Do
                            End If

                            objFeatureClass = objUnknowns.Next
                        Loop

                        ' Exit Do above leaves only the inner loop, so this flag check is what
                        ' stops the outer walk over feature datasets.
                        If blnTableExists = True Then Exit Do
                        objFeatureDataset = objFeatureDatasets.Next
                    Loop
                End If
            ElseIf intDatasetType = esriDatasetType.esriDTTable Then  '10
                objUnknowns.Reset()

                objTable = objUnknowns.Next
                Do Until objTable Is Nothing
                    If String.Compare(CType(objTable, IObjectClass).AliasName, strTableName, True) = 0 Then
                        blnTableExists = True
                        Exit Do
                    End If

                    objTable = objUnknowns.Next
                Loop
            End If
        End If

        ' The enumerations and the last table reference are released here whether or not a match
        ' was found.
        clsGeneral.ReleaseComObject(objUnknowns)
        clsGeneral.ReleaseComObject(objFeatureDatasets)
        clsGeneral.ReleaseComObject(objTable)

        Return blnTableExists
    End Function
    ''' <summary>
    ''' Returns the first feature class (blnFC True) or table (False) whose alias equals
    ''' FeatureNameNoSuffix, ignoring case, or Nothing when none matches. The caller owns the
    ''' returned reference and releases it.
    ''' </summary>
    Public Shared Function FindTableByName(ByRef aoIWorkspace As IWorkspace, _
                                              ByVal objFcInfoTable As clsFeaturePathInfo, _
                                              ByVal blnFC As Boolean) As ITable
        Dim objEnumTables As IEnumDataset
        Dim objTableResult As ITable = Nothing
        Dim objTableCheck As ITable

        If blnFC Then
            objEnumTables = aoIWorkspace.Datasets(esriDatasetType.esriDTFeatureClass) '5
        Else
            objEnumTables = aoIWorkspace.Datasets(esriDatasetType.esriDTTable) '10
        End If

        If objEnumTables IsNot Nothing Then
            objEnumTables.Reset()

            objTableCheck = objEnumTables.Next
            Do Until objTableCheck Is Nothing
                If String.Compare(CType(objTableCheck, IObjectClass).AliasName, objFcInfoTable.FeatureNameNoSuffix, True) = 0 Then
                    objTableResult = objTableCheck
                    Exit Do
                End If

                objTableCheck = objEnumTables.Next
            Loop
        End If

        Return objTableResult
    End Function

    ''' <summary>
    ''' Shows a modal result form with the optional header text, a blank line, then one line per
    ''' error message in regular black text, in list order.
    ''' </summary>
    Private Sub DisplayError(ByRef strX As String, ByRef objErrors As Generic.List(Of clsErrorMsg))
        Dim objResults As frmResult

        objResults = New frmResult
        If strX.Length > 0 Then
            objResults.RichTextBox1.Text = strX & vbCrLf & vbCrLf
        End If

        For Each objError As clsErrorMsg In objErrors
            objResults.RichTextBox1.SelectionColor = Color.Black
            objResults.RichTextBox1.SelectionFont = New Font(objResults.RichTextBox1.Font, FontStyle.Regular)
            objResults.RichTextBox1.AppendText(objError.Message & vbCrLf)
        Next

        objResults.ShowDialog()
    End Sub
    ''' <summary>
    ''' ByRef lets a Nothing list be created here and handed back to the caller before the message
    ''' is appended.
    ''' </summary>
    Private Sub AddError(ByRef objErrors As Generic.List(Of clsErrorMsg), ByVal intLevel As Integer, ByVal strMessage As String)
        If objErrors Is Nothing Then objErrors = New Generic.List(Of clsErrorMsg)
        objErrors.Add(New clsErrorMsg(intLevel, strMessage))
    End Sub
    ''' <summary>
    ''' Puts the message first so it is shown before earlier errors; the list is created when it is
    ''' Nothing, so the caller sees the new list.
    ''' </summary>
    Private Sub PrependError(ByRef objErrors As Generic.List(Of clsErrorMsg), ByRef intLevel As Integer, ByRef strMsg As String)
        Dim objError As clsErrorMsg

        If objErrors Is Nothing Then objErrors = New Generic.List(Of clsErrorMsg)
        objError = New clsErrorMsg(intLevel, strMsg)

        If objErrors.Count = 0 Then
            objErrors.Add(objError)
        Else
            objErrors.Insert(0, objError)
        End If
    End Sub

    ''' <summary>
    ''' Packs red into the low byte, green into the next and blue into the third, so RgbToInt(0,
    ''' 245, 0) = 245 * 256 = 62720 and RgbToInt(245, 0, 0) = 245.
    ''' </summary>
    Private Function RgbToInt(ByVal intR As Integer, ByVal intG As Integer, ByVal intB As Integer) As Integer
        RgbToInt = intB * 256 * 256 + intG * 256 + intR
    End Function

    ''' <summary>
    ''' Draws the analysis feature class in five classes from green to red on the DstResult field.
    ''' The layer already in the map is reused; otherwise a new layer is made from the feature class
    ''' and added to the focus map.
    ''' </summary>
    Private Sub RenderAnalysisLayer(ByRef aoIWorkspace As IWorkspace, _
                                    ByRef objFcInfoWatershedWorking As clsFeaturePathInfo, _
                                    ByRef objErrors As Generic.List(Of clsErrorMsg))
        Dim strRenderFld As String = "DstResult"
        Dim intNumBreaks As Integer
        Dim intColorFrom As Integer
        Dim intColorTo As Integer
        Dim objColorFrom As RgbColorClass
        Dim objColorTo As RgbColorClass
        Dim objColorRampAlgo As IAlgorithmicColorRamp
        Dim objFeatureClass As IFeatureClass
        Dim objFeatureLayer As IFeatureLayer
        Dim objGeoFeatureLayer As IGeoFeatureLayer
        Dim objTable As ITable
        Dim objHistogramTable As ITableHistogram
        Dim objBasicHistogram As IBasicHistogram
        Dim objClassifyGEN As IClassifyGEN
        Dim varValues As Object
        Dim varFrequencies As Object
        Dim dblBreakValues() As Double
        Dim objRenderer As IClassBreaksRenderer

        intNumBreaks = 5
        intColorFrom = RgbToInt(0, 245, 0)
        intColorTo = RgbToInt(245, 0, 0)

        objFeatureLayer = FindFeatureLayer(objFcInfoWatershedWorking)
        If objFeatureLayer Is Nothing Then
            objFeatureClass = GetFeatureClass(aoIWorkspace, objFcInfoWatershedWorking, objErrors)
            If objFeatureClass IsNot Nothing Then
                objFeatureLayer = New FeatureLayer
                objFeatureLayer.FeatureClass = objFeatureClass
                objFeatureLayer.Name = objFeatureClass.AliasName
                MiraTro.GetFocusMap.AddLayer(objFeatureLayer)
            End If
        End If
        ' GetFeatureClass has listed why the feature class could not be opened.
        If objFeatureLayer Is Nothing Then Exit Sub

        objTable = CType(objFeatureLayer.FeatureClass, ITable)
        objHistogramTable = New BasicTableHistogram
        objHistogramTable.Table = objTable
        objHistogramTable.Field = strRenderFld

        objBasicHistogram = CType(objHistogramTable, IBasicHistogram)
        varValues = Nothing
        varFrequencies = Nothing
        ' GetHistogram fills the two arrays with the distinct DstResult values and how often each
        ' occurs; Classify needs both.
        objBasicHistogram.GetHistogram(varValues, varFrequencies)

        objClassifyGEN = New NaturalBreaks
        ' Natural breaks for five classes; SetClassBreaks later reads break values at indexes 0 to
        ' 5, so ClassBreaks must hold at least six entries.
        objClassifyGEN.Classify(varValues, varFrequencies, intNumBreaks)

        dblBreakValues = objClassifyGEN.ClassBreaks

        objColorFrom = New RgbColor
        objColorTo = New RgbColor
        objColorRampAlgo = New AlgorithmicColorRamp

        objColorFrom.RGB = intColorFrom
        objColorTo.RGB = intColorTo
        objColorRampAlgo.FromColor = objColorFrom
        objColorRampAlgo.ToColor = objColorTo
        ' HSV interpolation between pure green and pure red; Size equal to the class count gives
        ' one ramp colour per class, read by index in SetClassBreaks.
        objColorRampAlgo.Algorithm = esriColorRampAlgorithm.esriHSVAlgorithm
        objColorRampAlgo.Size = intNumBreaks

        ' The ramp colours only exist after CreateRamp, so this must run before SetClassBreaks
        ' reads Color(i).
        objColorRampAlgo.CreateRamp(True)

        objRenderer = SetClassBreaks(objFeatureLayer.FeatureClass, strRenderFld, intNumBreaks, dblBreakValues, objColorRampAlgo)

        objGeoFeatureLayer = CType(objFeatureLayer, IGeoFeatureLayer)
        objGeoFeatureLayer.Renderer = CType(objRenderer, IFeatureRenderer)

        With MiraTro.GetIMxDocument
            ' This zooms to the layer of indicator 102 in category 1, not to the result layer, when
            ' that layer is in the map. mobjCategories must hold key 1, and that category must hold
            ' indicator 102.
            Dim objProjectLayer As ILayer = FindFeatureLayer(mobjCategories(1).Indicators(clsIndicator.Indicators.Category01Other.Type02ProjectArea).DefaultFeaturePathInfo)
            If objProjectLayer IsNot Nothing Then MiraTro.GetIMxDocument.ActiveView.Extent = objProjectLayer.AreaOfInterest
            ' Only the geography phase for this layer is redrawn; UpdateContents then refreshes
            ' the table of contents so the new class labels appear.
            .ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, objFeatureLayer, Nothing)
            .UpdateContents()
        End With
    End Sub
    ''' <summary>
    ''' Builds a class breaks renderer on strRenderField with intNumBreaks classes. Entry 0 of
    ''' dblBreakValue is the minimum and entries 1 to intNumBreaks are the class upper bounds, each
    ''' rounded to two decimals. Polygon layers get a solid fill per class from the ramp with a thin
    ''' black outline; other shape types get no symbols set here.
    ''' </summary>
    Private Function SetClassBreaks(ByVal aoIFeatureClass As IFeatureClass, ByVal strRenderField As String, _
                                    ByVal intNumBreaks As Integer, ByVal dblBreakValue() As Double, _
                                    ByRef aoIAlgorithmicColorRamp As IAlgorithmicColorRamp) As IClassBreaksRenderer
        Dim oIClassBreaksRenderer As IClassBreaksRenderer
        Dim bounds As Double
        Dim i As Integer
        Dim lb As Double
        Dim ub As Double
        Dim oIRgbColor As IRgbColor
        Dim oISymbol As ISymbol
        Dim shpType As esriGeometryType
        Dim oISimpleFillSymbol As ISimpleFillSymbol
        Dim oISimpleLineSymbol As ISimpleLineSymbol
        Dim oIColorRamp As IRgbColor

        oIClassBreaksRenderer = New ClassBreaksRenderer

        Try
            oIClassBreaksRenderer.Field = strRenderField
            oIClassBreaksRenderer.BreakCount = intNumBreaks

            ' The rounded minimum becomes the lower bound of class 0, and each upper bound is
            ' carried forward as the next class's lower bound.
            lb = System.Math.Round(dblBreakValue(0), 2)
            oIClassBreaksRenderer.MinimumBreak = lb

            oIRgbColor = New RgbColor

            shpType = aoIFeatureClass.ShapeType
            oISimpleFillSymbol = New SimpleFillSymbol

            For i = 0 To intNumBreaks - 1
                If shpType = esriGeometryType.esriGeometryPolygon Then
                    oIColorRamp = New RgbColor
                    ' Color(i) gives class i the i-th ramp colour, so class 0 is green and the
                    ' last class is red.
                    oISimpleFillSymbol.Color = aoIAlgorithmicColorRamp.Color(i)
                    oISimpleFillSymbol.Style = esriSimpleFillStyle.esriSFSSolid
                    oIRgbColor.Red = 0
                    oIRgbColor.Green = 0
                    oIRgbColor.Blue = 0
                    oISimpleFillSymbol.Outline.Color = oIRgbColor
                    oISimpleFillSymbol.Outline.Width = 0.4
                    oISymbol = CType(oISimpleFillSymbol, ISymbol)
                    oIClassBreaksRenderer.set_Symbol(i, oISymbol)
                End If

                ub = System.Math.Round(dblBreakValue(i + 1), 2)
                oIClassBreaksRenderer.set_Break(i, ub)
                ' With breaks 0, 1.234 and 2.5 the first two labels are "0.00 - 1.23" and "1.23 -
                ' 2.50", so neighbouring labels share their rounded boundary.
                oIClassBreaksRenderer.set_Label(i, lb.ToString("0.00") & " - " & ub.ToString("0.00"))
                lb = ub 'iterate
            Next
        Finally
        End Try

        Return oIClassBreaksRenderer
    End Function

#End Region   'Code

#Region " Event Procedures "

    Private Sub btnOutputFc_Click(sender As Object, e As EventArgs)
    End Sub

#End Region

#Region " Validate My Geodatabase "

    ''' <summary>
    ''' Shows the full path held in Tag, cut down to fit the box. Whole leading folders are dropped
    ''' and ".." put in front until the text measures no wider than the box width less 10 pixels, or
    ''' no backslash is left. When Tag is Nothing the box is cleared.
    ''' </summary>
    Private Sub LimitPathLength(ByRef txtFile As TextBox)
        Dim strFileOriginal As String
        Dim strFileNew As String
        Dim objFont As Font
        Dim intIndex As Integer
        Dim objGraphics As System.Drawing.Graphics

        strFileOriginal = ""
        strFileNew = ""

        If txtFile.Tag IsNot Nothing AndAlso txtFile.ToString.Trim.Length > 0 Then
            objGraphics = Me.CreateGraphics()
            strFileOriginal = txtFile.Tag.ToString
            strFileNew = strFileOriginal
            objFont = txtFile.Font

            ' For a drive path the search starts after the colon at position 2, so the root
            ' backslash at position 3 is skipped over.
            If StrComp(Mid(strFileNew, 2, 1), ":") = 0 Then
                intIndex = 2
            Else
                intIndex = 1
            End If

            ' Tracing C:\data\gis\proj.gdb: the search from 4 finds the backslash at 8, giving
            ' "..\gis\proj.gdb"; from 10 it finds 12, giving "..\proj.gdb"; from 14 none is found,
            ' so the last shortened text stays.
            Do Until objGraphics.MeasureString(strFileNew, objFont).Width <= txtFile.Width - 10
                ' Adding 2 moves the search past the backslash just used, so InStr finds the next
                ' one; Mid and InStr count from 1.
                intIndex = intIndex + 2
                intIndex = InStr(intIndex, strFileOriginal, "\")
                If intIndex = 0 Then Exit Do
                strFileNew = ".." & Mid(strFileOriginal, intIndex)
            Loop

            objFont = Nothing
            objGraphics.Dispose()
        End If

        txtFile.Text = strFileNew
    End Sub
    Private Sub SetGeodatabasePath(ByRef strValue As String)
        SetPath(txtGeodatabase, strValue)
    End Sub
    Private Sub SetResultsLocationPath(ByRef strValue As String)
        SetPath(txtResultsLocation, strValue)
    End Sub
    ''' <summary>
    ''' Tag keeps the untouched path for later use, while Text gets only the shortened display form.
    ''' </summary>
    Private Sub SetPath(ByRef txtX As TextBox, ByRef strValue As String)
        txtX.Tag = strValue
        LimitPathLength(txtX)
    End Sub

    ''' <summary>
    ''' Returns True when any file directly in the folder has the read-only attribute; subfolders
    ''' are not searched, and the scan stops at the first read-only file.
    ''' </summary>
    Private Function CheckReadWrite(ByRef strFolder As String) As Boolean
        Dim blnAnyReadOnly As Boolean = False
        Dim objFileAttributes As System.IO.FileAttributes
        Dim astrFiles As String()

        astrFiles = System.IO.Directory.GetFiles(strFolder)
        For Each strFile As String In astrFiles
            objFileAttributes = System.IO.File.GetAttributes(strFile)
            If (objFileAttributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                blnAnyReadOnly = True
                Exit For
            End If
        Next

        Return blnAnyReadOnly
    End Function
    ''' <summary>
    ''' Returns True only when no error was gathered. A read-only file is reported alone and all
    ''' other checks are skipped; otherwise every table, field, default feature class and the domain
    ''' are checked, so one dialog lists all problems together.
    ''' </summary>
    Private Function ValidateGeodatabase(ByRef aoIWorkspace As IWorkspace) As Boolean
        Dim objErrors As Generic.List(Of clsErrorMsg)
        Dim strTableName As String

        Cursor.Current = Cursors.WaitCursor

        objErrors = New Generic.List(Of clsErrorMsg)
        If CheckReadWrite(aoIWorkspace.PathName) Then
            objErrors.Add(New clsErrorMsg(1, "One or more files in the geodatabase are set to read-only and must be changed to read-write prior to continuing."))
        Else

            ' Each table name is matched against table aliases.
            strTableName = "AnalysisFeatureClass"
            ' Each FieldDef lists a required field name and its type; ValidateTable reports every
            ' field that is missing or of the wrong type.
            ValidateTable(aoIWorkspace, objErrors, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), New FieldDef() {New FieldDef("FeatureClass", esriFieldType.esriFieldTypeString)})

            strTableName = "CategoryWeighting"
            ValidateTable(aoIWorkspace, objErrors, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), New FieldDef() {New FieldDef("WeightingId", esriFieldType.esriFieldTypeInteger), New FieldDef("WeightingValue", esriFieldType.esriFieldTypeDouble)})

            strTableName = "DefaultFeatureClassGeneral"
            ' DefaultFeatureClassGeneral must list GeneralDataId first and FeatureClass second,
            ' because ValidateTable uses index 0 in the where clause and index 1 for the feature
            ' class name.
            ValidateTable(aoIWorkspace, objErrors, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), New FieldDef() {New FieldDef("GeneralDataId", esriFieldType.esriFieldTypeInteger), New FieldDef("FeatureClass", esriFieldType.esriFieldTypeString)})

            strTableName = "DefaultFeatureClassIndicator"
            ValidateTable(aoIWorkspace, objErrors, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), New FieldDef() {New FieldDef("IndicatorId", esriFieldType.esriFieldTypeInteger), New FieldDef("FeatureClass", esriFieldType.esriFieldTypeString)})

            strTableName = "IndicatorWeighting"
            ValidateTable(aoIWorkspace, objErrors, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), New FieldDef() {New FieldDef("IndicatorId", esriFieldType.esriFieldTypeInteger), New FieldDef("WeightingId", esriFieldType.esriFieldTypeInteger), New FieldDef("WeightingValue", esriFieldType.esriFieldTypeDouble)})

            strTableName = "Normalization"
            ValidateTable(aoIWorkspace, objErrors, New clsFeaturePathInfo(aoIWorkspace.PathName, strTableName), New FieldDef() {New FieldDef("IndicatorId", esriFieldType.esriFieldTypeInteger), New FieldDef("LowerLimit", esriFieldType.esriFieldTypeDouble), New FieldDef("Score", esriFieldType.esriFieldTypeDouble)})

            ValidateDomain(aoIWorkspace, objErrors, "D_Weighting", esriFieldType.esriFieldTypeInteger)
        End If

        If objErrors.Count > 0 Then
            DisplayError("Invalid geodatabase selected." & vbCrLf & aoIWorkspace.PathName & vbCrLf & vbCrLf & "The following errors were detected in the selected database:", objErrors)
        End If

        Cursor.Current = Cursors.Default

        Return (objErrors.Count = 0)
    End Function
    ''' <summary>
    ''' Looks the table up by alias and checks each field, carrying on after a failure so every
    ''' field error is listed. For DefaultFeatureClassGeneral only, and only when all its fields are
    ''' valid, it then checks the default feature classes of three indicators.
    ''' </summary>
    Private Function ValidateTable(ByRef aoIWorkspace As IWorkspace, ByRef objErrors As Generic.List(Of clsErrorMsg), ByRef objFcInfoTable As clsFeaturePathInfo, ByRef objFieldDefs As FieldDef()) As Boolean
        Dim blnResult As Boolean = True
        Dim blnTableValid As Boolean
        Dim objQFilter As IQueryFilter
        Dim objTable As ITable
        Dim intFieldIndex As Integer

        objQFilter = Nothing

        objTable = FindTableByName(aoIWorkspace, objFcInfoTable, False)
        If objTable Is Nothing Then
            objErrors.Add(New clsErrorMsg(1, "Missing table " & objFcInfoTable.FullPathDefaultWorkspace(aoIWorkspace)))
        Else
            blnTableValid = True

            For Each objFieldDef As FieldDef In objFieldDefs
                If ValidateField(objErrors, objFcInfoTable, objTable, objFieldDef) = False Then
                    blnTableValid = False
                    blnResult = False
                End If
            Next

            If blnTableValid AndAlso String.Compare(objFcInfoTable.FeatureNameNoSuffix, "DefaultFeatureClassGeneral", True) = 0 Then
                objQFilter = New QueryFilter

                ' objFieldDefs(1) is the FeatureClass field here, so its index points each
                ' indicator row at the feature class name; the same filter is reused, and each
                ' call overwrites its where clause.
                intFieldIndex = objTable.FindField(objFieldDefs(1).FieldName)

                If ValidateFeatureClass(objErrors, aoIWorkspace, objTable, objFieldDefs, objQFilter, intFieldIndex, clsIndicator.Indicators.Category01Other.Type02ProjectArea) = False Then blnResult = False
                If ValidateFeatureClass(objErrors, aoIWorkspace, objTable, objFieldDefs, objQFilter, intFieldIndex, clsIndicator.Indicators.Category01Other.Type03Population) = False Then blnResult = False
                If ValidateFeatureClass(objErrors, aoIWorkspace, objTable, objFieldDefs, objQFilter, intFieldIndex, clsIndicator.Indicators.Category01Other.Type04Streams) = False Then blnResult = False
            End If
        End If

        clsGeneral.ReleaseComObject(objTable)
        clsGeneral.ReleaseComObject(objQFilter)

        Return blnResult
    End Function
    ''' <summary>
    ''' FindField returns -1 for a missing field. A wrong type is reported with the expected type
    ''' name, which is left blank for any type other than Double, Integer or String.
    ''' </summary>
    Private Function ValidateField(ByRef objErrors As Generic.List(Of clsErrorMsg), ByRef objFcInfoTable As clsFeaturePathInfo, ByRef aoITable As ITable, ByRef objFieldDef As FieldDef) As Boolean
        Dim blnResult As Boolean = True
        Dim intFieldIndex As Integer
        Dim strWork As String
        Dim strMessage As String

        intFieldIndex = aoITable.FindField(objFieldDef.FieldName)
        If intFieldIndex = -1 Then
            objErrors.Add(New clsErrorMsg(1, "Missing field " & objFieldDef.FieldName & " in table " & objFcInfoTable.FeatureNameNoSuffix))
            blnResult = False
        ElseIf aoITable.Fields.Field(intFieldIndex).Type <> objFieldDef.FieldType Then
            strWork = ""
            Select Case objFieldDef.FieldType
                Case esriFieldType.esriFieldTypeDouble '3
                    strWork = "Double"
                Case esriFieldType.esriFieldTypeInteger '1
                    strWork = "Integer"
                Case esriFieldType.esriFieldTypeString '4
                    strWork = "String"
            End Select
            objErrors.Add(New clsErrorMsg(1, "Incorrect field type " & objFieldDef.FieldName & " in table " & objFcInfoTable.FeatureNameNoSuffix & ", expected " & strWork))
            blnResult = False
        End If

        Return blnResult
    End Function

    ''' <summary>
    ''' Checks the first DefaultFeatureClassGeneral row whose first field equals the indicator id.
    ''' The row's feature class name must be filled in, must open in the workspace and must have the
    ''' indicator's geometry type; each failure adds one error and gives False.
    ''' </summary>
    Private Function ValidateFeatureClass(ByRef objErrors As Generic.List(Of clsErrorMsg), ByRef aoIWorkspace As IWorkspace, ByRef aoITable As ITable, ByRef objFieldDefs As FieldDef(), ByRef aoIQueryFilter As IQueryFilter, ByVal intField As Integer, ByVal intIndicatorId As Integer) As Boolean
        Dim blnResult As Boolean = True
        Dim objCurGeneral As ICursor
        Dim objFeatureClass As IFeatureClass
        Dim objRow As IRow
        Dim objIndicator As clsIndicator
        Dim strMsg As String
        Dim strTemp As String
        Dim strPath As String = ""

        objFeatureClass = Nothing

        objIndicator = clsIndicator.GetIndicator(mobjCategories, intIndicatorId)
        ' For the project area indicator the clause is the first field name, then " = ", then its
        ' id, for example "GeneralDataId = 102".
        aoIQueryFilter.WhereClause = objFieldDefs(0).FieldName & " = " & intIndicatorId.ToString
        ' True asks for a recycling cursor, so only one row is read before the cursor is released.
        objCurGeneral = aoITable.Search(aoIQueryFilter, True)

        objRow = objCurGeneral.NextRow
        If objRow IsNot Nothing Then
            ' A DBNull or all-blank name counts as undefined, the same as a missing row.
            If objRow.Value(intField) Is System.DBNull.Value OrElse objRow.Value(intField).ToString.Trim.Length = 0 Then
                objErrors.Add(New clsErrorMsg(1, "Default " & objIndicator.IndicatorName & " is not defined in table DefaultFeatureClassGeneral"))
                blnResult = False
            Else
                objFeatureClass = GetFeatureClass(aoIWorkspace, New clsFeaturePathInfo(aoIWorkspace.PathName, objRow.Value(intField).ToString), objErrors)
                If objFeatureClass Is Nothing Then
                    objErrors.Add(New clsErrorMsg(1, "Feature class " & objRow.Value(intField).ToString & " defined for " & objIndicator.IndicatorName & " does not exist in the database"))
                    blnResult = False
                ElseIf objFeatureClass.ShapeType <> objIndicator.GeometryType Then
                    strTemp = ""
                    Select Case objIndicator.GeometryType
                        Case esriGeometryType.esriGeometryPoint '1
                            strTemp = "point"
                        Case esriGeometryType.esriGeometryPolyline '3
                            strTemp = "polyline"
                        Case esriGeometryType.esriGeometryPolygon '4
                            strTemp = "polygon"
                    End Select
                    objErrors.Add(New clsErrorMsg(1, "Feature class " & objRow.Value(intField).ToString & " defined for " & objIndicator.IndicatorName & " must be " & strTemp & " geometry type"))
                    blnResult = False
                End If
            End If
        Else
            objErrors.Add(New clsErrorMsg(1, "Default " & objIndicator.IndicatorName & " is not defined in table DefaultFeatureClassGeneral"))
            blnResult = False
        End If

        clsGeneral.ReleaseComObject(objFeatureClass)
        clsGeneral.ReleaseComObject(objCurGeneral)
        clsGeneral.ReleaseComObject(objRow)

        Return blnResult
    End Function

    ''' <summary>
    ''' Reports an error when the workspace has no domain with this name that can be used as a coded
    ''' value domain; the field type argument is not checked.
    ''' </summary>
    Private Function ValidateDomain(ByRef aoIWorkspace As IWorkspace, _
                                    ByRef objErrors As Generic.List(Of clsErrorMsg), _
                                    ByRef strDomainName As String, _
                                    ByRef intFieldTypeId As esriFieldType) As Boolean
        Dim blnResult As Boolean = True
        Dim objIWorkspaceDomains As IWorkspaceDomains2 = Nothing
        Dim objCodedValueDomain As ICodedValueDomain = Nothing
        Dim strError As String = ""

        objIWorkspaceDomains = CType(aoIWorkspace, IWorkspaceDomains2)
        objCodedValueDomain = CType(objIWorkspaceDomains.DomainByName(strDomainName), ICodedValueDomain)

        If objCodedValueDomain Is Nothing Then
            objErrors.Add(New clsErrorMsg(1, "Missing domain " & strDomainName))
            blnResult = False
        End If

        Return blnResult
    End Function

#End Region 'Validate My Geodatabase

End Class
