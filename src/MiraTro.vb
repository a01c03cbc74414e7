' Adds an ArcMap extension that keeps one shared set of user settings: geodatabase path, results
' folder, default weighting id, and per-category and per-indicator weights in a dictionary keyed
' by category id. Startup stores the host IApplication and hooks its document events, and Shutdown
' unhooks them. Closing a document clears every setting. The settings go into the map document as
' one XML string through IPersistVariant: Save writes what SettingsToXml builds, and Load passes
' what it reads to SettingsFromXml. All settings and the application handle are Shared, so every
' instance and every static caller sees the same values.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System
Imports System.Runtime.InteropServices
Imports System.Xml


''' <summary>
''' ComClass supplies the class, interface and events GUIDs for COM exposure, and ProgId fixes the
''' registered programmatic identifier.
''' </summary>
<ComClass("7f788c44-bec7-49dc-ab79-cba1bdc34092", "c98c747f-7824-4cce-ae65-a4271c386069", "23d866a6-f798-47f8-b26a-20eb93fe2edc"), System.Runtime.InteropServices.ProgId("0581a051-6ed9-4fac-8595-b0f0bb509f54")> _
Public Class MiraTro

    Implements ESRI.ArcGIS.esriSystem.IExtension
    Implements ESRI.ArcGIS.esriSystem.IExtensionConfig
    Implements ESRI.ArcGIS.esriSystem.IPersistVariant

