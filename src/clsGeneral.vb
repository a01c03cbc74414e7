Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Shared helpers used across the form and the classes.
''' </summary>
Public Class clsGeneral

    ''' <summary>
    ''' Releases a COM object. Nothing and objects that are not COM objects are passed over.
    ''' </summary>
    Public Shared Sub ReleaseComObject(ByVal objX As Object)
        If objX IsNot Nothing AndAlso Marshal.IsComObject(objX) Then Marshal.ReleaseComObject(objX)
    End Sub

    ''' <summary>
    ''' Releases every reference to a COM object at once, as ReleaseComObject passes over Nothing and
    ''' objects that are not COM objects.
    ''' </summary>
    Public Shared Sub FinalReleaseComObject(ByVal objX As Object)
        If objX IsNot Nothing AndAlso Marshal.IsComObject(objX) Then Marshal.FinalReleaseComObject(objX)
    End Sub

    ''' <summary>
    ''' Non-numeric text, such as "" or "abc", gives 0.
    ''' </summary>
    Public Shared Function TextToDouble(ByVal strX As String) As Double
        If IsNumeric(strX) Then Return CDbl(strX)
        Return 0
    End Function

End Class
