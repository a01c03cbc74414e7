Option Explicit On

Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' A dataset path: the root (a geodatabase or a folder) and the feature name, joined by "\" the way
''' the form builds paths, e.g. "D:\gis\dst.gdb\RESULTS".
''' </summary>
Public Class clsFeaturePathInfo
    Private mstrRootPath As String
    Private mstrFeatureName As String

    Public Enum enuFeatureType
        Polygon = 4
    End Enum

    ''' <summary>
    ''' Splits a full path at its last separator. "" gives an empty path.
    ''' </summary>
    Public Sub New(ByVal strFullPath As String)
        Dim intIndex As Integer
        If strFullPath Is Nothing Then strFullPath = ""
        intIndex = strFullPath.LastIndexOfAny(New Char() {"\"c, "/"c})
        If intIndex < 0 Then mstrRootPath = "" Else mstrRootPath = strFullPath.Substring(0, intIndex)
        mstrFeatureName = strFullPath.Substring(intIndex + 1)
    End Sub
    Public Sub New(ByVal strRootPath As String, ByVal strFeatureName As String)
        mstrRootPath = strRootPath
        mstrFeatureName = strFeatureName
    End Sub
    Public Sub New(ByVal aoIFeatureClass As IFeatureClass)
        Me.New(CType(aoIFeatureClass, IDataset).Workspace.PathName, CType(aoIFeatureClass, IDataset).Name)
    End Sub
    ''' <summary>
    ''' Reads the Path attribute that ToXml writes on the element.
    ''' </summary>
    Public Sub New(ByVal xmlDoc As clsXmlDocumentEx, ByVal xmlElement As XmlElement)
        Me.New(xmlDoc.Read(xmlElement, ".", "Path", ""))
    End Sub

    Public Sub ToXml(ByVal xmlDoc As clsXmlDocumentEx, ByVal xmlElement As XmlElement)
        xmlDoc.XmlAddAttribute(xmlElement, "Path", FullPath, True)
    End Sub

    Public ReadOnly Property RootPath() As String
        Get
            Return mstrRootPath
        End Get
    End Property

    ''' <summary>
    ''' The feature name without a file extension, e.g. "Streams.shp" gives "Streams".
    ''' </summary>
    Public ReadOnly Property FeatureNameNoSuffix() As String
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(mstrFeatureName)
        End Get
    End Property

    Public ReadOnly Property IsPopulated() As Boolean
        Get
            Return mstrFeatureName.Length > 0
        End Get
    End Property

    Public Function FullPath() As String
        If mstrRootPath.Length = 0 Then Return mstrFeatureName
        Return mstrRootPath & "\" & mstrFeatureName
    End Function

    ''' <summary>
    ''' A path without a root is taken to be in the given workspace.
    ''' </summary>
    Public Function FullPathDefaultWorkspace(ByVal aoIWorkspace As IWorkspace) As String
        If mstrRootPath.Length = 0 Then Return aoIWorkspace.PathName & "\" & mstrFeatureName
        Return FullPath()
    End Function

    ''' <summary>
    ''' As FullPathDefaultWorkspace; file geodatabase feature classes here stand outside feature
    ''' datasets.
    ''' </summary>
    Public Function FullPathDefaultWorkspaceWithDataset(ByVal aoIWorkspace As IWorkspace) As String
        Return FullPathDefaultWorkspace(aoIWorkspace)
    End Function

    Public Function IsFeatureClassAMatch(ByVal aoIFeatureClass As IFeatureClass) As Boolean
        Return String.Compare(FullPath(), New clsFeaturePathInfo(aoIFeatureClass).FullPath(), True) = 0
    End Function

End Class
