' Publishes task operations over WCF by forwarding every call, with the same arguments, to one
' business-layer Task. That Task is held in a read-only field and built in the constructor.
' Results come back unchanged in the WS wrapper types. No method here adds checks, ordering or
' state of its own.
Imports System.ServiceModel
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia
Namespace WCF
	<ServiceBehavior(Namespace:="Albezo.BrareLia")>
	Public Class [Task]
		Implements ITask

		ReadOnly _task As Albezo.BrareLia.Task

		Public Sub New()
			_task = New Albezo.BrareLia.Task()
		End Sub

		Public Function GetById(ByVal sId As String) As BrareLia.Task.WSTask Implements ITask.GetById
			Return _task.GetById(sId)
		End Function

		''' <summary>
		''' sId is ByRef, so whatever value the wrapped Add leaves in it is returned to the WCF
		''' caller alongside the status code.
		''' </summary>
		Public Function Add(ByRef sId As String, ByVal oTask As ApiTask) As WSInt32 Implements ITask.Add
			Return _task.Add(sId, oTask)
		End Function

		Public Function Delete(ByVal sId As String) As WSInt32 Implements ITask.Delete
			Return _task.Delete(sId)
		End Function

		Public Function Exists(ByVal sId As String) As WSBoolean Implements ITask.Exists
			Return _task.Exists(sId)
		End Function

		Public Function Update(ByVal oTask As ApiTask) As WSInt32 Implements ITask.Update
			Return _task.Update(oTask)
		End Function

		''' <summary>
		''' iRetRows is a Short passed straight through; how many rows it yields, and what zero
		''' means, is decided by the wrapped GetList.
		''' </summary>
		Public Function GetList(ByVal iRetRows As Short) As WSDataSet Implements ITask.GetList
			Return _task.GetList(iRetRows)
		End Function

		Public Function HasAssignments(ByVal sId As String) As WSBoolean Implements ITask.HasAssignments
			Return _task.HasAssignments(sId)
		End Function

		Public Function GetUDF(ByVal entity As CPEntity, ByVal retOption As CPUDFReturnType, ByVal entityId As String, ByVal actionResourceId As String) As WSString Implements ITask.GetUDF
			Return _task.GetUDF(entity, retOption, entityId, actionResourceId)
		End Function

		Public Function SaveUDF(ByVal sxmlUDF As String, ByVal needValidate As Boolean, ByVal bypassMetadata As CPMetadataCheck) As WSInt32 Implements ITask.SaveUDF
			Return _task.SaveUDF(sxmlUDF, needValidate, bypassMetadata)
		End Function

		Public Function GetBaselineHistory(ByVal sTaskId As String) As WSDataSet Implements ITask.GetBaselineHistory
			Return _task.GetBaselineHistory(sTaskId)
		End Function

		Public Function SaveBaseline(ByVal sTaskId As String) As WSInt32 Implements ITask.SaveBaseline
			Return _task.SaveBaseline(sTaskId)
		End Function

		''' <summary>
		''' Both strings go through untouched, so any trimming, case handling or no-match result is
		''' up to the wrapped method.
		''' </summary>
		Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As WSString Implements ITask.GetIdByUDFText
			Return _task.GetIdByUDFText(sUDFField, sUDFValue)
		End Function

		Public Function UpdateByXML(ByVal xml As String, ByVal taskId As String) As WSInt32 Implements ITask.UpdateByXML
			Return _task.UpdateByXML(xml, taskId)
		End Function
	End Class
End Namespace
