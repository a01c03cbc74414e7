' Stand-in for ArcObjects (ArcMap is not available here): the ArcMap application, document, document events, command bars, commands and component categories.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ' Object, not IExtension: "ESRI Object Editor" answers the Editor, which is not an IExtension here.
        Function FindExtensionByName(extensionName As String) As Object
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface ICommandBars
        Function Find(identifier As UID, noRecurse As Boolean, noCreate As Boolean) As ICommandItem
    End Interface

    Public Interface ICommandItem
        Sub Execute()
    End Interface

    ''' <summary>The host's application: one document, the started extensions and the one editor.</summary>
    Public Class MxApplication
        Implements IApplication

        Public ReadOnly Property Extensions As New List(Of IExtension)
        Private ReadOnly mobjDocument As New ArcMapUI.MxDocument()
        Private mobjEditor As ESRI.ArcGIS.Editor.Editor

        ''' <summary>The one document; opening or starting another raises its events on this same object.</summary>
        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return mobjDocument
            End Get
        End Property

        Public Function FindExtensionByName(extensionName As String) As Object Implements IApplication.FindExtensionByName
            If extensionName = "ESRI Object Editor" Then
                If mobjEditor Is Nothing Then mobjEditor = New ESRI.ArcGIS.Editor.Editor()
                Return mobjEditor
            End If
            Return Extensions.FirstOrDefault(Function(e) e.Name = extensionName)
        End Function
    End Class

    Friend Class CommandBars
        Implements ICommandBars
        Private ReadOnly mobjDocument As ArcMapUI.IMxDocument

        Public Sub New(objDocument As ArcMapUI.IMxDocument)
            mobjDocument = objDocument
        End Sub

        ' Every command found here redraws the active view, which is all the project asks of one.
        Public Function Find(identifier As UID, noRecurse As Boolean, noCreate As Boolean) As ICommandItem Implements ICommandBars.Find
            Return New RefreshCommandItem(mobjDocument)
        End Function

        Private Class RefreshCommandItem
            Implements ICommandItem
            Private ReadOnly mobjDocument As ArcMapUI.IMxDocument

            Public Sub New(objDocument As ArcMapUI.IMxDocument)
                mobjDocument = objDocument
            End Sub

            Public Sub Execute() Implements ICommandItem.Execute
                mobjDocument.ActiveView.Refresh()
            End Sub
        End Class
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        ReadOnly Property FocusMap As Carto.IMap
        ReadOnly Property ActiveView As Carto.IActiveView
        Sub UpdateContents()
    End Interface

    Public Delegate Sub IDocumentEvents_NewDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_CloseDocumentEventHandler()

    Public Interface IDocumentEvents_Event
        Event NewDocument As IDocumentEvents_NewDocumentEventHandler
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
        Event CloseDocument As IDocumentEvents_CloseDocumentEventHandler
    End Interface

    ''' <summary>The map document: one map, which is also the active view.</summary>
    Public Class MxDocument
        Implements Framework.IDocument, IMxDocument, IDocumentEvents_Event

        Private mobjMap As New Carto.Map()
        Private ReadOnly mobjCommandBars As Framework.ICommandBars

        Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument
        Public Event CloseDocument As IDocumentEvents_CloseDocumentEventHandler Implements IDocumentEvents_Event.CloseDocument

        Public Sub New()
            mobjCommandBars = New Framework.CommandBars(Me)
        End Sub

        Public ReadOnly Property CommandBars As Framework.ICommandBars Implements Framework.IDocument.CommandBars
            Get
                Return mobjCommandBars
            End Get
        End Property

        Public ReadOnly Property FocusMap As Carto.IMap Implements IMxDocument.FocusMap
            Get
                Return mobjMap
            End Get
        End Property

        Public ReadOnly Property ActiveView As Carto.IActiveView Implements IMxDocument.ActiveView
            Get
                Return mobjMap
            End Get
        End Property

        ' The table of contents is not drawn.
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub

        ' A document opened or begun starts with an empty map: the stand-in document file keeps no layers.
        Public Sub RaiseNewDocument()
            mobjMap = New Carto.Map()
            RaiseEvent NewDocument()
        End Sub

        Public Sub RaiseOpenDocument()
            mobjMap = New Carto.Map()
            RaiseEvent OpenDocument()
        End Sub

        Public Sub RaiseCloseDocument()
            RaiseEvent CloseDocument()
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>The component categories: the CLSIDs registered from a regKey "HKEY_CLASSES_ROOT\CLSID\{guid}".</summary>
    Friend Module CategoryKeys
        Friend Function ClsidOf(regKey As String) As Guid
            Return New Guid(regKey.Substring(regKey.LastIndexOfAny({"\"c, "/"c}) + 1))
        End Function

        Friend Sub Add(objList As List(Of Guid), regKey As String)
            Dim clsid As Guid = ClsidOf(regKey)
            If Not objList.Contains(clsid) Then objList.Add(clsid)
        End Sub
    End Module

    ''' <summary>The ArcMap extension category.</summary>
    Public NotInheritable Class MxExtension
        ''' <summary>
        ''' Registration lives only in this shared list for the life of the process. ArcObjects'
        ''' Register writes the category under the class's registry key instead, so registrations
        ''' made here are gone after the process ends.
        ''' </summary>
        Public Shared ReadOnly Property Registered As New List(Of Guid)

        Public Shared Sub Register(regKey As String)
            CategoryKeys.Add(Registered, regKey)
        End Sub

        Public Shared Sub Unregister(regKey As String)
            Registered.Remove(CategoryKeys.ClsidOf(regKey))
        End Sub
    End Class

    ''' <summary>The ArcMap command category.</summary>
    Public NotInheritable Class MxCommands
        Public Shared ReadOnly Property Registered As New List(Of Guid)

        Public Shared Sub Register(regKey As String)
            CategoryKeys.Add(Registered, regKey)
        End Sub

        Public Shared Sub Unregister(regKey As String)
            Registered.Remove(CategoryKeys.ClsidOf(regKey))
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.SystemUI

    Public Interface ICommand
        ReadOnly Property Caption As String
        ReadOnly Property Enabled As Boolean
        Sub OnCreate(hook As Object)
        Sub OnClick()
    End Interface

End Namespace

Namespace ESRI.ArcGIS.ADF.BaseClasses

    Public MustInherit Class BaseCommand
        Implements SystemUI.ICommand

        Protected m_caption As String

        Public Overridable ReadOnly Property Caption As String Implements SystemUI.ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled As Boolean Implements SystemUI.ICommand.Enabled
            Get
                Return True
            End Get
        End Property

        Public MustOverride Sub OnCreate(hook As Object) Implements SystemUI.ICommand.OnCreate
        Public MustOverride Sub OnClick() Implements SystemUI.ICommand.OnClick
    End Class

End Namespace
