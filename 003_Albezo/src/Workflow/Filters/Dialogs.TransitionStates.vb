' Looks up workflow transition data for the Dialogs class, each method running one scalar query
' against the workflow tables. GetAutomaticTransition finds the automatic transition for the state
' step named by a definition id and state code. It builds one large UNION query over
' WorkflowAutoTransitionConfig, binds values read from the caller's current reader row, and
' returns the matching TransitionId with the lowest Sequence, or an empty string. The smaller
' helpers map a transition id to its from or to state id or code, and a definition id plus code to
' a state step id. Every method opens its own DBAccess from the class fields sConnString,
' sProviderString and iCommandTimeOut and releases it in Finally, so no connection outlives a
' call.
Option Strict On
Option Explicit On

Imports System.Text

Imports Albezo.Workflow.Filters.WorkFlowTransitions
Imports Albezo.CommonServices.Enumerations

Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.MemCache
Imports Albezo.CommonServices.Extensions
Imports System.Linq

Namespace Workflow.Filters

    Partial Public Class Dialogs

        ''' <summary>
        ''' To get autmoaic transition if transition exists
        ''' </summary>
        Private Function GetAutomaticTransition(ByVal sWorkflowStateDefinitionId As String, ByVal sStateCode As String, ByVal oReader As IDataReader) As String

            ' oSQL collects one statement of UNIONed SELECTs, one per Condition code; every SELECT
            ' repeats the same WorkflowStateStep subquery, so each branch only sees config rows of
            ' the step named by @WorkflowStateDefinitionId and @Code.
            Dim oSQL As New StringBuilder
            Dim oRet As Object
            Dim oDB As CommonServices.DataAccess.DBAccess = Nothing
            Dim oParams As New ArrayList()

            Try

                ' String.Compare returns 0 only for a string equal to empty, which selects the
                ' parameterless DBAccess constructor; any other value passes both the connection
                ' and provider strings.
                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDB = New CommonServices.DataAccess.DBAccess
                Else
                    oDB = New CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                With oSQL

                    ' EQL branch: a config row matches when any of its four typed thresholds
                    ' equals the incoming value of that type. A null parameter makes its
                    ' comparison unknown rather than true, so that type cannot cause a match.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    ' Only rows whose Deleted flag is 0 are considered, both here and in the step
                    ' subquery, and every branch below applies the same filter.
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN	( ")
                    .Append("								SELECT	StateStepId ")
                    .Append("								FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("								WHERE	Deleted = 0x0 ")
                    .Append("										AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId ")
                    .Append("										AND Code = @Code ")
                    .Append("							) ")
                    .Append("		AND Field = @Field ")
                    .Append("		AND ( ")
                    .Append("				ThresholdCodeValue = @ThresholdCodeValue ")
                    .Append("				OR ThresholdTextValue = @ThresholdTextValue ")
                    .Append("				OR ThresholdDateValue = @ThresholdDateValue ")
                    .Append("				OR ThresholdNumericValue = @ThresholdNumericValue ")
                    .Append("			) ")
                    .Append("		AND Condition = 'EQL' ")

                    ' UNION, unlike UNION ALL, drops duplicate rows, so a transition matched by
                    ' several branches with the same Sequence is returned once.
                    .Append("UNION ")

                    ' NEQ branch: the four inequalities are ORed, so one differing non-null type
                    ' is enough. For example, a stored numeric threshold 10 and an incoming 7
                    ' match even when the text and date comparisons are unknown.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN (")
                    .Append("								SELECT	StateStepId ")
                    .Append("								FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("								WHERE	Deleted = 0x0 ")
                    .Append("										AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId  ")
                    .Append("										AND Code = @Code ")
                    .Append("							)")
                    .Append("		AND Field = @Field ")
                    .Append("		AND (")
                    .Append("				ThresholdCodeValue != @ThresholdCodeValue ")
                    .Append("				OR ThresholdTextValue != @ThresholdTextValue ")
                    .Append("				OR ThresholdDateValue != @ThresholdDateValue ")
                    .Append("				OR ThresholdNumericValue != @ThresholdNumericValue ")
                    .Append("			)")
                    .Append("	  AND Condition = 'NEQ' ")

                    .Append("UNION ")

                    ' LIK branch: the incoming text is tested with LIKE against a pattern built
                    ' from the stored ThresholdTextValue, with '#' declared as the escape
                    ' character; only text values take part.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN ( ")
                    .Append("								SELECT	StateStepId ")
                    .Append("								FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("								WHERE	Deleted = 0x0 ")
                    .Append("										AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId ")
                    .Append("										AND Code = @Code ")
                    .Append("							) ")
                    .Append("		AND Field = @Field ")
                    .Append("		AND (@ThresholdTextValue LIKE '%#' + ThresholdTextValue + '%' ESCAPE '#') ")
                    .Append("		AND Condition = 'LIK' ")

                    .Append("UNION ")
                    ' LES branch: the incoming date or number must be strictly below the stored
                    ' threshold. With an incoming 5 and a threshold 10, 5 < 10 matches; whichever
                    ' type is null drops out of the OR.
                    .Append("SELECT  TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN (")
                    .Append("								SELECT	StateStepId")
                    .Append("								FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("								WHERE	Deleted = 0x0 ")
                    .Append("										AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId")
                    .Append("										AND Code = @Code")
                    .Append("							)")
                    .Append("		AND Field = @Field ")
                    .Append("		AND ( @ThresholdDateValue < ThresholdDateValue OR @ThresholdNumericValue < ThresholdNumericValue ) ")
                    .Append("		AND Condition = 'LES' ")

                    .Append("UNION ")
                    ' GRT branch: the mirror of LES, matching when the incoming date or number is
                    ' strictly above the stored threshold.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN ( ")
                    .Append("							SELECT	StateStepId")
                    .Append("							FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("							WHERE	Deleted = 0x0 ")
                    .Append("									AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId ")
                    .Append("									AND Code = @Code ")
                    .Append("							) ")
                    .Append("		AND Field = @Field ")
                    .Append("		AND (@ThresholdDateValue > ThresholdDateValue OR @ThresholdNumericValue > ThresholdNumericValue ) ")
                    .Append("		AND Condition = 'GRT' ")

                    .Append("UNION ")
                    ' LTE branch: inclusive form of LES. An incoming 10 against a threshold of 10
                    ' matches here but not under LES.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN (")
                    .Append("							SELECT	StateStepId ")
                    .Append("							FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("							WHERE	Deleted = 0x0")
                    .Append("									AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId  ")
                    .Append("									AND Code = @Code  ")
                    .Append("							) ")
                    .Append("		AND Field = @Field  ")
                    .Append("		AND (@ThresholdDateValue <= ThresholdDateValue OR @ThresholdNumericValue <= ThresholdNumericValue) ")
                    .Append("		AND Condition = 'LTE' ")

                    .Append("UNION ")
                    ' GTE branch: inclusive form of GRT, so equal values also match.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN ( ")
                    .Append("							SELECT	StateStepId ")
                    .Append("							FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("							WHERE	Deleted = 0x0 ")
                    .Append("									AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId  ")
                    .Append("									AND Code = @Code  ")
                    .Append("							)")
                    .Append("		AND Field = @Field ")
                    .Append("		AND (@ThresholdDateValue >= ThresholdDateValue OR @ThresholdNumericValue >= ThresholdNumericValue) ")
                    .Append("		AND Condition = 'GTE' ")

                    .Append("UNION ")
                    ' BTN branch: BETWEEN includes both ends. A stored range of 1 to 5 matches
                    ' incoming 1, 3 and 5, but not 6; a null end bound on the row leaves that
                    ' type's test unknown.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN ( ")
                    .Append("							SELECT	StateStepId ")
                    .Append("							FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("							WHERE	Deleted = 0x0 ")
                    .Append("									AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId ")
                    .Append("									AND Code = @Code ")
                    .Append("							)")
                    .Append("		AND Field = @Field ")
                    .Append("		AND (")
                    .Append("				@ThresholdDateValue BETWEEN FromDateValue AND ToDateValue ")
                    .Append("				OR ")
                    .Append("				@ThresholdNumericValue BETWEEN FromNumericValue AND ToNumericValue ")
                    .Append("			) ")
                    .Append("		AND Condition = 'BTN' ")

                    .Append("UNION ")

                    ' CompareType 1 "any change" rules: a row whose own from and to values are
                    ' empty for its FieldType fires when the incoming from value differs from the
                    ' incoming to value. The branches pair FieldType 1 with code columns, 2 with
                    ' text, 3 with numeric and 4 with date.
                    .Append("SELECT	TransitionId ")
                    .Append("		, Sequence ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId in ( ")
                    .Append("								SELECT	StateStepId ")
                    .Append("								FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("								WHERE	Deleted = 0x0 ")
                    .Append("										AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId ")
                    .Append("										and Code = @Code ")
                    .Append("							) ")
                    .Append("		AND Field = @Field ")
                    .Append("		AND CompareType = 1 ")
                    .Append("		AND (")
                    .Append("				(")
                    .Append("					FromCodeValue is null and ToCodeValue is null and FieldType=1")
                    ' ISNULL maps a null on either side to the same placeholder, so null to null
                    ' counts as unchanged while null to a value, or value to value, counts as a
                    ' change.
                    .Append("					and ISNULL(@FromCodeValue,'{00000000-0000-0000-0000-000000000000}') != ISNULL(@ThresholdCodeValue,'{00000000-0000-0000-0000-000000000000}') ")
                    .Append("				) ")

                    .Append("				OR ")

                    .Append("				(")
                    ' For text the stored "any change" marker is a single space in both columns
                    ' rather than null. If either incoming text is null, != is unknown and the
                    ' branch does not fire.
                    .Append("					FromTextValue = ' ' and ToTextValue = ' ' and FieldType = 2")
                    .Append("					and @FromTextValue != @ThresholdTextValue  ")
                    .Append("				) ")
                    .Append("				OR ")
                    .Append("				(")
                    .Append("					FromNumericValue is null ")
                    .Append("					and ToNumericValue is null ")
                    ' Null and 0 count as the same number here. From 5 to null: the first clause
                    ' gives 5 != 0 and matches. Null to 0, 0 to null and 3 to 3 fail all three
                    ' clauses, so they are not a change.
                    .Append("					and (")
                    .Append("							(")
                    .Append("								@FromNumericValue is not null ")
                    .Append("								and @FromNumericValue <> 0 ")
                    .Append("								and @FromNumericValue != isnull(@ThresholdNumericValue,0)")
                    .Append("							)")
                    .Append("							or ")
                    .Append("							(")
                    .Append("								@ThresholdNumericValue is not null ")
                    .Append("								and  @ThresholdNumericValue <> 0 ")
                    .Append("								and isnull(@FromNumericValue,0) != @ThresholdNumericValue")
                    .Append("							)")
                    .Append("							or ")
                    .Append("							(")
                    .Append("								@FromNumericValue is not null ")
                    .Append("								and @ThresholdNumericValue is not null ")
                    .Append("								and @FromNumericValue != @ThresholdNumericValue")
                    .Append("							)")
                    .Append("						) ")
                    .Append("					and FieldType = 3")
                    .Append("				) ")
                    .Append("				OR ")
                    .Append("				(")
                    .Append("					FromDateValue is null  and ToDateValue is null and FieldType=4")
                    ' Dates follow the code pattern, with a fixed date standing in for null on
                    ' both sides so that two nulls compare equal.
                    .Append("					and ISNULL(@FromDateValue,convert(datetime,'1900-01-01')) != ISNULL(@ThresholdDateValue,convert(datetime,'1900-01-01')) ")
                    .Append("				)")
                    .Append("			) ")

                    .Append("UNION ")
                    ' Rows with no Field match on the step alone, regardless of Condition or any
                    ' incoming value, so such a row applies to every call for that step.
                    .Append("SELECT	TransitionId ")
                    .Append("		, SEQUENCE ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId IN ( ")
                    .Append("							SELECT	StateStepId ")
                    .Append("							FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("							WHERE	Deleted = 0x0 ")
                    .Append("									AND WorkflowStateDefinitionId = @WorkflowStateDefinitionId ")
                    .Append("									AND Code = @Code ")
                    .Append("							) ")
                    .Append("		AND Field IS NULL ")


                    .Append("UNION ")
                    ' Exact from-to rules: the stored from and to values must equal the incoming
                    ' from and to values, and those must differ. A stored numeric 1 to 2 matches
                    ' incoming 1 to 2, but not 2 to 1 or 1 to 1.
                    .Append("SELECT	TransitionId ")
                    .Append("		, Sequence ")
                    .Append("FROM	WorkflowAutoTransitionConfig WITH (NOLOCK) ")
                    .Append("WHERE	Deleted = 0x0 ")
                    .Append("		AND StateStepId in ( ")
                    .Append("							SELECT	StateStepId ")
                    .Append("							FROM	WorkflowStateStep WITH (NOLOCK) ")
                    .Append("							WHERE	Deleted = 0x0 ")
                    .Append("									AND WorkflowStateDefinitionId=@WorkflowStateDefinitionId  ")
                    .Append("									and Code=@Code ")
                    .Append("							) ")
                    .Append("		AND Field=@Field ")
                    .Append("		AND CompareType=1 ")
                    .Append("		AND (")
                    .Append("				(")
                    .Append("					FromCodeValue=@FromCodeValue ")
                    .Append("					AND ToCodeValue=@ThresholdCodeValue ")
                    .Append("					AND @FromCodeValue != @ThresholdCodeValue  ")
                    .Append("					AND FieldType=1")
                    .Append("				) ")
                    .Append("				OR ")
                    .Append("				(")
                    .Append("					FromTextValue = @FromTextValue ")
                    .Append("					AND ToTextValue = @ThresholdTextValue ")
                    .Append("					AND @FromTextValue != @ThresholdTextValue ")
                    .Append("					AND FieldType=2")
                    .Append("				) ")
                    .Append("				OR ")
                    .Append("				(")
                    .Append("					FromDateValue = @FromDateValue ")
                    .Append("					AND ToDateValue = @ThresholdDateValue  ")
                    .Append("					AND @FromDateValue != @ThresholdDateValue  ")
                    .Append("					AND FieldType=4")
                    .Append("				) ")
                    .Append("				OR ")
                    .Append("				(")
                    .Append("					FromNumericValue = @FromNumericValue ")
                    .Append("					AND ToNumericValue = @ThresholdNumericValue  ")
                    .Append("					AND @FromNumericValue != @ThresholdNumericValue  ")
                    .Append("					AND FieldType=3")
                    .Append("				)")
                    .Append("			)")

                    ' ORDER BY applies to the whole union, so the lowest Sequence comes first;
                    ' reading a scalar takes that first row's TransitionId, so the lowest-sequence
                    ' match wins.
                    .Append("ORDER BY Sequence")

                End With

                ' Parameters are bound by name, and the SQL reuses each one in many branches. The
                ' definition id string is converted with GetGUID before binding.
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, sStateCode))
                ' Field comes from column ordinal 3 of the reader's current row, so the reader
                ' must already be on a row. GetString expects a non-null value there.
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@Field", DbType.String, oReader.GetString(3)))
                ' The threshold parameters come from the reader's To columns and the @From
                ' parameters from its From columns. GetValue passes a null column as DBNull, which
                ' the IS NULL and ISNULL tests above rely on.
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@ThresholdCodeValue", DbType.Guid, oReader.GetValue(COL_TOCODEVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@ThresholdTextValue", DbType.String, oReader.GetValue(COL_TOTEXTVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@ThresholdDateValue", DbType.Date, oReader.GetValue(COL_TODATEVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@ThresholdNumericValue", DbType.Decimal, oReader.GetValue(COL_TONUMERICVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@FromNumericValue", DbType.Decimal, oReader.GetValue(COL_FROMNUMERICVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@FromDateValue", DbType.Date, oReader.GetValue(COL_FROMDATEVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@FromCodeValue", DbType.Guid, oReader.GetValue(COL_FROMCODEVALUE)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@FromTextValue", DbType.String, oReader.GetValue(COL_FROMTEXTVALUE)))

                ' One round trip evaluates every condition type; only a single scalar comes back,
                ' not the full list of matches.
                oRet = oDB.ExecuteScalar(oSQL.ToString(), oParams, CommandType.Text, iCommandTimeOut)
                oParams.Clear()

                ' The connection is released as soon as the scalar is read and set to Nothing, so
                ' the check in Finally skips a second release. If an earlier step throws, Finally
                ' does the release instead.
                If oDB IsNot Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

                ' oRet is Nothing when no branch matched; the function then falls through and
                ' returns an empty string.
                If oRet IsNot Nothing Then

                    GetAutomaticTransition = oRet.ToString()
                    ' Exit Function still runs the Finally block before returning.
                    Exit Function

                End If

                GetAutomaticTransition = String.Empty

            Catch ex As Exception

                ' Callers receive a plain Exception with the original message and the original's
                ' own InnerException. The caught exception's type and stack trace are not carried
                ' along.
                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not oDB Is Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

            End Try

        End Function

        ''' <summary>
        ''' To get the from state id
        ''' </summary>
        ''' <remarks>true id for from state id</remarks>
        Private Function GetFromStateId(ByVal sTransitionId As String) As String

            ' Reads the transition's FromStateId straight from WorkflowStateTransition, with no
            ' Deleted filter. Returns its text form, or an empty string when no row exists.
            Dim oSQL As New StringBuilder
            Dim oRet As Object
            Dim oDB As CommonServices.DataAccess.DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sFromStateId As String = String.Empty

            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDB = New CommonServices.DataAccess.DBAccess
                Else
                    oDB = New CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' The single ? placeholder is positional and takes the one parameter in oParams,
                ' whatever name that parameter carries.
                oSQL.Append("Select FromStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=?")

                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(sTransitionId)))

                oRet = oDB.ExecuteScalar(oSQL.ToString(), oParams, CommandType.Text, iCommandTimeOut)
                oParams.Clear()

                ' A missing row leaves sFromStateId at its empty default instead of raising an
                ' error.
                If oRet IsNot Nothing Then
                    sFromStateId = oRet.ToString()
                End If

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not oDB Is Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

            End Try

            ' Returning after the Try block means a database error propagates from Catch, and this
            ' line is reached only on success.
            Return sFromStateId

        End Function
        ''' <summary>
        ''' To get from state
        ''' </summary>
        ''' <remarks>not used for now code is changed to id</remarks>
        Private Function GetFromState(ByVal sTransitionId As String) As String
            ' Resolves a transition to the Code of its from step through a nested IN subquery, so
            ' the result is a state code rather than an id.
            Dim oSQL As New StringBuilder
            Dim oRet As Object
            Dim oDB As CommonServices.DataAccess.DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sFromState As String = String.Empty

            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDB = New CommonServices.DataAccess.DBAccess
                Else
                    oDB = New CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' Neither the outer nor the inner query filters on Deleted, and if several rows
                ' came back, only the first would reach the scalar result.
                oSQL.Append("SELECT Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId in(")
                oSQL.Append("Select FromStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=?)")

                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(sTransitionId)))

                oRet = oDB.ExecuteScalar(oSQL.ToString(), oParams, CommandType.Text, iCommandTimeOut)
                oParams.Clear()

                If oRet IsNot Nothing Then
                    sFromState = oRet.ToString()
                End If

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not oDB Is Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

            End Try

            Return sFromState

        End Function
        ''' <summary>
        ''' Get the state name by transition id
        ''' </summary>
        ''' <remarks> transition id</remarks>
        Private Function GetEndState(ByVal sTransitionId As String) As String

            ' Same shape as GetFromState, but follows ToStateId, so it returns the Code of the
            ' step the transition leads to.
            Dim oSQL As New StringBuilder
            Dim oRet As Object
            Dim oDB As CommonServices.DataAccess.DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sEndState As String = String.Empty

            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDB = New CommonServices.DataAccess.DBAccess
                Else
                    oDB = New CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                oSQL.Append("SELECT Code FROM WorkflowStateStep  WITH (NOLOCK) WHERE StateStepId in(")
                oSQL.Append("Select ToStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=?)")

                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(sTransitionId)))

                oRet = oDB.ExecuteScalar(oSQL.ToString(), oParams, CommandType.Text, iCommandTimeOut)
                oParams.Clear()

                ' An unknown transition id gives an empty string, so callers cannot tell no match
                ' from an empty code.
                If oRet IsNot Nothing Then
                    sEndState = oRet.ToString()
                End If

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not oDB Is Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

            End Try

            Return sEndState

        End Function
        ''' <summary>
        ''' To get end state id
        ''' </summary>
        ''' <remarks>transition id</remarks>
        Private Function GetEndStateId(ByVal sTransitionId As String) As String
            ' Returns the raw ToStateId of the transition as text, with no lookup in
            ' WorkflowStateStep. This is the id counterpart of GetEndState.
            Dim oSQL As New StringBuilder
            Dim oRet As Object
            Dim oDB As CommonServices.DataAccess.DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sEndState As String = String.Empty

            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDB = New CommonServices.DataAccess.DBAccess
                Else
                    oDB = New CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                ' As in GetFromStateId, the single positional placeholder is filled from the one
                ' parameter in the list.
                oSQL.Append("Select ToStateId FROM WorkflowStateTransition  WITH (NOLOCK) WHERE TransitionId=?")

                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@TransitionId", DbType.Guid, CommonServices.Utility.GetGUID(sTransitionId)))

                oRet = oDB.ExecuteScalar(oSQL.ToString(), oParams, CommandType.Text, iCommandTimeOut)
                oParams.Clear()

                If oRet IsNot Nothing Then
                    sEndState = oRet.ToString()
                End If

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not oDB Is Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

            End Try

            Return sEndState

        End Function
        ''' <summary>
        ''' To get state id
        ''' </summary>
        ''' <remarks>worklfow and code</remarks>
        Private Function GetStateId(ByVal sWorkflowStateDefinitionId As String, ByVal sCode As String) As String
            ' Works in the opposite direction from the transition helpers: it maps a definition id
            ' plus a state code to a StateStepId. Like the step subquery in
            ' GetAutomaticTransition, it skips rows whose Deleted flag is not 0.
            Dim oSQL As New StringBuilder
            Dim oRet As Object
            Dim oDB As CommonServices.DataAccess.DBAccess = Nothing
            Dim oParams As New ArrayList()
            Dim sStateId As String = String.Empty

            Try

                If String.Compare(sConnString, String.Empty) = 0 Then
                    oDB = New CommonServices.DataAccess.DBAccess
                Else
                    oDB = New CommonServices.DataAccess.DBAccess(sConnString, sProviderString)
                End If

                oSQL.Append("SELECT StateStepId FROM WorkflowStateStep  WITH (NOLOCK) WHERE WorkflowStateDefinitionId=? and Code=? and Deleted=0")

                ' The two ? placeholders are positional, so the definition id parameter must stay
                ' ahead of the code parameter in the list; swapping the Add calls would swap the
                ' bindings.
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@WorkflowStateDefinitionId", DbType.Guid, CommonServices.Utility.GetGUID(sWorkflowStateDefinitionId)))
                oParams.Add(New CommonServices.DataAccess.CPDBParameter("@Code", DbType.String, sCode))
                oRet = oDB.ExecuteScalar(oSQL.ToString(), oParams, CommandType.Text, iCommandTimeOut)
                oParams.Clear()

                If oRet IsNot Nothing Then
                    sStateId = oRet.ToString()
                End If

            Catch ex As Exception

                Throw New Exception(ex.Message, ex.InnerException)

            Finally

                If Not oDB Is Nothing Then

                    oDB.ReleaseObjects()
                    oDB = Nothing

                End If

            End Try

            ' An empty string here means no non-deleted step has that code in the definition.
            Return sStateId

        End Function

    End Class

End Namespace
