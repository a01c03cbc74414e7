' Holds the fixed description of each indicator (category, id, name, layer and geometry type,
' default dataset name, field names) together with the statistics gathered for it during a run.
' GetIndicators builds the catalogue for one category number as a dictionary keyed by indicator
' id. Each entry comes from the private constructor through AddNewItemToDictionary. GetIndicator
' later finds an entry again by working out its category from the id's hundreds range. On a new
' indicator, ResetStatistics must run before AddStatistic or GetDataValue, because it creates the
' collections those members use. MaxValue and MinValue are computed on each read from the unique
' values that AddStatistic gathers.
Option Explicit On
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Geometry

Public Class clsIndicator
    ''' <summary>
    ''' Values of LayerType: 2 is a feature layer (1 is a raster).
    ''' </summary>
    Public Enum enuLayerType
        Feature = 2
    End Enum

    ''' <summary>
    ''' Category number 1 to 4, as passed to GetIndicators; GetIndicator recovers the same number
    ''' from the id's range.
    ''' </summary>
    Private mintCategoryId As Integer
    ''' <summary>
    ''' Indicator id, whose hundreds digit matches the category; for example 305 lies in category 3
    ''' because it falls strictly between 300 and 399.
    ''' </summary>
    Private mintIndicatorId As Integer
    Private mstrIndicatorName As String
    ''' <summary>
    ''' Either enuLayerType.Feature (2) or the literal 1; every catalogue entry that passes 1 also
    ''' passes esriGeometryAny and lists no source fields.
    ''' </summary>
    Private mintLayerType As Integer
    ''' <summary>
    ''' An esriGeometryType value stored as a plain Integer, so callers compare it against that
    ''' enumeration's numeric values.
    ''' </summary>
    Private mintGeometryType As Integer
    Private mobjFeaturePathInfo As clsFeaturePathInfo

    ''' <summary>
    ''' Name passed as the ninth catalogue argument; it is empty when an entry omits that argument,
    ''' as each category 1 entry does.
    ''' </summary>
    Private mstrFieldName As String
    ''' <summary>
    ''' The four FieldOrdinal values are only stored and returned by their properties; nothing else
    ''' in this class sets or reads them.
    ''' </summary>
    Private mintFieldOrdinalUN As Integer
    Private mintFieldOrdinalWD As Integer
    Private mintFieldOrdinalWA As Integer
    Private mintFieldOrdinalRS As Integer
    ''' <summary>
    ''' Source field names, or Nothing when an entry gives none; FieldsToString turns Nothing into
    ''' an empty string.
    ''' </summary>
    Private mstrFields() As String
    ''' <summary>
    ''' Running sum of the time spans passed to AddStatistic since the last reset.
    ''' </summary>
    Private mobjTimeSpan As TimeSpan
    Private mdblMaxValue As Double
    Private mdblMinValue As Double
    ''' <summary>
    ''' Counts every AddStatistic call since ResetStatistics, including values that were not kept as
    ''' unique. A count of zero tells AddStatistic to assign the time span instead of adding to it.
    ''' </summary>
    Private mintCount As Integer

    ''' <summary>
    ''' Flag taken from the catalogue; only the Watershed and Population entries pass False.
    ''' </summary>
    Private mblnAutoLoad As Boolean

    ''' <summary>
    ''' Values keyed by integer id and read by GetDataValue; ResetStatistics installs an empty
    ''' dictionary, and the DataValues setter can swap in another one.
    ''' </summary>
    Private mobjDataValues As Dictionary(Of Integer, Double)
    ''' <summary>
    ''' Distinct positive values gathered by AddStatistic; this stays Nothing until the first
    ''' ResetStatistics.
    ''' </summary>
    Private mobjUniqueValues As List(Of Double)

    Public ReadOnly Property MaxValue() As Double
        Get
            ' An empty list, or one not yet created, gives 0, because Max on an empty sequence of
            ' Double would throw InvalidOperationException.
            If mobjUniqueValues Is Nothing OrElse mobjUniqueValues.Count = 0 Then
                Return 0
            Else
                ' Scans the whole list on each read; with values {3, 5} this returns 5.
                Return (From obj In mobjUniqueValues Select obj).Max
            End If
        End Get
    End Property
    Public ReadOnly Property MinValue() As Double
        Get
            If mobjUniqueValues Is Nothing OrElse mobjUniqueValues.Count = 0 Then
                Return 0
            Else
                ' Only positive values reach the list, so a non-empty list gives a minimum above
                ' zero; with {3, 5} it is 3.
                Return (From obj In mobjUniqueValues Select obj).Min
            End If
        End Get
    End Property
    Public Property FieldOrdinalUN() As Integer
        Get
            Return mintFieldOrdinalUN
        End Get
        Set(ByVal value As Integer)
            mintFieldOrdinalUN = value
        End Set
    End Property
    Public Property FieldOrdinalWD() As Integer
        Get
            Return mintFieldOrdinalWD
        End Get
        Set(ByVal value As Integer)
            mintFieldOrdinalWD = value
        End Set
    End Property
    Public Property FieldOrdinalWA() As Integer
        Get
            Return mintFieldOrdinalWA
        End Get
        Set(ByVal value As Integer)
            mintFieldOrdinalWA = value
        End Set
    End Property
    Public Property FieldOrdinalRS() As Integer
        Get
            Return mintFieldOrdinalRS
        End Get
        Set(ByVal value As Integer)
            mintFieldOrdinalRS = value
        End Set
    End Property
    Public ReadOnly Property AutoLoad() As Boolean
        Get
            Return mblnAutoLoad
        End Get
    End Property
    Public ReadOnly Property CategoryId() As Integer
        Get
            Return mintCategoryId
        End Get
    End Property
    Public ReadOnly Property IndicatorId() As Integer
        Get
            Return mintIndicatorId
        End Get
    End Property
    Public ReadOnly Property IndicatorName() As String
        Get
            Return mstrIndicatorName
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored array itself, so a caller that edits its elements changes this
    ''' indicator's field list.
    ''' </summary>
    Public ReadOnly Property Fields() As String()
        Get
            Return mstrFields
        End Get
    End Property
    Public ReadOnly Property FieldsToString() As String
        Get
            Dim strField As String
            Dim strResult As String = ""
            If mstrFields Is Nothing Then Return strResult

            For Each strField In mstrFields
                ' The separator is added only once the result is non-empty, so {"Nonatt_mi",
                ' "Attain_mi"} yields "Nonatt_mi, Attain_mi" and a single name comes back
                ' unchanged.
                strResult &= IIf(strResult.Length > 0, ", ", "") & strField
            Next
            Return strResult
        End Get
    End Property
    Public ReadOnly Property LayerType() As Integer
        Get
            Return mintLayerType
        End Get
    End Property
    Public Property DefaultFeaturePathInfo() As clsFeaturePathInfo
        Get
            Return mobjFeaturePathInfo
        End Get
        Set(ByVal value As clsFeaturePathInfo)
            mobjFeaturePathInfo = value
        End Set
    End Property
    Public ReadOnly Property FieldName() As String
        Get
            Return mstrFieldName
        End Get
    End Property
    Public ReadOnly Property GeometryType() As Integer
        Get
            Return mintGeometryType
        End Get
    End Property

    ''' <summary>
    ''' The setter stores the given dictionary as it is; after setting Nothing, GetDataValue cannot
    ''' be used until ResetStatistics or a new assignment.
    ''' </summary>
    Public Property DataValues() As Dictionary(Of Integer, Double)
        Get
            Return mobjDataValues
        End Get
        Set(ByVal value As Dictionary(Of Integer, Double))
            mobjDataValues = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live list rather than a copy, so MaxValue and MinValue reflect any changes a
    ''' caller makes through it.
    ''' </summary>
    Public ReadOnly Property UniqueValues() As List(Of Double)
        Get
            Return mobjUniqueValues
        End Get
    End Property

    ''' <summary>
    ''' Private, so indicators are created only by the catalogue in GetIndicators. The ByRef
    ''' parameters are read but never assigned, so callers' variables are left untouched.
    ''' </summary>
    Private Sub New(ByVal intIndicatorCategory As Integer, ByVal intIndicatorId As Integer, ByRef blnAutoLoad As Boolean, ByRef strIndicatorName As String, ByRef intLayerType As Integer, intGeometryType As Integer, ByRef strFieldName As String, ByRef strFields() As String)
        mintCategoryId = intIndicatorCategory
        mintIndicatorId = intIndicatorId
        mstrIndicatorName = strIndicatorName
        mblnAutoLoad = blnAutoLoad
        mintLayerType = intLayerType
        mintGeometryType = intGeometryType
        mstrFieldName = strFieldName
        mstrFields = strFields
        ' An empty path until PopulateDefaultFeatureClasses reads a default dataset for the id.
        mobjFeaturePathInfo = New clsFeaturePathInfo("")
    End Sub

    ''' <summary>
    ''' Builds a new dictionary with new indicators on every call, so separate calls never share
    ''' entries. A category number that matches no Case gives an empty dictionary. An id repeated
    ''' within one case would make Dictionary.Add throw ArgumentException.
    ''' </summary>
    Public Shared Function GetIndicators(ByRef intCategory As Integer) As Dictionary(Of Integer, clsIndicator)
        Dim objIndicators As New Dictionary(Of Integer, clsIndicator)

        Select Case intCategory

            ' Category 1 entries carry no field name; Population is the only one here that lists a
            ' source field.
            Case 1 '01Other
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type01Watershed, False, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Analysis Area", "Watersheds_ERRI_Small_2009")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type02ProjectArea, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Project Area", "Project_Area_FINAL")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type03Population, False, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Population", "Census_2010_Blocks", , {"POPULATION"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type04Streams, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolyline, "Stream", "Total_streams")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type05CountyBoundaries, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "County", "PA_Counties")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type06RoadsLocal, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolyline, "Local Road", "PA_Roads_Local")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category01Other.Type07RoadsState, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolyline, "State Road", "PA_Roads_State")

            ' Every flooding entry is a feature layer; 201 and 206 give a field name but no source
            ' field list, so their FieldsToString is empty.
            Case 2 '02Flooding
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type01NfipClaimsperSquareMile, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "NFIP Claims per Square Mile", "NFIP_Insurance_Claims_2009", "NFIP")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type02FemaRiskDeciles, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "FEMA Risk Deciles", "FEMA_Flood_Risk_CensusBlockGroup_Deciles", "RISK", {"DENRISKDEC"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type03AverageAnnualizedFloodLoss, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Average Annualized Flood Loss per Square Mile", "HAZUS_Total_Annualized_Loss", "ALL", {"TotalLoss"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type04PopulationinFloodplain, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Percent Population in Floodplain", "Population_in_FEMA_Floodplain_AreaWeighted", "POPFP", {"AREA_POP"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type05ErosionPotential, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Percent Highly Erodible Land", "Soils_ErodableLand", "EROSION", {"muwathelcl"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type06RepetitiveLossPropertiesperSquareMile, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Repetitive Loss Properties per Square Mile", "NFIP_RepetativeLoss_2009", "REPLOSS")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category02Flooding.Type07SiteSpecificFloodingIssuesPerSqMile, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Site Specific Flood Issues per Square Mile", "Site_Specific_Issues_Flooding_Sample", "FLDISS", {"Importance"})

            ' Population Density reuses the Census_2010_Blocks dataset and POPULATION field of the
            ' category 1 Population entry, but under its own id and field name.
            Case 3 '03WatershedHealth

                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type01PercentImpervious, True, 1, esriGeometryType.esriGeometryAny, "Percent Impervious", "Watershed_Health_Impervious20006", "PCTIMP")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type02PopulationDensity, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Population Density", "Census_2010_Blocks", "POPDENS", {"POPULATION"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type03PercentofWatershedasWetlands, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Percent Wetlands", "NationalWetlandIndex", "PCTWTLD")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type04PercentAsHydricSoils, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Percent Hydric Soils", "Soils", "PCTHYDC", {"hydricrati"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type05PercentofStreamMileswithRiparianBuffer, True, 1, esriGeometryType.esriGeometryAny, "Riparian Buffer Quality", "Watershed_Health_RiparianBuffer_rblcrank", "RIPBUF")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type06PercentofWatershedwithTreeCover, True, 1, esriGeometryType.esriGeometryAny, "Percent Tree Cover", "Watershed_Health_TreeCover", "TREECVR")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type07PercentWithCriticalHabitat, True, 1, esriGeometryType.esriGeometryAny, "Critical Habitat Quality", "Watershed_Health_Critical_Habitat_cressg", "CRITHBT")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type08PercentOfStreamMilesWithHighValueDesignation, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolyline, "Percent of Stream Miles that are HQ/EV", "HighValueStreams_DesignatedUse2010", "HGHVAL", {"MAP_SYMBOL"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type09SiteSpecificWatershedHealthIssuesPerSquareMile, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Site Specific Watershed Health Issues per Square Mile", "Site_Specific_Issues_Watershed_Health_Sample", "HLTHISS", {"importance"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type10PercentageOfTotalAreaConvertedToImperviousCover, True, 1, esriGeometryType.esriGeometryAny, "Percent Increase in Impervious Cover", "Watershed_Health_ImperviousChange2001_2006", "IMPCHGE")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category03WatershedHealth.Type13ActiveDamsPerSquareMile, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Active Dams per Square Mile", "ActiveDams", "ACTVDAM")

            ' Stream Miles Impaired is the only entry that lists two source fields, and it reuses
            ' the Total_streams dataset of the category 1 Streams entry.
            Case 4 '04WaterQuality

                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type01EstimatedSedimentLoading, True, 1, esriGeometryType.esriGeometryAny, "Estimated Annual Sediment Load per Square Mile", "WaterQuality_Sediment_tonsyr", "SDMENT")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type02EstimatedNitrogenLoading, True, 1, esriGeometryType.esriGeometryAny, "Estimated Annual Nitrogen Load per Square Mile", "WaterQuality_Annual_tn", "NITRGN")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type03EstimatedPhosphorousLoading, True, 1, esriGeometryType.esriGeometryAny, "Estimated Annual Phosphorous Load per Square Mile", "WaterQuality_Annual_tp", "PHOSPH")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type04PercentofStreamMilesImpaired, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolyline, "Percent of Stream Miles Impaired", "Total_streams", "IMPRED", {"Nonatt_mi", "Attain_mi"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type05PercentofStreamMileswithTMDL, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolyline, "Percent of Stream Miles with TMDL", "TMDL_Streams", "TMDL")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type06LegacyDamsPerSquareMile, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Legacy Dams per Square Mile", "Legacy_Dams", "LEGADAM")
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type07PercentofWatershedwithSSOs, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Sanitary Sewer Overflows per  Square Mile", "SSOs_Municipality", "PCT_SSO", {"SUM_COUNT"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type08SiteSpecificWaterQualityIssues, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Site Specific Water Quality Issues per Square Mile", "Site_Specific_Issues_WaterQuality_Sample", "WQISSUE", {"importance"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type09AgriculturalConsiderations, True, enuLayerType.Feature, esriGeometryType.esriGeometryPolygon, "Percent Agricultural Land", "Agriculture_DVRPC_Lancast_LU", "PCTAGL", {"LU_Type"})
                AddNewItemToDictionary(objIndicators, intCategory, Indicators.Category04WaterQuality.Type11WaterDegradationSources, True, enuLayerType.Feature, esriGeometryType.esriGeometryPoint, "Water Degradation Sources per Square Mile", "Water_Resources_2011_07_Degradation_83", "WTRDGRD", {"TYPE"})

        End Select

        Return objIndicators
    End Function

    ''' <summary>
    ''' Wraps construction and insertion under the indicator id, so each dictionary key equals that
    ''' entry's IndicatorId. Omitted optional arguments leave an empty field name and a Nothing
    ''' field array.
    ''' </summary>
    Private Shared Sub AddNewItemToDictionary(ByRef dictX As Dictionary(Of Integer, clsIndicator), ByVal intCategoryId As Integer, intIndicatorId As Integer, blnAutoLoad As Boolean, ByRef intLayerType As Integer, intGeometryType As Integer, ByRef strName As String, ByRef strDefaultFeatureName As String, Optional ByRef strFieldName As String = "", Optional ByRef strFields() As String = Nothing)
        dictX.Add(intIndicatorId, New clsIndicator(intCategoryId, intIndicatorId, blnAutoLoad, strName, intLayerType, intGeometryType, strFieldName, strFields))
    End Sub

    ''' <summary>
    ''' Finds an indicator among already built categories without being told its category. The range
    ''' tests are exclusive at both ends, so 305 maps to category 3, while 300, 399 or any id not
    ''' strictly inside some Type00Min to Type99Max pair leaves the category at -1. Nothing is
    ''' returned when the derived category or the id is absent.
    ''' </summary>
    Public Shared Function GetIndicator(ByRef objCategories As Dictionary(Of Integer, clsCategory), ByRef intIndicatorId As Integer) As clsIndicator
        Dim objIndicator As clsIndicator = Nothing
        Dim intCategoryId As Integer = -1
        If intIndicatorId > Indicators.Category01Other.Type00Min And intIndicatorId < Indicators.Category01Other.Type99Max Then
            intCategoryId = 1
        ElseIf intIndicatorId > Indicators.Category02Flooding.Type00Min And intIndicatorId < Indicators.Category02Flooding.Type99Max Then
            intCategoryId = 2
        ElseIf intIndicatorId > Indicators.Category03WatershedHealth.Type00Min And intIndicatorId < Indicators.Category03WatershedHealth.Type99Max Then
            intCategoryId = 3
        ElseIf intIndicatorId > Indicators.Category04WaterQuality.Type00Min And intIndicatorId < Indicators.Category04WaterQuality.Type99Max Then
            intCategoryId = 4
        End If
        ' AndAlso skips the second lookup when the category is absent, so an unmatched id returns
        ' Nothing instead of raising KeyNotFoundException.
        If objCategories.ContainsKey(intCategoryId) AndAlso objCategories.Item(intCategoryId).Indicators.ContainsKey(intIndicatorId) Then
            objIndicator = objCategories.Item(intCategoryId).Indicators.Item(intIndicatorId)
        End If
        Return objIndicator
    End Function

    ''' <summary>
    ''' Must run before AddStatistic or GetDataValue on a new indicator, since both use collections
    ''' created here or supplied through DataValues. It replaces the collections rather than
    ''' clearing them, so a list fetched earlier from UniqueValues keeps its old values.
    ''' </summary>
    Public Sub ResetStatistics()
        mobjDataValues = New Dictionary(Of Integer, Double)
        mobjUniqueValues = New List(Of Double)
        ' Nothing assigned to a TimeSpan gives its zero value.
        mobjTimeSpan = Nothing
        mintCount = 0
    End Sub
    ''' <summary>
    ''' Takes the time span ByRef but only reads it.
    ''' </summary>
    Public Sub AddStatistic(ByRef objTimeSpan As TimeSpan, ByVal dblValue As Double)
        ' The first call after a reset assigns the span and later calls add to it; mintCount is
        ' the only marker that tells these apart.
        If mintCount = 0 Then
            mobjTimeSpan = objTimeSpan
        Else
            mobjTimeSpan += objTimeSpan
        End If
        mintCount += 1
        ' Zero, negative and repeated values are counted but not stored. For inputs 3, 0, 3, 5 the
        ' list holds {3, 5}, the count is 4, MinValue is 3 and MaxValue is 5. Contains scans the
        ' list, so each call costs time in proportion to the number of unique values.
        If dblValue > 0 AndAlso Not mobjUniqueValues.Contains(dblValue) Then mobjUniqueValues.Add(dblValue)
    End Sub

    ''' <summary>
    ''' An id with no entry reads as 0, the same as a stored zero, so callers cannot tell the two
    ''' apart from this result.
    ''' </summary>
    Public Function GetDataValue(intWatershedWorkingOid As Integer) As Double
        If mobjDataValues.ContainsKey(intWatershedWorkingOid) Then Return mobjDataValues(intWatershedWorkingOid)
        Return 0
    End Function

    ''' <summary>
    ''' Id constants grouped by category. Each group's Type00Min and Type99Max are bounds used by
    ''' GetIndicator, not indicators themselves, so a category's ids must lie strictly between them.
    ''' </summary>
    Public Class Indicators
        Public Class Category01Other

            Public Const Type00Min As Integer = 100
            Public Const Type01Watershed As Integer = 101
            Public Const Type02ProjectArea As Integer = 102
            Public Const Type03Population As Integer = 103
            Public Const Type04Streams As Integer = 104
            Public Const Type05CountyBoundaries As Integer = 105
            Public Const Type06RoadsLocal As Integer = 106
            Public Const Type07RoadsState As Integer = 107
            Public Const Type99Max As Integer = 199
        End Class
        Public Class Category02Flooding

            Public Const Type00Min As Integer = 200
            Public Const Type01NfipClaimsperSquareMile As Integer = 201
            Public Const Type02FemaRiskDeciles As Integer = 202
            Public Const Type03AverageAnnualizedFloodLoss As Integer = 203
            Public Const Type04PopulationinFloodplain As Integer = 204
            Public Const Type05ErosionPotential As Integer = 205
            Public Const Type06RepetitiveLossPropertiesperSquareMile As Integer = 206
            Public Const Type07SiteSpecificFloodingIssuesPerSqMile As Integer = 207
            Public Const Type99Max As Integer = 299

        End Class
        Public Class Category03WatershedHealth

            Public Const Type00Min As Integer = 300
            Public Const Type01PercentImpervious As Integer = 301
            Public Const Type02PopulationDensity As Integer = 302
            Public Const Type03PercentofWatershedasWetlands As Integer = 303
            Public Const Type04PercentAsHydricSoils As Integer = 304
            Public Const Type05PercentofStreamMileswithRiparianBuffer As Integer = 305
            Public Const Type06PercentofWatershedwithTreeCover As Integer = 306
            Public Const Type07PercentWithCriticalHabitat As Integer = 307
            Public Const Type08PercentOfStreamMilesWithHighValueDesignation As Integer = 308
            Public Const Type09SiteSpecificWatershedHealthIssuesPerSquareMile As Integer = 309
            Public Const Type10PercentageOfTotalAreaConvertedToImperviousCover As Integer = 310
            Public Const Type13ActiveDamsPerSquareMile As Integer = 313
            Public Const Type99Max As Integer = 399
        End Class
        ''' <summary>
        ''' Ids added here must stay between 400 and 499, exclusive, for GetIndicator to find them.
        ''' </summary>
        Public Class Category04WaterQuality

            Public Const Type00Min As Integer = 400
            Public Const Type01EstimatedSedimentLoading As Integer = 401
            Public Const Type02EstimatedNitrogenLoading As Integer = 402
            Public Const Type03EstimatedPhosphorousLoading As Integer = 403
            Public Const Type04PercentofStreamMilesImpaired As Integer = 404
            Public Const Type05PercentofStreamMileswithTMDL As Integer = 405
            Public Const Type06LegacyDamsPerSquareMile As Integer = 406
            Public Const Type07PercentofWatershedwithSSOs As Integer = 407
            Public Const Type08SiteSpecificWaterQualityIssues As Integer = 408
            Public Const Type09AgriculturalConsiderations As Integer = 409
            Public Const Type11WaterDegradationSources As Integer = 411
            Public Const Type99Max As Integer = 499
        End Class
    End Class
End Class
