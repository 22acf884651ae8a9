' Keeps one stored condition formula in sync with its database row and checks that it may be used
' by a given field. A formula is typed by name as DispFormula, and ConvertDispFormulaToFormula
' turns it into the stored Formula, where each expression name becomes its braced upper-case id.
' The same conversion also checks that every referenced expression on a "Code" field points only
' at fields laid out before the current one. SaveConditionFormula and GetConditionFormulas both
' depend on that check. Saving, naming and deleting clear cached formula metadata so that later
' reads go back to the table.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace BusinessServices.ConfigurableFields

    ''' <summary>
    ''' This class is linked to the CommonServices database
    ''' </summary>
    Public Class UDFConditionFormula
        Inherits BusinessBase
#Region "Private Member Variables and Properties"

        ''' <summary>
        ''' Entity the formula belongs to. GetConditionFormulas filters on it only when
        ''' BillingOfficeId is empty and bUseInPR is False.
        ''' </summary>
        Public Entity As String = String.Empty
        ''' <summary>
        ''' Empty until the row exists. SaveConditionFormula inserts when it is empty and updates
        ''' otherwise, and GetProperties resets it to empty when no row matches.
        ''' </summary>
        Public FormulaId As String = String.Empty
        ''' <summary>
        ''' Stored form of the formula, in which expressions appear as braced ids such as "({A} AND
        ''' {B})". It is derived from DispFormula and is parsed by UpdateCondExpressionSelectedFlag.
        ''' </summary>
        Public Formula As String = String.Empty
        ''' <summary>
        ''' On save this is overwritten with the result of the AvailToPR check in
        ''' ConvertDispFormulaToFormula. When listing, it switches GetConditionFormulas to the
        ''' Opportunity/Request query.
        ''' </summary>
        Public bUseInPR As Boolean = False
        ''' <summary>
        ''' An empty value is written as NULL on insert and makes GetConditionFormulas filter by
        ''' Entity instead of by billing office.
        ''' </summary>
        Public BillingOfficeId As String = String.Empty
        Public FormulaName As String = String.Empty
        ''' <summary>
        ''' Formula as typed, with expression names instead of ids. It is the input to every
        ''' conversion.
        ''' </summary>
        Public DispFormula As String = String.Empty
        ''' <summary>
        ''' Written as CreatedBy on insert or UpdatedBy on update, and passed to each expression
        ''' whose selected flag is changed.
        ''' </summary>
        Public ResourceId As String = String.Empty

