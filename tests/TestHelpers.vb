Imports System.ComponentModel
Imports System.Reflection
Imports ArcMap
Imports nsSellanoDst

''' <summary>
''' Shared test helpers: temp folders, a copy of the sample geodatabase, the one stand-in ArcMap of the test
''' process, the form's private members, and a timer that answers modal windows (the stand-in browse window,
''' message boxes, the result dialog) found in Application.OpenForms.
''' </summary>
Public Module TestHelpers

    Private mobjHost As ArcMapHost
    Private WithEvents mobjTimer As Timer
    Private ReadOnly mobjAnswers As New List(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))

    Public Function NewTempFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "dst-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>A fresh copy of stubs/sample/Sample.gdb; returns the copy's .gdb path.</summary>
    Public Function SampleCopy() As String
        Dim strSource As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(strSource, "stubs", "sample", "Sample.gdb"))
            strSource = Path.GetDirectoryName(strSource)
        Loop
        strSource = Path.Combine(strSource, "stubs", "sample", "Sample.gdb")
        Dim strCopy As String = Path.Combine(NewTempFolder(), "Sample.gdb")
        Directory.CreateDirectory(strCopy)
        For Each strFile As String In Directory.GetFiles(strSource)
            File.Copy(strFile, Path.Combine(strCopy, Path.GetFileName(strFile)))
        Next
        Return strCopy
    End Function

    ''' <summary>The stand-in ArcMap of this process: the plug-in registered and started once, as ArcMap
    ''' starts its extensions once per session.</summary>
    Public ReadOnly Property Host As ArcMapHost
        Get
            If mobjHost Is Nothing Then
                mobjHost = New ArcMapHost()
                mobjHost.Register(GetType(MiraTro).Assembly.Location)
                mobjHost.Start()
            End If
            Return mobjHost
        End Get
    End Property

    ''' <summary>Closes the host's document (saving it when it has a file) and opens strPath, or a new document.</summary>
    Public Sub OpenDocument(Optional strPath As String = Nothing)
        Host.CloseDocument()
        Host.OpenDocument(strPath)
    End Sub

    ''' <summary>A new document and the main form shown on it.</summary>
    Public Function ShowForm() As frm00Main
        OpenDocument()
        Dim frm As New frm00Main
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Shows the form on a new document and selects a copy of the sample geodatabase through the
    ''' geodatabase button and the browse window.</summary>
    Public Function ShowFormWithSample(Optional ByRef strGdb As String = Nothing) As frm00Main
        Dim frm As frm00Main = ShowForm()
        strGdb = SampleCopy()
        AnswerBrowse(strGdb)
        Control(Of Button)(frm, "btnGeodatabase").PerformClick()
        Return frm
    End Function

    ''' <summary>The sample selected on one form, then a second form opened on the same document: its lists
    ''' hold the layers that the first one loaded into the map, as when the user opens the form again.</summary>
    Public Function ShowFormWithSampleLayers(Optional ByRef strGdb As String = Nothing) As frm00Main
        Dim frm As frm00Main = ShowFormWithSample(strGdb)
        AssertAnswered()
        frm.Close()
        frm = New frm00Main
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Selects the weighting of this name in the Default Weighting list.</summary>
    Public Sub SelectWeighting(frm As frm00Main, strName As String)
        Dim cbo As ComboBox = Control(Of ComboBox)(frm, "cboDefaultWeighting")
        cbo.SelectedIndex = cbo.FindStringExact(strName)
    End Sub

    ''' <summary>The sample's dataset for each indicator of the "Custom Weighting" (weighting 2).</summary>
    Public ReadOnly SampleDatasets As New Dictionary(Of Integer, String) From {
        {201, "NFIP_Insurance_Claims_2009"}, {202, "FEMA_Flood_Risk_CensusBlockGroup_Deciles"}, {205, "Soils_ErodableLand"},
        {207, "Site_Specific_Issues_Flooding_Sample"}, {301, "Watershed_Health_Impervious20006"}, {302, "Census_2010_Blocks"},
        {303, "NationalWetlandIndex"}, {305, "Watershed_Health_RiparianBuffer_rblcrank"}, {308, "HighValueStreams_DesignatedUse2010"},
        {401, "WaterQuality_Sediment_tonsyr"}, {404, "Total_streams"}, {405, "TMDL_Streams"}, {407, "SSOs_Municipality"},
        {411, "Water_Resources_2011_07_Degradation_83"}}

    ''' <summary>The three indicator grids of the form.</summary>
    Public Function Grids(frm As frm00Main) As DataGridView()
        Return {Control(Of DataGridView)(frm, "dgrdFlooding"), Control(Of DataGridView)(frm, "dgrdWaterQuality"), Control(Of DataGridView)(frm, "dgrdWatershedHealth")}
    End Function

    ''' <summary>Puts the path of each indicator's dataset of objDatasets in its row's Feature Layer cell.</summary>
    Public Sub SetDatasets(frm As frm00Main, strGdb As String, objDatasets As Dictionary(Of Integer, String))
        For Each grd As DataGridView In Grids(frm)
            For intRow As Integer = 0 To grd.RowCount - 2
                Dim intId As Integer = CInt(grd(1, intRow).Value)
                If objDatasets.ContainsKey(intId) Then grd(5, intRow).Value = strGdb & "\" & objDatasets(intId)
            Next
        Next
    End Sub

    ''' <summary>FullPathDelimited of a list item (the form's private clsComboLayerItem).</summary>
    Public Function FullPathOf(objItem As Object) As String
        Return CStr(objItem.GetType().GetProperty("FullPathDelimited").GetValue(objItem))
    End Function

    Public Function RowOf(grd As DataGridView, intIndicatorId As Integer) As Integer
        For intRow As Integer = 0 To grd.RowCount - 2
            If CInt(grd(1, intRow).Value) = intIndicatorId Then Return intRow
        Next
        Throw New ArgumentException("No row for indicator " & intIndicatorId)
    End Function

    ''' <summary>Types strText into a category weight box and leaves it: its Validating event, then Validated
    ''' when Validating accepts. Returns whether it was accepted.</summary>
    Public Function EnterCategoryWeight(frm As frm00Main, strBox As String, strText As String) As Boolean
        Dim txt As TextBox = Control(Of TextBox)(frm, "txtCategoryWeightingFactor" & strBox)
        txt.Text = strText
        Dim e As New CancelEventArgs
        CallPrivate(txt, "OnValidating", e)
        If Not e.Cancel Then CallPrivate(txt, "OnValidated", EventArgs.Empty)
        Return Not e.Cancel
    End Function

    ''' <summary>A control of the form by name: the form's own field, else a search of its controls.</summary>
    Public Function Control(Of T As Control)(objForm As Form, strName As String) As T
        Dim objProperty As PropertyInfo = objForm.GetType().GetProperty(strName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If objProperty IsNot Nothing Then Return CType(objProperty.GetValue(objForm), T)
        Return CType(objForm.Controls.Find(strName, True)(0), T)
    End Function

    Public Function GetField(objX As Object, strName As String) As Object
        Return objX.GetType().GetField(strName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(objX)
    End Function

    Public Function CallPrivate(objX As Object, strName As String, ParamArray objArgs As Object()) As Object
        Try
            Return objX.GetType().GetMethod(strName, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(objX, objArgs)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

#Region "Modal windows"

    ''' <summary>Answers the next window that fits, from a timer, while a modal loop runs.</summary>
    Public Sub Answer(fnFits As Func(Of Form, Boolean), subAction As Action(Of Form))
        mobjAnswers.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(fnFits, subAction))
        If mobjTimer Is Nothing Then mobjTimer = New Timer With {.Interval = 50}
        mobjTimer.Start()
    End Sub

    Private Sub mobjTimer_Tick(sender As Object, e As EventArgs) Handles mobjTimer.Tick
        If mobjAnswers.Count = 0 Then mobjTimer.Stop() : Exit Sub
        Dim objForms As Form() = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToArray()
        Dim objNext As KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)) = mobjAnswers(0)
        Dim objForm As Form = objForms.LastOrDefault(objNext.Key)
        If objForm IsNot Nothing Then
            mobjAnswers.RemoveAt(0)
            objNext.Value.Invoke(objForm)
        End If
    End Sub

    ''' <summary>Types strPath into the stand-in browse window and clicks OK.</summary>
    Public Sub AnswerBrowse(strPath As String)
        Answer(Function(f) f.Controls.Find("txtPath", True).Length > 0,
               Sub(f)
                   Control(Of TextBox)(f, "txtPath").Text = strPath
                   Control(Of Button)(f, "btnOK").PerformClick()
               End Sub)
    End Sub

    ''' <summary>Clicks the button of the next message box and keeps its text in objTexts.</summary>
    Public Sub AnswerMessage(objTexts As List(Of String), Optional strButton As String = "OK")
        Answer(Function(f) f.GetType().Name = "MessageBoxForm",
               Sub(f)
                   objTexts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                   f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = strButton).PerformClick()
               End Sub)
    End Sub

    ''' <summary>Closes the next result dialog and keeps its text in objTexts.</summary>
    Public Sub AnswerResult(objTexts As List(Of String))
        Answer(Function(f) TypeOf f Is frmResult,
               Sub(f)
                   objTexts.Add(f.Controls.OfType(Of RichTextBox)().First().Text)
                   f.Close()
               End Sub)
    End Sub

    ''' <summary>Lets queued answers run, then checks that none is left.</summary>
    Public Sub AssertAnswered()
        Dim dtEnd As DateTime = DateTime.Now.AddSeconds(5)
        Do While mobjAnswers.Count > 0 AndAlso DateTime.Now < dtEnd
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Dim intLeft As Integer = mobjAnswers.Count
        mobjAnswers.Clear()
        Assert.Equal(0, intLeft)
    End Sub

#End Region

End Module
