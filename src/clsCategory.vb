Option Explicit On

''' <summary>
''' One category of indicators: 1 holds the general data (analysis area, project area, population,
''' streams, ...), 2 Flooding, 3 Watershed Health and 4 Water Quality. The ordinals record where the
''' category's result fields sit in the working watershed feature class.
''' </summary>
Public Class clsCategory
    Private mstrCategoryName As String
    Private mstrFieldName As String
    Private mblnVisible As Boolean
    Private mobjIndicators As Dictionary(Of Integer, clsIndicator)

    Public Property FieldOrdinalWD() As Integer
    Public Property FieldOrdinalWA() As Integer
    Public Property FieldOrdinalRS() As Integer

    ''' <summary>
    ''' Names the category's group layer and its dialogs.
    ''' </summary>
    Public ReadOnly Property CategoryName() As String
        Get
            Return mstrCategoryName
        End Get
    End Property
    ''' <summary>
    ''' Prefix of the category's result fields (WD, WA and RS are appended).
    ''' </summary>
    Public ReadOnly Property FieldName() As String
        Get
            Return mstrFieldName
        End Get
    End Property
    Public ReadOnly Property Visible() As Boolean
        Get
            Return mblnVisible
        End Get
    End Property
    Public ReadOnly Property Indicators() As Dictionary(Of Integer, clsIndicator)
        Get
            Return mobjIndicators
        End Get
    End Property

    Private Sub New(ByVal intCategoryId As Integer, ByVal strCategoryName As String, ByVal strFieldName As String, ByVal blnVisible As Boolean)
        mstrCategoryName = strCategoryName
        mstrFieldName = strFieldName
        mblnVisible = blnVisible
        mobjIndicators = clsIndicator.GetIndicators(intCategoryId)
    End Sub

    ''' <summary>
    ''' Builds new category objects, with new indicators, on every call.
    ''' </summary>
    Public Shared Function GetCategories() As Dictionary(Of Integer, clsCategory)
        Dim objCategories As New Dictionary(Of Integer, clsCategory)
        objCategories.Add(1, New clsCategory(1, "General Data", "", True))
        objCategories.Add(2, New clsCategory(2, "Flooding", "FLOOD", False))
        objCategories.Add(3, New clsCategory(3, "Watershed Health", "HEALTH", False))
        objCategories.Add(4, New clsCategory(4, "Water Quality", "QUALITY", False))
        Return objCategories
    End Function

End Class
