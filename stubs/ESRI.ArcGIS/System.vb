' Stand-in for ArcObjects (ArcMap is not available here): esriSystem extensions, persistence streams, UIDs and the licences (which always refuse).
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IExtensionConfig
        ReadOnly Property Description As String
        ReadOnly Property ProductName As String
        Property State As esriExtensionState
        ReadOnly Property ID As UID
    End Interface

    Public Interface IVariantStream
        Function Read() As Object
        Sub Write(value As Object)
    End Interface

    Public Interface IPersistVariant
        Sub Load(Stream As IVariantStream)
        Sub Save(Stream As IVariantStream)
    End Interface

    ''' <summary>In-memory variant stream: Write appends, Read returns the items in order.</summary>
    Public Class VariantStream
        Implements IVariantStream
        Public ReadOnly Items As New List(Of Object)
        Private mintPosition As Integer

        Public Sub New()
        End Sub
        Public Sub New(items As IEnumerable(Of Object))
            Me.Items.AddRange(items)
        End Sub

        Public Function Read() As Object Implements IVariantStream.Read
            If mintPosition >= Items.Count Then Throw New EndOfStreamException("Nothing more to read in the stream.")
            mintPosition += 1
            Return Items(mintPosition - 1)
        End Function

        Public Sub Write(value As Object) Implements IVariantStream.Write
            Items.Add(value)
        End Sub
    End Class

    Public Class UID
        Public Property Value As Object
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 1
        esriLicenseNotLicensed = 2
        esriLicenseUnavailable = 3
        esriLicenseFailure = 4
        esriLicenseAlreadyInitialized = 5
        esriLicenseCheckedOut = 6
    End Enum

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeEngine = 1
        esriLicenseProductCodeEngineGeoDB = 2
        esriLicenseProductCodeArcEditor = 3
        esriLicenseProductCodeArcInfo = 4
        esriLicenseProductCodeStandard = 5
        esriLicenseProductCodeAdvanced = 6
    End Enum

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCodeSpatialAnalyst = 1
    End Enum

    Public Interface IAoInitialize
        ReadOnly Property InitializedProduct As esriLicenseProductCode
        Function IsProductCodeAvailable(productCode As esriLicenseProductCode) As esriLicenseStatus
        Function IsExtensionCodeAvailable(productCode As esriLicenseProductCode, extensionCode As esriLicenseExtensionCode) As esriLicenseStatus
        Function Initialize(productCode As esriLicenseProductCode) As esriLicenseStatus
        Function CheckOutExtension(extensionCode As esriLicenseExtensionCode) As esriLicenseStatus
    End Interface

    ''' <summary>No ArcGIS licence exists here: every product and extension is refused.</summary>
    Public Class AoInitializeClass
        Implements IAoInitialize

        Public ReadOnly Property InitializedProduct As esriLicenseProductCode Implements IAoInitialize.InitializedProduct
            Get
                Throw New COMException("No product is initialized.")
            End Get
        End Property

        Public Function IsProductCodeAvailable(productCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Function IsExtensionCodeAvailable(productCode As esriLicenseProductCode, extensionCode As esriLicenseExtensionCode) As esriLicenseStatus Implements IAoInitialize.IsExtensionCodeAvailable
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Function Initialize(productCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseFailure
        End Function

        Public Function CheckOutExtension(extensionCode As esriLicenseExtensionCode) As esriLicenseStatus Implements IAoInitialize.CheckOutExtension
            Return esriLicenseStatus.esriLicenseFailure
        End Function
    End Class

    Public Interface IExtensionManager
        Function FindExtension(nameOrID As UID) As IExtension
    End Interface

    Public Interface IExtensionManagerAdmin
        Sub AddExtension(extensionCLSID As UID, ByRef initializationData As Object)
    End Interface

    ''' <summary>Knows the Spatial Analyst extension only, whose licence is never available.</summary>
    Public Class ExtensionManagerClass
        Implements IExtensionManager, IExtensionManagerAdmin

        Private Const cstrSpatialAnalyst As String = "esriSpatialAnalystUI.SAExtension"
        Private Shared ReadOnly mobjSpatialAnalyst As New UnlicensedExtension(cstrSpatialAnalyst, "Spatial Analyst")

        ''' <summary>
        ''' Empty: nothing is added, so FindExtension still knows only Spatial Analyst, whereas
        ''' ArcGIS would load the given extension.
        ''' </summary>
        Public Sub AddExtension(extensionCLSID As UID, ByRef initializationData As Object) Implements IExtensionManagerAdmin.AddExtension
        End Sub

        Public Function FindExtension(nameOrID As UID) As IExtension Implements IExtensionManager.FindExtension
            ' Only this ProgID string matches, so a UID holding the extension's GUID gives Nothing
            ' here, while ArcGIS accepts either form.
            If nameOrID IsNot Nothing AndAlso String.Equals(CStr(nameOrID.Value), cstrSpatialAnalyst, StringComparison.OrdinalIgnoreCase) Then
                Return mobjSpatialAnalyst
            End If
            Return Nothing
        End Function

        Private Class UnlicensedExtension
            Implements IExtension, IExtensionConfig
            Private ReadOnly mstrID As String, mstrName As String

            Public Sub New(strID As String, strName As String)
                mstrID = strID
                mstrName = strName
            End Sub

            Public ReadOnly Property Name As String Implements IExtension.Name, IExtensionConfig.ProductName
                Get
                    Return mstrName
                End Get
            End Property

            Public ReadOnly Property Description As String Implements IExtensionConfig.Description
                Get
                    Return mstrName & " (no licence available)"
                End Get
            End Property

            ' Always unavailable; a request to enable or disable changes nothing.
            Public Property State As esriExtensionState Implements IExtensionConfig.State
                Get
                    Return esriExtensionState.esriESUnavailable
                End Get
                Set(value As esriExtensionState)
                End Set
            End Property

            Public ReadOnly Property ID As UID Implements IExtensionConfig.ID
                Get
                    Return New UIDClass With {.Value = mstrID}
                End Get
            End Property

            Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            End Sub

            Public Sub Shutdown() Implements IExtension.Shutdown
            End Sub
        End Class
    End Class

End Namespace
