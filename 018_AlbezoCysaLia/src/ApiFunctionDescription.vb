' Stores and reads function description records in the FunctionDescription table, and links a
' billing role to a function through BillingRole.FunctionId. Each public method clones the shared
' mCPEx, calls validateConnection, runs parameterized SQL through LegacyInterface.Utility.Main
' against mCPCon.ADOConnectionString, and in Finally copies the clone's errors back into mCPEx and
' writes its logs. Add and Update first run ValidateFunction and stamp this instance's created or
' updated Signature. Reads return only rows with Deleted=0. Exceptions caught inside a method are
' recorded into mCPEx and not rethrown, so callers check mCPEx as well as the returned value.
Option Explicit On
Option Strict On

Imports Albezo.LegacyInterface.Utility
Imports Albezo.LegacyInterface.Utility.Executor
Imports Albezo.LegacyInterface.Extensions
Imports Albezo.LegacyInterface.Core
Imports ADODB
Imports System.Runtime.Serialization
Imports Albezo.Base.BusinessBase
Imports System.EnterpriseServices
Imports System.Diagnostics

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual),
System.Runtime.InteropServices.Guid("F2565667-4327-4225-AB64-EE0DB81A4F27")>
 Public Class ApiFunctionDescription
	Inherits APIBase

	''' <summary>
	''' Matches the Guid attribute on the class, giving code a constant form of the COM class
	''' identifier.
	''' </summary>
	Friend Const ClassId As String = "F2565667-4327-4225-AB64-EE0DB81A4F27"

	Private msFunctionId As String
	Private msName As String
	Private mdDescription As String
	Private myCPConnection As ApiConnection

	''' <summary>
	''' Audit signatures of this instance, not of the object passed to Add or Update; their person
	''' Id is what gets written as CreatedBy or UpdatedBy.
	''' </summary>
	Private _CreatedBy As Signature
	Private _UpdatedBy As Signature
	Private _Deleted As Boolean

	Private Const _mVersion As String = "15.00"

	Public Property FunctionId() As String
		Get
			FunctionId = msFunctionId
		End Get
		Set(ByVal Value As String)
			msFunctionId = Value
		End Set
	End Property

	Public Property Name() As String
		Get
			Name = msName
		End Get
		Set(ByVal Value As String)
			msName = Value
		End Set
	End Property

	Public Property Description() As String
		Get
			Description = mdDescription
		End Get
		Set(ByVal Value As String)
			mdDescription = Value
		End Set
	End Property

	''' <summary>
	''' initial sets mCPEx again and creates both signatures, so _CreatedBy and _UpdatedBy are
	''' non-null before Add or Update dereference them.
	''' </summary>
	Public Sub New()
		MyBase.New()

		mCPEx = New ApiException()

		initial()
	End Sub

	''' <summary>
	''' Returns the new FunctionId as a string, or an empty string when validation fails. The passed
	''' object's own FunctionId is ignored because a fresh GUID is generated.
	''' </summary>
	Public Function Add(ByRef oFunctionDescription As ApiFunctionDescription) As String
		Dim GUID As String = ""
		Dim oUtil As LegacyInterface.Utility.Main
		Dim sStmt As String
		Dim oCPEx As ApiException = mCPEx.Clone
		Dim lErrNo As Integer = 0

		oUtil = New LegacyInterface.Utility.Main
		oCPEx.SetSource(New StackFrame)

		Try
			validateConnection()

			' A signature without a valid person Id falls back to the user of the current
			' connection.
			If Not IsValidId(_CreatedBy.ActionPerson.Id, False) Then
				_CreatedBy = New Signature(mCPCon.AlbezoUserId)
			End If
			' ActionDate is set here, but the INSERT uses GetDate() on the server for CreatedOn.
			_CreatedBy.ActionDate = Today

			lErrNo = ValidateFunction(oFunctionDescription)

			If lErrNo <> 0 Then
				oCPEx.SetError(lErrNo, "Validation failed.", True)
			Else
				GUID = Guid2String(System.Guid.NewGuid)

				oUtil = New LegacyInterface.Utility.Main
				' Each parameter array is name, ADO type, direction, size, value, and the arrays
				' must follow the order of the ? markers. GUID parameters pass size 0, while
				' varchar sizes come from the value length, so Name "Audit" gives size 5.
				sStmt = " INSERT INTO FunctionDescription (FunctionId, Name, Description, CreatedOn, CreatedBy, Deleted) " & _
					" VALUES (?, ?, ?, GetDate(), ?, 0)"
				With oFunctionDescription
					oUtil.Execute(mCPCon.ADOConnectionString, sStmt, _
						New String() {"FunctionId", CStr(adGUID), CStr(adParamInput), CStr(0), GUID}, _
						New String() {"Name", CStr(adVarChar), CStr(adParamInput), CStr(Len(.Name)), .Name}, _
						New String() {"Description", CStr(adVarChar), CStr(adParamInput), CStr(Len(.Description)), .Description}, _
						New String() {"CreatedBy", CStr(adGUID), CStr(adParamInput), CStr(0), _CreatedBy.ActionPerson.Id})
				End With
			End If

		Catch ex As Exception
			oCPEx.CopyError(ex)
		Finally
			mCPEx.CopyError(oCPEx)
			oCPEx.WriteLogs(False)
			oCPEx = Nothing
		End Try
		Return GUID
	End Function

	''' <summary>
	''' Returns 0 on success, the ValidateFunction code, or -607 for an invalid FunctionId.
	''' </summary>
	Public Function Update(ByVal oFunctionDescription As ApiFunctionDescription) As Integer
		Dim oCPEx As ApiException = mCPEx.Clone
		Dim sStmt As String
		Dim lErrNo As Integer = 0

		oCPEx.SetSource(New StackFrame)
		Try
			validateConnection()

			If Not IsValidId(_UpdatedBy.ActionPerson.Id, False) Then
				_UpdatedBy = New Signature(mCPCon.AlbezoUserId)
			End If
			_UpdatedBy.ActionDate = Today

			lErrNo = ValidateFunction(oFunctionDescription)

			If lErrNo <> 0 Then
				oCPEx.SetError(lErrNo, "Validation failed.", False)
			Else
				Dim oUtil As New LegacyInterface.Utility.Main


				' Parameter order below must match Name, Description, UpdatedBy, FunctionId as
				' they appear in this statement.
				sStmt = "UPDATE FunctionDescription SET Name=?, Description=?, UpdatedOn=Getdate(), UpdatedBy=? WHERE FunctionId=?"

				With oFunctionDescription
					If Not IsValidId(.FunctionId, False) Then
						lErrNo = -607
						oCPEx.SetError(lErrNo, "FunctionId is not valid", True)
					End If
					oUtil.Execute(mCPCon.ADOConnectionString, sStmt,
												New String() {"Name", CStr(adVarChar), CStr(adParamInput), CStr(Len(.Name)), .Name},
												New String() {"Description", CStr(adVarChar), CStr(adParamInput), CStr(Len(.Description)), .Description},
												New String() {"UpdatedBy", CStr(adGUID), CStr(adParamInput), CStr(0), _UpdatedBy.ActionPerson.Id},
												New String() {"FunctionId", CStr(adGUID), CStr(adParamInput), CStr(0), .FunctionId})
				End With
			End If

		Catch ex As Exception
			oCPEx.CopyError(ex)
		Finally
			mCPEx.CopyError(oCPEx)
			oCPEx.WriteLogs(False)
			oCPEx = Nothing
		End Try
		Return lErrNo
	End Function


	''' <summary>
	''' Returns the non-deleted functions sorted by Name in a table called "NewTable", or Nothing
	''' when an exception is caught.
	''' </summary>
	Public Function GetFunctions() As DataSet
		Dim oUtil As LegacyInterface.Utility.Main
		Dim pDS As DataSet
		Dim oCPEx As ApiException = mCPEx.Clone

		Dim sStmt As String

		oCPEx.SetSource(New StackFrame)
		oUtil = New LegacyInterface.Utility.Main
		pDS = Nothing

		Try
			validateConnection()

			oUtil = New LegacyInterface.Utility.Main

			sStmt = "SELECT FunctionId, Name FROM FunctionDescription " & _
				" WITH (NOLOCK) WHERE Deleted=0 ORDER BY Name"
			pDS = Recordset2DataSet(oUtil.Execute(mCPCon.ADOConnectionString, _
			sStmt), "NewTable")
		Catch ex As Exception
			pDS = Nothing
			oCPEx.CopyError(ex)
		Finally
			mCPEx.CopyError(oCPEx)
			oCPEx.WriteLogs(False)
			oCPEx = Nothing
		End Try
		Return pDS
	End Function

	''' <summary>
	''' Always returns a new instance. When the Id is invalid or no non-deleted row matches, its
	''' FunctionId, Name and Description stay unset, so callers can test FunctionId to detect a
	''' miss.
	''' </summary>
	Public Function GetFunction(ByRef sFunctionId As String) As ApiFunctionDescription
		Dim pF As New ApiFunctionDescription
		Dim oUtil As LegacyInterface.Utility.Main
		Dim oCPEx As ApiException = mCPEx.Clone
		Dim mds As ADODB.Recordset

		oUtil = New LegacyInterface.Utility.Main
		oCPEx.SetSource(New StackFrame)

		Try
			validateConnection()

			If Not IsValidId(sFunctionId, False) Then
				oCPEx.SetError(-607, "FunctionId is not valid", True)
			Else
				oUtil = New LegacyInterface.Utility.Main

				mds = oUtil.Execute(mCPCon.ADOConnectionString, _
					"SELECT Name, Description FROM FunctionDescription " & _
					" WITH (NOLOCK) WHERE Deleted=0 AND FunctionId=?", _
					New String() {"FunctionId", CStr(adGUID), CStr(adParamInput), CStr(0), sFunctionId})

				If Not mds.EOF Then
					pF.FunctionId = sFunctionId

					' ToString turns a NULL column into an empty string, because DBNull.ToString
					' returns String.Empty.
					pF.Name = mds.Fields.Item("Name").Value.ToString
					pF.Description = mds.Fields.Item("Description").Value.ToString
				End If

				mds.Close()
			End If
		Catch ex As Exception
			oCPEx.CopyError(ex)
		Finally
			mCPEx.CopyError(oCPEx)
			oCPEx.WriteLogs(False)
			oCPEx = Nothing
		End Try
		Return pF
	End Function

	''' <summary>
	''' Returns the FunctionId of a non-deleted billing role, or an empty string. A missing row
	''' records error -10, and a row whose FunctionId is NULL records -610.
	''' </summary>
	Public Function GetFunctionByBillingRole(ByRef sBillingRoleId As String) As String
		Dim sFunctionId As String = ""
		Dim oUtil As LegacyInterface.Utility.Main
		Dim mds As ADODB.Recordset
		Dim oCPEx As ApiException = mCPEx.Clone

		oUtil = New LegacyInterface.Utility.Main
		oCPEx.SetSource(New StackFrame)

		Try
			validateConnection()

			If Not IsValidId(sBillingRoleId, False) Then
				oCPEx.SetError(-608, "BillingRoleId is not valid", True)
			End If
			oUtil = New LegacyInterface.Utility.Main
			mds = oUtil.Execute(mCPCon.ADOConnectionString, _
					"SELECT FunctionId FROM BillingRole " & _
					" WITH (NOLOCK) WHERE Deleted=0 AND BillingRoleId=?", _
					New String() {"FunctionId", CStr(adGUID), CStr(adParamInput), CStr(0), sBillingRoleId})
			If mds.EOF Then
				oCPEx.SetError(-10, "[BillingRoleId]")
			ElseIf IsDBNull(mds.Fields.Item("FunctionId").Value) Then
				oCPEx.SetError(-610)
			Else
				sFunctionId = CStr(mds.Fields.Item("FunctionId").Value)
				mds.Close()
			End If

		Catch ex As Exception
			oCPEx.CopyError(ex)
		Finally
			mCPEx.CopyError(oCPEx)
			oCPEx.WriteLogs(False)
			oCPEx = Nothing
		End Try
		Return sFunctionId
	End Function

	''' <summary>
	''' The return value is set to 0 up front and changes only in Catch, where it takes the last
	''' validation code, so a normal finish always returns 0. Deleted billing roles are not updated.
	''' </summary>
	Public Function UptBillingRoleWithFunction(ByRef sBillingRoleId As String, _
		ByRef sFunctionId As String) As Integer
		Dim oUtil As New LegacyInterface.Utility.Main
		Dim oCPEx As ApiException = mCPEx.Clone
		Dim lErr As Integer = 0

		oCPEx.SetSource(New StackFrame)
		UptBillingRoleWithFunction = lErr

		Try
			validateConnection()

			If Not IsValidId(sBillingRoleId, False) Then
				lErr = -608
				oCPEx.SetError(lErr, "", True)
			End If

			If Not IsValidId(sFunctionId, False) Then
				lErr = -607
				oCPEx.SetError(lErr, "", True)
			End If

			oUtil = New LegacyInterface.Utility.Main

			oUtil.Execute(mCPCon.ADOConnectionString, "UPDATE BillingRole " & _
				" SET FunctionId=? WHERE Deleted=0 AND BillingRoleId=?", _
				New String() {"FunctionId", CStr(adGUID), CStr(adParamInput), CStr(0), sFunctionId}, _
				New String() {"BillingRoleId", CStr(adGUID), CStr(adParamInput), CStr(0), sBillingRoleId})
		Catch ex As Exception
			UptBillingRoleWithFunction = lErr
			oCPEx.CopyError(ex)
		Finally
			mCPEx.CopyError(oCPEx)
			oCPEx.WriteLogs(False)
			oCPEx = Nothing
		End Try
	End Function

	''' <summary>
	''' Checks run in order and each failure overwrites lErr, so the last failing rule wins. For
	''' example, an empty Name with a 300-character Description sets -604, then -606, and returns
	''' -606. Len of Nothing is 0, so a null Name counts as empty.
	''' </summary>
	Private Function ValidateFunction(ByRef oFunctionDescription As ApiFunctionDescription) As Integer

		Dim oCPEx As ApiException = mCPEx.Clone
		Dim lErr As Integer = 0

		oCPEx.SetSource(New StackFrame)
		Try
			With oFunctionDescription
				If Len(.Name) = 0 Then
					lErr = -604
					oCPEx.SetError(lErr, "")
				End If
				If Len(.Name) > 255 Then
					lErr = -605
					oCPEx.SetError(lErr, "")
				End If
				If Len(.Description) > 255 Then
					lErr = -606
					oCPEx.SetError(lErr, "")
				End If
			End With
			ValidateFunction = lErr
		Catch ex As Exception
			ValidateFunction = lErr
			oCPEx.CopyError(ex)
		Finally
			' Unlike the public methods, the shared mCPEx is only touched and logs only written
			' when this check recorded an error.
			If oCPEx.HasError() Then
				mCPEx.CopyError(oCPEx)
				oCPEx.WriteLogs(False)
			End If
			oCPEx = Nothing
		End Try
	End Function
	''' <summary>
	''' Resets the error holder and gives both audit signatures fresh empty instances.
	''' </summary>
	Protected Overrides Sub initial()
		MyBase.initial()

		mCPEx = New ApiException()

		_CreatedBy = New Signature()
		_UpdatedBy = New Signature()

	End Sub
	''' <summary>
	''' Deserialization does not run the constructor, so signatures and strings missing from the
	''' data are replaced here. Later Add, Update and Len calls then see empty values instead of
	''' null.
	''' </summary>
	<OnDeserialized>
	Private Sub OnDeserialized(context As StreamingContext)

		If _CreatedBy Is Nothing Then
			_CreatedBy = New Signature()
		End If

		If _UpdatedBy Is Nothing Then
			_UpdatedBy = New Signature()
		End If

		If Description Is Nothing Then
			Description = String.Empty
		End If

		If FunctionId Is Nothing Then
			FunctionId = String.Empty
		End If

		If Name Is Nothing Then
			Name = String.Empty
		End If

	End Sub

End Class
