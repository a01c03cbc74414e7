' Opens and validates a file geodatabase, fills the form's lists from it, and optionally loads its
' layers. It turns stored dataset paths, which may point to other workspaces, into ArcObjects
' layers, feature classes and rasters. It also checks out ArcGIS product licenses and the Spatial
' Analyst extension. Every dataset lookup reuses the main workspace when the dataset's root path
' matches it, and otherwise opens a separate workspace through GetWorkspace and releases it
' afterwards. Lookup failures are added as clsErrorMsg entries to a list passed by reference, and
' InitiateFileGeodatabase shows that list in one message. GetSpatialAnalystLicense records in a
' form flag whether it enabled the extension, and ReleaseSpatialAnalystLicense disables it only
' when that flag is set.
Imports VB = Microsoft.VisualBasic
Imports stdole
Imports System
Imports System.Array
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports System.XML
Imports System.Xml.XPath
Imports Microsoft.Win32.Registry

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Display

Partial Public Class frm00Main
    Inherits System.Windows.Forms.Form

#Region "File Geodatabase"
    
    ''' <summary>
    ''' Returns True only when the folder exists, opens as a file geodatabase and passes
    ''' ValidateGeodatabase; a null, empty or missing path returns False, and a missing folder also
    ''' shows a message. An exception from OpenFromFile is not caught here, so it reaches the
    ''' caller.
    ''' </summary>
    Private Function InitiateFileGeodatabase(ByRef strGdb As String, ByVal blnLoadLayers As Boolean) As Boolean
        Dim pWorkspaceFactory As IWorkspaceFactory = New FileGDBWorkspaceFactoryClass()
        Dim pWorkspace As IWorkspace
        Dim blnSuccess As Boolean = False

        If Not strGdb Is Nothing AndAlso strGdb.Length > 0 Then

            If Not System.IO.Directory.Exists(strGdb) Then
                MsgBox("Geodatabase not found:" & ControlChars.NewLine & strGdb, MsgBoxStyle.Exclamation, Me.Text)
            Else
                ' The 0 is the window handle argument of OpenFromFile; no parent window is passed.
                pWorkspace = pWorkspaceFactory.OpenFromFile(strGdb, 0)

                If Not pWorkspace Is Nothing Then

                    If ValidateGeodatabase(pWorkspace) Then
                        'Set the workspace in the UserSetting
                        MiraTro.UserSettingGeodatabasePath = pWorkspace.PathName

                        ' The path is stored in the user settings before the lists are filled, and
                        ' FormSettingsLoad runs after the layers load, so settings are applied to
                        ' lists that are already populated.
                        Call PopulateWeightingNames(pWorkspace)
                        Call PopulateAnalysisAreaFeatureClasses(pWorkspace)
                        Call PopulateDefaultFeatureClasses(pWorkspace)

                        ' Layer-loading problems are gathered in this list and not raised one at a
                        ' time, so one failing dataset does not stop the rest from loading; when
                        ' blnLoadLayers is False the list stays empty and no error dialog appears.
                        Dim lstErrors As New List(Of clsErrorMsg)
                        If blnLoadLayers Then
                            Call LoadLayers(pWorkspace, pWorkspaceFactory, lstErrors)
                        End If
                        Call FormSettingsLoad(pWorkspace)

                        If lstErrors.Count > 0 Then
                            DisplayError("The following errors occurred:", lstErrors)
                        End If

                        blnSuccess = True
                    End If
                End If
            End If
        End If

        ' The factory is released on every path, including the early failures, because it is
        ' created unconditionally at the top of the method.
        clsGeneral.ReleaseComObject(pWorkspaceFactory)
        Return blnSuccess
    End Function

#End Region

