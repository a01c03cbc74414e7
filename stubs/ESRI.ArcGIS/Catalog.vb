' Stand-in for ArcObjects (ArcMap is not available here): catalog objects, object filters and the GxDialog (a plain window with a path box, OK and Cancel).
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxObject
        ReadOnly Property FullName As String
        ReadOnly Property Category As String
    End Interface

    Public Interface IGxDataset
        ReadOnly Property Dataset As IDataset
    End Interface

    Public Interface IEnumGxObject
        Function [Next]() As IGxObject
    End Interface

    Public Enum esriDoubleClickResult
        esriDCRDefault = 0
    End Enum

    Public Interface IGxObjectFilter
        Function CanChooseObject(obj As IGxObject, ByRef result As esriDoubleClickResult) As Boolean
    End Interface

    Friend Class GxObject
        Implements IGxObject
        Public Sub New(strFullName As String, strCategory As String)
            FullName = strFullName
            Category = strCategory
        End Sub
        Public ReadOnly Property FullName As String Implements IGxObject.FullName
        Public ReadOnly Property Category As String Implements IGxObject.Category
    End Class

    Friend Class GxDataset
        Inherits GxObject
        Implements IGxDataset
        Public Sub New(strFullName As String, strCategory As String, objDataset As IDataset)
            MyBase.New(strFullName, strCategory)
            Dataset = objDataset
        End Sub
        Public ReadOnly Property Dataset As IDataset Implements IGxDataset.Dataset
    End Class

    Friend Class EnumGxObject
        Implements IEnumGxObject
        Private ReadOnly mobjItems As List(Of IGxObject)
        Private mintNext As Integer
        Public Sub New(objItems As List(Of IGxObject))
            mobjItems = objItems
        End Sub
        Public Function [Next]() As IGxObject Implements IEnumGxObject.Next
            If mintNext >= mobjItems.Count Then Return Nothing
            mintNext += 1
            Return mobjItems(mintNext - 1)
        End Function
    End Class

    Friend Module GxObjects
        ''' <summary>
        ''' The Gx object for a typed path: an existing dataset "&lt;folder&gt;.gdb\&lt;name&gt;" gives a dataset object,
        ''' anything else a plain object named by the path.
        ''' </summary>
        Friend Function ForPath(strTyped As String) As IGxObject
            Dim strPath As String = strTyped.TrimEnd("\"c, "/"c)
            Dim strFolder As String = Nothing, strName As String = Nothing
            ' Only a feature class or raster inside an existing .gdb folder becomes a dataset
            ' object here, so neither filter accepts shapefiles or other sources. The ArcObjects
            ' catalog also offers those as feature classes.
            If GdbPaths.SplitDatasetPath(strPath, strFolder, strName) AndAlso IsGdb(strFolder) Then
                Dim objDataset As IDataset = New TsvWorkspace(strFolder).OpenDataset(strName)
                If TypeOf objDataset Is IRasterDataset Then Return New GxDataset(strFolder & "\" & strName, "File Geodatabase Raster Dataset", objDataset)
                If TypeOf objDataset Is IFeatureClass Then Return New GxDataset(strFolder & "\" & strName, "File Geodatabase Feature Class", objDataset)
            End If
            Dim strCategory As String = ""
            If IsGdb(strPath) Then
                strCategory = "File Geodatabase"
            ElseIf Directory.Exists(GdbPaths.NormalisePath(strPath)) Then
                strCategory = "Folder"
            End If
            Return New GxObject(strPath, strCategory)
        End Function

        Private Function IsGdb(strFolder As String) As Boolean
            Return strFolder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(GdbPaths.NormalisePath(strFolder))
        End Function
    End Module

    ''' <summary>Accepts a dataset that is a feature class.</summary>
    Public Class GxFilterFeatureClasses
        Implements IGxObjectFilter
        Public Function CanChooseObject(obj As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return TypeOf obj Is IGxDataset AndAlso TypeOf CType(obj, IGxDataset).Dataset Is IFeatureClass
        End Function
    End Class

    ''' <summary>Accepts a dataset that is a raster.</summary>
    Public Class GxFilterRasterDatasets
        Implements IGxObjectFilter
        Public Function CanChooseObject(obj As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
            Return TypeOf obj Is IGxDataset AndAlso TypeOf CType(obj, IGxDataset).Dataset Is IRasterDataset
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect As Boolean
        Property Title As String
        Property ButtonCaption As String
        Property ObjectFilter As Catalog.IGxObjectFilter
        Function DoModalOpen(parentHWnd As Integer, ByRef selection As Catalog.IEnumGxObject) As Boolean
    End Interface

    ''' <summary>A plain modal window: path box txtPath, buttons btnOK and btnCancel, refusal label lblMessage.</summary>
    Public Class GxDialogClass
        Implements IGxDialog

        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect
        Public Property Title As String = "" Implements IGxDialog.Title
        Public Property ButtonCaption As String = "Open" Implements IGxDialog.ButtonCaption
        Public Property ObjectFilter As Catalog.IGxObjectFilter Implements IGxDialog.ObjectFilter

        ''' <summary>
        ''' The parent handle and AllowMultiSelect are ignored here, so the selection always holds
        ''' exactly one object, the one typed into the path box. In ArcObjects, a dialog that allows
        ''' multiple selection can return several objects.
        ''' </summary>
        Public Function DoModalOpen(parentHWnd As Integer, ByRef selection As Catalog.IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            Dim objChosen As Catalog.IGxObject = Nothing
            Using frm As New Form With {.Text = Title, .Width = 520, .Height = 150, .StartPosition = FormStartPosition.CenterScreen,
                                         .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim txtPath As New TextBox With {.Name = "txtPath", .Left = 10, .Top = 10, .Width = 490}
                Dim lblMessage As New Label With {.Name = "lblMessage", .Left = 10, .Top = 40, .Width = 490}
                Dim btnOK As New Button With {.Name = "btnOK", .Text = ButtonCaption, .Left = 340, .Top = 70}
                Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Left = 425, .Top = 70, .DialogResult = DialogResult.Cancel}
                frm.Controls.AddRange(New Control() {txtPath, lblMessage, btnOK, btnCancel})
                frm.AcceptButton = btnOK
                frm.CancelButton = btnCancel
                AddHandler btnOK.Click,
                    Sub()
                        Dim objGx As Catalog.IGxObject = Catalog.GxObjects.ForPath(txtPath.Text)
                        If ObjectFilter IsNot Nothing AndAlso Not ObjectFilter.CanChooseObject(objGx, Catalog.esriDoubleClickResult.esriDCRDefault) Then
                            lblMessage.Text = "This item cannot be chosen here."
                            Return
                        End If
                        objChosen = objGx
                        frm.DialogResult = DialogResult.OK
                    End Sub
                If frm.ShowDialog() <> DialogResult.OK Then Return False
            End Using
            selection = New Catalog.EnumGxObject(New List(Of Catalog.IGxObject) From {objChosen})
            Return True
        End Function
    End Class

    Public Class GxDialog
        Inherits GxDialogClass
    End Class

End Namespace
