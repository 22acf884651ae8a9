' Reads RevisionHistory rows for a budget as ADODB recordsets: either the full revision list or a
' single revision, plus the Contingency column looked up by revision id or by revision number.
' Each method returns Nothing when a required key is empty. Otherwise it builds a parameterized
' query whose positional ? markers match its parameter array and passes both to
' COMUtils.MainExecute together with msConnectionString.
Imports COM = System.Runtime.InteropServices

Namespace Budget

	<COM.ClassInterface(COM.ClassInterfaceType.AutoDual),
	COM.ComVisible(True),
	COM.Guid("a70b2860-ca87-4a36-9644-6af7f416db98"),
	COM.ProgId("JalroVio.Revision")>
	Public Class Revision : Inherits Executor
		Private Const msOBJECT_NAME As String = "Albezo.Budget.Revision"

#Region " GetRevisions "
		Public Function GetRevisions(ByVal oDBConnection As Object, ByVal sBudgetId As String, Optional ByVal sRevisionId As String = "") As ADODB.Recordset

			Dim sLookupSQL As String = String.Empty

			On Error GoTo errHandler

			If Len(sBudgetId) = 0 Then
				Return Nothing
			End If

			' Left untyped so it can be sized inside the branch: two parameters when a revision id
			' is given, one otherwise.
			Dim paRevision

			' A non-empty sRevisionId narrows the result to that revision within the budget. In
			' both branches rows come back highest RevisionNum first.
			If Len(sRevisionId) > 0 Then
				sLookupSQL = "SELECT * FROM RevisionHistory  WITH (NOLOCK)  WHERE BudgetID = ? AND RevisionId = ? " & _
				" ORDER by RevisionNum Desc "
				ReDim paRevision(1)
				paRevision(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
				paRevision(1) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sRevisionId}
			Else
				sLookupSQL = "SELECT * FROM RevisionHistory  WITH (NOLOCK)  WHERE BudgetID = ? ORDER by RevisionNum Desc "
				ReDim paRevision(0)
				paRevision(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			End If

			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paRevision})

errHandler:
			' A trapped error is reported here. If that call returns, the function yields Nothing.
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region


#Region " GetContingency "
		Public Function GetContingency(ByVal oDBConnection As Object, ByVal sBudgetId As String, ByVal sRevisionId As String) As ADODB.Recordset

			On Error GoTo errHandler

			Dim sLookupSQL As String = String.Empty
			Dim paContingency(1)

			' If either key is empty, the method returns Nothing and no query runs.
			If Len(sBudgetId) = 0 Or Len(sRevisionId) = 0 Then
				Return Nothing
			End If

			' Budget id and revision id are both bound as GUIDs, in the same order as the two ?
			' markers.
			sLookupSQL = "SELECT Contingency FROM RevisionHistory  WITH (NOLOCK) WHERE BudgetID = ? AND RevisionId = ?"
			paContingency(0) = New Object() {"P0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			paContingency(1) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sRevisionId}

			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paContingency})

errHandler:
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region


#Region " GetRevisionContingency "
		''' <summary>
		''' This is the same Contingency lookup as GetContingency, but it is keyed on the revision
		''' number, which is bound as adInteger rather than as a GUID.
		''' </summary>
		Public Function GetRevisionContingency(ByVal oDBConnection As Object, ByVal sBudgetId As String, ByVal iRevisionNum As Short) As ADODB.Recordset

			On Error GoTo errHandler

			Dim sLookupSQL As String = String.Empty
			Dim paContingency(1)

			If Len(sBudgetId) = 0 Or Len(iRevisionNum) = 0 Then
				Return Nothing
			End If

			sLookupSQL = "SELECT Contingency FROM RevisionHistory  WITH (NOLOCK) WHERE BudgetID = ? AND RevisionNum = ?"
			paContingency(0) = New Object() {"P0", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sBudgetId}
			paContingency(1) = New Object() {"P1", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, iRevisionNum}

			Return COMUtils.MainExecute(oDBConnection, msConnectionString, True, sLookupSQL, New Object() {paContingency})

errHandler:
			' As in the other methods, a trapped error ends here, and the function yields Nothing
			' if the call returns.
			COMUtils.RaiseErrorToEventLog(True)

		End Function
#End Region

	End Class

End Namespace
