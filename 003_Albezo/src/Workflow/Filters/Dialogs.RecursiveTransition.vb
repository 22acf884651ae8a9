' Picks the next automatic workflow transition for an entity at a given state step. It compares
' the thresholds stored in WorkflowAutoTransitionConfig with the entity's user-defined code, text,
' number and date values. A single UNION query covers every comparison condition plus rows with no
' field, ordered by Sequence, and its scalar result is taken as the chosen transition. When
' recursion is requested and the chosen transition has no process, the method moves to that
' transition's end state and searches again, excluding the transition just taken. The returned id
' is therefore the last transition reached along such a chain.
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.MemCache
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions
Imports WorkflowDefinitionTransitionConfigurationSet
Imports Csla


Namespace Workflow.Filters
Partial Public Class Dialogs

#Region " Work Flow Methods "

    ''' <summary>
    ''' Returns a TransitionId as a string. If no configured transition matches, it returns
    ''' sTransitionId unchanged, so a top-level caller gets back whatever it passed in. sStateCode
    ''' is used as the state step id and sEntityId as the entity id; both become Guid parameters.
    ''' sWorkflowStateDefinitionId only passes through to the recursive call.
    ''' </summary>
    Private Function GetAutomaticTransition(sWorkflowStateDefinitionId As String, sStateCode As String, sEntityId As String, bRecurse As Boolean, sTransitionId As String, Optional sEntity As String = "") As String


        Dim sb As New StringBuilder
        Dim objNextTransitionId As Object
        ' Holds either nothing or the extra WHERE fragment that drops the transition the caller
        ' came from. It is appended to every UNION branch, so one exclusion applies to the whole
        ' query.
        Dim sExcludeTransitionId As String = String.Empty
        ' Tracks whether the fragment was added, so @TransitionId is only declared when the SQL
        ' actually references it.
        Dim bExcludeTransitionId As Boolean = False
        Dim oDBAccess As DBAccess = Nothing
        Dim aQParams As New ArrayList
        ' Chooses which entity-specific fragment GetQueryForNotCondition adds to the NEQ branches;
        ' it is only set for the "Request" and "Opportunity" cases below.
        Dim sEntityTemp As Entity

        Try
            ' An empty class-level connection string falls back to DBAccess's parameterless
            ' constructor; otherwise the class's connection and provider strings are used.
            If String.Compare(sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess
            Else
                oDBAccess = New DBAccess(sConnString, sProviderString)
            End If

            ' A non-empty incoming transition id means this call continues a chain, so that
            ' transition must not be picked again from the new state.
            If sTransitionId.Length > 0 Then
                sExcludeTransitionId = " AND wat.TransitionId!=@TransitionId "
                bExcludeTransitionId = True
            End If


            ' The entity name comparison ignores case. A request is further split into planning
            ' and ordinary requests using IsPlanningRequest on the entity id.
            If String.Compare(sEntity, "Request", True) = 0 Then

                If (IsPlanningRequest(sEntityId)) Then
                    sEntityTemp = Entity.PlanningRequest
                Else
                    sEntityTemp = Entity.Request
                End If

            ElseIf String.Compare(sEntity, "Opportunity", True) = 0 Then
                sEntityTemp = Entity.Opportunity
            End If

            ' Every branch below returns (TransitionId, SEQUENCE) for rows of the current state
            ' step that are not flagged deleted, and each branch handles one Condition/value-type
            ' pair. UNION merges the branches and drops duplicate pairs, so a transition matched
            ' by several branches appears once.
            With sb
                ' EQL on codes: the entity must have a UDFCode row for the configured Field whose
                ' value equals ThresholdCodeValue.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFCode udf WITH (NOLOCK) ")
                .Append("	    ON udf.UDFCode = wat.ThresholdCodeValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")


                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'EQL' ")
                .Append("	  AND wat.ThresholdCodeValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")


                ' EQL on free text, matched by exact equality between UDFText and
                ' ThresholdTextValue.
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFText udf WITH (NOLOCK) ON udf.UDFText = wat.ThresholdTextValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdTextValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")


                ' EQL on numbers, e.g. threshold 5 matches only an entity value of exactly 5 for
                ' that Field.
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber = wat.ThresholdNumericValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")


                ' EQL on dates, compared with the database's equality on the stored date values.
                .Append("SELECT	wat.TransitionId ")
                .Append("		, wat.SEQUENCE ")
                .Append("FROM	WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("		JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate = wat.ThresholdDateValue ")
                .Append("			AND wat.Field = udf.ItemName ")
                .Append("			AND udf.EntityId = @EntityId ")
                .Append("WHERE	wat.StateStepId = @StateStepId ")
                .Append("		AND wat.Deleted = 0x0 ")
                .Append("		AND wat.Condition = 'EQL' ")
                .Append("		AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' NEQ on codes: the LEFT JOIN keeps the config row even when the entity has no
                ' value for Field. NOT EXISTS then passes unless the entity holds a matching code.
                ' If no UDF row joined, udf.ItemName is NULL and the correlated test can never
                ' match, so an entity lacking the field also qualifies.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  LEFT JOIN UDFCode udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'NEQ' ")
                .Append("	  AND NOT EXISTS (SELECT UDFCode ")
                .Append("				   FROM   UDFCode udf1 WITH (NOLOCK) ")
                .Append("				   WHERE  udf1.EntityId = @EntityId ")
                .Append("						AND udf1.ItemName = udf.ItemName ")
                .Append("						AND udf1.UDFCode = wat.ThresholdCodeValue) ")
                .Append("	  AND wat.ThresholdCodeValue IS NOT NULL ")
                ' Adds the entity-kind-specific fragment chosen by sEntityTemp to this NEQ branch;
                ' the same call is repeated in each NEQ branch.
                .Append(GetQueryForNotCondition(sEntityTemp))
                .Append(sExcludeTransitionId)


                .Append("UNION ")

                ' NEQ on text follows the same LEFT JOIN plus NOT EXISTS pattern as the code
                ' branch, comparing UDFText with ThresholdTextValue.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  LEFT JOIN UDFText udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'NEQ' ")
                .Append("	  AND NOT EXISTS (SELECT 1 ")
                .Append("				   FROM   UDFText udf1 WITH (NOLOCK) ")
                .Append("				   WHERE  udf1.EntityId = @EntityId ")
                .Append("						AND udf1.ItemName = udf.ItemName ")
                .Append("						AND udf1.UDFText = wat.ThresholdTextValue) ")
                .Append("	  AND wat.ThresholdTextValue IS NOT NULL ")
                .Append(GetQueryForNotCondition(sEntityTemp))
                .Append(sExcludeTransitionId)

                .Append("UNION ")


                ' NEQ on numbers: e.g. threshold 5 passes for an entity value of 7 or for no
                ' value, and fails for 5.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  LEFT JOIN UDFNumber udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'NEQ' ")
                .Append("	  AND NOT EXISTS (SELECT 1 ")
                .Append("				   FROM   UDFNumber udf1 WITH (NOLOCK) ")
                .Append("				   WHERE  udf1.EntityId = @EntityId ")
                .Append("						AND udf1.ItemName = udf.ItemName ")
                .Append("						AND udf1.UDFNumber = wat.ThresholdNumericValue) ")
                .Append("	  AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(GetQueryForNotCondition(sEntityTemp))
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' NEQ on dates, the same pattern against ThresholdDateValue.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  LEFT JOIN UDFDate udf WITH (NOLOCK) ON wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'NEQ' ")
                .Append("	  AND NOT EXISTS (SELECT 1 ")
                .Append("				   FROM   UDFDate udf1 WITH (NOLOCK) ")
                .Append("				   WHERE  udf1.EntityId = @EntityId ")
                .Append("						AND udf1.ItemName = udf.ItemName ")
                .Append("						AND udf1.UDFDate = wat.ThresholdDateValue) ")
                .Append("	  AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(GetQueryForNotCondition(sEntityTemp))
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' LES is strictly less than the threshold, e.g. threshold 10 matches 9 but not 10.
                ' It exists only for numbers and dates, and the same holds for LTE, GRT and GTE
                ' below.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber < wat.ThresholdNumericValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'LES' ")
                .Append("	  AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate < wat.ThresholdDateValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'LES' ")
                .Append("	  AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sExcludeTransitionId)


                .Append("UNION ")

                ' LTE is inclusive, so threshold 10 matches both 9 and 10.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber <= wat.ThresholdNumericValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'LTE' ")
                .Append("	  AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate <= wat.ThresholdDateValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'LTE' ")
                .Append("	  AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' GRT is strictly greater, e.g. threshold 10 matches 11 but not 10.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber > wat.ThresholdNumericValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'GRT' ")
                .Append("	  AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate > wat.ThresholdDateValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'GRT' ")
                .Append("	  AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' GTE is inclusive of the threshold value.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFNumber udf WITH (NOLOCK) ON udf.UDFNumber >= wat.ThresholdNumericValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'GTE' ")
                .Append("	  AND wat.ThresholdNumericValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFDate udf WITH (NOLOCK) ON udf.UDFDate >= wat.ThresholdDateValue ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'GTE' ")
                .Append("	  AND wat.ThresholdDateValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' BTN uses SQL BETWEEN, which includes both ends. With From 10 and To 20, the
                ' values 10, 15 and 20 all match and 21 does not. Both bounds must be non-null for
                ' the row to be considered.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFNumber udf WITH (NOLOCK) ON (udf.UDFNumber BETWEEN wat.FromNumericValue AND wat.ToNumericValue) ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'BTN' ")
                .Append("	  AND wat.FromNumericValue IS NOT NULL ")
                .Append("	  AND wat.ToNumericValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' BTN on dates, inclusive of FromDateValue and ToDateValue in the same way.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFDate udf WITH (NOLOCK) ON (udf.UDFDate BETWEEN wat.FromDateValue AND wat.ToDateValue) ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'BTN' ")
                .Append("	  AND wat.FromDateValue IS NOT NULL ")
                .Append("	  AND wat.ToDateValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' Config rows with no Field qualify whatever the entity's values are and without
                ' checking Condition. They still take part in the Sequence ordering and the
                ' exclusion.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("WHERE  Field IS NULL ")
                .Append("	  AND wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append(sExcludeTransitionId)

                .Append("UNION ")

                ' LIK is a contains test: threshold 'ab' gives the pattern '%#ab%', which matches
                ' any text with 'ab' inside. The '#' escape applies to the single character after
                ' it.
                .Append("SELECT wat.TransitionId ")
                .Append("	  , wat.SEQUENCE ")
                .Append("FROM   WorkflowAutoTransitionConfig wat WITH (NOLOCK) ")
                .Append("	  JOIN UDFText udf WITH (NOLOCK)  ON udf.UDFText LIKE '%#' + wat.ThresholdTextValue + '%' ESCAPE '#' ")
                .Append("		  AND wat.Field = udf.ItemName ")
                .Append("		  AND udf.EntityId = @EntityId ")
                .Append("WHERE  wat.StateStepId = @StateStepId ")
                .Append("	  AND wat.Deleted = 0x0 ")
                .Append("	  AND wat.Condition = 'LIK' ")
                .Append("	  AND wat.ThresholdTextValue IS NOT NULL ")
                .Append(sExcludeTransitionId)

                ' The ORDER BY applies to the whole UNION result, so with the usual scalar
                ' behaviour the matching row with the lowest Sequence supplies the returned
                ' TransitionId.
                .Append("ORDER BY Sequence")
            End With

            ' Both ids are converted with Utility.GetGUID and passed as Guid parameters, matching
            ' the uniqueidentifier comparisons in every branch.
            aQParams.Add(New CPDBParameter("@EntityId", DbType.Guid, Utility.GetGUID(sEntityId)))
            aQParams.Add(New CPDBParameter("@StateStepId", DbType.Guid, Utility.GetGUID(sStateCode)))

            ' @TransitionId is declared only together with the exclusion fragment; adding it
            ' without the fragment, or the fragment without it, would make the SQL and parameter
            ' list disagree.
            If (bExcludeTransitionId) Then
                aQParams.Add(New CPDBParameter("@TransitionId", DbType.Guid, Utility.GetGUID(sTransitionId)))
            End If

            ' Only a single value is read back, so Sequence serves solely for ordering and is not
            ' returned.
            objNextTransitionId = oDBAccess.ExecuteScalar(sb.ToString, aQParams, CommandType.Text, iCommandTimeOut)

            ' The connection object is released right after the query, before any recursive call
            ' opens its own. Setting it to Nothing keeps the Finally block from releasing it a
            ' second time.
            If oDBAccess IsNot Nothing Then : oDBAccess.ReleaseObjects() : oDBAccess = Nothing : End If

            ' A Nothing result means no branch matched, and control falls through to returning the
            ' incoming transition id.
            If objNextTransitionId IsNot Nothing Then
                If bRecurse Then

                    ' Recursion continues only while the found transition has no process. The next
                    ' call searches from that transition's end state and passes the found id as
                    ' the one to exclude. Example: T1 is found with no process and ends in S2. The
                    ' search from S2 excludes T1 and finds T2; if T2 has a process, T2 is
                    ' returned. If S2 matches nothing, that deeper call returns T1.
                    If (Not HasProcess(objNextTransitionId.ToString)) Then
                        Return GetAutomaticTransition(sWorkflowStateDefinitionId, GetEndStateId(objNextTransitionId.ToString), sEntityId, True, objNextTransitionId.ToString, sEntity)
                    End If
                    ' A transition that has a process ends the chain and is returned as is.
                    Return objNextTransitionId.ToString()
                End If
                ' With recursion off, the first match is returned without checking for a process.
                Return objNextTransitionId.ToString()
            End If

            ' In a recursive call this is the previous step's transition, so the chain's last
            ' reachable transition is what reaches the top-level caller.
            Return sTransitionId

        Catch ex As Exception

            ' Callers receive a plain Exception carrying the original message and the original's
            ' inner exception, rather than the caught exception object itself.
            Throw New Exception(ex.Message, ex.InnerException)

        Finally
            ' Runs on both success and failure paths. After the early release above the variable
            ' is already Nothing, so this only acts when an exception occurred before that point.
            If oDBAccess IsNot Nothing Then : oDBAccess.ReleaseObjects() : oDBAccess = Nothing : End If

        End Try

    End Function

#End Region

End Class
End Namespace
