' Builds and runs SQL that returns three kinds of data for building filter conditions: the fields
' that can be filtered for an entity, the comparison operands allowed for one of those fields, and
' the selectable values behind a field's lookup. The instance state picks the query. LookupId
' drives the value lookup, while Entity and BillingOfficeId drive the field and operand lists. A
' non-empty BillingOfficeId switches custom fields from title definitions to that office's
' engagement codes. Field rows carry a ColumnId (entity joined to field, or an engagement code id)
' that GetOperandList takes back as sColumnsId, and a LookupId that GetFilterFieldDetails matches
' against FilterFieldLookupId. Every method rethrows failures as a new Exception that wraps the
' original.
Imports System.Text
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices

Namespace BusinessServices.ConfigurableFields
    ''' <summary>
    ''' Holds the selection state that all three query methods read. One constructor sets Entity and
    ''' BillingOfficeId for the field and operand lists, and the other sets LookupId for the value
    ''' lookup. The fields are public, so callers can also set them directly.
    ''' </summary>
    Public Class UDFCondFilterField

        Inherits Core.BusinessBase

        ''' <summary>
        ''' Compared against uc.entity and cm.entity in GetFilterFieldList. It is also tested
        ''' against four budget entity names, which switch on the Budget block in that method.
        ''' </summary>
        Public Entity As String = String.Empty
        ''' <summary>
        ''' Either the literal RESOURCE_ROLE, which selects the fixed role query, or a string that
        ''' Utility.GetGUID converts for the FilterFieldLookupId match.
        ''' </summary>
        Public LookupId As String = String.Empty
        ''' <summary>
        ''' Only Length is tested. Empty means custom fields come from titledefinition, and any
        ''' non-empty value is converted with GetGUID to restrict custom fields to EngagementCodes
        ''' rows of that billing office.
        ''' </summary>
        Public BillingOfficeId As String = String.Empty


#Region "Contructor"
        ''' <summary>
        ''' Used for the field and operand lists. LookupId stays empty, so GetFilterFieldDetails on
        ''' this instance looks up an empty id.
        ''' </summary>
        Public Sub New(ByVal sEntity As String, ByVal sBillingOfficeId As String)
            Entity = sEntity
            BillingOfficeId = sBillingOfficeId
        End Sub

        ''' <summary>
        ''' Used for the lookup-value list. Entity and BillingOfficeId stay empty, so the other two
        ''' methods on this instance take their no-billing-office branches.
        ''' </summary>
        Public Sub New(ByVal sLookupId As String)
            LookupId = sLookupId
        End Sub
