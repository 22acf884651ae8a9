' Declares the WCF contract for task assignments. It covers typed add, read, update and delete,
' reading and saving user-defined fields, status updates, baseline history and lookup by a UDF
' value. Its GetUDF and SaveUDF signatures match those in ITask.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/TaskAssignment")>
    Public Interface ITaskAssignment

#Region " From ICPUI "

        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.TaskAssignment.WSTaskAssignment

        ''' <summary>
        ''' sId is ByRef, so WCF sends it both ways and the client receives the value the service
        ''' sets.
        ''' </summary>
        <OperationContract()> Function Add(ByRef sId As String, ByVal oTaskAssignment As CysaLia.ApiTaskAssignment) As WSInt32

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()> Function Exists(ByVal sId As String) As WSBoolean

        <OperationContract()> Function Update(ByVal oTaskAssignment As CysaLia.ApiTaskAssignment) As WSInt32

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

#End Region

        ''' <summary>
        ''' The entity kind, return option, entity id and acting resource id come in the same order
        ''' as in ITask.GetUDF.
        ''' </summary>
        <OperationContract()> Function GetUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity, ByVal retOption As Albezo.Base.UIBase.CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString

        <OperationContract()> Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        ''' <summary>
        ''' Sends remaining hours, forecast start and finish, percent complete and two comment
        ''' strings in one call, and returns a WSBoolean. The contract sets no range on the hours or
        ''' the percentage.
        ''' </summary>
        <OperationContract()> Function StatusTask(ByVal sTaskAssignmentId As String, ByVal dRemainingHours As Double, ByVal dtForecastStart As Date, ByVal dtForecastFinish As Date, ByVal dPercentComplete As Double, ByVal sResComments As String, ByVal sMgrComments As String) As WSBoolean

        <OperationContract()> Function GetBaselineHistory(ByVal sTaskAssignmentId As String) As WSDataSet

        <OperationContract()> Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString

    End Interface

End Namespace