#End Region
#Region "Public Interface"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="sFormulaId">Condtion Formula Id</param>
        Public Sub New(ByVal sFormulaId As String)
            ' FormulaId must be set before GetProperties runs, because the load query is keyed on
            ' it.
            FormulaId = sFormulaId
            GetProperties()
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="sEntity">Entity</param>
        ''' <param name="sBillingOfficeId">Billing office id</param>
        Public Sub New(ByVal sEntity As String, ByVal sBillingOfficeId As String)
            ' Leaves FormulaId empty, so a later SaveConditionFormula inserts a new row.
            Entity = sEntity
            BillingOfficeId = sBillingOfficeId
        End Sub

        ''' <summary>
        ''' Save Formula
        ''' </summary>
        ''' <param name="sField">Current Field</param>
        ''' <param name="bSkipValidation">True = Skip Formula Validation</param>
        ''' <param name="sFormulaName">Formula name return value (optional) </param>
        ''' <returns>True for successful operation, False for failed operation</returns>
        Public Function SaveConditionFormula(ByVal sField As String, ByVal bSkipValidation As Boolean, Optional ByRef sFormulaName As String = "") As Boolean
            Dim oDb As DBAccess = New DBAccess()
            Dim objParams As ArrayList = New ArrayList()
            Dim sSql As String = String.Empty
            Dim bResult As Boolean = False
            Dim sbInsert As New StringBuilder
            Try
                ' Sets Formula and bUseInPR from DispFormula before either SQL statement is built,
                ' so both statements write the converted values.
                bResult = ConvertDispFormulaToFormula(DispFormula, sField, True)
                ' The result is False only when the parent-code check fails. Formula and bUseInPR
                ' have already been changed by then even though nothing is written.
                If bSkipValidation = False And bResult = False Then
                    Return bResult
                End If

                ' Picks the statement. An empty FormulaId means the row does not exist yet.
                If FormulaId.Length = 0 Then
                    ' new
                    With sbInsert
                        .Append("INSERT INTO UDFConditionFormula ")
                        .Append("(ConditionFormulaId ")
                        .Append(",Entity ")
                        .Append(",FormulaName ")
                        .Append(",Formula ")
                        .Append(",DispFormula ")
                        .Append(",AvailToPR ")
                        .Append(",BillingOfficeId ")
                        .Append(",CreatedOn ")
                        .Append(",CreatedBy ")
                        .Append(",UpdatedOn ")
                        .Append(",UpdatedBy) ")
                        ' The placeholders are positional, so the parameters below must be added
                        ' in exactly this column order. The parameter names do not bind anything.
                        .Append("VALUES(?,?,?,?,?,?,?,getdate(),?,NULL,NULL) ")

                        ' The id is created on the client and kept in FormulaId, so after the
                        ' insert the object refers to the new row.
                        FormulaId = System.Guid.NewGuid.ToString()
                        objParams.Add(New CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(FormulaId)))
                        objParams.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                        objParams.Add(New CPDBParameter("@FormulaName", DbType.String, FormulaName))
                        objParams.Add(New CPDBParameter("@Formula", DbType.String, Formula))
                        objParams.Add(New CPDBParameter("@DisplayFormula", DbType.String, DispFormula))
                        objParams.Add(New CPDBParameter("@AvailToPR", DbType.Boolean, bUseInPR))

                        ' An empty billing office is stored as NULL, which GetProperties later
                        ' reads back as an empty string.
                        If BillingOfficeId.Length > 0 Then
                            objParams.Add(New CPDBParameter("@BOId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
                        Else
                            objParams.Add(New CPDBParameter("@BOId", DbType.Guid, DBNull.Value))
                        End If

                        ' For a new row, UpdatedOn and UpdatedBy stay NULL until the first update.
                        objParams.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(ResourceId)))
                    End With
                Else
                    'Update
                    With sbInsert
                        ' Entity and BillingOfficeId are not part of the update, so they keep
                        ' their inserted values.
                        .Append("UPDATE UDFConditionFormula ")
                        .Append("SET FormulaName = ? ")
                        .Append(",Formula = ? ")
                        .Append(",DispFormula = ? ")
                        .Append(",AvailToPR = ? ")
                        .Append(",UpdatedOn = getdate() ")
                        .Append(",UpdatedBy = ? ")
                        .Append("WHERE ConditionFormulaId = ? ")
                        objParams.Add(New CPDBParameter("@Name", DbType.String, FormulaName))
                        objParams.Add(New CPDBParameter("@Formula", DbType.String, Formula))
                        objParams.Add(New CPDBParameter("@DisplayFormula", DbType.String, DispFormula))
                        objParams.Add(New CPDBParameter("@AvailToPR", DbType.Boolean, bUseInPR))
                        objParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(ResourceId)))
                        objParams.Add(New CPDBParameter("@ConditionFormulaId", DbType.Guid, Utility.GetGUID(FormulaId)))
                    End With
                End If
                ' Runs the INSERT or UPDATE with the parameter list built above, in matching
                ' order.
                oDb.ExecuteNonQuery(sbInsert.ToString(), objParams, CommandType.Text, 0)
                ' An unnamed formula gets a default name taken from the row's AliasNum. For that
                ' reason the insert must have run first.
                If FormulaName.Length = 0 And FormulaId.Length > 0 Then
                    UpdateCondFormulaName()
                End If
                ' The ByRef output receives the formula name.
                sFormulaName = FormulaName
                ' Drops these three cached entries so readers see the changed formula.
                ' DeleteConditionFormula clears the whole region instead.
                CPCache.MemCache.CacheRemove(CPCache.CacheKeys.UDFConditionalFormulas, CPCache.CacheRegion.UDFMetadataCache, True)
                CPCache.MemCache.CacheRemove(CPCache.CacheKeys.UDFConditionalFormulaResourceFilters, CPCache.CacheRegion.UDFMetadataCache, True)
                CPCache.MemCache.CacheRemove(CPCache.CacheKeys.UDFConditionalFormulaAssociations, CPCache.CacheRegion.UDFMetadataCache, True)

                Return True
            Catch ex As Exception
                ' Rewraps with the same message, so callers see a plain Exception whose inner
                ' exception is the original.
                Throw New Exception(ex.Message, ex)
            Finally
                ' Runs on success, on early return and on failure, so the database access object
                ' is always released.
                If Not oDb Is Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                objParams = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Delete a condition formula
        ''' </summary>
        ''' <returns>True for successful operation, False for failed operation</returns>
        Public Function DeleteConditionFormula() As Boolean
            Dim oDb As DBAccess = New DBAccess()
            Dim objParams As ArrayList = New ArrayList()
            Dim sSql As String = String.Empty
            Dim bResult As Boolean = False
            ' Nothing can be deleted without an id, so the method returns False without touching
            ' the database.
            If FormulaId.Length = 0 Then Return bResult
            Try
                sSql = "DELETE UDFConditionFormula WHERE ConditionFormulaId = ?"
                objParams.Add(New CPDBParameter("@ConditionFormulaId", DbType.Guid, Utility.GetGUID(FormulaId)))
                oDb.ExecuteNonQuery(sSql, objParams, CommandType.Text, 0)
                bResult = True
                ' Clears the selected flag on every expression named in Formula. An empty
                ' Hashtable means no expression is exempt. Formula must have been loaded, for
                ' example through the id constructor, or nothing is cleared.
                UpdateCondExpressionSelectedFlag(False, New Hashtable)
                ' Clears the whole metadata region rather than single keys.
                CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.UDFMetadataCache, True)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If Not oDb Is Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                objParams = Nothing
            End Try
            Return bResult
        End Function


        ''' <summary>
        ''' Validate if the condition expression is used byany condition formula
        ''' </summary>
        ''' <param name="sCondtionExpressionId">Condition Expression Id</param>
        ''' <returns>False when there are no condition formula using this expression</returns>
        Public Function ValidateConditionFormula(ByVal sCondtionExpressionId As String) As Boolean
            Dim oDb As DBAccess = New DBAccess()
            Dim objParams As ArrayList = New ArrayList()
            Dim sSql As String = String.Empty
            Dim sFilter As String = String.Empty
            Dim bResult As Object
            Dim iCount As Boolean = False

            Try
                ' Upper-cases the id and wraps it in wildcards, so any formula whose Formula text
                ' contains it counts as a match.
                sFilter = "%" & sCondtionExpressionId.ToUpper & "%"
                sSql = "SELECT COUNT(1) " & _
                       "FROM UDFConditionFormula  WITH (NOLOCK) " & _
                       "WHERE Formula Like ? "
                objParams.Add(New CPDBParameter("@Filter", DbType.String, sFilter))
                bResult = oDb.ExecuteScalar(sSql, objParams, CommandType.Text, 0)
                ' Returns True when at least one formula references the expression, meaning the
                ' expression is in use.
                If Not bResult Is Nothing AndAlso CType(bResult, Integer) > 0 Then
                    iCount = True
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If Not oDb Is Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                objParams = Nothing
            End Try
            Return iCount
        End Function

        ''' <summary>
        ''' Retrieve all condition formulas that were created for this lookup
        ''' </summary>
        ''' <returns>Dataset of condition formula list, empty dataset if no condition formula found</returns>
        Public Function GetConditionFormulas(ByVal bShowAllFormulas As Boolean, ByVal sField As String) As DataSet
            Dim oDb As DBAccess = New DBAccess()
            Dim objParams As ArrayList = New ArrayList()
            Dim ds As DataSet = New DataSet
            Dim sSql As New StringBuilder
            Dim dr As DataRow
            Dim sField1 As String = String.Empty
            Try
                ' Without a billing office, the listing is scoped by Entity, or by the fixed
                ' entity pair when bUseInPR is set.
                If BillingOfficeId.Length = 0 Then
                    With sSql
                        .Append("SELECT DISTINCT ucf.ConditionFormulaId, ucf.FormulaName, ucf.DispFormula, ucf.Formula, ucf.AvailToPR, 1 As ValidFormula,  ")
                        ' The flag is 1 when any field-formula link exists. DISTINCT collapses the
                        ' duplicate rows the LEFT JOIN produces for a formula linked several
                        ' times.
                        .Append("CASE WHEN (ucff.ConditionFormulaId IS NULL) THEN 0 ELSE 1 END bFormulaUsedByOtherFields ")
                        .Append("FROM UDFConditionFormula ucf WITH (NOLOCK) ")
                        .Append("     LEFT JOIN UDFConditionFieldFormula ucff WITH (NOLOCK) ON ucf.ConditionFormulaId = ucff.ConditionFormulaId ")
                        If Not bUseInPR Then
                            .Append("WHERE ucf.Entity=? and ucf.FormulaName <>'' ")
                        Else
                            ' This branch ignores Entity and does not exclude unnamed formulas, so
                            ' it takes no parameter.
                            .Append("Where ucf.Entity in ('Opportunity','Request') And ucf.AvailToPR=1 ")
                        End If
                        .Append("ORDER BY ucf.FormulaName")
                    End With
                    ' Adds the Entity parameter only when the query contains its placeholder.
                    If Not bUseInPR Then
                        objParams.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                    End If
                Else
                    With sSql
                        .Append("SELECT DISTINCT ucf.ConditionFormulaId, ucf.FormulaName, ucf.DispFormula, ucf.Formula, ucf.AvailToPR, 1 As ValidFormula, ")
                        .Append("CASE WHEN (ucff.ConditionFormulaId IS NULL) THEN 0 ELSE 1 END bFormulaUsedByOtherFields ")
                        .Append("FROM UDFConditionFormula ucf WITH (NOLOCK) ")
                        .Append("     LEFT JOIN UDFConditionFieldFormula ucff WITH (NOLOCK) ON ucf.ConditionFormulaId = ucff.ConditionFormulaId ")
                        .Append("WHERE ucf.BillingOfficeId=? and ucf.FormulaName <>'' ")
                        .Append("ORDER BY ucf.FormulaName")
                        ' The billing-office query ignores Entity and bUseInPR entirely.
                        objParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
                    End With
                End If
                ds = oDb.ExecuteDataSet(sSql.ToString(), objParams, CommandType.Text, MissingSchemaAction.Add, 0)
                ' ValidFormula starts as 1 for every row. It is recomputed only when filtering is
                ' requested.
                If Not bShowAllFormulas Then
                    'Filter out formulas that refer to expressions that match a parent code
                    'Start with a UDFConditionExpression object to retrieve a hash
                    'table and a dataset of expressions
                    Dim oExpression As UDFConditionExpression = New UDFConditionExpression(Entity, BillingOfficeId)
                    oExpression.bUseInPR = bUseInPR
                    Dim htExpression As Hashtable = oExpression.GetExpressionsHashtable
                    Dim dsExpression As DataSet = oExpression.GetExpressions()
                    ' Rows.Find inside ConvertDispFormulaToFormula needs a primary key. Because
                    ' the hashtable is also passed, the conversion will not set the key itself.
                    Dim PKs(0) As DataColumn
                    PKs(0) = dsExpression.Tables(0).Columns(0)
                    dsExpression.Tables(0).PrimaryKey = PKs
                    ' The parent list, the expression table and the name hashtable are built once
                    ' and shared by every row, instead of being rebuilt per formula.
                    Dim arrParentCodeList As ArrayList = GetParentCodeFieldList(sField)
                    For Each drFormula As DataRow In ds.Tables(0).Rows
                        sField1 = drFormula("DispFormula").ToString
                        ' Because bSave is False, Formula and bUseInPR on this object are left
                        ' alone. A False result is stored as 0 in the integer ValidFormula column.
                        drFormula("ValidFormula") = ConvertDispFormulaToFormula(sField1, sField, False, dsExpression, htExpression, arrParentCodeList)
                    Next

                    ' Select returns a separate array of rows, so removing rows from the table
                    ' inside this loop does not disturb the iteration.
                    For Each dr In ds.Tables(0).Select("ValidFormula=0")
                        ds.Tables(0).Rows.Remove(dr)
                    Next

                End If
                ' A copy is returned because the Finally block disposes ds before the caller can
                ' use it.
                Return ds.Copy()
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If Not oDb Is Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                objParams = Nothing
            End Try
        End Function

        ''' <summary>
        ''' retrieves all condition formula and returns in XML
        ''' </summary>
        ''' <returns>XML of the outcome</returns>
        Public Function GetConditionFormulasByXML(ByVal bShowAllFormulas As Boolean, ByVal sField As String) As String
            Dim xmlDoc As XmlDocument = New XmlDocument
            Dim xmlRoot As XmlElement
            Dim xmlElement As XmlElement
            Dim dr As DataRow
            Dim sFormulaId As String = String.Empty
            Dim sFormulaName As String = String.Empty
            Dim ds As DataSet = New DataSet
            Try
                ' Each formula becomes a "list" child of this root. An empty result yields just
                ' "<lists/>".
                xmlDoc.LoadXml("<lists/>")
                xmlRoot = xmlDoc.DocumentElement

                ds = GetConditionFormulas(bShowAllFormulas, sField)
                For Each dr In ds.Tables(0).Rows
                    xmlElement = xmlDoc.CreateElement("list")
                    ' Passes the id through Utility.AppendBracesToId to match the braced id form
                    ' used in formulas.
                    xmlElement.SetAttribute("conditionformulaid", Utility.AppendBracesToId(dr.Item("ConditionFormulaId").ToString))
                    xmlElement.SetAttribute("formulaname", dr.Item("FormulaName").ToString)
                    ' A NULL display formula is written as an empty attribute, so the attribute is
                    ' always present.
                    If dr.IsNull("DispFormula") Then
                        xmlElement.SetAttribute("formula", "")
                    Else
                        xmlElement.SetAttribute("formula", dr.Item("DispFormula").ToString)
                    End If
                    xmlRoot.AppendChild(xmlElement)
                Next

            Catch e As Exception
                ' Failures are reported as an "<error>" document carrying the message, not as an
                ' exception.
                xmlDoc.LoadXml("<error/>")
                xmlDoc.DocumentElement.InnerText = e.Message
            Finally
                xmlRoot = Nothing
                xmlElement = Nothing
            End Try
            Return (xmlDoc.OuterXml)
        End Function

        ''' <summary>
        ''' Update the selected flag of Condition Expressions based on the condition formula
        ''' </summary>
        ''' <param name="bSelected">If the selected needs to be set to true or false</param>
        ''' <param name="hsList">Active list of conditional formulas as hash</param>
        ''' <returns>True for successful operation, False for failed operation</returns>
        Public Function UpdateCondExpressionSelectedFlag(ByVal bSelected As Boolean, ByVal hsList As Hashtable) As Boolean

            Dim bResult As Boolean = False
            Dim sSql As String = String.Empty
            Dim sFormulaId As String = String.Empty
            Dim sFormula As String
            Dim splitStrings() As String
            Dim i As Integer
            Dim sLine As String = String.Empty
            Dim htExpression As New Hashtable
            ' Without an id there is no stored formula to take expression ids from.
            If FormulaId.Length = 0 Then
                Return bResult
            End If
            Try
                sFormula = Formula
                ' the format is "({1} AND {4} OR {6}) OR ({7})"
                splitStrings = Regex.Split(sFormula, " AND | OR |\(|\)| |\n|\r|\t", RegexOptions.IgnoreCase)
                For i = 0 To splitStrings.Length - 1
                    If splitStrings(i).Trim.Length > 0 Then
                        ' Removes duplicate ids, so in that example {A} is updated only once.
                        If htExpression.ContainsKey(splitStrings(i).Trim) = False Then
                            htExpression.Add(splitStrings(i).Trim, splitStrings(i).Trim)
                        End If
                    End If
                Next

                Dim myerator As IDictionaryEnumerator = htExpression.GetEnumerator()
                While myerator.MoveNext()
                    sLine = myerator.Current.key.ToString()
                    'Make sure that there are no expressions that match active conditional formulas
                    If hsList.ContainsKey(sLine) = False Then
                        ' Each expression is loaded by its id and saves its own selected flag.
                        ' This means one update per distinct id.
                        Dim oExpression As New UDFConditionExpression(sLine)
                        oExpression.ResourceId = ResourceId
                        oExpression.Selected = bSelected
                        oExpression.UpdateExpressionSelectedOption()
                    End If
                End While
                bResult = True
                htExpression = Nothing
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            End Try
            Return (bResult)
        End Function

        ''' <summary>
        ''' Convert display formula to formula and return result
        ''' </summary>
        ''' <returns>Return true or false base on the Parent Field condition</returns>
        Public Function ConvertDispFormulaToFormula(sDispFormula As String, sField As String, bSave As Boolean, Optional datasetExpressions As DataSet = Nothing, Optional hashtableExpressions As Hashtable = Nothing, Optional arrayParentCodeList As ArrayList = Nothing) As Boolean

            Dim i As Integer
            Dim sField1 As String = String.Empty
            Dim sExpressionName As String = String.Empty
            Dim sExpressionId As String = String.Empty
            Dim sTempFormula As String = String.Empty
            Dim ExpressionProperty As Object
            Dim hsExp As New Hashtable
            Dim htFormulaExpressions As New Hashtable
            Dim dataRowExpression As DataRow
            Dim dssExpressions As New DataSet
            Dim sbSelect As New StringBuilder
            Dim drExpressions2 As DataRow
            Dim aPK(0) As DataColumn
            Dim arrParentCodeList As ArrayList
            Dim bValidFormula As Boolean = True
            Dim bValidReturn As Boolean = True
            Dim sExpressionField As String = String.Empty

            'build a datatset of condition expressions if not provided
            If datasetExpressions Is Nothing Then
                ' Expressions are loaded with the same Entity, billing office and bUseInPR scope
                ' as this formula, so names resolve against the same set that listing uses.
                Dim oConditionalExpression As UDFConditionExpression = New UDFConditionExpression(Entity, BillingOfficeId)
                oConditionalExpression.bUseInPR = bUseInPR
                dssExpressions = oConditionalExpression.GetExpressions()
            Else
                dssExpressions = datasetExpressions
            End If
            'Create a hash table of expressions if not provided
            If hashtableExpressions Is Nothing Then
                ' The key is set here only when the hashtable is also built here. A caller that
                ' passes its own hashtable must key the dataset itself, as GetConditionFormulas
                ' does.
                aPK(0) = dssExpressions.Tables(0).Columns(0)
                dssExpressions.Tables(0).PrimaryKey = aPK

                For Each drExpressions2 In dssExpressions.Tables(0).Rows
                    ' the format is "({1} AND {4} OR {6}) OR ({7})"
                    sExpressionId = drExpressions2("ConditionExpressionId").ToString.ToUpper
                    If Not sExpressionId.StartsWith("{") Then
                        sExpressionId = "{" & sExpressionId & "}"
                    End If
                    ' Maps each id to its name. Add throws if two rows yield the same id.
                    hsExp.Add(sExpressionId, drExpressions2("ExpressionName"))
                Next
            Else
                hsExp = hashtableExpressions
            End If

            sTempFormula = sDispFormula
            'Replace spaces and parentheses wth indetifier so done confuse substitution
            sTempFormula = Chr(255) & sTempFormula
            sTempFormula = sTempFormula.Replace(" ", Chr(255))
            sTempFormula = sTempFormula.Replace("(", Chr(255) & "(" & Chr(255))
            sTempFormula = sTempFormula.Replace(")", Chr(255) & ")" & Chr(255))
            sTempFormula = sTempFormula & Chr(255)

            ' Convert display formula to formula
            Dim splitStrings() As String
            ' the format is "({1} AND {4} OR {6}) OR ({7})"
            splitStrings = Regex.Split(sDispFormula, " AND | OR |\(|\)| |\n|\r|\t", RegexOptions.IgnoreCase)
            For i = 0 To splitStrings.Length - 1
                sField1 = splitStrings(i).Trim
                If sField1.Length > 0 Then
                    ' ContainsValue is only a quick filter. The loop below finds the id, and when
                    ' two expressions share a name, whichever one the enumeration reaches first is
                    ' used.
                    If hsExp.ContainsValue(sField1) Then
                        For Each ExpressionProperty In hsExp
                            If sField1.CompareTo(ExpressionProperty.value.ToString) = 0 Then
                                sExpressionId = ExpressionProperty.key.ToString()
                                If Not htFormulaExpressions.ContainsKey(sExpressionId) Then
                                    htFormulaExpressions.Add(sExpressionId, sField1)
                                End If

                                ' Replaces the name only where markers sit on both sides, so "Big"
                                ' is not replaced inside "BigOne". Every occurrence is replaced in
                                ' one call.
                                sTempFormula = sTempFormula.Replace(Chr(255) & sField1 & Chr(255), Chr(255) & sExpressionId & Chr(255))
                                ' Stops at the first id found for this name.
                                Exit For          'Next iteration of for loop
                            End If
                        Next
                    End If
                End If
            Next
            ' Turns markers back into spaces. Continuing the example, the result is "( {ID1} AND
            ' {ID2} )" once trimmed and with double spaces reduced.
            sTempFormula = sTempFormula.Replace(Chr(255), " ").Trim()
            sTempFormula = sTempFormula.Replace("  ", " ")

            ' Only a save changes Formula and bUseInPR. Listing calls pass False and leave the
            ' object unchanged.
            If bSave Then

                For Each ExpressionProperty In htFormulaExpressions
                    sExpressionId = ExpressionProperty.key.ToString()
                    ' Rows.Find works because the expression table has its first column set as the
                    ' primary key.
                    dataRowExpression = dssExpressions.Tables(0).Rows.Find(Utility.GetGUID(sExpressionId))
                    If Not dataRowExpression Is Nothing Then
                        ' A single referenced expression with AvailToPR False makes the formula
                        ' unavailable. Ids with no matching row do not count against it.
                        If dataRowExpression("AvailToPR") = False Then
                            bValidFormula = False
                            Exit For
                        End If
                    End If
                Next
                bUseInPR = bValidFormula
                Formula = sTempFormula
            End If

            ' Computed on demand when the caller does not pass a precomputed parent list.
            If arrayParentCodeList Is Nothing Then
                arrParentCodeList = GetParentCodeFieldList(sField)
            Else
                arrParentCodeList = arrayParentCodeList
            End If

            For Each ExpressionProperty In htFormulaExpressions
                sExpressionId = ExpressionProperty.key.ToString()
                dataRowExpression = dssExpressions.Tables(0).Rows.Find(Utility.GetGUID(sExpressionId))
                If Not dataRowExpression Is Nothing Then
                    sExpressionField = dataRowExpression.Item("ExpressionField")
                    ' The comparison is case-sensitive. Only fields starting with "Code" are
                    ' checked, and each one must appear before sField in the code-field layout, or
                    ' the formula is invalid for that field.
                    If String.Compare(sExpressionField.Substring(0, 4), "Code", False) = 0 And Not arrParentCodeList.Contains(sExpressionField) Then
                        bValidReturn = False
                        Exit For
                    End If
                End If
            Next

            ' True when no referenced expression breaks the parent-code rule, including when the
            ' formula references no known expression at all.
            Return bValidReturn
        End Function


#End Region
#Region "Private Methods"

        ''' <summary>
        ''' Populates all of the private properties based on the Formula Id.
        ''' </summary>
        Private Sub GetProperties()
            Dim oDb As DBAccess = New DBAccess()
            Dim objParams As ArrayList = New ArrayList()
            Dim dataReader As IDataReader = Nothing
            Dim sbSql As New StringBuilder

            Try
                With sbSql
                    ' The ordinal reads below depend on this column order.
                    .Append("SELECT Entity, FormulaName, Formula, DispFormula, AvailToPR, BillingOfficeId ")
                    .Append("FROM UDFConditionFormula  WITH (NOLOCK) WHERE ConditionFormulaId=? ")
                End With
                objParams.Add(New CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(FormulaId)))
                ' CloseConnection makes closing the reader also close the connection. That is why
                ' the reader is closed before the objects are released.
                dataReader = oDb.ExecuteReader(sbSql.ToString(), objParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If dataReader.Read() Then
                    Entity = dataReader.GetString(0)
                    FormulaName = dataReader.GetString(1)
                    Formula = dataReader.GetString(2)
                    DispFormula = dataReader.GetString(3)
                    bUseInPR = dataReader.GetBoolean(4)
                    ' A NULL billing office leaves BillingOfficeId at its current value, which is
                    ' empty after the id constructor.
                    If Not dataReader.IsDBNull(5) Then
                        BillingOfficeId = dataReader.GetValue(5).ToString()
                    End If
                Else
                    ' A missing row clears FormulaId, so a later save inserts and a later delete
                    ' does nothing.
                    FormulaId = ""
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                'Reader must be closed before the connection can be closed.
                If Not dataReader Is Nothing Then
                    dataReader.Close()
                    dataReader.Dispose()
                    dataReader = Nothing
                End If
                If Not oDb Is Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                objParams = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns list of parent Code fields that the current field is dependant upon
        ''' </summary>
        ''' <param name="sField">Current Field</param>
        ''' <returns>ArrayList containing Field Names</returns>
        Private Function GetParentCodeFieldList(sField As String) As ArrayList
            ' Asks the section layout for the code fields of this Entity and billing office, in
            ' layout order.
            Dim objUdfSection As New UDFSection(Entity, BillingOfficeId, "")
            Dim drField As DataRow
            Dim dsCodeUDFs As New DataSet
            Dim arrCodeFields As New ArrayList

            dsCodeUDFs = objUdfSection.GetCodeFieldsLayoutOrder
            For Each drField In dsCodeUDFs.Tables(0).Rows
                ' Stops at the current field, so only fields laid out before it are collected. If
                ' sField is not found, every code field is returned. The match is case-sensitive.
                If String.Compare(drField.Item("Field").ToString, sField, False) = 0 Then
                    Exit For
                Else
                    arrCodeFields.Add(drField.Item("Field").ToString)
                End If
            Next

            Return arrCodeFields
        End Function

        ''' <summary>
        ''' Update Formula Name
        ''' </summary>
        ''' <returns>True for successful operation, False for failed operation</returns>
        Private Function UpdateCondFormulaName() As Boolean
            Dim oDb As DBAccess = New DBAccess()
            Dim objParams As ArrayList = New ArrayList()
            Dim sSql As String = String.Empty
            Dim iExpressionId As Integer = 0
            Dim sName As String = String.Empty
            Dim bResult As Integer

            Try
                ' AliasNum is read from the row just written, so this must run after the INSERT or
                ' UPDATE.
                sSql = "SELECT AliasNum " & _
                      "FROM UDFConditionFormula WHERE ConditionFormulaId=? "
                objParams.Add(New CPDBParameter("@FormulapId", DbType.Guid, Utility.GetGUID(FormulaId)))
                iExpressionId = oDb.ExecuteScalar(sSql, objParams, CommandType.Text, 0)
                If IsNumeric(iExpressionId) Then
                    iExpressionId = CType(iExpressionId, Integer)
                Else
                    iExpressionId = 0
                End If
                ' An AliasNum of 12 gives the name "Exp12", which is both stored on the object and
                ' written to the row.
                sName = "Exp" & iExpressionId.ToString
                FormulaName = sName
                objParams.Clear()
                sSql = "UPDATE UDFConditionFormula SET FormulaName=? WHERE ConditionFormulaId=? "
                objParams.Add(New CPDBParameter("@Name", DbType.String, sName))
                objParams.Add(New CPDBParameter("@FormulapId", DbType.Guid, Utility.GetGUID(FormulaId)))
                ' ExecuteNonQuery returns the affected row count, which is kept as an Integer
                ' here.
                bResult = oDb.ExecuteNonQuery(sSql, objParams, CommandType.Text, 0)
                ' These are the same three cache entries SaveConditionFormula removes, so the new
                ' name is not served stale.
                CPCache.MemCache.CacheRemove(CPCache.CacheKeys.UDFConditionalFormulas, CPCache.CacheRegion.UDFMetadataCache, True)
                CPCache.MemCache.CacheRemove(CPCache.CacheKeys.UDFConditionalFormulaResourceFilters, CPCache.CacheRegion.UDFMetadataCache, True)
                CPCache.MemCache.CacheRemove(CPCache.CacheKeys.UDFConditionalFormulaAssociations, CPCache.CacheRegion.UDFMetadataCache, True)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If Not oDb Is Nothing Then
                    oDb.ReleaseObjects()
                    oDb = Nothing
                End If
                objParams = Nothing
            End Try
            ' The row count converts to Boolean on return, so any non-zero count gives True and
            ' zero gives False.
            Return bResult
        End Function

#End Region

    End Class

End Namespace
