' Stand-in for ArcObjects (ArcMap is not available here): geodatabase interfaces and enumerations.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriDatasetType
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTTable = 10
        esriDTRasterDataset = 12
    End Enum

    ''' <summary>
    ''' Only six of the library's field types are defined here, with the library's numeric values,
    ''' so a header type outside this set makes the Enum.Parse call in Field throw.
    ''' </summary>
    Public Enum esriFieldType
        esriFieldTypeInteger = 1
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Datasets(eType As esriDatasetType) As IEnumDataset
    End Interface

    ''' <summary>
    ''' IWorkspace2 declares no members here, unlike ArcObjects, where it offers a check for whether
    ''' a dataset name exists.
    ''' </summary>
    Public Interface IWorkspace2
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(strName As String) As IFeatureClass
    End Interface

    Public Interface IRasterWorkspaceEx
        Function OpenRasterDataset(strName As String) As IRasterDataset
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(strFileName As String, hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspaceDomains2
        Function DomainByName(strName As String) As ICodedValueDomain
    End Interface

    Public Interface ICodedValueDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Name(intIndex As Integer) As String
        ReadOnly Property Value(intIndex As Integer) As Object
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IEnumDataset
        Sub Reset()
        Function [Next]() As IDataset
    End Interface

    Public Interface IFeatureDataset
        ReadOnly Property Name As String
        ReadOnly Property Subsets As IEnumDataset
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IObjectClass
        ReadOnly Property AliasName As String
    End Interface

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function FindField(strName As String) As Integer
        Function Search(objFilter As IQueryFilter, blnRecycling As Boolean) As ICursor
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property Fields As IFields
        Function FindField(strName As String) As Integer
        Sub AddField(objField As IField)
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property OIDFieldName As String
        Function Search(objFilter As IQueryFilter, blnRecycling As Boolean) As IFeatureCursor
        Function GetFeature(intOid As Integer) As IFeature
        Function FeatureCount(objFilter As IQueryFilter) As Integer
    End Interface

    Public Interface IFields
        ReadOnly Property Field(intIndex As Integer) As IField
        Function FindField(strName As String) As Integer
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Property Name As String
        Property Type As esriFieldType
        Property Precision As Integer
        Property Scale As Integer
    End Interface

    Public Interface IFieldEdit2
        Inherits IFieldEdit
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IRow
        Property Value(intIndex As Integer) As Object
        ReadOnly Property OID As Integer
        ReadOnly Property Fields As IFields
        Sub Store()
    End Interface

    Public Interface IFeature
        Inherits IRow
        ReadOnly Property Shape As IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface IRasterDataset
        ReadOnly Property CompleteName As String
        Function CreateDefaultRaster() As IRaster
    End Interface

    ''' <summary>
    ''' IRaster declares no members here, unlike the library interface, so a raster can only be
    ''' passed along and not read or written through it.
    ''' </summary>
    Public Interface IRaster
    End Interface

    Public Interface IRasterProps
        ReadOnly Property MeanCellSize As IPnt
    End Interface

End Namespace
