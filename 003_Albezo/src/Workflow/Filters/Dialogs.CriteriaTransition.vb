' Picks the automatic workflow transition for a state by asking the database which configured
' criteria the entity's user-defined field values satisfy. The single function builds one large
' UNION query, with one branch per pairing of comparison code (EQL, NEQ, LES, LTE, GRT, GTE, BTN,
' LIK) and UDF value table, plus one branch for criteria with no field. It binds the entity, the
' state and an optional transition to exclude as parameters, runs the query as a scalar and
' returns the first TransitionId in Sequence order. It relies on connection settings, a command
' timeout and the helpers IsPlanningRequest and GetQueryForNotCondition held elsewhere in the
' Dialogs partial class.
Imports System.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.Filters
Partial Public Class Dialogs


#Region "Class Variables"
#End Region

#Region "Get Automatic Transition for a State from Criteria Configuration Table"

    ''' <summary>
    ''' Returns the TransitionId of the lowest-Sequence configuration row for the state whose
    ''' criterion the entity meets, or String.Empty when no row matches. sStateCode is bound as the
    ''' StateStepId, sTransitionId names a transition to leave out, and sEntity only affects the
    ''' extra clause added to the NEQ branches.
    ''' </summary>
    Private Function GetAutomaticTransition(ByVal sWorkflowStateDefinitionId As String, ByVal sStateCode As String, ByVal sEntityId As String, Optional ByVal sTransitionId As String = "", Optional ByVal sEntity As String = "") As String
        Dim sSQLStmt As New StringBuilder
        ' Defaults to a single space so that appending it after every branch leaves valid SQL when
        ' no transition is excluded.
        Dim sAnd As String = " "
        Dim oReturnValue As Object
        ' Set only when sAnd references @TransitionId, so the parameter is added exactly when the
        ' SQL needs it.
        Dim bTransitionId As Boolean = False
        Dim oDB As DBAccess = Nothing
        Dim oParams As New ArrayList
        ' Keeps the enum's default value when sEntity is neither "Request" nor "Opportunity", and
        ' that value is still passed to GetQueryForNotCondition.
        Dim EnumEntity As Entity

        Try
            ' An empty connection string selects the parameterless DBAccess constructor; otherwise
            ' the class's connection and provider strings are used.
            If (String.Compare(sConnString, String.Empty) = 0) Then
                oDB = New DBAccess
            Else
                oDB = New DBAccess(sConnString, sProviderString)
            End If


            ' The optional default "" means no exclusion; callers must pass a string rather than
            ' Nothing, because Length is read directly.
            If sTransitionId.Length > 0 Then
                ' Appended after each branch's WHERE clause, so the exclusion applies to every
                ' UNION branch and not only to the last one.
                sAnd = " AND wat.TransitionId != @TransitionId "
                bTransitionId = True
            End If

            ' The third argument makes the comparison case-insensitive, so "request" and "REQUEST"
            ' both take this path, and a Request is split further by IsPlanningRequest.
            If String.Compare(sEntity, "Request", True) = 0 Then ' If the call is for a Planning Request, change Enum to planning request
                If IsPlanningRequest(sEntityId) Then
                    EnumEntity = Entity.PlanningRequest
                Else
                    EnumEntity = Entity.Request
                End If
            ElseIf String.Compare(sEntity, "Opportunity", True) = 0 Then
                EnumEntity = Entity.Opportunity
            End If

            ' Each branch selects TransitionId and SEQUENCE from WorkflowAutoTransitionConfig for
            ' @StateStepId, skips deleted rows, and matches one Condition code against one UDF
            ' table through Field = ItemName for @EntityId.
            With sSQLStmt
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' The inner join means EQL matches only when the entity has a UDFCode row for the
                ' field whose value equals the threshold; an entity with no value for the field
                ' does not match.
                .Append("		JOIN UDFCode udf WITH (NOLOCK) ON udf.UDFCode = wat.ThresholdCodeValue ")
                .Append("			AND wat.Field = udf.ItemName AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                ' Deleted is compared with the binary literal 0x0, so only rows not marked deleted
                ' take part.
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdCodeValue IS NOT NULL ")
                ' Each branch gets its own copy of the optional exclusion filter.
                .Append(sAnd)
                ' UNION drops duplicate (TransitionId, SEQUENCE) pairs, so a transition matched by
                ' several branches or by several UDF rows appears once.
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFText udf WITH (NOLOCK) ON udf.UDFText = wat.ThresholdTextValue ")
                .Append("			AND wat.Field = udf.ItemName AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdTextValue IS NOT NULL ")
                .Append(sAnd)
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber = wat.ThresholdNumericValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sAnd)
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                ' This fragment has no trailing space, but the next one starts with tabs, so the
                ' tokens stay separated. Every fragment here begins with whitespace for this
                ' reason.
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK)")
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate = wat.ThresholdDateValue ")
                .Append("			AND wat.Field = udf.ItemName  AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sAnd)

                ' Conditions where the UDF is NOT the configured value
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' For NEQ, the LEFT JOIN keeps configuration rows even when the entity has no
                ' value for the field. In that case udf.ItemName is NULL, the subquery's ItemName
                ' equality cannot be true, NOT EXISTS succeeds, and a missing value counts as "not
                ' equal".
                .Append("		LEFT JOIN UDFCode udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'NEQ' ")
                ' Example: threshold 'A'. If the entity's code is 'B', or it has no code, the row
                ' qualifies; if it has 'A', the row is dropped.
                .Append("		AND NOT EXISTS ( ")
                .Append("						SELECT 	UDFCode ")
                .Append("						FROM   	UDFCode udf1 WITH (NOLOCK) ")
                .Append("						WHERE  	udf1.EntityId = @EntityId ")
                .Append("								AND udf1.ItemName = udf.ItemName ")
                .Append("								AND udf1.UDFCode = wat.ThresholdCodeValue ")
                .Append("						) ")
                .Append("		AND wat.ThresholdCodeValue IS NOT NULL ")
                ' Adds an entity-specific fragment chosen by EnumEntity inside this branch's WHERE
                ' clause. Its text must fit between the preceding condition and sAnd, and the same
                ' call is repeated for all four NEQ branches.
                .Append(GetQueryForNotCondition(EnumEntity))
                .Append(sAnd)
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		LEFT JOIN UDFText udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'NEQ' ")
                .Append("		AND NOT EXISTS ( ")
                .Append("							SELECT 	TOP 1 1 ")
                .Append("							FROM   	UDFText udf1 WITH (NOLOCK) ")
                .Append("							WHERE  	udf1.EntityId = @EntityId ")
                .Append("									AND udf1.ItemName = udf.ItemName ")
                .Append("									AND udf1.UDFText = wat.ThresholdTextValue ")
                .Append("						) ")
                .Append("		AND wat.ThresholdTextValue IS NOT NULL ")
                .Append(GetQueryForNotCondition(EnumEntity))
                .Append(sAnd)
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		LEFT JOIN UDFNumber udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'NEQ' ")
                .Append("		AND NOT EXISTS ( ")
                .Append("						SELECT 	TOP 1 1 ")
                .Append("						FROM   	UDFNumber udf1 WITH (NOLOCK) ")
                .Append("						WHERE  	udf1.EntityId = @EntityId ")
                .Append("								AND udf1.ItemName = udf.ItemName ")
                .Append("								AND udf1.UDFNumber = wat.ThresholdNumericValue ")
                .Append("						) ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                ' These two calls target the same builder as the surrounding With block, so they
                ' behave exactly like the .Append calls.
                sSQLStmt.Append(GetQueryForNotCondition(EnumEntity))
                sSQLStmt.Append(sAnd)
                .Append("UNION ")
                .Append("SELECT 	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM   	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		LEFT JOIN UDFDate udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE  	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'NEQ' ")
                .Append("		AND NOT EXISTS ( ")
                .Append("						SELECT 	TOP 1 1 ")
                .Append("						FROM   	UDFDate udf1 WITH (NOLOCK) ")
                .Append("						WHERE  	udf1.EntityId = @EntityId ")
                .Append("								AND udf1.ItemName = udf.ItemName ")
                .Append("								AND udf1.UDFDate = wat.ThresholdDateValue ")
                .Append("						) ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")

                ' Any changes to UDF Number comparision should also be copied to UDF Date comparision
                .Append(GetQueryForNotCondition(EnumEntity))
                .Append(sAnd)

                .Append("UNION ")
                ' Begin Less than condition for UDF Number
                ' when threshold value is greater than UDFNumber Value
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' LES is a strict comparison. With a threshold of 100, a field value of 80 matches
                ' and 100 does not.
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber < wat.ThresholdNumericValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'LES' ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")

                ' when threshold value is greater than UDFDate Value The clause where udf.UDFDate < wat.ThresholdDateValue
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' Dates use the same strict comparison. A value on the threshold date itself does
                ' not match unless the condition is LTE.
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate < wat.ThresholdDateValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'LES' ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                ' Begin Less Than Equal to condition for UDF Number
                ' when threshold value is greater than UDFNumber Value
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' LTE includes the threshold, so with 100 both 80 and 100 match. The next fragment
                ' has no trailing space but is still separated by the leading tabs that follow.
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber <= wat.ThresholdNumericValue ")
                .Append("			AND wat.Field = udf.ItemName")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'LTE' ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                ' when threshold value is greater than UDFDate Value The clause where udf.UDFDate <= wat.ThresholdDateValue
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate <= wat.ThresholdDateValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'LTE' ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                ' Begin Greater Than condition for UDF Number
                ' when threshold value is less than UDFNumber Value
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' GRT matches values strictly above the threshold. With 100, a value of 101
                ' matches and 100 does not.
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber > wat.ThresholdNumericValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'GRT' ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                '  when threshold value is less than UDFDate Value The clause where udf.UDFDate > wat.ThresholdDateValue
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate > wat.ThresholdDateValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'GRT' ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                ' Begin Greater Than Equal to condition for UDF Number
                ' when threshold value is less than or equal to UDFNumber Value
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' GTE includes the threshold, so with 100 both 100 and 150 match.
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber >= wat.ThresholdNumericValue  ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'GTE' ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sAnd)
                .Append("UNION ")

                '  when threshold value is less than or equal to UDFDate Value The clause where udf.UDFDate >= wat.ThresholdDateValue
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate >= wat.ThresholdDateValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'GTE' ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sAnd)


                .Append("UNION ")
                ' Begin Between condition for UDF Number
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' BETWEEN includes both ends. With From 10 and To 20, values 10, 15 and 20 match
                ' and 21 does not. If From is greater than To, nothing matches, and both bounds
                ' must be non-null.
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON (udf.UDFNumber BETWEEN wat.FromNumericValue AND wat.ToNumericValue) ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'BTN' ")
                .Append("		AND wat.FromNumericValue IS NOT NULL ")
                .Append("		AND wat.ToNumericValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                ' Begin Between condition for UDF Date
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' Dates follow the same inclusive range rule, using FromDateValue and ToDateValue.
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON (udf.UDFDate BETWEEN wat.FromDateValue AND wat.ToDateValue) ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'BTN' ")
                .Append("		AND wat.FromDateValue IS NOT NULL ")
                .Append("		AND wat.ToDateValue IS NOT NULL ")
                .Append(sAnd)

                .Append("UNION ")
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' Rows with no Field always qualify for the state, whatever their Condition, so
                ' they act as unconditional transitions ranked by Sequence with the rest. The
                ' unqualified Field resolves to wat because it is the only table in this branch.
                .Append("WHERE	Field IS NULL ")
                .Append("		AND wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append(sAnd)

                .Append("UNION ")
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                ' The pattern is '%#' + threshold + '%' with ESCAPE '#', so the threshold's first
                ' character is matched literally and the rest must appear anywhere in the text.
                ' Example: threshold 'abc' becomes '%#abc%' and matches 'xxabcyy'. A leading '%'
                ' or '_' in the threshold is taken literally, while later wildcard characters
                ' still act as wildcards.
                .Append("		JOIN UDFText udf WITH (NOLOCK) ON udf.UDFText LIKE '%#' + wat.ThresholdTextValue + '%' ESCAPE '#' ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'LIK' ")
                .Append("		AND wat.ThresholdTextValue IS NOT NULL ")
                .Append(sAnd)


                ' The ORDER BY applies to the whole UNION result, and only the first row is read.
                ' Example: T1 matched with Sequence 3 and T2 with Sequence 1 gives T2.
                .Append(" ORDER BY Sequence")


            End With

            ' Both named parameters are referenced in every branch and bound once. Each is typed
            ' as a Guid from the string passed in.
            oParams.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            oParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateCode)))
            ' Added only when sAnd put @TransitionId into the SQL, keeping the parameter list in
            ' step with the query text.
            If bTransitionId Then
                oParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(sTransitionId)))
            End If

            ' A scalar call returns only the first column of the first row, which is the
            ' TransitionId of the lowest Sequence.
            oReturnValue = oDB.ExecuteScalar(sSQLStmt.ToString(), oParams, CommandType.Text, Me.iCommandTimeOut)

            ' Releases the database object straight after the query and clears oDB, so the Finally
            ' block does not release it a second time on the success path.
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If

            ' A Nothing result is treated as "no matching transition" and becomes String.Empty for
            ' the caller.
            If Not oReturnValue Is Nothing Then
                Return oReturnValue.ToString()
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            ' The rethrown exception is a plain Exception that keeps the original message and
            ' inner exception. The original exception's type and stack trace are not passed on.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Covers the failure path: if building or running the query throws, the database
            ' object is still released here.
            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
                oDB = Nothing
            End If
        End Try
    End Function

#End Region

End Class
End Namespace
