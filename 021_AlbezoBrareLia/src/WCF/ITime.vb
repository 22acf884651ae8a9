' Declares the WCF contract for time entries. It covers typed and XML-based create, read and
' update, delete and existence checks, and queries by resource, by task and across a period.
' Submission and approval work over a date range. Lookups narrow in steps: work location groups,
' then locations within a group, and work code categories, then codes within a category. Each
' lookup is also keyed by resource, task and a search string.
Imports System.ServiceModel

Namespace WCF
    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/Time")>
    Public Interface ITime

        <OperationContract()> Function GetById(ByVal TimeId As String) As BrareLia.Time.WSTime

        <OperationContract()> Function GetByXML(ByVal sXML As String, ByVal TimeId As String) As WSString

        ''' <summary>
        ''' sId is ByRef, so WCF sends it both ways and the client receives the value the service
        ''' sets.
        ''' </summary>
        <OperationContract()> Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32

        <OperationContract()> Function UpdateByXML(ByVal sXML As String, ByVal sTimeId As String) As WSInt32

        <OperationContract()> Function GetTimeByRes(ByVal ResourceId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet

        <OperationContract()> Function GetTimeByTask(ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet

        <OperationContract()> Function Add(ByRef sId As String, ByVal oTime As CysaLia.ApiTime) As WSInt32

        ''' <summary>
        ''' Works on a resource, a task and a date range rather than one entry id; bAction selects
        ''' the outcome and Reason travels with either.
        ''' </summary>
        <OperationContract()> Function ApproveRejectTimes(ByVal ResourceId As String, ByVal TaskId As String,
                                          ByVal StartDate As Date, ByVal EndDate As Date,
                                          ByVal bAction As Boolean, ByVal Reason As String) As WSInt32

        ''' <summary>
        ''' Takes a global workgroup id, a workgroup id and a free-form code type string.
        ''' </summary>
        <OperationContract()> Function GetTimeCodes(ByVal GlobalWorkgroupId As String, ByVal WorkgroupId As String, ByVal CodeType As String) As WSDataSet

        <OperationContract()> Function GetTimeIdsWithinPeriod(ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet

        <OperationContract()> Function GetTasksWithinPeriod(ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet

        ''' <summary>
        ''' Uses the same resource, task and date-range shape as ApproveRejectTimes, without the
        ''' Boolean or the reason.
        ''' </summary>
        <OperationContract()> Function SubmitTimes(ByVal ResourceId As String, ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSInt32

        <OperationContract()> Function Update(ByVal oTime As CysaLia.ApiTime) As WSInt32

        <OperationContract()> Function GetXMLStructure() As WSString

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()> Function Exists(ByVal sId As String) As WSBoolean

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

        <OperationContract()> Function GetWorkLocationGroups(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sSearchString As String) As WSDataSet

        <OperationContract()> Function GetWorkLocations(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sWorkLocationGroupId As String, ByVal sSearchString As String) As WSDataSet

        <OperationContract()> Function GetWorkCodeCategories(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sSearchString As String) As WSDataSet

        <OperationContract()> Function GetWorkCodes(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sWorkCodeCategoryId As String, ByVal sSearchString As String) As WSDataSet

    End Interface

End Namespace