#Region "Registration"
    ''' <summary>
    ''' One constant feeds Name, ProductName, ApplicationTitle and the Name node of the saved XML,
    ''' so these four always agree.
    ''' </summary>
    Private Const cstrApplicationTitle As String = "SELLANO DST"
    ' Register an ArcGIS extension with ThisDocument.
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ' Unregister the extension.
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

    ''' <summary>
    ''' The doubled braces in the format string are escapes that emit literal braces, giving a key
    ''' such as HKEY_CLASSES_ROOT\CLSID\{xxxxxxxx-...}; MxExtension.Register then files that class
    ''' under the ArcMap extension category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Register(regKey)

        ''Add any code that customizes the ArcMap user interface after the Register() function call.

    End Sub
    ''' <summary>
    ''' Builds the same key as registration so that MxExtension.Unregister removes exactly the entry
    ''' that was added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Unregister(regKey)

        ''Add any code that customizes the ArcMap user interface after the Unregister() function call.

    End Sub

#End Region

#Region "User Setting"

    ''' <summary>
    ''' Category settings keyed by category id, each holding its own Indicators dictionary. The
    ''' field is Nothing after a document closes, and each setter below recreates it before use.
    ''' </summary>
    Private Shared mobjCategorySettings As Dictionary(Of Integer, clsCategorySetting)

    ''' <summary>
    ''' Assessment results folder location - select by the user at run time 
    ''' </summary>
    Public Shared Property UserSettingResultsLocation() As String
        Get
            Return mstrResultsLocation
        End Get
        Set(ByVal value As String)
            mstrResultsLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Set to "" by Load and by a document close, then filled from the XML ResultsLocation node
    ''' when present.
    ''' </summary>
    Private Shared mstrResultsLocation As String

    ''' <summary>
    ''' Default weighting method to use in the Component's average methods. 1=non-weighted,2=user-weighted
    ''' </summary>
    Public Shared Property UserSettingDefaultWeightId() As Integer
        Get
            Return mintDefaultWeightId
        End Get
        Set(ByVal value As Integer)
            mintDefaultWeightId = value
        End Set
    End Property
    ''' <summary>
    ''' Holds 1 after Load starts, the DefaultWeighting ID attribute (or -1 if absent) once parsing
    ''' reaches it, and -1 after a close.
    ''' </summary>
    Private Shared mintDefaultWeightId As Integer

    ''' <summary>
    ''' Location of the geodatabase that contains all the input datasets.
    ''' </summary>
    Public Shared Property UserSettingGeodatabasePath() As String
        Get
            Return mstrGeodatabasePath
        End Get
        Set(ByVal value As String)
            mstrGeodatabasePath = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as-is at the start of Load, replaced by the Geodatabase Path attribute when that node
    ''' exists, and emptied on close.
    ''' </summary>
    Private Shared mstrGeodatabasePath As String

    ''' <summary>
    ''' Associate a weight to a category
    ''' </summary>
    Public Shared Sub UserSettingSetCategory(ByVal intCategoryId As Integer, ByVal dblWeight As Double)
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        If mobjCategorySettings Is Nothing Then
            'Should not happen
            mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)
        End If
        ' The first call for an id stores a new setting with the weight. Later calls update the
        ' stored object in place, so any reference a caller already holds sees the new weight.
        If Not mobjCategorySettings.ContainsKey(intCategoryId) Then
            mobjCategorySettings.Add(intCategoryId, New clsCategorySetting(intCategoryId, dblWeight))
        Else
            mobjCategorySettings.Item(intCategoryId).Update(dblWeight)
        End If
    End Sub

    ''' <summary>
    ''' Associate a default weight to a category
    ''' </summary>
    Public Shared Sub SetDefaultCategoryWeight(ByVal intCategoryId As Integer, ByVal dblDefaultWeight As Double)
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        If mobjCategorySettings Is Nothing Then
            'Should not happen
            mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)
        End If
        ' A placeholder holding only the id is stored first, so a default weight can be attached
        ' before any user weight arrives.
        If Not mobjCategorySettings.ContainsKey(intCategoryId) Then
            'Create the category because when the geodatabase is read normaly that info should come first
            mobjCategorySettings.Add(intCategoryId, New clsCategorySetting(intCategoryId))
        End If

        ' Writes straight to the stored object, so a later UserSettingSetCategory for this id
        ' keeps the default and only updates the user weight.
        mobjCategorySettings.Item(intCategoryId).DefaultWeight = dblDefaultWeight

    End Sub

    ''' <summary>
    ''' Associate a default weight to an indicator
    ''' </summary>
    Public Shared Sub SetDefaultIndicatorWeight(ByVal intCategoryId As Integer, ByVal intIndicatorId As Integer, ByVal dblDefaultWeight As Double)
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        If mobjCategorySettings Is Nothing Then
            'Should not happen
            mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)
        End If
        If Not mobjCategorySettings.ContainsKey(intCategoryId) Then
            'Create the category because when the geodatabase is read normaly that info should come first
            mobjCategorySettings.Add(intCategoryId, New clsCategorySetting(intCategoryId))
        End If

        ' Indicator storage and lookup are handled inside clsCategorySetting; this method only
        ' guarantees the category exists.
        mobjCategorySettings.Item(intCategoryId).SetDefaultIndicatorWeight(intIndicatorId, dblDefaultWeight)
    End Sub


    ''' <summary>
    ''' Overload used by Load: stores the weight, the feature path info and the status together on
    ''' the indicator.
    ''' </summary>
    Public Shared Sub SetUserIndicatorSetting(ByVal intCategoryId As Integer, ByVal intIndicatorId As Integer, ByVal dblWeight As Double, ByRef objFeaturePathInfo As clsFeaturePathInfo, ByVal intStatus As Integer)
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        If mobjCategorySettings Is Nothing Then
            'Should not happen
            mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)
        End If
        If Not mobjCategorySettings.ContainsKey(intCategoryId) Then
            'Create the category because when the geodatabase is read normaly that info should come first
            mobjCategorySettings.Add(intCategoryId, New clsCategorySetting(intCategoryId))
        End If

        mobjCategorySettings.Item(intCategoryId).SetUserIndicatorSetting(intIndicatorId, dblWeight, objFeaturePathInfo, intStatus)
    End Sub
    ''' <summary>
    ''' Same as the overload above but without a weight, so whatever weight clsCategorySetting keeps
    ''' for the indicator is left to that class.
    ''' </summary>
    Public Shared Sub SetUserIndicatorSetting(ByVal intCategoryId As Integer, ByVal intIndicatorId As Integer, ByRef objFeaturePathInfo As clsFeaturePathInfo, ByVal intStatus As Integer)
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        If mobjCategorySettings Is Nothing Then
            'Should not happen
            mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)
        End If
        If Not mobjCategorySettings.ContainsKey(intCategoryId) Then
            'Create the category because when the geodatabase is read normaly that info should come first
            mobjCategorySettings.Add(intCategoryId, New clsCategorySetting(intCategoryId))
        End If

        mobjCategorySettings.Item(intCategoryId).SetUserIndicatorSetting(intIndicatorId, objFeaturePathInfo, intStatus)

    End Sub

    ''' <summary>
    ''' Unlike the setters, a missing id returns a new setting that is not added to the dictionary.
    ''' Changes made to that returned object are not kept.
    ''' </summary>
    Public Shared Function GetUserCategorySetting(ByVal intCategoryId As Integer) As clsCategorySetting
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        If mobjCategorySettings Is Nothing Then
            mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)
        End If

        If mobjCategorySettings.ContainsKey(intCategoryId) Then
            Return mobjCategorySettings.Item(intCategoryId)
        Else
            Return New clsCategorySetting(intCategoryId)
        End If
    End Function

    Public Shared Function GetUserIndicatorSetting(ByVal intCategoryId As Integer, ByVal intIndicatorId As Integer) As clsIndicatorSetting
        If intCategoryId = enumEcologicalCategoryId.Undefined Then
        End If

        Dim objIndicatorSetting As clsIndicatorSetting = Nothing

        ' Each test guards the next one: no dictionary, no category, no Indicators collection, or
        ' no entry for the indicator all leave the result Nothing.
        If mobjCategorySettings IsNot Nothing AndAlso _
            mobjCategorySettings.ContainsKey(intCategoryId) AndAlso _
            Not mobjCategorySettings.Item(intCategoryId).Indicators Is Nothing AndAlso _
            mobjCategorySettings.Item(intCategoryId).Indicators.ContainsKey(intIndicatorId) Then
            objIndicatorSetting = mobjCategorySettings.Item(intCategoryId).Indicators.Item(intIndicatorId)
        End If

        ' Never returns Nothing. A missing indicator gives a fresh, unstored clsIndicatorSetting
        ' carrying only the requested id.
        If objIndicatorSetting Is Nothing Then
            'Not found we create an empty
            Return New clsIndicatorSetting(intIndicatorId)
        Else
            Return objIndicatorSetting
        End If

    End Function
#End Region

#Region "IExtension Implementation"

    ' Name property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            Return cstrApplicationTitle
        End Get
    End Property
    Public Shared ReadOnly Property ApplicationTitle() As String
        Get
            Return cstrApplicationTitle
        End Get
    End Property

    ''' <summary>
    ''' Needs Startup to have stored the application first, because it reads mobjIApplication
    ''' without a Nothing check; GetFocusMap below adds that check.
    ''' </summary>
    Public Shared ReadOnly Property GetIMxDocument() As IMxDocument
        Get
            Return DirectCast(mobjIApplication.Document, IMxDocument)
        End Get
    End Property

    Public Shared ReadOnly Property GetFocusMap() As IMap
        Get
            If mobjIApplication Is Nothing Then
                Return Nothing
            Else
                Return GetIMxDocument.FocusMap
            End If
        End Get
    End Property

#End Region

#Region "IExtensionConfig Implementation"
    ''' <summary>
    ''' Starts at 0, the value before any State assignment, which the State setter treats as "not
    ''' yet set".
    ''' </summary>
    Private mintExtensionState As esriExtensionState

    Public ReadOnly Property Description() As String _
        Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.Description
        Get
            ' Description text shown for the extension, split into three lines by CR LF.
            Return "Regional Watershed Improvement Decision Support Tool" & vbCrLf & "Copyright © ZALNERIO Technology Corp. 2011" & vbCrLf & "For Example Agency"
        End Get
    End Property

    Public ReadOnly Property ProductName() As String _
        Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.ProductName
        Get
            Return cstrApplicationTitle
        End Get
    End Property

    Public Property State() As ESRI.ArcGIS.esriSystem.esriExtensionState _
            Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.State
        Get
            Return mintExtensionState
        End Get
        Set(ByVal value As ESRI.ArcGIS.esriSystem.esriExtensionState)
            ' A repeated request for the current state is ignored, but only once the field is
            ' nonzero, so the first assignment always reaches the Select.
            If ((Not mintExtensionState = 0) And (value = mintExtensionState)) Then
                Return
            End If

            Select Case value
                Case esriExtensionState.esriESEnabled
                    ' Enabling from Unavailable raises a COMException so the host receives the
                    ' failure instead of a silent no-op.
                    If (mintExtensionState = esriExtensionState.esriESUnavailable) Then
                        Throw New COMException("Cannot enable extension")
                    End If

                    ' StateCheck maps True to Enabled and False to Disabled, so after this block
                    ' the state simply mirrors the request. Any other requested value matches no
                    ' Case and leaves the state unchanged.
                    Dim enabledState As esriExtensionState = StateCheck(True)
                    mintExtensionState = enabledState

                Case esriExtensionState.esriESDisabled
                    Dim state1 As esriExtensionState = StateCheck(False)
                    If Not mintExtensionState = state1 Then
                        mintExtensionState = state1
                    End If
            End Select
        End Set
    End Property


    ' ID property
    Public ReadOnly Property ID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.ID
        Get
            Dim objUid As ESRI.ArcGIS.esriSystem.UID
            objUid = New ESRI.ArcGIS.esriSystem.UIDClass()
            ' Format "B" gives the type's GUID in braces, such as
            ' {xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}, which is the form UID.Value takes.
            objUid.Value = Me.GetType().GUID.ToString("B")
            Return objUid
        End Get
    End Property
#End Region

    Public Sub New()
        MyBase.New()
    End Sub
    Private Function StateCheck(ByVal requestEnable As Boolean) As esriExtensionState
        If (requestEnable) Then
            Return esriExtensionState.esriESEnabled
        Else
            Return esriExtensionState.esriESDisabled
        End If
    End Function


#Region "Startup Shutdown Variables and Code"
    ''' <summary>
    ''' The event source and the three delegates are kept so RemoveEvents can detach the exact
    ''' delegate instances that were attached. A non-Nothing delegate field marks its handler as
    ''' attached.
    ''' </summary>
    Private Shared marMxDocument As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event
    Private Shared mfnOnNewDocument As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_NewDocumentEventHandler
    Private Shared mfnOnOpenDocument As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_OpenDocumentEventHandler
    Private Shared mfnOnCloseDocument As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_CloseDocumentEventHandler

    ''' <summary>
    ''' Set by Startup and cleared by Shutdown. GetIMxDocument, GetFocusMap and AppHandle all read
    ''' through it.
    ''' </summary>
    Private Shared mobjIApplication As IApplication
    Public Shared ReadOnly Property AppHandle() As IApplication
        Get

            Return mobjIApplication
        End Get
    End Property

    Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
        ' The host passes the application as initializationData. If it is Nothing, no events are
        ' hooked and the handle stays Nothing.
        mobjIApplication = CType(initializationData, IApplication)
        If mobjIApplication Is Nothing Then Return
        SetupEvents(mobjIApplication)
    End Sub

    Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown
        ' Events are removed only while a handle exists, because SetupEvents ran only in that
        ' case.
        If Not (mobjIApplication Is Nothing) Then
            RemoveEvents()
        End If
        mobjIApplication = Nothing
    End Sub

    ''' <summary>
    ''' Each handler is attached once, until RemoveEvents detaches it. A second call replaces
    ''' marMxDocument but adds no handler while the delegate fields are set.
    ''' </summary>
    Public Shared Sub SetupEvents(ByRef AArcMapApplication As IApplication)
        ' Get the document events from the document 
        marMxDocument = CType(AArcMapApplication.Document, IDocumentEvents_Event)

        ' Setup Listners
        'Listen to the new document event
        If (mfnOnNewDocument Is Nothing) Then
            ' New and open documents share the same handler, OnNewOpenDoc.
            mfnOnNewDocument = New IDocumentEvents_NewDocumentEventHandler(AddressOf OnNewOpenDoc)
            AddHandler marMxDocument.NewDocument, mfnOnNewDocument
        End If

        'Listen to the open document event
        If (mfnOnOpenDocument Is Nothing) Then
            mfnOnOpenDocument = New IDocumentEvents_OpenDocumentEventHandler(AddressOf OnNewOpenDoc)
            AddHandler marMxDocument.OpenDocument, mfnOnOpenDocument
        End If

        'Listen to the close document event
        If (mfnOnCloseDocument Is Nothing) Then
            mfnOnCloseDocument = New IDocumentEvents_CloseDocumentEventHandler(AddressOf OnCloseDocument)
            AddHandler marMxDocument.CloseDocument, mfnOnCloseDocument
        End If
    End Sub

    ''' <summary>
    ''' Each delegate field is reset after its handler is removed, so a later SetupEvents can attach
    ''' fresh handlers. An exception skips the remaining removals, and those fields stay set.
    ''' </summary>
    Private Shared Sub RemoveEvents()
        Try
            If Not (mfnOnOpenDocument Is Nothing) Then
                RemoveHandler marMxDocument.OpenDocument, mfnOnOpenDocument
                mfnOnOpenDocument = Nothing
            End If
            If Not (mfnOnNewDocument Is Nothing) Then
                RemoveHandler marMxDocument.NewDocument, mfnOnNewDocument
                mfnOnNewDocument = Nothing
            End If
            If Not (mfnOnCloseDocument Is Nothing) Then
                RemoveHandler marMxDocument.CloseDocument, mfnOnCloseDocument
                mfnOnCloseDocument = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing, so settings already in memory stay as they are when a document is created or
    ''' opened.
    ''' </summary>
    Private Shared Sub OnNewOpenDoc()
    End Sub

    ''' <summary>
    ''' After a close the path and the results location are empty, the weighting id is -1 (not 1 or 2), and the dictionary
    ''' is Nothing. The setters recreate the dictionary on their next call.
    ''' </summary>
    Private Shared Sub OnCloseDocument()
        ' Clears the path through the same helper that Load uses.
        SetGeodatabase("")
        mstrResultsLocation = ""
        mintDefaultWeightId = -1
        mobjCategorySettings = Nothing
    End Sub

    ''' <summary>
    ''' Takes an Object; with Option Strict Off, the assignment converts it to String at run time.
    ''' </summary>
    Private Shared Sub SetGeodatabase(ByVal strX As Object)
        mstrGeodatabasePath = strX
    End Sub

#End Region

    ''' <summary>
    ''' Groups settings element names as constants inside a nested private type.
    ''' </summary>
    Private Class XmlSettingNodes
        Public Const XmlSettingNodeCategory As String = "Category"
        Public Const XmlSettingNodeCategoryWeight As String = "CategoryWeight"
        Public Const XmlSettingNodeCustomIndicators As String = "CustomIndicators"
        Public Const XmlSettingNodeIndicatorWeights As String = "IndicatorWeights"
    End Class

    Public Sub Load(Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Load
        ' Reads a single value, which is the string Save wrote, so the read and write counts must
        ' stay matched one to one.
        Dim strXml As String = Stream.Read
        SettingsFromXml(strXml)
        ' The stream is handed to clsGeneral.ReleaseComObject once its single value has been read;
        ' Save does the same after writing.
        clsGeneral.ReleaseComObject(Stream)
    End Sub
    Public Sub Save(Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Save
        Stream.Write(SettingsToXml)
        clsGeneral.ReleaseComObject(Stream)
    End Sub

    Private Sub SettingsFromXml(ByRef strXml As String)
        ' Replaces the whole category dictionary, so settings from a previous document are dropped
        ' before parsing. If strXml is Nothing, these reset values are the final result.
        mobjCategorySettings = New Dictionary(Of Integer, clsCategorySetting)

        mstrResultsLocation = ""
        ' Assigns the path to itself, so the in-memory geodatabase path survives unless the XML
        ' supplies one.
        SetGeodatabase(mstrGeodatabasePath)
        mintDefaultWeightId = 1

        If strXml IsNot Nothing Then
            Dim xmlDoc As clsXmlDocumentEx = New clsXmlDocumentEx
            With xmlDoc
                ' A Nothing resolver keeps XmlDocument from fetching external DTDs or entities
                ' while loading.
                .XmlResolver = Nothing
                .LoadXml(strXml)

                'Get the application nodes if there are some.

                Dim xmlnData As XmlNode = .SelectSingleNode("/Data/ApplicationData")

                Dim xmlnItem As XmlNode = xmlnData.SelectSingleNode("Geodatabase")
                ' Reads Path into the field, with "" as the default when the attribute is missing.
                If xmlnItem IsNot Nothing Then .XmlGetAttributeString(xmlnItem, "Path", mstrGeodatabasePath, "")

                If xmlnItem IsNot Nothing Then
                    ' ResultsLocation is read only when a Geodatabase node was found.
                    xmlnItem = xmlnData.SelectSingleNode("ResultsLocation")
                    mstrResultsLocation = xmlnItem.InnerText
                End If

                xmlnItem = xmlnData.SelectSingleNode("DefaultWeighting")
                ' DefaultWeighting ID defaults to -1 when absent, overriding the 1 set at the top.
                .XmlGetAttributeInteger(xmlnItem, "ID", mintDefaultWeightId, -1)
                Dim intCategoryId, intIndicatorId As Integer
                Dim dblWeight As Double
                Dim xmlnCategory, xmlnIndicator As XmlNode

                xmlnItem = xmlnData.SelectSingleNode("Categories")
                If xmlnItem IsNot Nothing Then
                    ' For example, Category ID="3" Weight="0.5" containing Indicator
                    ' IndicatorID="7" Weight="2" calls UserSettingSetCategory(3, 0.5) and then
                    ' SetUserIndicatorSetting(3, 7, 2, ..., 0). Missing attributes become -1.
                    For Each xmlnCategory In xmlnItem.ChildNodes
                        .XmlGetAttributeInteger(xmlnCategory, "ID", intCategoryId, -1)
                        .XmlGetAttributeDouble(xmlnCategory, "Weight", dblWeight, -1.0)

                        UserSettingSetCategory(intCategoryId, dblWeight)

                        If xmlnCategory.SelectSingleNode("Indicators") IsNot Nothing Then
                            For Each xmlnIndicator In xmlnCategory.SelectSingleNode("Indicators").ChildNodes
                                .XmlGetAttributeInteger(xmlnIndicator, "IndicatorID", intIndicatorId, -1)
                                .XmlGetAttributeDouble(xmlnIndicator, "Weight", dblWeight, -1.0)

                                ' The indicator element itself is passed to clsFeaturePathInfo,
                                ' which rebuilds what FeaturePathInfo.ToXml wrote into it during
                                ' Save. The status is always 0 on load.
                                SetUserIndicatorSetting(intCategoryId, intIndicatorId, dblWeight, New clsFeaturePathInfo(xmlDoc, CType(xmlnIndicator, XmlElement)), 0)
                            Next
                        End If
                    Next
                End If
            End With

        End If

    End Sub
    ''' <summary>
    ''' Builds Data with two children. Attributes records the application name and version, the
    ''' machine, user and OS, and a UTC timestamp. ApplicationData holds the settings that
    ''' SettingsFromXml reads back.
    ''' </summary>
    Private Function SettingsToXml() As String
        Dim objIndicatorSetting As clsIndicatorSetting
        Dim xmlDoc As New clsXmlDocumentEx

        xmlDoc.PreserveWhitespace = True

        Dim xmlnItem As XmlElement = xmlDoc.CreateNode(XmlNodeType.Element, "Data", "")
        xmlDoc.AppendChild(xmlnItem)

        ' Each XmlAddChildNode that is assigned back moves the cursor down one level. The
        ' ParentNode steps below climb back up, so the order of these lines fixes the tree shape.
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "Attributes", "", True)
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "Application", "", True)
        xmlDoc.XmlAddChildNode(xmlnItem, "Name", ApplicationTitle, True)
        ' Climbs back to Attributes so ApplicationVersion becomes a sibling of Application.
        xmlnItem = xmlnItem.ParentNode
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "ApplicationVersion", "", True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Major", My.Application.Info.Version.Major.ToString, True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Minor", My.Application.Info.Version.Minor.ToString, True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Revision", My.Application.Info.Version.Revision.ToString, True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Build", My.Application.Info.Version.Build.ToString, True)
        xmlnItem = xmlnItem.ParentNode
        'Source Computer node
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "Source", "", True)
        xmlDoc.XmlAddChildNode(xmlnItem, "Computer", System.Environment.MachineName, True)
        xmlDoc.XmlAddChildNode(xmlnItem, "UserID", System.Environment.UserName, True)
        xmlDoc.XmlAddChildNode(xmlnItem, "OSPlatform", System.Environment.OSVersion.Platform.ToString, True)
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "OSVersion", "", True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Major", System.Environment.OSVersion.Version.Major.ToString, True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Minor", System.Environment.OSVersion.Version.Minor.ToString, True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Revision", System.Environment.OSVersion.Version.Revision.ToString, True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Build", System.Environment.OSVersion.Version.Build.ToString, True)

        ' Climbs from OSVersion back to Source, so CurrentDateTime sits under Source.
        xmlnItem = xmlnItem.ParentNode
        'Current Date Time
        xmlDoc.XmlAddChildNode(xmlnItem, "CurrentDateTime", System.TimeZone.CurrentTimeZone.ToUniversalTime(Now()).ToString, True)

        ' Two steps climb from Source to Attributes and then to Data, so ApplicationData lands at
        ' /Data/ApplicationData as Load expects.
        xmlnItem = xmlnItem.ParentNode
        xmlnItem = xmlnItem.ParentNode
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "ApplicationData", "", False)

        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "Geodatabase", "", True)
        xmlDoc.XmlAddAttribute(xmlnItem, "Path", mstrGeodatabasePath, True)
        xmlnItem = xmlnItem.ParentNode
        xmlDoc.XmlAddChildNode(xmlnItem, "ResultsLocation", mstrResultsLocation, True)
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "DefaultWeighting", "", True)
        ' The integer is passed where a string is expected; Option Strict Off converts it
        ' implicitly, for example -1 becomes "-1".
        xmlDoc.XmlAddAttribute(xmlnItem, "ID", mintDefaultWeightId, True)
        xmlnItem = xmlnItem.ParentNode
        xmlnItem = xmlDoc.XmlAddChildNode(xmlnItem, "Categories", "", False)
        If mobjCategorySettings IsNot Nothing Then


            Dim xmlnCategory, xmlnIndicatorWeight As XmlElement
            Dim xmlNodeGroup As XmlElement
            Dim intCategoryId, intIndicatorId As Integer

            ' One Category element is written per dictionary entry, with the key as ID, matching
            ' the ID and Weight attributes that Load reads.
            For Each intCategoryId In mobjCategorySettings.Keys
                xmlnCategory = xmlDoc.XmlAddChildNode(xmlnItem, "Category", "", True)
                xmlDoc.XmlAddAttribute(xmlnCategory, "ID", intCategoryId.ToString, True)
                xmlDoc.XmlAddAttribute(xmlnCategory, "Weight", mobjCategorySettings.Item(intCategoryId).Weight.ToString, True)
                ' An Indicators element is written for every category, even one with no
                ' indicators; Load then finds no children to loop over.
                xmlNodeGroup = xmlDoc.XmlAddChildNode(xmlnCategory, "Indicators", "", False)
                For Each intIndicatorId In mobjCategorySettings.Item(intCategoryId).Indicators.Keys
                    objIndicatorSetting = mobjCategorySettings.Item(intCategoryId).Indicators.Item(intIndicatorId)
                    xmlnIndicatorWeight = xmlDoc.XmlAddChildNode(xmlNodeGroup, "Indicator", "", True)
                    xmlDoc.XmlAddAttribute(xmlnIndicatorWeight, "IndicatorID", objIndicatorSetting.IndicatorId.ToString, True)
                    xmlDoc.XmlAddAttribute(xmlnIndicatorWeight, "Weight", objIndicatorSetting.Weight.ToString, True)
                    ' The feature path info writes its own content into the Indicator element, and
                    ' Load passes that same element to the clsFeaturePathInfo constructor.
                    objIndicatorSetting.FeaturePathInfo.ToXml(xmlDoc, xmlnIndicatorWeight)
                Next
            Next
        End If
        ' Returns the whole document as one string, the single value that Save writes to the
        ' stream.
        Return xmlDoc.OuterXml
    End Function


End Class
