Option Explicit On

''' <summary>
''' A user's setting for one category: its weight, its default weight and its indicators' settings.
''' </summary>
Public Class clsCategorySetting
    Private mdblWeight As Double
    Private mdblDefaultWeight As Double
    Private mobjIndicators As New Dictionary(Of Integer, clsIndicatorSetting)

    Public ReadOnly Property Weight() As Double
        Get
            ' As in clsIndicatorSetting, an unset weight falls back to the default weight.
            Return clsDbFunctions.ValueForDefaultDouble(mdblWeight, mdblDefaultWeight)
        End Get
    End Property
    Public Property DefaultWeight() As Double
        Get
            Return mdblDefaultWeight
        End Get
        Set(ByVal value As Double)
            mdblDefaultWeight = value
        End Set
    End Property
    Public ReadOnly Property Indicators() As Dictionary(Of Integer, clsIndicatorSetting)
        Get
            Return mobjIndicators
        End Get
    End Property

    Public Sub New(ByVal intCategoryId As Integer)
        Me.New(intCategoryId, clsDbFunctions.GetDefaultDouble)
    End Sub
    Public Sub New(ByVal intCategoryId As Integer, ByVal dblWeight As Double)
        mdblWeight = dblWeight
    End Sub

    Public Sub Update(ByVal dblWeight As Double)
        mdblWeight = dblWeight
    End Sub

    Public Sub SetDefaultIndicatorWeight(ByVal intIndicatorId As Integer, ByVal dblDefaultWeight As Double)
        GetIndicatorSetting(intIndicatorId).DefaultWeight = dblDefaultWeight
    End Sub

    Public Sub SetUserIndicatorSetting(ByVal intIndicatorId As Integer, ByVal dblWeight As Double, ByRef objFeaturePathInfo As clsFeaturePathInfo, ByVal intStatus As Integer)
        GetIndicatorSetting(intIndicatorId).Update(dblWeight, objFeaturePathInfo, intStatus)
    End Sub
    ''' <summary>
    ''' Sets the path only; the weight goes back to unset, so the default weight is used.
    ''' </summary>
    Public Sub SetUserIndicatorSetting(ByVal intIndicatorId As Integer, ByRef objFeaturePathInfo As clsFeaturePathInfo, ByVal intStatus As Integer)
        GetIndicatorSetting(intIndicatorId).Update(objFeaturePathInfo, intStatus)
    End Sub

    ''' <summary>
    ''' The stored setting of the indicator, added when missing.
    ''' </summary>
    Private Function GetIndicatorSetting(ByVal intIndicatorId As Integer) As clsIndicatorSetting
        If Not mobjIndicators.ContainsKey(intIndicatorId) Then mobjIndicators.Add(intIndicatorId, New clsIndicatorSetting(intIndicatorId))
        Return mobjIndicators.Item(intIndicatorId)
    End Function

End Class
