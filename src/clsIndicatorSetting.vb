' Holds one indicator's setting: a weight, an integer status and a feature path. Weight is read
' through clsDbFunctions.ValueForDefaultDouble, given the stored weight and DefaultWeight. Every
' constructor except the one-argument one fills the fields through Update with status 1.
Option Explicit On

Public Class clsIndicatorSetting
    Private mintIndicatorId As Integer
    Private mintStatus As Integer
    Private mdblWeight As Double
    Private mdblDefaultWeight As Double

    Private mobjFeaturePathInfo As clsFeaturePathInfo


    Public ReadOnly Property IndicatorId() As Integer
        Get
            Return mintIndicatorId
        End Get
    End Property
    ''' <summary>
    ''' DefaultWeight can be set on its own, so the value Weight returns can change without any
    ''' Update call.
    ''' </summary>
    Public ReadOnly Property Weight() As Double
        Get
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
    Public ReadOnly Property Status() As Integer
        Get
            Return mintStatus
        End Get
    End Property
    Public ReadOnly Property FeaturePathInfo() As clsFeaturePathInfo
        Get
            Return mobjFeaturePathInfo
        End Get
    End Property

    ''' <summary>
    ''' Leaves weight and status at 0, whereas the other constructors set the status to 1.
    ''' </summary>
    Public Sub New(ByVal intIndicatorId As Integer)
        mintIndicatorId = intIndicatorId
        mobjFeaturePathInfo = New clsFeaturePathInfo("")
    End Sub
    Public Sub New(ByVal intIndicatorId As Integer, ByRef objFeaturePathInfo As clsFeaturePathInfo)
        mintIndicatorId = intIndicatorId
        Call Update(clsDbFunctions.GetDefaultDouble, objFeaturePathInfo, 1)
    End Sub
    Public Sub New(ByVal intIndicatorId As Integer, ByVal dblWeight As Double, ByRef objFeaturePathInfo As clsFeaturePathInfo)
        mintIndicatorId = intIndicatorId
        Call Update(dblWeight, objFeaturePathInfo, 1)
    End Sub

    ''' <summary>
    ''' Also replaces any earlier weight with clsDbFunctions.GetDefaultDouble, so calling it after
    ''' the weighted overload discards that weight.
    ''' </summary>
    Public Sub Update(ByRef objFeaturePathInfo As clsFeaturePathInfo, ByVal intStatus As Integer)
        Call Update(clsDbFunctions.GetDefaultDouble, objFeaturePathInfo, intStatus)
    End Sub
    Public Sub Update(ByVal dblWeight As Double, ByRef objFeaturePathInfo As clsFeaturePathInfo, ByVal intStatus As Integer)
        mdblWeight = dblWeight
        mobjFeaturePathInfo = objFeaturePathInfo
        mintStatus = intStatus
    End Sub

End Class
