Namespace FenbeLia

    ''' <summary>
    ''' The business cache regions.
    ''' </summary>
    Public Enum CacheRegion
        ''' <summary>
        ''' Captions
        ''' </summary>
        <CacheRegionInfo(True)>
        Captions = 0
        ''' <summary>
        ''' Context Sensitive Help
        ''' </summary>
        <CacheRegionInfo(True)>
        ContextSensitiveHelp = 1
        ''' <summary>
        ''' Name Value Lists
        ''' </summary>
        <CacheRegionInfo(True)>
        NameValueList = 2
        ''' <summary>
        ''' Metadata
        ''' </summary>
        <CacheRegionInfo(True)>
        Metadata = 3
        ''' <summary>
        ''' Page Content
        ''' </summary>
        <CacheRegionInfo(True)>
        PageContent = 4
        ''' <summary>
        ''' Plan in Days
        ''' </summary>
        <CacheRegionInfo(True)>
        PlanInDays = 5
        ''' <summary>
        ''' Resource Feature
        ''' </summary>
        <CacheRegionInfo(True)>
        ResourceFeature = 6
        ''' <summary>
        ''' System Level
        ''' </summary>
        <CacheRegionInfo(True)>
        SystemLevel = 7
        ''' <summary>
        ''' Title Definition
        ''' </summary>
        <CacheRegionInfo(True)>
        TitleDefinition = 8
        ''' <summary>
        ''' UDF
        ''' </summary>
        <CacheRegionInfo(True)>
        UDF = 9
        ''' <summary>
        ''' Unspecified
        ''' </summary>
        <CacheRegionInfo(False)>
        Unspecified = 10

        ''' <summary>
        ''' CognosCommon
        ''' </summary>
        <CacheRegionInfo(False)>
        Cognos = 11

        ''' <summary>
        ''' Temp DB
        ''' </summary>
        <CacheRegionInfo(False)>
        CPTempDB = 12

        ''' <summary>
        ''' Resource Information
        ''' </summary>
        <CacheRegionInfo(True)>
        ResourceInfo = 13
    End Enum

End Namespace