#Region "Geodatabase Opening"

    ''' <summary>
    ''' Lets the user pick a results location with the ArcGIS catalog dialog, limited by
    ''' clsGxFilterSaveAsLocation to one selection. Only when the dialog returns True is the first
    ''' selected object's full name passed to SetResultsLocationPath.
    ''' </summary>
    Private Sub btnResults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResultsLocation.Click
        Dim sSaveAsLocation As String
        Dim pGxFiles As IEnumGxObject
        Dim pGxObject As IGxObject

        Dim pGxDialog As IGxDialog = New GxDialogClass()
        pGxFiles = Nothing

        'Set up save location
        pGxDialog.AllowMultiSelect = False
        pGxDialog.Title = "Save Data"
        pGxDialog.ButtonCaption = "Save"

        'Set up filters
        pGxDialog.ObjectFilter = New clsGxFilterSaveAsLocation

        ' pGxFiles is filled by reference only when the dialog is confirmed, so Next is read
        ' inside this branch only.
        If pGxDialog.DoModalOpen(Me.Handle.ToInt32, pGxFiles) = True Then
            pGxObject = pGxFiles.Next
            SetResultsLocationPath(pGxObject.FullName)
        End If

        ' Runs whether or not the dialog was confirmed, so the control states are refreshed even
        ' on cancel.
        Call UpdateControlState()

    End Sub

    Private Sub txtGeodatabase_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGeodatabase.SizeChanged
        ' Call the routine that makes sure that all of the text is being displayed,
        ' so make sure that the right part of the string is displayed
        LimitPathLength(txtGeodatabase)
    End Sub

    Private Sub txtResults_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtResultsLocation.SizeChanged
        ' Call the routine that makes sure that all of the text is being displayed,
        ' so make sure that the right part of the string is displayed
        LimitPathLength(txtResultsLocation)
    End Sub

#End Region

#Region "Get Data Layers"

    ''' <summary>
    ''' Returns a raster layer for the dataset described by objFeaturePathInfo, or Nothing when the
    ''' workspace cannot be opened, the raster is absent, or opening it fails. Open failures are
    ''' added to objErrors at level 1 and are not thrown.
    ''' </summary>
    Private Function GetRasterLayer(ByRef aoIWorkspace As IWorkspace, _
                                      ByRef objFeaturePathInfo As clsFeaturePathInfo, _
                                      ByRef objErrors As List(Of clsErrorMsg)) _
                                     As IRasterLayer
        Dim pRasterDataset As IRasterDataset
        Dim pRasterLayer As IRasterLayer = Nothing
        Dim pRasterWorkspace As IRasterWorkspaceEx
        Dim pWorkspace As IWorkspace
        Dim blnGdbOpened As Boolean

        ' A case-insensitive match between the main workspace path and the dataset's root path
        ' means the dataset lives in the already open workspace; that workspace belongs to the
        ' caller and must not be released here.
        If String.Compare(aoIWorkspace.PathName, objFeaturePathInfo.RootPath, True) = 0 Then
            pWorkspace = aoIWorkspace
            blnGdbOpened = False
        Else
            ' GetWorkspace returns Nothing on failure and has already logged the reason, so the
            ' Nothing check below skips the lookup with no second message.
            pWorkspace = GetWorkspace(objFeaturePathInfo.RootPath, objErrors) 'this opens the workspace
            blnGdbOpened = True
        End If

        If Not pWorkspace Is Nothing Then

            'Verify the raster exists
            If TableExists(pWorkspace, objFeaturePathInfo.FeatureNameNoSuffix, esriDatasetType.esriDTRasterDataset) Then

                pRasterDataset = Nothing
                pRasterWorkspace = CType(pWorkspace, IRasterWorkspaceEx)

                Try
                    pRasterDataset = pRasterWorkspace.OpenRasterDataset(objFeaturePathInfo.FeatureNameNoSuffix)
                Catch ex As Exception
                    ' FullPathDefaultWorkspace receives the main workspace, so the message shows
                    ' the path relative to the workspace the user opened.
                    objErrors.Add(New clsErrorMsg(1, "Error opening " & objFeaturePathInfo.FullPathDefaultWorkspace(aoIWorkspace) & "  " & ex.Message))
                End Try

                If Not pRasterDataset Is Nothing Then
                    pRasterLayer = New RasterLayerClass
                    pRasterLayer.CreateFromDataset(pRasterDataset)
                End If
            End If
        End If

        ' Only a workspace opened by this call is released; the caller's workspace stays open.
        If blnGdbOpened Then
            clsGeneral.ReleaseComObject(pWorkspace)
        End If

        Return pRasterLayer

    End Function

    ''' <summary>
    ''' Wraps the feature class from GetFeatureClass in a new feature layer. It returns Nothing when
    ''' the class could not be opened, and any error is already in objErrors.
    ''' </summary>
    Private Function GetFeatureLayer(ByRef aoIWorkspace As IWorkspace, _
                               ByRef objFeaturePathInfo As clsFeaturePathInfo, _
                               ByRef objErrors As List(Of clsErrorMsg)) _
                               As IFeatureLayer

        Dim pFeatureLayer As IFeatureLayer = Nothing
        Dim pFeatureClass As IFeatureClass

        pFeatureClass = GetFeatureClass(aoIWorkspace, objFeaturePathInfo, objErrors)
        If Not pFeatureClass Is Nothing Then
            pFeatureLayer = New FeatureLayerClass
            pFeatureLayer.FeatureClass = pFeatureClass
        End If

        Return pFeatureLayer

    End Function

    ''' <summary>
    ''' Opens a feature class by its name without suffix, either from the main workspace or from a
    ''' workspace opened for its root path. Open failures go to objErrors at level 1 and the result
    ''' is Nothing.
    ''' </summary>
    Private Function GetFeatureClass(ByRef aoIWorkspace As IWorkspace, _
                                        ByRef objFeaturePathInfo As clsFeaturePathInfo, _
                                        ByRef objErrors As List(Of clsErrorMsg)) _
                                        As IFeatureClass


        Dim pFeatureClass As IFeatureClass
        Dim pWorkspace2 As IWorkspace2
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim blnGdbOpened As Boolean

        'check if the fc is in the default workspace
        Dim pWorkspace As IWorkspace
        ' Same ownership rule as in GetRasterLayer: only a workspace opened here is released at
        ' the end.
        If String.Compare(aoIWorkspace.PathName, objFeaturePathInfo.RootPath, True) = 0 Then
            pWorkspace = aoIWorkspace
            blnGdbOpened = False
        Else
            pWorkspace = GetWorkspace(objFeaturePathInfo.RootPath, objErrors)
            blnGdbOpened = True
        End If

        pFeatureClass = Nothing
        ' The cast goes through IWorkspace2 and then IFeatureWorkspace; both are interfaces of the
        ' same COM workspace object.
        pWorkspace2 = CType(pWorkspace, IWorkspace2)
        pFeatureWorkspace = CType(pWorkspace2, IFeatureWorkspace)

        Try
            pFeatureClass = pFeatureWorkspace.OpenFeatureClass(objFeaturePathInfo.FeatureNameNoSuffix)
        Catch ex As Exception
            objErrors.Add(New clsErrorMsg(1, "Error opening " & objFeaturePathInfo.FullPathDefaultWorkspace(aoIWorkspace) & "  " & ex.Message))
        End Try

        If blnGdbOpened Then
            clsGeneral.ReleaseComObject(pWorkspace)
        End If

        Return pFeatureClass

    End Function

    ''' <summary>
    ''' Returns the default raster of a raster dataset. No existence check and no Try block are used
    ''' here, so a missing dataset or an unopened workspace surfaces as an exception to the caller
    ''' and not as an entry in objErrors.
    ''' </summary>
    Private Function GetRaster(ByRef aoIWorkspace As IWorkspace, _
                                     ByRef objFeaturePathInfo As clsFeaturePathInfo, _
                                     ByRef objErrors As List(Of clsErrorMsg)) _
                                    As IRaster


        Dim pRaster As IRaster
        Dim pRasterDataset As IRasterDataset
        Dim pRasterWorkspace As IRasterWorkspaceEx
        Dim pWorkspace As IWorkspace
        Dim blnGdbOpened As Boolean


        If String.Compare(aoIWorkspace.PathName, objFeaturePathInfo.RootPath, True) = 0 Then
            pWorkspace = aoIWorkspace
            blnGdbOpened = False
        Else
            pWorkspace = GetWorkspace(objFeaturePathInfo.RootPath, objErrors)
            blnGdbOpened = True
        End If

        pRasterWorkspace = CType(pWorkspace, IRasterWorkspaceEx)
        pRasterDataset = pRasterWorkspace.OpenRasterDataset(objFeaturePathInfo.FeatureNameNoSuffix)
        ' The raster is created before any separately opened workspace is released at the end.
        pRaster = pRasterDataset.CreateDefaultRaster

        If blnGdbOpened Then
            clsGeneral.ReleaseComObject(pWorkspace)
        End If

        Return pRaster

    End Function

    ''' <summary>
    ''' Chooses the workspace factory from the path: an existing folder ending in .gdb opens as a
    ''' file geodatabase, an existing file ending in .mdb opens as a personal geodatabase, and any
    ''' other existing folder opens as a shapefile workspace. For example, a folder named Data.gdb
    ''' matches the first test, while a plain folder of shapefiles falls through to the third.
    ''' </summary>
    Private Function GetWorkspace(ByRef strPath As String, _
                                  ByRef objErrors As List(Of clsErrorMsg)) _
                                  As IWorkspace

        Dim pWorkspaceFactory As IWorkspaceFactory = Nothing
        Dim pWorkspace As IWorkspace = Nothing

        If Not strPath Is Nothing Then

            ' Length > 4 needs at least one character before the four-character extension, so a
            ' bare ".gdb" is not treated as a geodatabase. The match ignores case.
            If strPath.Length > 4 AndAlso System.IO.Directory.Exists(strPath) AndAlso strPath.EndsWith(".gdb", StringComparison.InvariantCultureIgnoreCase) Then
                pWorkspaceFactory = New FileGDBWorkspaceFactoryClass

            ElseIf strPath.Length > 4 AndAlso System.IO.File.Exists(strPath) AndAlso strPath.EndsWith(".mdb", StringComparison.InvariantCultureIgnoreCase) Then
                pWorkspaceFactory = New AccessWorkspaceFactoryClass

            ElseIf System.IO.Directory.Exists(strPath) Then
                pWorkspaceFactory = New ShapefileWorkspaceFactoryClass

            End If
        End If

        If pWorkspaceFactory Is Nothing Then
            ' Level 1 marks a path that matched no workspace type, including a null path. Level 2
            ' below marks a factory that was chosen but could not open the path.
            objErrors.Add(New clsErrorMsg(1, "Invalid Geodatabase"))

        ElseIf Not pWorkspaceFactory Is Nothing Then
            Try
                pWorkspace = pWorkspaceFactory.OpenFromFile(strPath, 0)
            Catch ex As Exception
                objErrors.Add(New clsErrorMsg(2, "Error opening workspace:" & ex.Message))
            End Try
        End If

        ' The factory is released after opening; the returned workspace is owned by the caller,
        ' which releases it when done.
        clsGeneral.ReleaseComObject(pWorkspaceFactory)
        Return pWorkspace

    End Function 'GetWorkspace


    ''' <summary>
    ''' Returns the raster layer's file path up to, but not including, its last backslash. For
    ''' example, a path ending in \dem\Band_1 yields the path ending in \dem. The FilePath must
    ''' contain a backslash, because LastIndexOf returns -1 otherwise and Substring cannot take a
    ''' negative length.
    ''' </summary>
    Private Function GetRasterPath(ByRef aoIRasterLayer As IRasterLayer) As String
        'formats the path of the raster by Removing "\Band_1" from the filepath.
        Dim intPos As Integer = aoIRasterLayer.FilePath.LastIndexOf("\")
        Return aoIRasterLayer.FilePath.Substring(0, intPos)

    End Function
#End Region

#Region "ESRI Extension Licenses"

    ''' <summary>
    ''' One collected error: Level is 1 for a dataset or path problem and 2 for a workspace that
    ''' could not be opened, as GetWorkspace assigns them. Message is the text shown by
    ''' DisplayError.
    ''' </summary>
    Private Class clsErrorMsg
        Private mintLevel As Integer
        Private mstrMessage As String

        Public ReadOnly Property Level() As Integer
            Get
                Return mintLevel
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return mstrMessage
            End Get
        End Property

        Public Sub New(ByVal intLevel As Integer, ByRef strMessage As String)
            mintLevel = intLevel
            mstrMessage = strMessage
        End Sub
    End Class

    ''' <summary>
    ''' Registers the extension by its UID with a new extension manager and enables it if it is
    ''' disabled. The extension object and its state before any change come back through the ByRef
    ''' arguments, so the caller can restore that state later. Returns False and shows a message
    ''' when the extension is unavailable or any step throws.
    ''' </summary>
    Private Function CheckOutExtension(ByVal strExtensionUID As String, _
                                       ByVal strExtensionAlias As String, _
                                       ByRef oExtensionManipulator As IExtensionConfig, _
                                       ByRef eOldExtensionState As esriExtensionState) As Boolean

        Dim pExtensionManager As IExtensionManager
        Dim pExtensionManagerAdmin As IExtensionManagerAdmin
        Dim pID As UID

        Try
            pID = New UIDClass
            pID.Value = strExtensionUID

            pExtensionManagerAdmin = New ExtensionManagerClass
            pExtensionManagerAdmin.AddExtension(pID, 0)

            pExtensionManager = CType(pExtensionManagerAdmin, IExtensionManager)
            ' The cast assumes the found extension implements IExtensionConfig; if it does not,
            ' the Catch block reports it as a missing license.
            oExtensionManipulator = CType(pExtensionManager.FindExtension(pID), IExtensionConfig)

            If oExtensionManipulator.State = esriExtensionState.esriESUnavailable Then
                MsgBox("No " & strExtensionAlias & " licenses are available.", MsgBoxStyle.Exclamation, Me.Text)
                ' eOldExtensionState is written only on the success path, so after a False result
                ' it keeps whatever value the caller passed in.
                Return False
            Else
                ' Record the extension's the original state
                eOldExtensionState = oExtensionManipulator.State
                ' Enable the extension
                If oExtensionManipulator.State = esriExtensionState.esriESDisabled Then
                    oExtensionManipulator.State = esriExtensionState.esriESEnabled
                End If

                Return True
            End If

        Catch ex As Exception
            MsgBox("No " & strExtensionAlias & " licenses are available.", MsgBoxStyle.Exclamation, Me.Text)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True as soon as the initialized product code can be read, since the comparison in
    ''' the inner Try has an empty body. The license fallback below runs only when reading that code
    ''' throws.
    ''' </summary>
    Private Function GetEngineLicenseForDevelopement(ByRef aoIAoInitialize As IAoInitialize) As Boolean
        Try
            Dim pLicenseStatus As esriLicenseStatus

            Try
                If aoIAoInitialize.InitializedProduct <> esriLicenseProductCode.esriLicenseProductCodeEngine Then
                End If
                Return True
            Catch ex As Exception
            End Try

            ' Fallback order: EngineGeoDB first; Standard only when EngineGeoDB is not licensed;
            ' Advanced when Standard is not licensed or unavailable. For example, EngineGeoDB
            ' NotLicensed then Standard Unavailable leads to an Advanced attempt, but an
            ' EngineGeoDB result of Unavailable stops the chain there.
            pLicenseStatus = CheckOutLicenses(aoIAoInitialize, esriLicenseProductCode.esriLicenseProductCodeEngineGeoDB)
            If pLicenseStatus = esriLicenseStatus.esriLicenseNotLicensed Then
                pLicenseStatus = CheckOutLicenses(aoIAoInitialize, esriLicenseProductCode.esriLicenseProductCodeStandard)
                If pLicenseStatus = esriLicenseStatus.esriLicenseNotLicensed OrElse _
                    pLicenseStatus = esriLicenseStatus.esriLicenseUnavailable Then
                    pLicenseStatus = CheckOutLicenses(aoIAoInitialize, esriLicenseProductCode.esriLicenseProductCodeAdvanced)
                End If
            End If

            ' The three statuses checked here are the failure outcomes of the chain, and each of
            ' them produces the same message.
            If pLicenseStatus = esriLicenseStatus.esriLicenseNotLicensed Or _
               pLicenseStatus = esriLicenseStatus.esriLicenseUnavailable Or _
               pLicenseStatus = esriLicenseStatus.esriLicenseFailure Then

                MsgBox("An ArcEditor or ArcInfo license is required.", MsgBoxStyle.Exclamation, Me.Text)
            End If

            ' Returning Nothing from a Boolean function yields False, and the empty Catch also
            ' leaves the result False. Only the early return above produces True.
            Return Nothing

        Catch ex As Exception
        Finally

        End Try

    End Function 'End of GetEngineLicenseForDevelopement

    ''' <summary>
    ''' Initializes the product only when it reports as available. The result is either the
    ''' availability status, when the product is not available, or the status returned by
    ''' Initialize.
    ''' </summary>
    Private Function CheckOutLicenses(ByRef aoIAoInitialize As IAoInitialize, ByVal productCode As esriLicenseProductCode) As esriLicenseStatus
        Dim pLicenseCode As esriLicenseStatus = esriLicenseStatus.esriLicenseUnavailable
        'checks out a license for the specified product
        pLicenseCode = aoIAoInitialize.IsProductCodeAvailable(productCode)
        If pLicenseCode = esriLicenseStatus.esriLicenseAvailable Then
            pLicenseCode = aoIAoInitialize.Initialize(productCode)
        End If
        Return pLicenseCode 'return the license code
    End Function 'End of CheckOutLicenses

#End Region

#Region "Spatial Analyst Extension"

    ''' <summary>
    ''' Enables Spatial Analyst for this application. mblnCheckinSpatialExtensionLicense becomes
    ''' True only when this call changed the state itself, so ReleaseSpatialAnalystLicense will not
    ''' disable an extension that was already enabled beforehand. Returns whether the extension ends
    ''' up enabled, and shows a message when it does not.
    ''' </summary>
    Public Function GetSpatialAnalystLicense() As Boolean
        Dim oSAExt As IExtension
        Dim oExtensionConfig As IExtensionConfig
        Dim strSpatialAnalystExtId As New UID
        Dim pExtMgr As IExtensionManager
        Dim pAdmin2 As IExtensionManagerAdmin
        Dim blnExtensionEnabled As Boolean

        strSpatialAnalystExtId.Value = "esriSpatialAnalystUI.SAExtension"
        pAdmin2 = New ExtensionManagerClass
        pAdmin2.AddExtension(CType(strSpatialAnalystExtId, UID), 0)

        pExtMgr = CType(pAdmin2, IExtensionManager)
        oSAExt = pExtMgr.FindExtension(CType(strSpatialAnalystExtId, UID))

        'Set the extension in the extensionconfig class
        oExtensionConfig = CType(oSAExt, IExtensionConfig)

        blnExtensionEnabled = False
        ' The flag is reset on every call, so a second call that finds the extension already
        ' enabled clears the release obligation set by an earlier call.
        mblnCheckinSpatialExtensionLicense = False

        ' Check the state of availability of the extension
        If oExtensionConfig.State = esriExtensionState.esriESEnabled Then
            ' Extension is already checked-out to this application and in use
            ' No need to do a checkout
            blnExtensionEnabled = True

        ElseIf oExtensionConfig.State = esriExtensionState.esriESUnavailable Then
            ' Nothing to do here, Extension is checked out to someone else

        Else
            ' Check them out and Enable them
            oExtensionConfig.State = esriExtensionState.esriESEnabled
            mblnCheckinSpatialExtensionLicense = True
            ' The state is read back after the assignment because setting it can fail to enable
            ' the extension, for example when no license can be obtained.
            blnExtensionEnabled = (oExtensionConfig.State = esriExtensionState.esriESEnabled)

        End If

        If Not blnExtensionEnabled Then
            MsgBox("A Spatial Analyst license is required.", MsgBoxStyle.Exclamation, Me.Text)
        End If

        Return blnExtensionEnabled

    End Function

    ''' <summary>
    ''' Disables Spatial Analyst only when GetSpatialAnalystLicense enabled it and the extension is
    ''' not in the unavailable state.
    ''' </summary>
    Public Sub ReleaseSpatialAnalystLicense()
        Dim oSAExt As IExtension
        Dim oExtensionConfig As IExtensionConfig
        Dim strSpatialAnalystExtId As New UID
        Dim pExtMgr As IExtensionManager

        strSpatialAnalystExtId.Value = "esriSpatialAnalystUI.SAExtension"

        pExtMgr = New ExtensionManagerClass
        oSAExt = pExtMgr.FindExtension(CType(strSpatialAnalystExtId, UID))

        'Set the extension in the extensionconfig class
        oExtensionConfig = CType(oSAExt, IExtensionConfig)
        If mblnCheckinSpatialExtensionLicense AndAlso oExtensionConfig.State <> esriExtensionState.esriESUnavailable Then
            oExtensionConfig.State = esriExtensionState.esriESDisabled
        End If

    End Sub

    ''' <summary>
    ''' Selects between averaging and summing raster values; the members take the implicit values 0
    ''' and 1.
    ''' </summary>
    Private Enum RasterCalculationType
        RasterCalculateAverageValue
        RasterCalculateSum
    End Enum

#End Region

#Region "Helper Classes"

    ''' <summary>
    ''' Column indexes of the indicator grid; the number in each name matches its index, 0 through
    ''' 6.
    ''' </summary>
    Private Class DatagridColumns
        Public Const Col00CategoryId As Integer = 0
        Public Const Col01IndicatorId As Integer = 1
        Public Const Col02IndicatorName As Integer = 2
        Public Const Col03Weight As Integer = 3
        Public Const Col04DefaultWeight As Integer = 4
        Public Const Col05Layer As Integer = 5
        Public Const Col06AddLayer As Integer = 6
    End Class

    ''' <summary>
    ''' Holds one measure together with two values measured at it.
    ''' </summary>
    Private Class MeasureValue
        Public Measure As Double
        Public Value1 As Double
        Public Value2 As Double

        Public Sub New(ByVal dblMeasure As Double, ByVal dblValue1 As Double, ByVal dblValue2 As Double)
            Measure = dblMeasure
            Value1 = dblValue1
            Value2 = dblValue2
        End Sub
    End Class

    ''' <summary>
    ''' Combo box item for a dataset. ToString and Name show the dataset name without suffix, while
    ''' FullPathDelimited gives the full path used to match saved settings.
    ''' </summary>
    Private Class clsComboLayerItem
        Private mobjFcInfoFeature As clsFeaturePathInfo
        Private mintLayerType As Integer
        Private mintGeometryType As Integer

        ''' <summary>
        ''' These shared strings name the Name and FullPathDelimited properties, ready for use as a
        ''' combo box's DisplayMember and ValueMember.
        ''' </summary>
        Public Shared DisplayMember As String = "Name"
        Public Shared ValueMember As String = "FullPathDelimited"

        Public Overrides Function ToString() As String
            Return mobjFcInfoFeature.FeatureNameNoSuffix
        End Function

        Public Sub New(ByRef objFcInfoFeature As clsFeaturePathInfo, ByRef intLayerType As Integer, ByVal intGeometryType As Integer)
            mobjFcInfoFeature = objFcInfoFeature
            mintLayerType = intLayerType
            mintGeometryType = intGeometryType
        End Sub

        Public ReadOnly Property FcInfoFeature() As clsFeaturePathInfo
            Get
                Return mobjFcInfoFeature
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return mobjFcInfoFeature.FeatureNameNoSuffix
            End Get
        End Property

        Public ReadOnly Property FullPathDelimited() As String
            Get
                Return mobjFcInfoFeature.FullPath()
            End Get
        End Property

        Public ReadOnly Property LayerType() As Integer
            Get
                Return mintLayerType
            End Get
        End Property

        Public ReadOnly Property GeometryType() As Integer
            Get
                Return mintGeometryType
            End Get
        End Property

        ''' <summary>
        ''' Selects the first item whose full path matches, ignoring case, the path saved in the
        ''' user's setting for this category and indicator. When nothing matches, the current
        ''' selection is left unchanged. Every item in the combo box must be a clsComboLayerItem for
        ''' the cast to succeed.
        ''' </summary>
        Public Shared Sub SetComboItem(ByVal intCategoryId As Integer, ByVal intIndicatorId As Integer, ByRef cboX As System.Windows.Forms.ComboBox)
            Dim objSetting As clsIndicatorSetting = MiraTro.GetUserIndicatorSetting(intCategoryId, intIndicatorId)

            For intIndex As Integer = 0 To cboX.Items.Count - 1
                If String.Compare(CType(cboX.Items(intIndex), clsComboLayerItem).FullPathDelimited, objSetting.FeaturePathInfo.FullPath(), True) = 0 Then
                    cboX.SelectedIndex = intIndex
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sorts layer items by name, ignoring case, so that lists read alphabetically whatever
        ''' their load order.
        ''' </summary>
        Public Class clsComboLayerItemComparer
            Implements IComparer(Of clsComboLayerItem)

            Public Function Compare(ByVal x As clsComboLayerItem, ByVal y As clsComboLayerItem) As Integer Implements IComparer(Of clsComboLayerItem).Compare
                Return String.Compare(x.Name, y.Name, True)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Combo box item that pairs display text with an integer value; ToString returns the text so
    ''' the combo box shows it.
    ''' </summary>
    Private Class clsComboItemData
        Private mstrText As String
        Private mintValue As Integer

        Public Overrides Function ToString() As String
            Return mstrText
        End Function

        Public Sub New(ByVal intValue As Integer, ByRef strText As String)
            mintValue = intValue
            mstrText = strText
        End Sub

        Public ReadOnly Property Text() As String
            Get
                Return mstrText
            End Get
        End Property

        Public ReadOnly Property Value() As Integer
            Get
                Return mintValue
            End Get
        End Property

        ''' <summary>
        ''' Selects the first item with the given value and leaves the selection unchanged when no
        ''' item matches. All items must be clsComboItemData.
        ''' </summary>
        Public Shared Sub SetComboItem(ByVal intValue As Integer, ByRef cboX As System.Windows.Forms.ComboBox)
            For intIndex As Integer = 0 To cboX.Items.Count - 1
                If CType(cboX.Items(intIndex), clsComboItemData).Value = intValue Then
                    cboX.SelectedIndex = intIndex
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Orders items by their text, ignoring case.
        ''' </summary>
        Public Class clsComboItemDataComparer
            Implements IComparer(Of clsComboItemData)

            Public Function Compare(ByVal x As clsComboItemData, ByVal y As clsComboItemData) As Integer Implements IComparer(Of clsComboItemData).Compare
                Return String.Compare(x.Text, y.Text, True)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Names of fields used in summary tables.
    ''' </summary>
    Private Class FieldSummary
        Public Const ObjectId00 As String = "ObjectId_"
        Public Const IndRes99 As String = "DstResult"
        Public Const IndDte99 As String = "DstDate"
    End Class

    ''' <summary>
    ''' Pairs a field name with its geodatabase field type, as a description of a field.
    ''' </summary>
    Private Class FieldDef
        Public FieldName As String
        Public FieldType As esriFieldType

        Public Sub New(ByVal strFieldName As String, ByVal intFieldType As esriFieldType)
            FieldName = strFieldName
            FieldType = intFieldType
        End Sub
    End Class

#End Region


End Class
