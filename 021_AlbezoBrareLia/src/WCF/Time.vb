' Makes time-entry operations available as a WCF service. The constructor builds one
' business-layer Time object, and every method forwards its arguments to the same-named method on
' it and returns that result unchanged. Entries can be read, created and updated either through
' ApiTime objects or through XML strings. The period queries and the submit and approve calls take
' resource, task and date arguments and hand them on without adjusting the dates.
Imports System.ServiceModel
Imports Albezo.CysaLia
Imports Albezo.BrareLia.Time
Namespace WCF
	<ServiceBehavior(Namespace:="Albezo.BrareLia")> 
	Public Class Time
		Implements ITime

		''' <summary>
		''' The single instance behind all calls; being read-only, it is assigned only in the
		''' constructor.
		''' </summary>
		ReadOnly _time As Albezo.BrareLia.Time

		Public Sub New()
			_time = New Albezo.BrareLia.Time()
		End Sub

		''' <summary>
		''' WSTime resolves through the Imports of Albezo.BrareLia.Time.
		''' </summary>
		Public Function GetById(ByVal TimeId As String) As WSTime Implements ITime.GetById
			Return _time.GetById(TimeId)
		End Function

		Public Function GetByXML(ByVal sXML As String, ByVal sTimeId As String) As WSString Implements ITime.GetByXML
			Return _time.GetByXML(sXML, sTimeId)
		End Function

		''' <summary>
		''' Argument order is XML first, then the ByRef id, which is the reverse of Add. Whatever
		''' the wrapped call leaves in sId is returned to the caller.
		''' </summary>
		Public Function CreateByXML(ByVal sXML As String, ByRef sId As String) As WSInt32 Implements ITime.CreateByXML
			Return _time.CreateByXML(sXML, sId)
		End Function

		''' <summary>
		''' StartDate and EndDate are passed as given, with no time-of-day trimming or order check,
		''' so whether the range is inclusive is up to the wrapped method.
		''' </summary>
		Public Function GetTimeByRes(ByVal ResourceId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet Implements ITime.GetTimeByRes
			Return _time.GetTimeByRes(ResourceId, StartDate, EndDate)
		End Function

		Public Function GetTimeByTask(ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet Implements ITime.GetTimeByTask
			Return _time.GetTimeByTask(TaskId, StartDate, EndDate)
		End Function

		''' <summary>
		''' sId is ByRef, so whatever the wrapped Add leaves in it is returned to the caller.
		''' </summary>
		Public Function Add(ByRef sId As String, ByVal oTime As ApiTime) As WSInt32 Implements ITime.Add
			Return _time.Add(sId, oTime)
		End Function

		''' <summary>
		''' bAction and Reason go straight through; which Boolean value approves and which rejects
		''' is defined by the wrapped ApproveRejectTimes.
		''' </summary>
		Public Function ApproveRejectTimes(ByVal ResourceId As String, ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal bAction As Boolean, ByVal Reason As String) As WSInt32 Implements ITime.ApproveRejectTimes
			Return _time.ApproveRejectTimes(ResourceId, TaskId, StartDate, EndDate, bAction, Reason)
		End Function

		Public Function GetTimeCodes(ByVal GlobalWorkgroupId As String, ByVal WorkgroupId As String, ByVal CodeType As String) As WSDataSet Implements ITime.GetTimeCodes
			Return _time.GetTimeCodes(GlobalWorkgroupId, WorkgroupId, CodeType)
		End Function

		Public Function GetTimeIdsWithinPeriod(ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet Implements ITime.GetTimeIdsWithinPeriod
			Return _time.GetTimeIdsWithinPeriod(StartDate, EndDate)
		End Function

		Public Function GetTasksWithinPeriod(ByVal StartDate As Date, ByVal EndDate As Date) As WSDataSet Implements ITime.GetTasksWithinPeriod
			Return _time.GetTasksWithinPeriod(StartDate, EndDate)
		End Function

		''' <summary>
		''' Takes the same resource, task and period arguments as ApproveRejectTimes, without the
		''' action flag or reason.
		''' </summary>
		Public Function SubmitTimes(ByVal ResourceId As String, ByVal TaskId As String, ByVal StartDate As Date, ByVal EndDate As Date) As WSInt32 Implements ITime.SubmitTimes
			Return _time.SubmitTimes(ResourceId, TaskId, StartDate, EndDate)
		End Function

		Public Function Update(ByVal oTime As ApiTime) As WSInt32 Implements ITime.Update
			Return _time.Update(oTime)
		End Function

		Public Function UpdateByXML(ByVal sXML As String, ByVal sTimeId As String) As WSInt32 Implements ITime.UpdateByXML
			Return _time.UpdateByXML(sXML, sTimeId)
		End Function

		Public Function GetXMLStructure() As WSString Implements ITime.GetXMLStructure
			Return _time.GetXMLStructure()
		End Function

		Public Function Delete(ByVal sId As String) As WSInt32 Implements ITime.Delete
			Return _time.Delete(sId)
		End Function

		Public Function Exists(ByVal sId As String) As WSBoolean Implements ITime.Exists
			Return _time.Exists(sId)
		End Function

		Public Function GetList(ByVal iRetRows As Short) As WSDataSet Implements ITime.GetList
			Return _time.GetList(iRetRows)
		End Function

		''' <summary>
		''' These four lookups share the resource, task and search-string arguments.
		''' GetWorkLocations and GetWorkCodes also take a group or category id; every argument is
		''' forwarded unchanged, empty strings included.
		''' </summary>
		Public Function GetWorkLocationGroups(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sSearchString As String) As WSDataSet Implements ITime.GetWorkLocationGroups
			Return _time.GetWorkLocationGroups(sResourceId, sTaskId, sSearchString)
		End Function

		Public Function GetWorkLocations(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sWorkLocationGroupId As String, ByVal sSearchString As String) As WSDataSet Implements ITime.GetWorkLocations
			Return _time.GetWorkLocations(sResourceId, sTaskId, sWorkLocationGroupId, sSearchString)
		End Function

		Public Function GetWorkCodeCategories(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sSearchString As String) As WSDataSet Implements ITime.GetWorkCodeCategories
			Return _time.GetWorkCodeCategories(sResourceId, sTaskId, sSearchString)
		End Function

		Public Function GetWorkCodes(ByVal sResourceId As String, ByVal sTaskId As String, ByVal sWorkCodeCategoryId As String, ByVal sSearchString As String) As WSDataSet Implements ITime.GetWorkCodes
			Return _time.GetWorkCodes(sResourceId, sTaskId, sWorkCodeCategoryId, sSearchString)
		End Function
	End Class
End Namespace
