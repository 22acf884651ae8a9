' Links a conditional field to conditional formulas stored in UDFConditionFieldFormula, and reads,
' saves and deletes those links. The five-argument constructor first resolves the code type
' summary and then calls GetProperties. GetProperties fills Entity, Field, Formula, bEntityBased,
' bEngEntity, OppCodeType and FieldProperties, and those fields decide which SQL every other
' method runs. GetCondFieldFormulaLists reads the links and turns the pipe-separated code ids into
' display text. The XML wrapper serializes that result. Save and Delete write rows, refresh the
' formula's selected-expression flags and clear two cache regions. IsPlanningRequest combines
' Category and Entity to limit the results to formulas available to planning requests.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.CPCache
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Text

Namespace BusinessServices.ConfigurableFields

    ''' <summary>
    ''' Build an instance with the five-argument constructor to load a field's properties from the
    ''' database. The id-only constructor loads nothing, so the caller must set the public fields
    ''' before calling Save or Delete.
    ''' </summary>
    Public Class UDFCondFieldFormula

        ''' <summary>
        ''' GetProperties sets this only for the Opportunity entity, from two bit columns. Every
        ''' other entity keeps NOTOPP. USEWITHPRANDOPP (3) is the sum of USEWITHPR (1) and
        ''' USEWITHOPP (2).
        ''' </summary>
        Public Enum OPPCODESTYPE
            NOTOPP = -1
            UNUSED = 0
            USEWITHPR = 1
            USEWITHOPP = 2
            USEWITHPRANDOPP = 3
        End Enum

        Public CodeItem As String = String.Empty
        ''' <summary>
        ''' When this is empty, SaveCondFieldFormula inserts a new row and stores the generated id
        ''' here. When it is set, Save updates that row and Delete removes only that row.
        ''' </summary>
        Public ConditonFieldFormulaId As String = String.Empty
        Public Entity As String = String.Empty
        Public Field As String = String.Empty
        ''' <summary>
        ''' A GUID string. When it is empty, the list query does not filter by it and an insert
        ''' stores NULL.
        ''' </summary>
        Public CodeTypeSummary As String = String.Empty
        Public ConditionFormulaId As String = String.Empty
        ''' <summary>
        ''' Pipe-separated code ids, upper-cased on every save.
        ''' </summary>
        Public FilterCodeValues As String = String.Empty
        Public FormulaOrder As Integer = 0
        ''' <summary>
        ''' A non-empty value puts GetProperties into engagement-code mode, which sets bEngEntity.
        ''' It also makes GetCodeTypeSummary return an empty string.
        ''' </summary>
        Public BillingOfficeId As String = String.Empty
        Public ResourceId As String = String.Empty
        Public CodeType As String = String.Empty
        Public Formula As String = String.Empty
        Public FormulaFilter As String = String.Empty
        Public AssEntity As String = String.Empty
        ''' <summary>
        ''' True when the field has both a formula and an associated entity. In that case Formula
        ''' itself is run as the drop-down value query.
        ''' </summary>
        Public bEntityBased As Boolean = False
        Public bEngEntity As Boolean = False
        ''' <summary>
        ''' Only IsPlanningRequest reads this. Nothing here sets it, so callers must assign it
        ''' before listing.
        ''' </summary>
        Public Category As String = String.Empty
        Public OppCodeType As OPPCODESTYPE = OPPCODESTYPE.NOTOPP
        ''' <summary>
        ''' Stored in the ConditionalType column. The list method resolves display values only for
        ''' rows where it is 0.
        ''' </summary>
        Public CondType As Integer = 0
        ''' <summary>
        ''' Holds "Mandatory|NotEditable|Hidden" only when at least one flag is "1", and is empty
        ''' otherwise.
        ''' </summary>
        Public FieldProperties As String = String.Empty

        ''' <summary>
        ''' Has the procedure signature been updated (by adding sLevelType, sWorkgroupLevelId, sGlobalWorkgroupLevelId
        ''' and being called by Windows Client - PrivateBookingRules.cs
        ''' Add overloads to this procedure if you want to keep the old signature
        ''' </summary>
        ''' <param name="sCodeItem"></param>
        ''' <param name="sBillingOfficeId"></param>
        ''' <param name="sLevelType"></param>
        ''' <param name="sWorkgroupLevelId"></param>
        ''' <param name="sGlobalWorkgroupLevelId"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal sCodeItem As String, ByVal sBillingOfficeId As String, ByVal sLevelType As String, ByVal sWorkgroupLevelId As String, ByVal sGlobalWorkgroupLevelId As String)
            ' Trim throws if sCodeItem or sBillingOfficeId is Nothing.
            Me.CodeItem = sCodeItem.Trim().ToString()
            Me.BillingOfficeId = sBillingOfficeId.Trim().ToString()
            ' BillingOfficeId and CodeItem must be assigned before this call. GetCodeTypeSummary
            ' returns empty whenever BillingOfficeId is set, and its queries read the CodeItem
            ' field, not its own sCodeType argument.
            Me.CodeTypeSummary = GetCodeTypeSummary(sCodeItem, sLevelType, sWorkgroupLevelId, sGlobalWorkgroupLevelId)
            ' Without this call, Entity and Field stay empty and every list query matches nothing.
            Me.GetProperties()
        End Sub

        Public Sub New(ByVal sConditonFieldFormulaId As String)
            Me.ConditonFieldFormulaId = sConditonFieldFormulaId
        End Sub

        ''' <summary>
        ''' ConditionalType 0 or 1 restricts the rows to that type, and 2 returns all types. The
        ''' result is the link rows plus two added columns, dispvalues and hasdeletedvalues.
        ''' </summary>
        Public Function GetCondFieldFormulaLists(ByVal ConditionalType As Integer) As System.Data.DataSet
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim ds As New DataSet
            Dim dsCondValues As New DataSet
            Dim sSql As New StringBuilder
            Dim drCond, drCodeVal As DataRow
            Dim sDisp As String = String.Empty
            Dim arValidValueList As String()
            Dim iInd As Integer
            Dim sValue As String = String.Empty
            Dim ArAllCodes(0) As DataColumn
            Dim sCondValuesSql As String = String.Empty
            Dim bIsProcessingRequest As Boolean = False
            Dim bHasDeletedValues As Boolean = False
            Dim dcDispCol As New DataColumn("dispvalues", GetType(String))

            ' if case of Project Request/Engagement Request, DisplayType=0 & UsedWithPlanningRequests=1
            bIsProcessingRequest = IsPlanningRequest()

            Try
                ' A code-type or entity-based field is scoped by entity and field. An engagement
                ' code is scoped by billing office and field.
                If Me.bEngEntity = False Then
                    With sSql
                        .Append("SELECT cdf.ConditionFormulaId, cf.FormulaName, cf.DispFormula, ")
                        .Append("cdf.ConditionFieldFormulaId, isnull(cdf.FilterCodeValues,'') As FilterCodeValues, ")
                        .Append("cdf.ConditionalType ")
                        .Append("FROM UDFConditionFieldFormula cdf  WITH (NOLOCK) ")
                        .Append("LEFT OUTER JOIN UDFConditionFormula cf  WITH (NOLOCK) ON cf.ConditionFormulaId = cdf.ConditionFormulaId ")
                        .Append("WHERE cdf.entity=@Entity and cdf.field=@Field ")
                        If ConditionalType <> 2 Then
                            .Append("and ConditionalType=" + ConditionalType.ToString() + " ")
                        End If
                        ' A planning request sees only formulas with AvailToPR=1. A plain
                        ' Opportunity sees only those with AvailToPR=0. Other entities get no
                        ' AvailToPR filter.
                        If bIsProcessingRequest Then
                            .Append("And cf.AvailToPR=1 ")
                        ElseIf String.Compare(Entity, "Opportunity", False) = 0 Then
                            '*** DisplayType=1 & UsedWithPR=0
                            .Append("And cf.AvailToPR=0  ")
                        End If
                        ' This clause and the parameter added below use the same condition, so
                        ' change both together or the parameter will be missing.
                        If (Me.bEntityBased = False And Me.CodeTypeSummary.Length > 0) Then
                            .Append("And cdf.CodeTypeSummary=@CodeTypeSummary ")
                        End If
                        .Append("ORDER BY cdf.FormulaOrder ")
                    End With

                    args.Add(New CPDBParameter("@Entity", DbType.String, Me.Entity))
                    args.Add(New CPDBParameter("@Field", DbType.String, Me.Field))
                    If (Me.bEntityBased = False And Me.CodeTypeSummary.Length > 0) Then
                        args.Add(New CPDBParameter("@CodeTypeSummary", DbType.Guid, Utility.GetGUID(Me.CodeTypeSummary)))
                    End If

                Else

                    With sSql
                        .Append("SELECT cdf.ConditionFormulaId, cf.FormulaName, cf.DispFormula, ")
                        .Append("cdf.ConditionFieldFormulaId, isnull(cdf.FilterCodeValues,'') As FilterCodeValues, ")
                        .Append("cdf.ConditionalType ")
                        .Append("FROM UDFConditionFieldFormula cdf  WITH (NOLOCK) ")
                        .Append("LEFT OUTER JOIN UDFConditionFormula cf  WITH (NOLOCK) ON cf.ConditionFormulaId = cdf.ConditionFormulaId ")
                        .Append("WHERE cdf.BillingOfficeId=@BoId and cdf.Field=@Field ")
                        If ConditionalType <> 2 Then
                            .Append("and ConditionalType=" + ConditionalType.ToString() + " ")
                        End If
                        .Append("ORDER BY cdf.FormulaOrder ")
                    End With

                    args.Add(New CPDBParameter("@BoId", DbType.Guid, Utility.GetGUID(Me.BillingOfficeId)))
                    args.Add(New CPDBParameter("@Field", DbType.String, Me.Field))
                End If

                ds = dba.ExecuteDataSet(sSql.ToString(), args, CommandType.Text, MissingSchemaAction.Add, 0)

                ' The defaults give rows that are never resolved, such as type-1 rows or a call
                ' with ConditionalType 1, an empty display string and False.
                dcDispCol.DefaultValue = ""
                ds.Tables(0).Columns.Add(dcDispCol)
                ' Set a default of false 
                dcDispCol = New DataColumn("hasdeletedvalues", GetType(Boolean))
                dcDispCol.DefaultValue = False
                ds.Tables(0).Columns.Add(dcDispCol)

                ' A type-1-only request never needs code descriptions, so the second query is
                ' skipped.
                If Not ConditionalType = 1 Then
                    If Me.bEntityBased Then
                        ' The entity-based formula runs with no parameters, because nothing is
                        ' added to the cleared args for that case.
                        sCondValuesSql = Me.Formula
                    ElseIf Me.bEngEntity Then
                        sCondValuesSql = "SELECT EngagementCodeDetailId, Description FROM Engagementcodedetail  WITH (NOLOCK) WHERE engagementcodeId=@EngagementCodeId and billingofficeId=@BoId and deleted=0 "
                    Else
                        sCondValuesSql = "SELECT CodeDetail, Description FROM CodeDetail  WITH (NOLOCK) WHERE CodeType=@CodeType And CodeTypeSummary=@CodeTypeSummary and deleted = 0 "
                    End If
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Load all the dropdown values
                        args.Clear()
                        If Not (Me.bEntityBased) Then
                            If (Me.bEngEntity) Then
                                args.Add(New CPDBParameter("@EngagementCodeId", DbType.String, Me.CodeItem))
                                args.Add(New CPDBParameter("@BoId", DbType.Guid, Utility.GetGUID(Me.BillingOfficeId)))
                            Else
                                args.Add(New CPDBParameter("@CodeType", DbType.String, Me.CodeItem))
                                args.Add(New CPDBParameter("@CodeTypeSummary", DbType.Guid, Utility.GetGUID(Me.CodeTypeSummary)))
                            End If
                        End If
                        dsCondValues = dba.ExecuteDataSet(sCondValuesSql, args, CommandType.Text, MissingSchemaAction.Add, 0)
                        ' Keying on the first column lets Rows.Find look up each filter id. That
                        ' column must therefore hold ids comparable to Utility.GetGUID values.
                        ArAllCodes(0) = dsCondValues.Tables(0).Columns(0)
                        dsCondValues.Tables(0).PrimaryKey = ArAllCodes

                        For Each drCond In ds.Tables(0).Rows
                            If drCond("ConditionalType") = 0 Then
                                sDisp = ""
                                bHasDeletedValues = False
                                ' Splitting "A|B|" gives "A", "B" and "". Empty pieces are skipped
                                ' below.
                                arValidValueList = drCond("FilterCodeValues").ToString().Split("|"c)
                                For iInd = 0 To (arValidValueList.Length - 1)
                                    ' Upper-cased to match the form written by
                                    ' SaveCondFieldFormula.
                                    sValue = arValidValueList(iInd).Trim().ToUpper()
                                    If (sValue.Length > 0) Then
                                        drCodeVal = dsCondValues.Tables(0).Rows.Find(Utility.GetGUID(sValue))
                                        If (Not drCodeVal Is Nothing) Then
                                            If Not (drCodeVal.IsNull(1)) Then
                                                ' Each found code adds its description and a pipe. A
                                                ' null description still adds a pipe, so positions
                                                ' stay aligned with the ids.
                                                sDisp = sDisp + drCodeVal.Item(1).ToString + "|"
                                            Else
                                                sDisp = sDisp & "|"
                                            End If
                                        Else ' Case of deleted values
                                            bHasDeletedValues = True
                                            ' Only the returned row's copy of FilterCodeValues is
                                            ' edited. Nothing is written back to the database
                                            ' here.
                                            drCond("FilterCodeValues") = drCond("FilterCodeValues").ToString().Replace(sValue + "|", "")
                                        End If
                                    End If
                                Next

                                ' Drops the trailing pipe. For ids "X|Y" with descriptions Red and
                                ' Blue, the text "Red|Blue|" becomes "Red|Blue".
                                If (sDisp.Length > 0 AndAlso sDisp.LastIndexOf("|"c) = sDisp.Length - 1) Then sDisp = sDisp.Substring(0, sDisp.Length - 1)
                                drCond("dispvalues") = sDisp
                                drCond("hasdeletedvalues") = bHasDeletedValues

                            End If
                        Next
                    End If
                End If

                dcDispCol = Nothing
                ' A copy is returned because ds is disposed in Finally.
                Return ds.Copy()

            Catch ex As Exception
                ' Wraps and rethrows, so the caller sees the original message with the first
                ' exception as the inner one.
                Throw New Exception(ex.Message, ex)
            Finally
                If Not (ds Is Nothing) Then
                    ds.Dispose()
                    ds = Nothing
                End If
                If Not (dsCondValues Is Nothing) Then
                    dsCondValues.Dispose()
                    dsCondValues = Nothing
                End If
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
                sSql = Nothing
            End Try


        End Function

        ''' <summary>
        ''' True lists type-0 links (value filters) and False lists type-1 links. The result is a
        ''' &lt;lists&gt; root with one &lt;list&gt; element per row.
        ''' </summary>
        Public Function GetCondFieldFormulaListByXML(ByVal bCondValues As Boolean) As String
            Dim xDoc As New XmlDocument
            Dim xElem, xElemF As XmlElement
            Dim sCondFID, sValues As String
            Dim ds As New DataSet
            Dim xRow As DataRow

            sCondFID = String.Empty
            sValues = String.Empty

            Try
                xDoc.LoadXml("<lists/>")
                xElem = xDoc.DocumentElement

                If bCondValues Then
                    ds = Me.GetCondFieldFormulaLists(0)
                Else
                    ds = Me.GetCondFieldFormulaLists(1)
                End If

                For Each xRow In ds.Tables(0).Rows
                    xElemF = xDoc.CreateElement("list")

                    ' The ids are written in braced GUID form.
                    xElemF.SetAttribute("conditionformulaid", Utility.AppendBracesToId(xRow("ConditionFormulaId").ToString()))
                    xElemF.SetAttribute("formulaname", xRow("FormulaName").ToString)
                    If xRow.IsNull("DispFormula") Then
                        xElemF.SetAttribute("formula", "")
                    Else
                        xElemF.SetAttribute("formula", xRow("DispFormula").ToString)
                    End If
                    xElemF.SetAttribute("conditiondatafieldformulaid", Utility.AppendBracesToId(xRow("ConditionFieldFormulaId").ToString()))
                    If xRow.IsNull("FilterCodeValues") Then
                        sCondFID = ""
                    Else
                        sCondFID = xRow("FilterCodeValues").ToString()
                    End If
                    If xRow.IsNull("dispvalues") Then
                        sValues = ""
                    Else
                        sValues = xRow("dispvalues").ToString()
                    End If
                    ' values holds the display text and valuesid holds the raw ids, with any
                    ' missing codes already stripped by the list method.
                    xElemF.SetAttribute("values", sValues)
                    xElemF.SetAttribute("valuesid", sCondFID)

                    If CBool(xRow("hasdeletedvalues")) Then
                        xElemF.SetAttribute("hasdeletedvalues", 1)
                    Else
                        xElemF.SetAttribute("hasdeletedvalues", 0)
                    End If

                    xElem.AppendChild(xElemF)
                Next

            Catch ex As Exception
                ' Errors do not throw. Callers must check for an <error> root whose text is the
                ' exception message.
                xDoc.LoadXml("<error/>")
                xDoc.DocumentElement.InnerText = ex.Message
            Finally
                xElem = Nothing
                xElemF = Nothing
            End Try

            Return xDoc.OuterXml
        End Function

        ''' <summary>
        ''' Delegates to UDFConditionFormula, scoped to this entity and billing office and marked
        ''' for planning-request use when that applies.
        ''' </summary>
        Public Function GetAllCondFormulas(ByVal bShowAllFormulas As Boolean) As System.Data.DataSet
            Dim objCondFormula As New UDFConditionFormula(Me.Entity, Me.BillingOfficeId)

            ' if case of Project Request/Engagement Request, DisplayType=0 & UsedWithPlanningRequests=1
            objCondFormula.bUseInPR = IsPlanningRequest()

            Return objCondFormula.GetConditionFormulas(bShowAllFormulas, Me.Field)
        End Function

        Public Function GetAllCondFormulasByXML(ByVal bShowAllFormulas As Boolean) As String
            Dim objCondFormula As New UDFConditionFormula(Me.Entity, Me.BillingOfficeId)

            ' if case of Project Request/Engagement Request, DisplayType=0 & UsedWithPlanningRequests=1
            objCondFormula.bUseInPR = IsPlanningRequest()

            Return objCondFormula.GetConditionFormulasByXML(bShowAllFormulas, Me.Field)
        End Function

        ''' <summary>
        ''' Passes the planning-request state along so the expression list matches the formulas
        ''' offered.
        ''' </summary>
        Public Function GetCondExpressionList(ByVal sLangId As String, ByVal bITD As Boolean) As System.Data.DataSet
            Dim objCondExpr As New UDFConditionExpression(Me.Entity, Me.BillingOfficeId)
            Return objCondExpr.GetExpressionList(sLangId, bITD, IsPlanningRequest())
        End Function
        Public Function GetCondExpressionListByXML(ByVal sLangId As String, ByVal bITD As Boolean) As String
            Dim objCondExpr As New UDFConditionExpression(Me.Entity, Me.BillingOfficeId)
            Return objCondExpr.GetExpressionListByXML(sLangId, bITD, IsPlanningRequest())
        End Function

        ''' <summary>
        ''' Returns an empty string on success and the exception message on failure. It never
        ''' throws.
        ''' </summary>
        Public Function SaveCondFieldFormula() As String
            Dim strError As String = String.Empty
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim sSql As New StringBuilder
            Try

                If Me.ConditonFieldFormulaId.Length = 0 Then
                    ' The new id is stored in ConditonFieldFormulaId only after the insert
                    ' succeeds, so a later call updates instead of inserting twice.
                    Dim sNewId As String = System.Guid.NewGuid().ToString()
                    With sSql
                        .Append("INSERT INTO UDFConditionFieldFormula ")
                        .Append("(ConditionFieldFormulaId ")
                        .Append(",Entity ")
                        .Append(",Field ")
                        .Append(",CodeTypeSummary ")
                        .Append(",ConditionFormulaId ")
                        .Append(",FilterCodeValues ")
                        .Append(",FormulaOrder ")
                        .Append(",BillingOfficeId ")
                        .Append(",CreatedOn ")
                        .Append(",CreatedBy ")
                        .Append(",UpdatedOn ")
                        .Append(",UpdatedBy ")
                        .Append(",ConditionalType) ")
                        ' The placeholder @CodeSummayType must stay spelled exactly as in the
                        ' parameters added below.
                        .Append(" VALUES(@ConditionFieldFormulaId,@Entity,@Field,@CodeSummayType,@ConditionFormulaId,@FilterCodeValues,@FormulaOrder,@BillingOfficeId, getdate(),@CreatedBy, NULL, NULL,@ConditionalType)")
                    End With

                    args.Add(New CPDBParameter("@ConditionFieldFormulaId", DbType.Guid, Utility.GetGUID(sNewId)))
                    args.Add(New CPDBParameter("@Entity", DbType.String, Me.Entity))
                    args.Add(New CPDBParameter("@Field", DbType.String, Me.Field))
                    If Me.CodeTypeSummary.Length = 0 Then
                        args.Add(New CPDBParameter("@CodeSummayType", DbType.Guid, System.DBNull.Value))
                    Else
                        args.Add(New CPDBParameter("@CodeSummayType", DbType.Guid, Utility.GetGUID(Me.CodeTypeSummary)))
                    End If
                    args.Add(New CPDBParameter("@ConditionFormulaId", DbType.Guid, Utility.GetGUID(Me.ConditionFormulaId)))
                    ' Stored upper-cased so that the upper-cased ids built in
                    ' GetCondFieldFormulaLists match the stored text.
                    args.Add(New CPDBParameter("@FilterCodeValues", DbType.String, Me.FilterCodeValues.ToUpper()))
                    args.Add(New CPDBParameter("@FormulaOrder", DbType.Int32, Me.FormulaOrder))
                    If Me.BillingOfficeId.Length = 0 Then
                        args.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, System.DBNull.Value))
                    Else
                        args.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(Me.BillingOfficeId)))
                    End If
                    args.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(Me.ResourceId)))
                    args.Add(New CPDBParameter("@ConditionalType", DbType.Int32, Me.CondType))

                    dba.ExecuteNonQuery(sSql.ToString, args, CommandType.Text, 0)
                    Me.ConditonFieldFormulaId = sNewId

                Else ' Case of update

                    ' An update changes only the filter values, order, conditional type and audit
                    ' columns. The entity, field and formula link stay as inserted.
                    With sSql
                        .Append("UPDATE UDFConditionFieldFormula ")
                        .Append("SET FilterCodeValues=@FilterCodeValues ")
                        .Append(",FormulaOrder=@FormulaOrder ")
                        .Append(",UpdatedOn=getdate() ")
                        .Append(",UpdatedBy=@UpdatedBy ")
                        .Append(",ConditionalType=@ConditionalType ")
                        .Append("WHERE ConditionFieldFormulaId=@ConditionFieldFormulaId ")
                    End With

                    args.Add(New CPDBParameter("@FilterCodeValues", DbType.String, Me.FilterCodeValues.ToUpper()))
                    args.Add(New CPDBParameter("@FormulaOrder", DbType.Int32, Me.FormulaOrder))
                    args.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(Me.ResourceId)))
                    args.Add(New CPDBParameter("@ConditionalType", DbType.Int32, Me.CondType))
                    args.Add(New CPDBParameter("@ConditionFieldFormulaId", DbType.Guid, Utility.GetGUID(Me.ConditonFieldFormulaId)))
                    dba.ExecuteNonQuery(sSql.ToString, args, CommandType.Text, 0)
                End If

                ' Runs after both insert and update, marking the expressions of the linked formula
                ' as selected.
                Dim CondFormula As New UDFConditionFormula(Me.ConditionFormulaId)
                CondFormula.ResourceId = Me.ResourceId
                CondFormula.UpdateCondExpressionSelectedFlag(True, New Hashtable)

                ' Clear the cache of all conditional formulaids
                MemCache.CacheClearRegion(CacheRegion.LazyTenantArtifacts, True)
                ' Both regions are cleared so that cached formula data is reloaded after the
                ' change.
                MemCache.CacheClearRegion(CacheRegion.Metadata, True)
            Catch ex As Exception
                strError = ex.Message
            Finally
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
                sSql = Nothing
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' With an id, deletes that one link. Without an id, deletes every link for the field.
        ''' Returns the error message or an empty string.
        ''' </summary>
        Public Function DeleteCondFieldFormula() As String
            Dim strError As String = String.Empty
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim sSql As String = String.Empty
            Dim ds As New DataSet
            Dim dr As DataRow
            Dim FieldsHash As New Hashtable

            Try

                If (Me.ConditonFieldFormulaId.Length > 0) Then
                    sSql = "DELETE UDFConditionFieldFormula WHERE ConditionFieldFormulaId=? "
                    args.Add(New CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(Me.ConditonFieldFormulaId)))
                    dba.ExecuteNonQuery(sSql, args, CommandType.Text, 0)

                    ' Built after the delete, so it holds only field tokens still used by formulas
                    ' linked to other fields. The flag update is given that set.
                    FieldsHash = Me.GetCondFieldFormulaByEntity()
                    Dim CondFormula As New UDFConditionFormula(Me.ConditionFormulaId)
                    CondFormula.ResourceId = Me.ResourceId
                    CondFormula.UpdateCondExpressionSelectedFlag(False, FieldsHash)

                Else
                    ' The links are read before the delete so their formula ids are still known
                    ' for the flag updates in the loop below.
                    ds = Me.GetCondFieldFormulaLists(2)
                    If (Me.bEngEntity = False) Then
                        sSql = "DELETE UDFConditionFieldFormula WHERE Field = @Field And Entity = @Entity"
                    Else
                        sSql = "DELETE UDFConditionFieldFormula WHERE Field = @Field And BillingOfficeId = @BillingOfficeId"
                    End If
                    args.Add(New CPDBParameter("@Field", DbType.String, Me.Field))
                    ' The SQL above is chosen by bEngEntity, while this parameter is chosen by
                    ' BillingOfficeId. GetProperties sets bEngEntity exactly when BillingOfficeId
                    ' is non-empty, so the two agree after the full constructor.
                    If Me.BillingOfficeId.Length = 0 Then
                        args.Add(New CPDBParameter("@Entity", DbType.String, Me.Entity))
                    Else
                        args.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(Me.BillingOfficeId)))
                    End If
                    dba.ExecuteNonQuery(sSql, args, CommandType.Text, 0)

                    FieldsHash = Me.GetCondFieldFormulaByEntity()

                    For Each dr In ds.Tables(0).Rows
                        Dim CondFormula As New UDFConditionFormula(dr("ConditionFormulaId").ToString())
                        CondFormula.ResourceId = Me.ResourceId
                        CondFormula.UpdateCondExpressionSelectedFlag(False, FieldsHash)
                    Next
                End If

                ' Clear the cache of all conditional formulaids
                MemCache.CacheClearRegion(CacheRegion.LazyTenantArtifacts, True)
                MemCache.CacheClearRegion(CacheRegion.Metadata, True)

            Catch ex As Exception
                strError = ex.Message
            Finally
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
            End Try

            Return strError
        End Function

        ''' <summary>
        ''' Counts every link row that references ConditionFormulaId, whichever field it belongs to,
        ''' and returns True when the count is above zero.
        ''' </summary>
        Public Function IsFormulaUsedByOtherFields() As Boolean
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim sSql As String = String.Empty
            Dim bRetVal As Boolean = False

            Try

                sSql = "SELECT COUNT(1) FROM UDFConditionFieldFormula  WITH (NOLOCK) WHERE ConditionFormulaId = ? "
                args.Add(New CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(Me.ConditionFormulaId)))
                If (CType(dba.ExecuteScalar(sSql, args, CommandType.Text, 0), Integer) > 0) Then
                    bRetVal = True
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
            End Try

            Return bRetVal
        End Function

        ''' <summary>
        ''' Decription: Get field id's from formulas of all system and user defined conditional formula
        '''             unique field id's across all formulas are returned
        ''' </summary>
        ''' <returns>Hashtable: <FieldId,FieldId></FieldId></returns>
        ''' <remarks>
        ''' </remarks>
        Public Function GetCondFieldFormulaByEntity() As Hashtable
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim sSql As String = String.Empty
            Dim FieldsHash As New Hashtable
            Dim dr As IDataReader = Nothing

            Dim arValidValueList As String()
            Dim iInd As Integer
            Dim sFormula As String = String.Empty
            Dim sValue As String = String.Empty

            Try
                If (Me.bEngEntity = False) Then
                    sSql = "SELECT distinct uf.ConditionFormulaId, cast(uc.Formula as nvarchar(4000)) FROM UDFConditionFieldFormula uf  WITH (NOLOCK) " _
                            & " left outer join udfconditionformula uc  WITH (NOLOCK) on uf.conditionformulaid= uc.conditionformulaid " _
                            & " WHERE uf.Entity = ?  And uf.Field<>?  "
                Else
                    sSql = "SELECT distinct uf.ConditionFormulaId, cast(uc.Formula as nvarchar(4000)) FROM UDFConditionFieldFormula uf  WITH (NOLOCK) " _
                            & " left outer join udfconditionformula uc  WITH (NOLOCK) on uf.conditionformulaid= uc.conditionformulaid " _
                            & " WHERE uf.BillingofficeId = ?  And uf.Field<>?  "
                End If

                If (Me.bEngEntity = False) Then
                    args.Add(New CPDBParameter("@Id", DbType.String, Me.Entity))
                Else
                    args.Add(New CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(Me.BillingOfficeId)))
                End If
                args.Add(New CPDBParameter("@Field", DbType.String, Me.Field))

                ' CloseConnection closes the connection when the reader is closed in Finally.
                dr = dba.ExecuteReader(sSql, args, CommandType.Text, CommandBehavior.CloseConnection, 0)

                While dr.Read()
                    ' For "(F1 AND F2) or F3", the split gives "", "F1", "F2", "", "F3". The empty
                    ' pieces are dropped, so F1, F2 and F3 become keys. Any other token left
                    ' between spaces is also added as a key.
                    arValidValueList = Regex.Split(dr.GetString(1), " AND | OR |\(|\)| |\n|\r|\t", RegexOptions.IgnoreCase)
                    For iInd = 0 To (arValidValueList.Length - 1)

                        If (arValidValueList(iInd).Trim().Length > 0) AndAlso (Not FieldsHash.ContainsKey(arValidValueList(iInd).Trim())) Then
                            FieldsHash.Add(arValidValueList(iInd).Trim(), arValidValueList(iInd).Trim())
                        End If

                    Next
                End While

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If (Not dr Is Nothing) Then
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
            End Try

            Return FieldsHash
        End Function


        ' Get the properties of the conditional field 
        ' CodeType,Formula,FieldProperties, UsedWithPlaningRequests & UseWithCandidates
        ' Assign the properties locally
        ''Returns throws error
        Private Function GetProperties() As Boolean
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim sSql As New StringBuilder
            Dim sFormulaUpper As String = String.Empty

            Try
                ' Reset first, so that a non-empty BillingOfficeId alone sets it.
                Me.bEngEntity = False
                If (Me.BillingOfficeId.Length = 0) Then
                    With sSql
                        .Append("SELECT t.titledefinitiontype, cm.entity, cm.field, t.Formula, ")
                        .Append("dbo.F_UDFEntityToFull(t.AssociatedEntity), ")
                        .Append("t.UsedWithPlanningRequests, t.UseWithCandidates ")
                        .Append(", (cm.Mandatory +'|' + cm.NotEditable +'|' + cm.Hidden) As Properties ")
                        .Append("FROM cpmetadata cm  WITH (NOLOCK) ")
                        ' A title definition item is the entity name joined directly to the field
                        ' name.
                        .Append("LEFT OUTER JOIN titledefinition  t  WITH (NOLOCK) ON cm.entity+cm.field = t.item ")
                        .Append("WHERE t.Item=? ")
                    End With
                    args.Add(New CPDBParameter("@Item", DbType.String, Me.CodeItem))
                Else
                    Me.bEngEntity = True
                    With sSql
                        ' An engagement code reports its CodeType as the entity name plus "Code".
                        .Append("SELECT cm.entity+'Code', cm.entity, cm.field, ec.Formula, ")
                        .Append("dbo.F_UDFEntityToFull(ec.AssociatedEntity) As AssEntity ")
                        .Append(", (cm.Mandatory +'|' + cm.NotEditable +'|' + cm.Hidden) As Properties ")
                        .Append("FROM EngagementCodes ec  WITH (NOLOCK) ")
                        .Append("LEFT OUTER JOIN cpmetadata cm  WITH (NOLOCK) ON cm.entity+cm.field=ec.EngagementCodeId ")
                        .Append("WHERE ec.BillingOfficeId=? and EngagementCodeId=? ")
                    End With
                    args.Add(New CPDBParameter("@BOId", DbType.Guid, Utility.GetGUID(Me.BillingOfficeId)))
                    args.Add(New CPDBParameter("@Item", DbType.String, Me.CodeItem))
                End If

                dr = dba.ExecuteReader(sSql.ToString, args, CommandType.Text, CommandBehavior.CloseConnection, 0)
                ' Only the first row is used. With no row, Entity, Field and the other properties
                ' keep their previous values.
                If (dr.Read()) Then
                    Me.CodeType = dr.GetString(0)
                    Me.Entity = dr.GetString(1)
                    Me.Field = dr.GetString(2)
                    ' Case of Entity based field
                    If ((Not dr.IsDBNull(3)) And (Not dr.IsDBNull(4))) Then
                        Me.bEntityBased = True
                        Me.Formula = dr.GetString(3)
                        Me.AssEntity = dr.GetString(4).Trim()
                        sFormulaUpper = Me.Formula.ToUpper()
                        Dim iColumnName, iFromClause, iWhereClause As Integer
                        ' Keeps the text up to the first comma plus everything from FROM onward.
                        ' For "SELECT ID, NAME FROM T WHERE X=1", comma 9 and FROM 16 give "SELECT
                        ' ID FROM T WHERE X=1". Without a WHERE, FormulaFilter stays empty.
                        iColumnName = sFormulaUpper.IndexOf(","c)
                        iFromClause = sFormulaUpper.IndexOf("FROM")
                        iWhereClause = sFormulaUpper.IndexOf("WHERE")
                        If (iColumnName > 0 And iFromClause > 0 And iWhereClause > 0) Then
                            Me.FormulaFilter = sFormulaUpper.Substring(0, iColumnName) + " " + sFormulaUpper.Substring(iFromClause)
                        End If
                    End If

                    ' Case of UDF Metadata with Used with Planning Requests properties
                    If (String.Compare(Me.Entity, "Opportunity", False) = 0) Then
                        ' Availability for Pr & Opportunity tab forms
                        If (dr.GetBoolean(5)) Then
                            If (dr.GetBoolean(6)) Then
                                ' Avail for P/R, Opp & Candidates
                                Me.OppCodeType = OPPCODESTYPE.USEWITHPRANDOPP
                            Else
                                ' Avail for P/R only
                                Me.OppCodeType = OPPCODESTYPE.USEWITHPR
                            End If
                        Else
                            If (dr.GetBoolean(6)) Then
                                ' Availability for Opportunity tab forms
                                Me.OppCodeType = OPPCODESTYPE.USEWITHOPP
                            Else
                                Me.OppCodeType = OPPCODESTYPE.UNUSED
                            End If
                        End If
                    End If

                    ' Get the properties of the field
                    If (Me.bEngEntity) Then
                        If (dr.GetString(5).IndexOf("1") > -1) Then
                            Me.FieldProperties = dr.GetString(5)
                        Else
                            Me.FieldProperties = ""
                        End If
                    Else
                        If (dr.GetString(7).IndexOf("1") > -1) Then
                            Me.FieldProperties = dr.GetString(7)
                        Else
                            Me.FieldProperties = ""
                        End If
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If Not (dr Is Nothing) Then
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
                sSql = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns an empty string when the code or level is blank, or when a billing office is
        ''' set. Otherwise it returns the first CodeTypeSummary found for the lookup level.
        ''' </summary>
        Private Function GetCodeTypeSummary(ByVal sCodeType As String, ByVal sLevelType As String, ByVal sWorkgroupLevelId As String, ByVal sGlobalWorkgroupLevelId As String) As String
            Dim dba As New DBAccess
            Dim args As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim sSql As New StringBuilder
            Dim sRetVal As String = String.Empty

            If ((sCodeType.Trim.Length = 0) Or (sLevelType.Trim.Length = 0) Or Me.BillingOfficeId.Length > 0) Then
                Return sRetVal
            End If

            Try
                ''Assign value by Levels
                Select Case sLevelType.Trim.ToUpper()
                    Case "WORKGROUPLOOKUP"
                        With sSql
                            .Append("SELECT CTS.CodeTypeSummary FROM CodeTypeSummary CTS  WITH (NOLOCK) ")
                            .Append("INNER JOIN WorkGroupLookup SL  WITH (NOLOCK) ON CTS.CodeTypeSummary = SL.Code ")
                            .Append("AND SL.WorkGroupId = @WID ")
                            .Append("WHERE CTS.CodeType = @Item")
                        End With
                        args.Add(New CPDBParameter("@WID", DbType.Guid, Utility.GetGUID(sWorkgroupLevelId)))
                        args.Add(New CPDBParameter("@Item", DbType.String, CodeItem))
                    Case "GLOBALWORKGROUPLOOKUP"
                        With sSql
                            .Append("SELECT CTS.CodeTypeSummary FROM CodeTypeSummary CTS  WITH (NOLOCK) ")
                            .Append("INNER JOIN GlobalWorkGroupLookup SL  WITH (NOLOCK) ON CTS.CodeTypeSummary = SL.Code ")
                            .Append("AND SL.GlobalWorkGroupId =? ")
                            .Append("WHERE CTS.CodeType =?")
                        End With
                        args.Add(New CPDBParameter("@WID", DbType.Guid, Utility.GetGUID(sGlobalWorkgroupLevelId)))
                        args.Add(New CPDBParameter("@Item", DbType.String, CodeItem))
                    Case "SYSTEMLOOKUP"
                        With sSql
                            .Append("SELECT CTS.CodeTypeSummary FROM CodeTypeSummary CTS  WITH (NOLOCK) ")
                            .Append("INNER JOIN SystemLookup SL  WITH (NOLOCK) ON CTS.CodeTypeSummary = SL.Code ")
                            .Append("WHERE CTS.CodeType =? ")
                        End With
                        args.Add(New CPDBParameter("@Item", DbType.String, CodeItem))
                End Select
                dr = dba.ExecuteReader(sSql.ToString, args, CommandType.Text, CommandBehavior.CloseConnection, 0)

                ' Only the first matching summary is taken, as text.
                If (dr.Read()) Then
                    sRetVal = dr.GetValue(0).ToString()
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                sSql = Nothing
                If Not (dr Is Nothing) Then
                    dr.Close()
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not (dba Is Nothing) Then
                    dba.ReleaseObjects()
                    dba = Nothing
                End If
                args = Nothing
            End Try

            Return sRetVal
        End Function


        ''' <summary>
        ''' This function determines if this is planning request. Planning requests carry special properties
        ''' </summary>
        ''' <returns>True/False</returns>
        ''' <remarks></remarks>
        Private Function IsPlanningRequest() As Boolean
            ' Both comparisons are case-sensitive, so only exactly "Request" and "Opportunity"
            ' count as a planning request.
            If ((String.Compare(Me.Category, "Request", False) = 0) And (String.Compare(Me.Entity, "Opportunity", False) = 0)) Then
                Return True
            Else
                Return False
            End If
        End Function


    End Class


End Namespace