#End Region


        ''' -----------------------------------------------------------------------------
        '''
        ''' Public Function GetFilterFieldDetails(ByVal sFilter As String, ByVal bPlanningRequest As Boolean) As DataView
        ''' 
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' GetFilterFieldDetails<br></br>
        ''' </summary>
        ''' <param name="sFilter"></param>
        ''' <param name="bPlanningRequest"></param>
        ''' <returns>DataView</returns>
        ''' <remarks>No Remarks</remarks>
        ''' -----------------------------------------------------------------------------
        Public Function GetFilterFieldDetails(ByVal sFilter As String, ByVal bPlanningRequest As Boolean) As DataView
            ' Finds a lookup statement for LookupId, runs it, and returns a view over its first
            ' table, filtered and sorted on the second column. When no statement is found, the
            ' returned DataView has no Table at all.
            Dim strSQL As New StringBuilder(150)
            Dim sLookupObject As String = String.Empty
            Dim sLookUpStr As String = String.Empty
            Dim rsFilterField As New DataView
            Dim rsEntity As String = String.Empty
            Dim rsField As String = String.Empty
            Try
                Using oDBAccess As New DBAccess
                    Dim options As ArrayList = New ArrayList
                    ' Case-sensitive compare (ignoreCase False), so only the exact text
                    ' RESOURCE_ROLE takes the fixed role query. That query's second column, Name,
                    ' becomes the filter and sort column.
                    If String.Compare(LookupId, "RESOURCE_ROLE", False) = 0 Then
                        sLookUpStr = "SELECT RoleId, Name FROM ROLE  WITH (NOLOCK)"
                    Else
                        ' Reads the stored lookup definition for this id. The text uses one
                        ' positional ? marker, filled by the single parameter added next.
                        With strSQL
                            .Append("SELECT uc.LookupObject, uc.LookupStatement, Entity, Field  ")
                            .Append("FROM UDFConditionFilterField uc  WITH (NOLOCK) ")
                            .Append("WHERE uc.FilterFieldLookupId=?")
                        End With
                        ' GetGUID converts the string LookupId for the Guid-typed parameter.
                        options.Add(New CPDBParameter("@LookupId", DbType.Guid, Utility.GetGUID(LookupId)))
                        ' CloseConnection ties the closing of the connection to disposal of this
                        ' reader at End Using.
                        Using sdr As IDataReader = oDBAccess.ExecuteReader(strSQL.ToString(), options, CommandType.Text, CommandBehavior.CloseConnection, 0)
                            ' Only the first matching row is used. With no row, sLookUpStr stays
                            ' empty and the method returns a DataView with no Table.
                            If sdr.Read Then
                                sLookupObject = sdr.GetString(0)
                                ' A NULL LookupStatement leaves sLookUpStr empty, which skips the
                                ' query below unless the planning-request override sets it.
                                If Not sdr.IsDBNull(1) Then
                                    sLookUpStr = sdr.GetString(1).Trim
                                End If
                                rsEntity = sdr.GetString(2)
                                rsField = sdr.GetString(3)

                                ' When creating Planning Request, this code should be invoked...
                                If bPlanningRequest And String.Compare(rsEntity, "Request", False) = 0 And String.Compare(rsField, "Category") = 0 Then
                                    sLookUpStr = "SELECT Code, Description FROM OpportunityType  WITH (NOLOCK) WHERE Deleted=0"
                                End If
                            End If
                        End Using
                        ' The lookup statement is run with options set to Nothing in this branch.
                        ' In the RESOURCE_ROLE branch it is still the empty list created above.
                        options = Nothing
                    End If

                    ' An empty statement runs no query, and rsFilterField keeps no Table.
                    If sLookUpStr.Length > 0 Then
                        Using rs As DataSet = oDBAccess.ExecuteDataSet(sLookUpStr, options, System.Data.CommandType.Text, MissingSchemaAction.Add, 0)
                            ' Only the first result table is exposed. For the two fixed queries,
                            ' column 0 is RoleId or Code and column 1 is Name or Description.
                            rsFilterField.Table = rs.Tables(0)
                            ' Substring filter on column 1, with sFilter passed through
                            ' CovertSQLLikeString first. For the role query the expression has the
                            ' form Name LIKE '%<converted text>%'. An empty sFilter sets no
                            ' RowFilter, so every row stays visible.
                            If sFilter.Length > 0 Then
                                rsFilterField.RowFilter = rs.Tables(0).Columns(1).ColumnName + " LIKE  '%" + CommonServices.Utility.CovertSQLLikeString(sFilter, False) + "%'"
                            End If
                            ' The sort always applies to column 1, so any statement run here must
                            ' return at least two columns. For the OpportunityType query this
                            ' gives Description ASC.
                            rsFilterField.Sort = rs.Tables(0).Columns(1).ColumnName + " ASC"
                        End Using
                    End If
                End Using
            Catch ex As Exception
                ' Rethrows with the original message and the original exception as InnerException,
                ' so callers always see the plain Exception type.
                Throw New Exception(ex.Message, ex)
            End Try
            Return rsFilterField

        End Function

        ''' <summary>
        ''' Returns Code/Description pairs of the criteria operands allowed for one filter field,
        ''' where sColumnsId is a ColumnId from GetFilterFieldList. A first query learns the field's
        ''' data type and UDFProperties code. These choose an operand-code list that restricts the
        ''' second query.
        ''' </summary>
        Public Function GetOperandList(ByVal LangId As String, ByVal bITD As Boolean, ByVal sColumnsId As String, Optional ByVal filterType As String = "") As DataSet
            ' Not in a Using block: the reader and DBAccess are released in the Finally block, on
            ' success and on failure.
            Dim oDBAccess As New DBAccess
            Dim options As ArrayList = New ArrayList
            Dim rs As New DataSet
            Dim strSQL As New StringBuilder
            Dim sdr As IDataReader = Nothing
            Dim sFieldType As String = String.Empty
            Dim sFieldName As String = String.Empty
            Dim sLookupType As String = String.Empty
            Dim sOperandConds As String = String.Empty
            Dim nUDFProperties As Integer = 0

            Try
                ' Both shapes return the same three columns (LookupType, DataType, UDFProperties)
                ' from the standard field table united with a custom-field source. Standard rows
                ' always report nvarchar and 0. Custom rows report uniqueidentifier and a code
                ' from 1 to 4.
                If BillingOfficeId.Length = 0 Then
                    With strSQL
                        .Append("SELECT uc.LookupType, 'nvarchar' As DataType, 0 As UDFProperties ")
                        .Append("FROM UDFConditionFilterField uc ")
                        .Append("WHERE uc.entity + uc.field = ? ")
                        .Append("UNION ")
                        .Append("SELECT 'CUSTOM', 'uniqueidentifier',  ")
                        ' UDFProperties code: no AssociatedEntity gives 1, or 2 when MultiSelect =
                        ' 1; an AssociatedEntity gives 3, or 4 when MultiSelect = 1. For example,
                        ' AssociatedEntity NULL with MultiSelect 1 yields 2.
                        .Append("CASE WHEN td.AssociatedEntity IS NULL THEN CASE WHEN td.MultiSelect = 1 THEN 2 ELSE 1 END ")
                        .Append("ELSE CASE WHEN td.MultiSelect = 1 THEN 4 ELSE 3 END END As UDFProperties ")
                        .Append("FROM cpmetadata cm  ")
                        .Append("LEFT OUTER JOIN titledefinition td on td.item = cm.entity+cm.field ")
                        ' Only title definitions whose type is the entity name followed by code
                        ' count as custom fields. This text has two ? markers.
                        .Append("WHERE td.item = ? and td.titledefinitiontype = cm.entity+'code' ")
                    End With
                Else
                    ' Billing-office shape: custom fields come from EngagementCodes rows of that
                    ' office that have unused = 0 and whose metadata fieldformat is 1. This text
                    ' has three ? markers.
                    With strSQL
                        .Append("SELECT uc.LookupType, 'nvarchar' As DataType, 0 As UDFProperties ")
                        .Append("FROM UDFConditionFilterField uc ")
                        .Append("WHERE uc.entity + uc.field = ? ")
                        .Append("UNION ")
                        .Append("SELECT 'CUSTOM', 'uniqueidentifier',  ")
                        .Append("CASE WHEN ec.AssociatedEntity IS NULL THEN CASE WHEN ec.MultiSelect = 1 THEN 2 ELSE 1 END ")
                        .Append("ELSE CASE WHEN ec.MultiSelect = 1 THEN 4 ELSE 3 END END As UDFProperties ")
                        .Append("FROM cpmetadata cm  ")
                        .Append("JOIN EngagementCodes ec  WITH (NOLOCK) on ec.engagementCodeId = cm.entity+cm.field ")
                        .Append("WHERE ec.engagementCodeId=? And ec.billingofficeid=? and ec.unused = 0 and cm.fieldformat=1 ")
                    End With
                End If
                ' The markers are positional ?, so parameters must be added in marker order: the
                ' standard-field ColumnId, then the custom-field ColumnId, then the billing
                ' office. The same sColumnsId fills both, because in either source a ColumnId is
                ' entity plus field.
                options.Add(New CPDBParameter("@Column1", DbType.String, sColumnsId))
                options.Add(New CPDBParameter("@Column2", DbType.String, sColumnsId))
                ' Added only when the billing-office text, which contains the third marker, was
                ' built.
                If BillingOfficeId.Length > 0 Then
                    options.Add(New CPDBParameter("@BOID", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
                End If
                sdr = oDBAccess.ExecuteReader(strSQL.ToString(), options, System.Data.CommandType.Text, System.Data.CommandBehavior.CloseConnection, 0)
                ' Only the first row is read. With no row, the type stays empty and UDFProperties
                ' stays 0, so the operand list gets no code restriction unless filterType is ROL.
                If sdr.Read() Then
                    If Not sdr.IsDBNull(0) Then
                        sLookupType = sdr.GetString(0).ToUpper
                    End If
                    If Not sdr.IsDBNull(1) Then
                        sFieldType = sdr.GetString(1).ToLower
                    End If
                    ' Read with GetValue and CInt because the column is the integer expression
                    ' from the query, not text.
                    nUDFProperties = CInt(sdr.GetValue(2))
                End If
                ' The parameter list and builder are reused for the operand query, so both are
                ' reset before it is built.
                options.Clear()
                strSQL = New StringBuilder
                ' sFieldType was lower-cased when read, so it is upper-cased again for this
                ' comparison. Only custom fields report uniqueidentifier.
                If sFieldType.ToUpper.Equals("UNIQUEIDENTIFIER") Then
                    ' Codes 2 and 4 are the MultiSelect = 1 cases, which also allow CN and DCN.
                    ' Single-select custom fields get the four-code list; for example,
                    ' UDFProperties 3 gives EQL, INL, INN and NEQ.
                    If nUDFProperties = 2 Or nUDFProperties = 4 Then
                        sOperandConds = "'CN','DCN','EQL','INL','INN','NEQ'"
                    Else
                        sOperandConds = "'EQL','INL','INN','NEQ'"
                    End If
                Else
                    ' Standard fields get no code list, so every operand joined to their data type
                    ' is returned. The exception is filterType ROL, which uses the six-code list.
                    ' The comparison is case-sensitive.
                    If filterType.Equals("ROL") Then
                        sOperandConds = "'CN','DCN','EQL','INL','INN','NEQ'"
                    End If
                End If


                ' Operand query: the operands for sColumnsId as a standard field, united with
                ' those for the same id as a custom field. Each part yields rows only if the id
                ' exists in its source. The description is RC.Description unless RC.PCID is set,
                ' in which case it comes from the localized string lookup.
                With strSQL
                    .Append("SELECT RC.Code, CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetStringLookUp(?, RC.PCID, ?) END AS Description ")
                    .Append("FROM UDFConditionFilterField DS  WITH (NOLOCK)  ")
                    ' For ROL, the standard-field part reads operands of the uniqueidentifier data
                    ' type instead of nvarchar. The custom part always uses uniqueidentifier.
                    If filterType = "ROL" Then
                        .Append("INNER JOIN CriteriaOperandDatatype CO  WITH (NOLOCK) ON CO.DataType ='uniqueidentifier' ")
                    Else
                        .Append("INNER JOIN CriteriaOperandDatatype CO  WITH (NOLOCK) ON CO.DataType ='nvarchar' ")
                    End If
                    .Append("INNER JOIN UDFCondCriteriaOperand RC  WITH (NOLOCK) ON CO.Code = RC.Code  ")
                    ' The code list is spliced into the JOIN condition as literal text. It only
                    ' ever holds one of the fixed lists set above.
                    If sOperandConds.Length > 0 Then
                        .Append("AND RC.Code IN (")
                        .Append(sOperandConds)
                        .Append(") ")
                    End If
                    ' The third ? marker of the text: the standard-field ColumnId.
                    .Append("WHERE ds.entity+ds.field=?  ")
                    .Append("UNION  ")
                    If BillingOfficeId.Length = 0 Then
                        ' Custom part without a billing office: matches the title definition by
                        ' item, as in the type query. It adds three more markers, for six in all.
                        .Append("SELECT RC.Code, CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetStringLookUp(?, RC.PCID, ?) END AS Description  ")
                        .Append("FROM cpmetadata cm  ")
                        .Append("LEFT OUTER JOIN titledefinition td on td.item = cm.entity+cm.field ")
                        .Append("INNER JOIN CriteriaOperandDatatype CO  WITH (NOLOCK) ON CO.DataType ='uniqueidentifier' ")
                        .Append("INNER JOIN UDFCondCriteriaOperand RC  WITH (NOLOCK) ON CO.Code = RC.Code  ")
                        If sOperandConds.Length > 0 Then
                            .Append("AND RC.Code IN (")
                            .Append(sOperandConds)
                            .Append(") ")
                        End If
                        .Append("WHERE td.item=? and td.titledefinitiontype = cm.entity+'code' ")
                        ' ORDER BY after the last SELECT sorts the whole union by Description.
                        .Append("ORDER BY Description ")
                    Else
                        ' Custom part for a billing office: adds four markers, two in the
                        ' description lookup and two in the WHERE, for seven in all.
                        .Append("SELECT RC.Code, CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetStringLookUp(?, RC.PCID, ?) END AS Description  ")
                        .Append("FROM cpmetadata cm  ")
                        .Append("LEFT OUTER JOIN EngagementCodes ec on ec.EngagementCodeId = cm.entity+cm.field ")
                        .Append("INNER JOIN CriteriaOperandDatatype CO  WITH (NOLOCK) ON CO.DataType ='uniqueidentifier' ")
                        .Append("INNER JOIN UDFCondCriteriaOperand RC  WITH (NOLOCK) ON CO.Code = RC.Code  ")
                        If sOperandConds.Length > 0 Then
                            .Append("AND RC.Code IN (")
                            .Append(sOperandConds)
                            .Append(") ")
                        End If
                        ' These two markers take the sixth and seventh parameters: the ColumnId
                        ' and the billing office.
                        .Append("WHERE ec.EngagementCodeId=? And ec.billingofficeId=? ")
                        .Append("ORDER BY Description ")
                    End If
                End With
                ' The order matches the markers: language and ITD flag for the first description
                ' lookup, and ColumnId for the first WHERE. The same three follow for the second
                ' part, with the billing office last when present.
                options.Add(New CPDBParameter("@LangId1", DbType.String, LangId))
                options.Add(New CPDBParameter("@ITD1", DbType.Boolean, bITD))
                options.Add(New CPDBParameter("@Column1", DbType.String, sColumnsId))
                options.Add(New CPDBParameter("@LangId2", DbType.String, LangId))
                options.Add(New CPDBParameter("@ITD2", DbType.Boolean, bITD))
                options.Add(New CPDBParameter("@Column2", DbType.String, sColumnsId))
                If BillingOfficeId.Length > 0 Then
                    options.Add(New CPDBParameter("@BOID", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
                End If

                ' Returns a Copy of the DataSet. The Finally block then disposes the reader and
                ' calls ReleaseObjects on DBAccess.
                Return oDBAccess.ExecuteDataSet(strSQL.ToString(), options, System.Data.CommandType.Text, MissingSchemaAction.Add, 0).Copy
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                ' The reader from the type query stays open until here. Because it was opened with
                ' CloseConnection, disposing it also closes its connection.
                If Not (sdr Is Nothing) Then
                    sdr.Dispose()
                    sdr = Nothing
                End If
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                ' Clears the local reference; the list itself needs no release.
                options = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Returns the filterable fields for Entity as one DataSet, with a localized FieldName per
        ''' row. There are three query shapes. BillingOfficeId empty with bLoadPR False gives the
        ''' entity's standard and title-definition custom fields, with a Budget block in front for
        ''' budget entities. bLoadPR True gives the entity's standard fields plus Opportunity custom
        ''' fields. A BillingOfficeId gives standard fields plus that office's engagement codes.
        ''' </summary>
        Public Function GetFilterFieldList(ByVal LangId As String, ByVal bITD As Boolean, ByVal bLoadPR As Boolean) As DataSet
            Dim oDBAccess As New DBAccess
            Dim options As ArrayList = New ArrayList
            Dim rs As New DataSet
            Dim strSQL As New StringBuilder

            ' Exactly these four names count as budget entities. They get extra rows for the
            ' Budget entity's own fields and two extra columns that control ordering.
            Dim bIsBudget As Boolean = (Entity = "BudgetService") OrElse (Entity = "BudgetProduct") OrElse (Entity = "BudgetExpense") OrElse (Entity = "BudgetFixedFee")

            Try
                If BillingOfficeId.Length = 0 Then

                    If Not bLoadPR Then ' NOt in the PR, Add Planning Request filtered fileds...
                        ' The Budget block is written first, so it opens the statement. It ends
                        ' with UNION ALL, which joins it to the entity query appended after it.
                        If bIsBudget Then

                            Dim sb As StringBuilder = New StringBuilder


                            With sb
                                ' Rows for the Budget entity's own standard fields.
                                ' AdditionalOrder 1 and a ParentField of Budget.<field> mark them,
                                ' while the entity query below gives its rows 2 and an empty
                                ' ParentField.
                                .Append("SELECT uc.entity + uc.field As ColumnId, ")
                                ' Fixed field names map to fixed page-content ids or captions. Any
                                ' other field falls through to the ELSE chain.
                                .Append("CASE WHEN uc.field='ProjMgr' THEN dbo.F_GetPageContent('42564',@Lang,@ITD) ")
                                .Append("WHEN uc.field='ParentCategoryName' THEN dbo.F_GetPageContent('42566',@Lang, @ITD) ")
                                .Append("WHEN uc.field='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                                .Append("WHEN (uc.field='StaffingWorkgroupId' OR uc.field='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                                .Append("WHEN uc.field='ResourceRequestStatus' THEN dbo.F_GetPageContent('42779',@Lang,@ITD) ")
                                .Append("WHEN uc.field='Initiator' THEN dbo.F_GetPageContent('42789',@Lang,@ITD) ")
                                .Append("WHEN uc.field='ResourceRequestType' THEN dbo.F_GetPageContent('42790',@Lang,@ITD) ")
                                .Append("WHEN uc.field='StaffingWorkgroup' THEN dbo.F_GetPageContent('42791',@Lang,@ITD) ")
                                .Append("WHEN uc.field='BillingOffice' THEN dbo.F_GetPageContent('42792',@Lang,@ITD) ")
                                .Append("WHEN uc.field='BillingRole' THEN dbo.F_GetPageContent('42793',@Lang,@ITD) ")
                                .Append("WHEN uc.field='EngagementManager' THEN dbo.F_GetPageContent('42794',@Lang,@ITD) ")
                                .Append("WHEN uc.field='Function' THEN dbo.F_GetPageContent('42795',@Lang,@ITD) ")
                                .Append("WHEN uc.field='ResourceManager' THEN dbo.F_GetPageContent('42796',@Lang,@ITD) ")
                                .Append("WHEN uc.field='RequestedResource' THEN dbo.F_GetPageContent('42797',@Lang,@ITD) ")
                                .Append("WHEN uc.field='OpportunityCategory' THEN dbo.F_GetPageContent('42863',@Lang,@ITD) ")
                                .Append("WHEN uc.field='ExpenseCategory' THEN dbo.F_GetPageContent('44521',@Lang,@ITD) ")
                                .Append("WHEN uc.field='ExpenseType' THEN dbo.F_GetPageContent('44522',@Lang,@ITD) ")
                                .Append("WHEN uc.field='WorkLocation' THEN dbo.F_GetPageContent('44523',@Lang,@ITD) ")
                                .Append("WHEN uc.field='WorkLocationGroup' THEN dbo.F_GetPageContent('44524',@Lang,@ITD) ")
                                .Append("WHEN uc.field='WorkCode' THEN dbo.F_GetPageContent('44525',@Lang,@ITD) ")
                                .Append("WHEN uc.field='WorkCodeCategory' THEN dbo.F_GetPageContent('44526',@Lang,@ITD) ")
                                .Append("WHEN uc.field='RevisionType' THEN dbo.F_GetPageContent('50584',@Lang,@ITD) ")
                                .Append("WHEN uc.field='EngagementFixedFee' THEN dbo.F_GetPageContent('44758',@Lang,@ITD) ")
                                .Append("WHEN uc.field='FixedFee' THEN dbo.F_GetPageContent('44757',@Lang,@ITD) ")
                                .Append("ELSE ")
                                ' In the ELSE chain the first non-empty value wins. The order is
                                ' page content for cm.PageContentId with colons removed, then
                                ' captions from tdd1, tdd2, tdd3 and tdd4, and finally the raw
                                ' cm.Field. LEN of a NULL caption is NULL, so a missing join row
                                ' moves on to the next candidate.
                                .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                                .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                                .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                                .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                                .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                                .Append("cm.Field END END END END ")
                                .Append(") END As FieldName, ")
                                ' UNION parts line up by position, and result column names come
                                ' from the first SELECT. Any column added to one part must be
                                ' added at the same position in every part. Standard rows carry
                                ' LookupId and LookupType, while custom rows put NULL and CUSTOM
                                ' in those slots.
                                .Append("uc.FilterFieldLookupId As LookupId,uc.LookupType,'nvarchar' As DataType, NULL As UDFLookupId, uc.LookupObject, ")
                                .Append("NULL, NULL, cm.Entity, NULL, (SELECT ta.Abbreviation FROM TableAbbrev ta WHERE ta.TableName=cm.Entity) As EntityType, uc.Field, 1 AS AdditionalOrder, uc.entity + '.' + uc.field AS ParentField ")
                                .Append("FROM UDFConditionFilterField uc  WITH (NOLOCK) ")
                                .Append("LEFT OUTER JOIN cpmetadata cm   WITH (NOLOCK) ON uc.entity=cm.entity and uc.field=cm.field ")
                                ' tdd1 matches a title definition whose item is exactly entity
                                ' plus field.
                                .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                                ' tdd2 matches any SingularTitle item contained in the field name,
                                ' so one field can join several rows. UNION then removes only the
                                ' rows that are fully identical.
                                .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.Field LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                                ' tdd3 matches Address items on two parts of the field name. For
                                ' example, field abc1Line gives characters 5 to 8 as Line and
                                ' character 4 as 1, which matches item Line1 (first four Line,
                                ' last one 1).
                                .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                                .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                                ' ISNULL keeps Budget standard fields that have no metadata row.
                                .Append("WHERE uc.entity = 'Budget' AND ISNULL(cm.hidden, 0) = 0 ")
                                .Append("UNION  ")
                                'UDFEditor for Budget Multi Select
                                .Append("SELECT cm.entity + cm.field As ColumnId, ")
                                ' Custom Budget fields: the caption comes from the title
                                ' definition, or is the raw field name when the caption is empty.
                                .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang,td.TitleDefinitionType,td.Item,@ITD))=0 THEN cm.Field ELSE dbo.F_GetCaption(@Lang,td.TitleDefinitionType,td.Item,@ITD)   ")
                                .Append("END as FieldName, ")
                                ' ColumnId and UDFLookupId are both entity plus field, which is
                                ' the value GetOperandList matches with td.item.
                                .Append("NULL, 'CUSTOM', 'uniqueidentifier', td.item, NULL, ")
                                ' The same 1 to 4 code as in GetOperandList, derived from
                                ' AssociatedEntity and MultiSelect.
                                .Append("CASE WHEN td.AssociatedEntity IS NULL THEN CASE WHEN td.MultiSelect = 1 THEN 2 ELSE 1 END ")
                                .Append("ELSE CASE WHEN td.MultiSelect = 1 THEN 4 ELSE 3 END END As UDFProperties, ")
                                .Append("dbo.F_UDFEntityToFull(td.AssociatedEntity), cm.entity, cm.fieldformat As FieldFormat, td.AssociatedEntity, cm.Field, 1 AS AdditionalOrder, cm.entity + '.' + cm.field AS ParentField ")
                                .Append("FROM cpmetadata cm  WITH (NOLOCK) ")
                                .Append("LEFT OUTER JOIN titledefinition td  WITH (NOLOCK) on td.item = cm.entity+cm.field ")
                                ' Only definitions with unused = 0, not hidden and fieldformat 1,
                                ' whose type is Budget followed by code.
                                .Append("WHERE cm.entity='Budget' and td.unused = 0 and cm.hidden= 0 and cm.fieldformat=1 and td.titledefinitiontype = cm.entity+'code' ")
                                .Append("UNION ALL ")
                            End With

                            ' sb goes in before any other text, so its first SELECT supplies the
                            ' result column names.
                            strSQL.Append(sb)
                        End If

                        ' The entity query, shared by budget and non-budget entities.
                        With strSQL
                            .Append("SELECT uc.entity+uc.field As ColumnId, ")
                            .Append("CASE WHEN uc.field='ProjMgr' THEN dbo.F_GetPageContent('42564',@Lang,@ITD) ")
                            .Append("WHEN uc.field='ParentCategoryName' THEN dbo.F_GetPageContent('42566',@Lang, @ITD) ")
                            .Append("WHEN uc.field='UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                            .Append("WHEN uc.field='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                            .Append("WHEN (uc.field='StaffingWorkgroupId' OR uc.field='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                            .Append("WHEN uc.field='ResourceRequestStatus' THEN dbo.F_GetPageContent('42779',@Lang,@ITD) ")
                            .Append("WHEN uc.field='Initiator' THEN dbo.F_GetPageContent('42789',@Lang,@ITD) ")
                            .Append("WHEN uc.field='ResourceRequestType' THEN dbo.F_GetPageContent('42790',@Lang,@ITD) ")
                            .Append("WHEN uc.field='StaffingWorkgroup' THEN dbo.F_GetPageContent('42791',@Lang,@ITD) ")
                            .Append("WHEN uc.field='BillingOffice' THEN dbo.F_GetPageContent('42792',@Lang,@ITD) ")
                            .Append("WHEN uc.field='BillingRole' THEN dbo.F_GetPageContent('42793',@Lang,@ITD) ")
                            .Append("WHEN uc.field='EngagementManager' THEN dbo.F_GetPageContent('42794',@Lang,@ITD) ")
                            .Append("WHEN uc.field='Function' THEN dbo.F_GetPageContent('42795',@Lang,@ITD) ")
                            .Append("WHEN uc.field='ResourceManager' THEN dbo.F_GetPageContent('42796',@Lang,@ITD) ")
                            .Append("WHEN uc.field='RequestedResource' THEN dbo.F_GetPageContent('42797',@Lang,@ITD) ")
                            .Append("WHEN uc.field='OpportunityCategory' THEN dbo.F_GetPageContent('42863',@Lang,@ITD) ")
                            .Append("WHEN uc.field='ExpenseCategory' THEN dbo.F_GetPageContent('44521',@Lang,@ITD) ")
                            .Append("WHEN uc.field='ExpenseType' THEN dbo.F_GetPageContent('44522',@Lang,@ITD) ")
                            .Append("WHEN uc.field='WorkLocation' THEN dbo.F_GetPageContent('44523',@Lang,@ITD) ")
                            .Append("WHEN uc.field='WorkLocationGroup' THEN dbo.F_GetPageContent('44524',@Lang,@ITD) ")
                            .Append("WHEN uc.field='WorkCode' THEN dbo.F_GetPageContent('44525',@Lang,@ITD) ")
                            .Append("WHEN uc.field='WorkCodeCategory' THEN dbo.F_GetPageContent('44526',@Lang,@ITD) ")
                            .Append("WHEN uc.field='RevisionType' THEN dbo.F_GetPageContent('50584',@Lang,@ITD) ")
                            .Append("WHEN uc.field='EngagementFixedFee' THEN dbo.F_GetPageContent('44758',@Lang,@ITD) ")
                            .Append("WHEN uc.field='FixedFee' THEN dbo.F_GetPageContent('44757',@Lang,@ITD) ")
                            .Append("ELSE ")
                            .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                            .Append("cm.Field END END END END ")
                            .Append(") END As FieldName, ")
                            .Append("uc.FilterFieldLookupId As LookupId,uc.LookupType,'nvarchar' As DataType, NULL As UDFLookupId, uc.LookupObject, ")
                            .Append("NULL, NULL, cm.Entity, NULL, (SELECT ta.Abbreviation FROM TableAbbrev ta WHERE ta.TableName=cm.Entity) As EntityType, uc.Field ")
                            ' The two extra columns exist only when the Budget block is present,
                            ' which keeps every UNION part at the same width: 15 columns with the
                            ' block, 13 without.
                            If bIsBudget Then
                                .Append(", 2 AS AdditionalOrder, '' AS ParentField ")
                            End If
                            .Append("FROM UDFConditionFilterField uc  WITH (NOLOCK) ")
                            .Append("LEFT OUTER JOIN cpmetadata cm   WITH (NOLOCK) ON uc.entity=cm.entity and uc.field=cm.field ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.Field LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                            ' UDFEDITOR rows are offered for every entity, and a missing metadata
                            ' row counts as not hidden.
                            .Append("WHERE (uc.entity=@Entity OR uc.entity='UDFEDITOR') and (cm.hidden=0 OR cm.hidden is null) ")
                            .Append("UNION  ")
                            ' Custom fields of the same entity from title definitions, built the
                            ' same way as the Budget custom part.
                            .Append("SELECT cm.entity+cm.field As ColumnId, ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang,td.TitleDefinitionType,td.Item,@ITD))=0 THEN cm.Field ELSE dbo.F_GetCaption(@Lang,td.TitleDefinitionType,td.Item,@ITD)   ")
                            .Append("END as FieldName, ")
                            .Append("NULL, 'CUSTOM', 'uniqueidentifier', td.item, NULL, ")
                            .Append("CASE WHEN td.AssociatedEntity IS NULL THEN CASE WHEN td.MultiSelect = 1 THEN 2 ELSE 1 END ")
                            .Append("ELSE CASE WHEN td.MultiSelect = 1 THEN 4 ELSE 3 END END As UDFProperties, ")
                            .Append("dbo.F_UDFEntityToFull(td.AssociatedEntity), cm.entity, cm.fieldformat As FieldFormat, td.AssociatedEntity, cm.Field ")
                            If bIsBudget Then
                                .Append(", 2 AS AdditionalOrder, '' AS ParentField ")
                            End If

                            .Append("FROM cpmetadata cm  WITH (NOLOCK) ")
                            .Append("LEFT OUTER JOIN titledefinition td  WITH (NOLOCK) on td.item = cm.entity+cm.field ")
                            .Append("WHERE cm.entity=@Entity and td.unused = 0 and cm.hidden= 0 and cm.fieldformat=1 and td.titledefinitiontype = cm.entity+'code' ")
                            ' Budget entities sort by AdditionalOrder first, so Budget's own
                            ' fields (1) come before the entity's fields (2), each group ordered
                            ' by FieldName. This ORDER BY covers the whole union, including the
                            ' Budget block.
                            If bIsBudget Then
                                .Append("ORDER BY AdditionalOrder, FieldName ")
                            Else
                                .Append("ORDER BY FieldName ")
                            End If

                        End With

                        ' Named parameters, unlike the positional markers in GetOperandList. Each
                        ' name can be used many times in the text, so one value per name is
                        ' enough.
                        options.Add(New CPDBParameter("@Lang", DbType.String, LangId))
                        options.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))
                        options.Add(New CPDBParameter("@Entity", DbType.String, Entity))

                    Else

                        ' Planning-request shape: the entity's standard fields without
                        ' SubCategory, plus Opportunity custom fields. Only five WHEN cases give
                        ' fixed captions here; every other field uses the ELSE chain.
                        With strSQL
                            .Append("SELECT uc.entity+uc.field As ColumnId, ")
                            .Append("CASE WHEN uc.field='ProjMgr' THEN dbo.F_GetPageContent('42564',@Lang,@ITD) ")
                            .Append("WHEN uc.field='ParentCategoryName' THEN dbo.F_GetPageContent('42566',@Lang, @ITD) ")
                            .Append("WHEN uc.field='UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                            .Append("WHEN uc.field='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                            .Append("WHEN (uc.field='StaffingWorkgroupId' OR uc.field='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                            .Append("ELSE ")
                            .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                            .Append("cm.Field END END END END ")
                            .Append(") END As FieldName, ")
                            .Append("uc.FilterFieldLookupId As LookupId,uc.LookupType,'nvarchar' As DataType, NULL As UDFLookupId, uc.LookupObject, ")
                            .Append("NULL, NULL, cm.Entity, NULL, (SELECT ta.Abbreviation FROM TableAbbrev ta WHERE ta.TableName=cm.Entity) As EntityType, uc.Field ")
                            .Append("FROM UDFConditionFilterField uc  WITH (NOLOCK) ")
                            .Append("LEFT OUTER JOIN cpmetadata cm   WITH (NOLOCK) ON uc.entity=cm.entity and uc.field=cm.field ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.Field LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                            .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                            .Append("WHERE (uc.entity=@Entity OR uc.entity='UDFEDITOR') and (cm.hidden=0 OR cm.hidden is null) ")
                            ' SubCategory is left out of this list.
                            .Append("and uc.field not in('SubCategory') ")
                            .Append("UNION  ")
                            .Append("SELECT cm.entity+cm.field As ColumnId, ")
                            .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang,td.TitleDefinitionType,td.Item,@ITD))=0 THEN cm.Field ELSE dbo.F_GetCaption(@Lang,td.TitleDefinitionType,td.Item,@ITD)   ")
                            .Append("END as FieldName, ")
                            .Append("NULL, 'CUSTOM', 'uniqueidentifier', td.item, NULL, ")
                            .Append("CASE WHEN td.AssociatedEntity IS NULL THEN CASE WHEN td.MultiSelect = 1 THEN 2 ELSE 1 END ")
                            .Append("ELSE CASE WHEN td.MultiSelect = 1 THEN 4 ELSE 3 END END As UDFProperties, ")
                            .Append("dbo.F_UDFEntityToFull(td.AssociatedEntity), cm.entity, cm.fieldformat As FieldFormat, td.AssociatedEntity, cm.Field ")
                            .Append("FROM cpmetadata cm  WITH (NOLOCK) ")
                            .Append("LEFT OUTER JOIN titledefinition td  WITH (NOLOCK) on td.item = cm.entity+cm.field ")
                            ' Custom fields here always come from Opportunity, whatever Entity is.
                            .Append("WHERE cm.entity='Opportunity' and td.unused = 0 and cm.hidden= 0 and cm.fieldformat=1 and td.titledefinitiontype = cm.entity+'code' ")
                            .Append("ORDER BY FieldName ")
                        End With

                        ' @Entity is still needed by the standard-field part.
                        options.Add(New CPDBParameter("@Lang", DbType.String, LangId))
                        options.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))
                        options.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                    End If
                Else ' Load the UDFFIlers based on Billing Office Id.
                    ' Standard fields of the entity as in the other shapes, united with the
                    ' office's engagement codes. Only three WHEN cases give fixed captions here.
                    With strSQL
                        .Append("SELECT uc.entity+uc.field As ColumnId, ")
                        .Append("CASE WHEN uc.field='UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                        .Append("WHEN uc.field='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                        .Append("WHEN (uc.field='StaffingWorkgroupId' OR uc.field='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                        .Append("ELSE ")
                        .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                        .Append("cm.Field END END END END ")
                        .Append(") END As FieldName, ")
                        .Append("uc.FilterFieldLookupId As LookupId,uc.LookupType,'nvarchar' As DataType, NULL As UDFLookupId, uc.LookupObject, ")
                        .Append("NULL, NULL, cm.Entity, NULL, (SELECT ta.Abbreviation FROM TableAbbrev ta WHERE ta.TableName=cm.Entity) As EntityType, uc.Field ")
                        .Append("FROM UDFConditionFilterField uc  WITH (NOLOCK) ")
                        .Append("LEFT OUTER JOIN cpmetadata cm   WITH (NOLOCK) ON uc.entity=cm.entity and uc.field=cm.field ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.Field LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                        .Append("WHERE (uc.entity=@Entity OR uc.entity='UDFEDITOR') and (cm.hidden=0 OR cm.hidden is null) ")
                        .Append("UNION  ")
                        ' Engagement-code rows: ColumnId and UDFLookupId are the EngagementCodeId,
                        ' which GetOperandList matches against ec.engagementCodeId. FieldName is
                        ' the stored caption, or an empty string when it is NULL.
                        .Append("SELECT ec.EngagementCodeId As ColumnId, ")
                        .Append("ISNULL(EC.Caption, '') AS FieldName, ")
                        .Append("NULL, 'CUSTOM', 'uniqueidentifier', ec.EngagementCodeId, NULL, ")
                        .Append("CASE WHEN ec.AssociatedEntity IS NULL THEN CASE WHEN ec.MultiSelect = 1 THEN 2 ELSE 1 END ")
                        .Append("ELSE CASE WHEN ec.MultiSelect = 1 THEN 4 ELSE 3 END END As UDFProperties, ")
                        ' The same 1 to 4 code as above, taken from the engagement code's
                        ' AssociatedEntity and MultiSelect.
                        .Append("dbo.F_UDFEntityToFull(ec.AssociatedEntity), cm.entity, cm.fieldformat As FieldFormat, ec.AssociatedEntity, cm.Field ")
                        .Append("FROM cpmetadata cm  WITH (NOLOCK) ")
                        ' Inner join: an engagement code appears only if some cpmetadata row has
                        ' entity plus field equal to its id.
                        .Append("JOIN EngagementCodes ec  WITH (NOLOCK) on ec.engagementCodeId = cm.entity+cm.field ")
                        .Append("WHERE ec.billingofficeid=@BillingOfficeId and ec.unused = 0 and cm.fieldformat=1 ")
                        .Append("ORDER BY FieldName ")
                    End With

                    options.Add(New CPDBParameter("@Lang", DbType.String, LangId))
                    options.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))
                    options.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                    ' GetGUID turns the string BillingOfficeId into the Guid-typed parameter
                    ' value.
                    options.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, CommonServices.Utility.GetGUID(BillingOfficeId)))

                End If

                ' Returns a Copy of the DataSet. The Finally block then calls ReleaseObjects on
                ' DBAccess.
                Return oDBAccess.ExecuteDataSet(strSQL.ToString(), options, System.Data.CommandType.Text, MissingSchemaAction.Add, 0).Copy
            Catch ex As Exception
                ' Same wrapping as the other methods: the original message is kept, with the
                ' original exception as InnerException.
                Throw New Exception(ex.Message, ex)
            Finally
                If Not (oDBAccess Is Nothing) Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                options = Nothing

            End Try
        End Function

    End Class
End Namespace
