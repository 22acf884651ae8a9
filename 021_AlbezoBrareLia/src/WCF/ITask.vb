' Declares the WCF contract for tasks. It covers typed add, read, update and delete, a check for
' assignments, reading and saving user-defined fields, baseline history and saving a baseline. It
' also offers lookup by a UDF value and update from XML.
Imports System.ServiceModel

Namespace WCF

    <ServiceContract([Namespace]:="http://albezo.com/albezo/BrareLia/Task")>
    Public Interface ITask

#Region " From ICPUI "

        <OperationContract()> Function GetById(ByVal sId As String) As BrareLia.Task.WSTask

        ''' <summary>
        ''' sId is ByRef, so WCF returns the value the service sets in it together with the WSInt32
        ''' result.
        ''' </summary>
        <OperationContract()> Function Add(ByRef sId As String, ByVal oTask As CysaLia.ApiTask) As WSInt32

        <OperationContract()> Function Delete(ByVal sId As String) As WSInt32

        <OperationContract()> Function Exists(ByVal sId As String) As WSBoolean

        <OperationContract()> Function Update(ByVal oTask As CysaLia.ApiTask) As WSInt32

        <OperationContract()> Function GetList(ByVal iRetRows As Short) As WSDataSet

#End Region

        <OperationContract()> Function HasAssignments(ByVal sId As String) As WSBoolean

        ''' <summary>
        ''' Taking a CPEntity enum lets this one operation be called for different entity kinds; the
        ''' entity id and acting resource id follow as strings.
        ''' </summary>
        <OperationContract()> Function GetUDF(ByVal entity As Albezo.CommonServices.Enumerations.CPEntity,
                                              ByVal retOption As Albezo.Base.UIBase.CPUDFReturnType,
                                              ByVal entityId As String, ByVal actionResourceId As String) As WSString

        ''' <summary>
        ''' Two separate switches control the save: a Boolean for validation and a CPMetadataCheck
        ''' enum.
        ''' </summary>
        <OperationContract()> Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As Albezo.Base.UIBase.CPMetadataCheck) As WSInt32

        <OperationContract()> Function GetBaselineHistory(ByVal sTaskId As String) As WSDataSet

        <OperationContract()> Function SaveBaseline(ByVal sTaskId As String) As WSInt32

        <OperationContract()> Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString

        ''' <summary>
        ''' The parameter names xml and taskId become the message element names, so renaming them
        ''' changes the wire contract.
        ''' </summary>
        <OperationContract()> Function UpdateByXML(ByVal xml As String, ByVal taskId As String) As WSInt32

    End Interface

End Namespace
