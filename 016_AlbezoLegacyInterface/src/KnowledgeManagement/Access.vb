' Manages who may see or edit a knowledge-management attachment, kept as rows in KMAvailableTo and
' KMAllowEditTo that pair an attachment id with a resource or workgroup id. Reads join those rows
' to Resources and Workgroup to return each grantee's id and name. Adds insert one grant, and
' removes delete one grantee or all grantees of an attachment. Every call runs one parameterized
' statement through COMUtils.MainExecute with ids bound as GUID parameters. An empty attachment id
' makes a call return at once without touching the database, and errors go to the event log.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace KnowledgeManagement
<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True), Guid("7ca6c5fc-43a9-415c-a627-3c65a8d524e8"), ProgId("CPKM.Access")> Public Class Access
	Inherits Executor
	
	Private Const msOBJECT_NAME As String = "Albezo.Knowledge.Access"
	
	''' <summary>
	''' Lists the resources and workgroups an attachment is visible to, as id and name pairs.
	''' </summary>
	Public Function GetAvailableTo(ByVal oDBConnection As Object, ByVal sAttachmentId As String) As ADODB.Recordset
		
		Dim sSQL As String
        Dim oParams(1) As Object

		On Error GoTo ErrHandler
		
		If Len(sAttachmentId) = 0 Then
			Exit Function
		End If
		
		' Each half of the UNION matches only its own type code, RES against Resources and WG
		' against Workgroup, and UNION drops duplicate id-name rows.
		sSQL = "SELECT KMA.AvailableTo, R.Name FROM KMAvailableTo KMA, Resources R WHERE KMA.AvailableTo = R.ResourceId AND KMA.AttachmentId = ? and KMAvailableToType ='RES' " & "Union Select KMA.AvailableTo, W.Name from KMAvailableTo KMA, Workgroup W Where KMA.AvailableTo= W.WorkgroupId And KMA.AttachmentId = ? and KMAvailableToType ='WG' "
		
        oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
        ' The attachment id is bound twice because the statement holds one placeholder in each
        ' half.
        oParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}

        GetAvailableTo = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})
		Exit Function

ErrHandler: 
		COMUtils.RaiseErrorToEventLog(True)
	End Function
	
	Public Function GetAllowEditTo(ByVal oDBConnection As Object, ByVal sAttachmentId As String) As ADODB.Recordset
		
		Dim sSQL As String
		
        Dim oParams(1) As Object

		On Error GoTo ErrHandler
		
		If Len(sAttachmentId) = 0 Then
			Exit Function
		End If
		
		' Unlike the visibility query, neither half checks a type code, so an id found in both
		' Resources and Workgroup appears under both names.
		sSQL = "SELECT KMA.AllowEditTo, R.Name FROM KMAllowEditTo KMA, Resources R WHERE KMA.AllowEditTo = R.ResourceId AND KMA.AttachmentId = ? " & "Union Select KMA.AllowEditTo, W.Name from KMAllowEditTo KMA, Workgroup W Where KMA.AllowEditTo= W.WorkgroupId And KMA.AttachmentId = ? "
		
        oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
        oParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}

        GetAllowEditTo = COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})
		Exit Function

ErrHandler: 
		COMUtils.RaiseErrorToEventLog(True)
	End Function
	
	''' <summary>
	''' Inserts a single visibility grant; returns 0 when it succeeds or when any argument is empty,
	''' and on error whatever RaiseErrorToEventLog returns.
	''' </summary>
	Public Function AddAccess(ByVal oDBConnection As Object, ByVal sAttachmentId As String, ByVal sId As String, ByVal sType As String) As Integer
		
		Dim sSQL As String
        Dim oParams(2) As Object

		On Error GoTo ErrHandler
		
		If Len(sAttachmentId) = 0 Or Len(sId) = 0 Or Len(sType) = 0 Then
			Exit Function
		End If
		
		sSQL = "INSERT INTO KMAvailableTo (AttachmentId, AvailableTo, KMAvailableToType) VALUES (?, ?, ?)"
		
        oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
        oParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sId}
        ' The type code goes in as a varchar with 3 in the size slot, matching codes such as RES
        ' and WG.
        oParams(2) = New Object() {"P3", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sType}
        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})
		Exit Function

ErrHandler: 
		AddAccess = COMUtils.RaiseErrorToEventLog(True)
	End Function
	
	Public Function AddAllowEditTo(ByVal oDBConnection As Object, ByVal sAttachmentId As String, ByVal sId As String, ByVal sType As String) As Integer
		
		Dim sSQL As String
		
        Dim oParams(2) As Object
        On Error GoTo ErrHandler

        ' Any empty argument skips the insert and leaves the result at 0.
        If Len(sAttachmentId) = 0 Or Len(sId) = 0 Or Len(sType) = 0 Then
            Exit Function
        End If

        sSQL = "INSERT INTO KMAllowEditTo (AttachmentId, AllowEditTo, KMAllowEditToType) VALUES (?, ?, ?)"

        oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
        oParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sId}
        oParams(2) = New Object() {"P3", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sType}

        COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})
		Exit Function

ErrHandler: 
		AddAllowEditTo = COMUtils.RaiseErrorToEventLog(True)
	End Function
	
	''' <summary>
	''' Deletes visibility grants of the RES and WG types only: one grantee's when sId is given,
	''' otherwise every one for the attachment.
	''' </summary>
	Public Function RemoveAccess(ByVal oDBConnection As Object, ByVal sAttachmentId As String, Optional ByVal sId As String = "") As Integer
		
		Dim sSQL As String
		Dim oParams As Object
		On Error GoTo ErrHandler
		
		If Len(sAttachmentId) = 0 Then
			Exit Function
		End If
		
		If Len(sId) <> 0 Then
			sSQL = "DELETE KMAvailableTo WHERE AttachmentId = ? AND AvailableTo = ? and KMAvailableToType in('RES','WG') "
			' The parameter array is sized to the placeholder count, two here and one in the other
			' branch.
			oParams = New Object(1) {}
			oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
			oParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sId}
		Else
			sSQL = "DELETE KMAvailableTo WHERE AttachmentId = ? and KMAvailableToType in('RES','WG')"
			oParams = New Object(0) {}
			oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
		End If
		
		' The descriptor array is wrapped in a one-element outer array, the same shape the other
		' calls build with New Object() {oParams}.
		COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object(0) {oParams})
		Exit Function
		
ErrHandler: 
		RemoveAccess = COMUtils.RaiseErrorToEventLog(True)
	End Function
	
	''' <summary>
	''' Like RemoveAccess but on edit grants, and with no type filter, so rows of any type code for
	''' the attachment are removed.
	''' </summary>
	Public Function RemoveAllowEditTo(ByVal oDBConnection As Object, ByVal sAttachmentId As String, Optional ByVal sId As String = "") As Integer
		
		Dim sSQL As String
		Dim oParams As Object
		
		On Error GoTo ErrHandler
		
		If Len(sAttachmentId) = 0 Then
			Exit Function
		End If
		
		If Len(sId) <> 0 Then
			sSQL = "DELETE KMAllowEditTo WHERE AttachmentId = ? AND AllowEditTo = ?"
			ReDim oParams(1)
			oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
			oParams(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sId}
		Else
			sSQL = "DELETE KMAllowEditTo WHERE AttachmentId = ?"
			ReDim oParams(0)
			oParams(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sAttachmentId}
		End If
		
		COMUtils.MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParams})
		Exit Function
		
ErrHandler: 
		RemoveAllowEditTo = COMUtils.RaiseErrorToEventLog(True)
	End Function
End Class
End Namespace
