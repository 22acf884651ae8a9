' Offers task-assignment operations to WCF clients by delegating each call, argument for argument,
' to one business-layer TaskAssignment. That object is created in the constructor and held
' read-only. Each method returns its result unchanged, so any validation or error reporting is
' left to it. The members match the task service, except that HasAssignments, SaveBaseline and
' UpdateByXML are absent and StatusTask is added.
Imports System.ServiceModel
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia
Namespace WCF
	<ServiceBehavior(Namespace:="Albezo.BrareLia")> 
	Public Class TaskAssignment
		Implements ITaskAssignment

		ReadOnly _taskAssignment As Albezo.BrareLia.TaskAssignment

		Public Sub New()
			_taskAssignment = New Albezo.BrareLia.TaskAssignment()
		End Sub

		Public Function GetById(ByVal sId As String) As BrareLia.TaskAssignment.WSTaskAssignment Implements ITaskAssignment.GetById
			Return _taskAssignment.GetById(sId)
		End Function

		''' <summary>
		''' sId is ByRef, so whatever the wrapped Add leaves in it reaches the caller.
		''' </summary>
		Public Function Add(ByRef sId As String, ByVal oTaskAssignment As ApiTaskAssignment) As WSInt32 Implements ITaskAssignment.Add
			Return _taskAssignment.Add(sId, oTaskAssignment)
		End Function

		Public Function Delete(ByVal sId As String) As WSInt32 Implements ITaskAssignment.Delete
			Return _taskAssignment.Delete(sId)
		End Function

		Public Function Exists(ByVal sId As String) As WSBoolean Implements ITaskAssignment.Exists
			Return _taskAssignment.Exists(sId)
		End Function

		Public Function Update(ByVal oTaskAssignment As ApiTaskAssignment) As WSInt32 Implements ITaskAssignment.Update
			Return _taskAssignment.Update(oTaskAssignment)
		End Function

		Public Function GetList(ByVal iRetRows As Short) As WSDataSet Implements ITaskAssignment.GetList
			Return _taskAssignment.GetList(iRetRows)
		End Function

		''' <summary>
		''' The entity value is forwarded as given rather than fixed here, so the caller chooses
		''' which entity's UDFs are read.
		''' </summary>
		Public Function GetUDF(ByVal entity As CPEntity, ByVal retOption As CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString Implements ITaskAssignment.GetUDF
			Return _taskAssignment.GetUDF(entity, retOption, entityId, actionResourceId)
		End Function

		''' <summary>
		''' needValidate and bypassMetadata are forwarded as given; this layer does not force
		''' validation on.
		''' </summary>
		Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As CPMetadataCheck) As WSInt32 Implements ITaskAssignment.SaveUDF
			Return _taskAssignment.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
		End Function

		''' <summary>
		''' All seven status values, including both forecast dates and percent complete, pass
		''' through unchecked here. Ranges such as start before finish are enforced, if at all, by
		''' the wrapped StatusTask.
		''' </summary>
		Public Function StatusTask(ByVal sTaskAssignmentId As String, ByVal dRemainingHours As Double, ByVal dtForecastStart As Date, ByVal dtForecastFinish As Date, ByVal dPercentComplete As Double, ByVal sResComments As String, ByVal sMgrComments As String) As WSBoolean Implements ITaskAssignment.StatusTask
			Return _taskAssignment.StatusTask(sTaskAssignmentId, dRemainingHours, dtForecastStart, dtForecastFinish, dPercentComplete, sResComments, sMgrComments)
		End Function

		Public Function GetBaselineHistory(ByVal sTaskAssignmentId As String) As WSDataSet Implements ITaskAssignment.GetBaselineHistory
			Return _taskAssignment.GetBaselineHistory(sTaskAssignmentId)
		End Function

		Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString Implements ITaskAssignment.GetIdByUDFText
			Return _taskAssignment.GetIdByUDFText(sUDFField, sUDFValue)
		End Function
	End Class
End Namespace
