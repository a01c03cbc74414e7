' Stand-in for ArcMap (ArcMap is not available here): the host that registers a plug-in, starts its extensions, opens and saves the document and runs its commands.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' What ArcMap does for a plug-in, step by step: Register (as regasm), Start (extensions, document, commands),
''' ClickCommand, Close (save, CloseDocument, Shutdown). The document file holds one line per extension:
''' its CLSID, a tab, then its stream items separated by tabs.
''' </summary>
Public Class ArcMapHost
    Private mobjPlugin As Assembly
    Private ReadOnly mobjSaved As New Dictionary(Of Guid, List(Of Object))

    Public ReadOnly Property Application As New MxApplication()
    Public ReadOnly Property Commands As New List(Of ICommand)
    Public ReadOnly Property DocumentPath As String

    Public ReadOnly Property Document As MxDocument
        Get
            Return CType(Application.Document, MxDocument)
        End Get
    End Property

    Public ReadOnly Property Map As IMap
        Get
            Return Document.FocusMap
        End Get
    End Property

    Public ReadOnly Property Extensions As List(Of IExtension)
        Get
            Return Application.Extensions
        End Get
    End Property

    ''' <summary>Loads the plug-in and calls its ComRegisterFunction methods, as regasm does.</summary>
    Public Sub Register(strAssemblyPath As String)
        mobjPlugin = Assembly.LoadFrom(strAssemblyPath)
        CallRegistrationFunctions(GetType(ComRegisterFunctionAttribute))
    End Sub

    ''' <summary>Calls the plug-in's ComUnregisterFunction methods, as regasm /u does.</summary>
    Public Sub Unregister()
        CallRegistrationFunctions(GetType(ComUnregisterFunctionAttribute))
    End Sub

    Private Sub CallRegistrationFunctions(attributeType As Type)
        For Each t As Type In PluginTypes()
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                If m.IsDefined(attributeType, False) Then m.Invoke(Nothing, New Object() {t})
            Next
        Next
    End Sub

    Private Function PluginTypes() As IEnumerable(Of Type)
        Return mobjPlugin.GetExportedTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso Not t.ContainsGenericParameters)
    End Function

    ''' <summary>An instance of each plug-in type whose CLSID is in the category, in the category's order.</summary>
    Private Function CreateRegistered(objCategory As List(Of Guid)) As List(Of Object)
        Dim objTypes As List(Of Type) = PluginTypes().ToList()
        Return objCategory.Select(Function(clsid) objTypes.FirstOrDefault(Function(t) t.GUID = clsid)) _
                          .Where(Function(t) t IsNot Nothing) _
                          .Select(Function(t) Activator.CreateInstance(t)).ToList()
    End Function

    ''' <summary>Starts the registered extensions, opens the document and creates the commands.</summary>
    Public Sub Start(Optional strDocumentPath As String = Nothing)
        For Each objExtension As IExtension In CreateRegistered(MxExtension.Registered)
            objExtension.Startup(Application)
            If TypeOf objExtension Is IExtensionConfig Then CType(objExtension, IExtensionConfig).State = esriExtensionState.esriESEnabled
            Application.Extensions.Add(objExtension)
        Next
        OpenDocument(strDocumentPath)
        For Each objCommand As ICommand In CreateRegistered(MxCommands.Registered)
            objCommand.OnCreate(Application)
            Commands.Add(objCommand)
        Next
    End Sub

    ''' <summary>Opens the document file (a new document when the file is missing): Load for each extension that
    ''' persists, then the OpenDocument (or NewDocument) event, on the application's one document.</summary>
    Public Sub OpenDocument(strDocumentPath As String)
        _DocumentPath = strDocumentPath
        mobjSaved.Clear()
        Dim blnOpen As Boolean = Not String.IsNullOrEmpty(strDocumentPath) AndAlso File.Exists(strDocumentPath)
        If blnOpen Then ReadDocument(strDocumentPath)
        For Each objExtension As IExtension In Extensions
            If TypeOf objExtension Is IPersistVariant AndAlso mobjSaved.ContainsKey(objExtension.GetType().GUID) Then
                CType(objExtension, IPersistVariant).Load(New VariantStream(mobjSaved(objExtension.GetType().GUID)))
            End If
        Next
        If blnOpen Then Document.RaiseOpenDocument() Else Document.RaiseNewDocument()
    End Sub

    ''' <summary>Clicks the command with this caption, when it is enabled.</summary>
    Public Sub ClickCommand(strCaption As String)
        Dim objCommand As ICommand = Commands.First(Function(c) c.Caption = strCaption)
        If objCommand.Enabled Then objCommand.OnClick()
    End Sub

    ''' <summary>Saves the extensions into the document file (when there is one), then the CloseDocument event.</summary>
    Public Sub CloseDocument()
        If Not String.IsNullOrEmpty(DocumentPath) Then
            For Each objExtension As IExtension In Extensions
                If TypeOf objExtension Is IPersistVariant Then
                    Dim objStream As New VariantStream()
                    CType(objExtension, IPersistVariant).Save(objStream)
                    mobjSaved(objExtension.GetType().GUID) = objStream.Items
                End If
            Next
            WriteDocument(DocumentPath)
        End If
        Document.RaiseCloseDocument()
    End Sub

    ''' <summary>Closes the document and shuts the extensions down.</summary>
    Public Sub Close()
        CloseDocument()
        For Each objExtension As IExtension In Extensions
            objExtension.Shutdown()
        Next
        Extensions.Clear()
        Commands.Clear()
    End Sub

    Private Sub ReadDocument(strPath As String)
        For Each strLine As String In File.ReadAllLines(strPath, Encoding.UTF8)
            If strLine.Length = 0 Then Continue For
            Dim strParts As String() = strLine.Split(ControlChars.Tab)
            mobjSaved(New Guid(strParts(0))) = strParts.Skip(1).Select(AddressOf DecodeItem).ToList()
        Next
    End Sub

    Private Sub WriteDocument(strPath As String)
        File.WriteAllLines(strPath, mobjSaved.Select(
            Function(kv) String.Join(ControlChars.Tab, {kv.Key.ToString("B")}.Concat(kv.Value.Select(AddressOf EncodeItem)))), New UTF8Encoding(False))
    End Sub

    ' An item is N: (Nothing) or S: and the string, with \ tab CR LF written \\ \t \r \n.
    Private Shared Function EncodeItem(objItem As Object) As String
        If objItem Is Nothing Then Return "N:"
        Return "S:" & CStr(objItem).Replace("\", "\\").Replace(ControlChars.Tab, "\t").Replace(ControlChars.Cr, "\r").Replace(ControlChars.Lf, "\n")
    End Function

    Private Shared Function DecodeItem(strItem As String) As Object
        Return If(strItem(0) = "N"c, Nothing, Regex.Unescape(strItem.Substring(2)))
    End Function
End Class
