' Stores and queries condition expressions in the UDFConditionExpression table; each one is a
' named test of a field against an operand and a value, scoped to an entity or to a billing
' office. Public fields hold one row's values. The ExpressionId constructor loads them through
' GetProperties, while the entity and billing-office constructor sets only the scope that the
' listing methods filter on. Every write (save, delete, selection change, rename) clears the
' UDFCache region of CPCache.MemCache afterwards. GetExpressions is the shared source for
' ValidateExpression, GetExpressionsHashtable and IsEntityHasConditionExpression, and
' GetExpressionList feeds GetExpressionListByXML. Each method opens its own DBAccess, releases it
' in Finally, and rethrows any failure as a new exception with the same message.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace BusinessServices.ConfigurableFields

''' <summary>
''' One instance carries a single expression's column values in public fields. BillingOfficeId,
''' Entity and bUseInPR also decide which rows the query methods read or update. When
''' BillingOfficeId is non-empty it takes precedence over Entity in every scope choice.
''' </summary>
Public Class UDFConditionExpression
    Inherits Core.BusinessBase

#Region " Class Member Variables "
    ''' <summary>
    ''' Entity name used as the row filter when BillingOfficeId is empty.
    ''' Get_UDF_PurgeSelectedOptions upper-cases this field in place, so it stays upper-case on the
    ''' object after that call.
    ''' </summary>
    Public Entity As String = String.Empty
    ''' <summary>
    ''' An empty name at save time makes SaveExpression generate one from the row's AliasNum.
    ''' </summary>
    Public ExpName As String = String.Empty
    ''' <summary>
    ''' Either "Entity.Field" with a dot or a plain field name. GetExpressionList uses the presence
    ''' of the dot to decide which half of its UNION handles the row.
    ''' </summary>
    Public ExpField As String = String.Empty
    ''' <summary>
    ''' An empty string is stored as NULL. The listings then show ExpressionValue in its place as
    ''' ConditionValue.
    ''' </summary>
    Public ExpDispValue As String = String.Empty
    ''' <summary>
    ''' SaveExpression always writes this upper-cased, e.g. "open" is stored as "OPEN".
    ''' </summary>
    Public ExpValue As String = String.Empty
    Public Operand As String = String.Empty
    ''' <summary>
    ''' Text of a small integer. When non-empty it must convert through CShort, so "3" works and
    ''' "abc" makes SaveExpression throw. Empty is stored as NULL.
    ''' </summary>
    Public ValueType As String = String.Empty
    ''' <summary>
    ''' Written to AvailToPR only when a row is inserted. In GetExpressions a True value switches
    ''' the scope to Opportunity/Request rows available to PR and ignores Entity.
    ''' </summary>
    Public bUseInPR As Boolean = False
    ''' <summary>
    ''' Empty means entity scope. Non-empty means billing-office scope, and on insert it is stored
    ''' as the row's BillingOfficeId.
    ''' </summary>
    Public BillingOfficeId As String = String.Empty 'back end
    ''' <summary>
    ''' Empty means SaveExpression inserts a new row. Non-empty identifies the row that updates,
    ''' deletes and single-row selection changes act on.
    ''' </summary>
    Public ExpressionId As String = String.Empty
    ''' <summary>
    ''' Recorded as UpdatedBy on updates and as CreatedBy on inserts.
    ''' </summary>
    Public ResourceId As String = String.Empty
    ''' <summary>
    ''' The value UpdateExpressionSelectedOption writes, either to one row or to the whole scope.
    ''' </summary>
    Public Selected As Boolean = False
#End Region

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="sExpressionId">ExpressionId</param>
    Public Sub New(ByVal sExpressionId As String)
        ' Loads the row at once through GetProperties. If no row has this id, the fields keep
        ' their empty/False defaults and no error is raised. ExpField, ExpDispValue and
        ' BillingOfficeId are not read, so they stay empty after this constructor.
        MyBase.new()
        ExpressionId = sExpressionId
        GetProperties()
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal sEntity As String, ByVal sBillingOfficeId As String)
        ' Sets only the scope and leaves ExpressionId empty. A following SaveExpression therefore
        ' inserts, and UpdateExpressionSelectedOption changes every row of the billing office or
        ' entity.
        MyBase.new()
        Entity = sEntity
        BillingOfficeId = sBillingOfficeId
    End Sub

    ''' <summary>
    ''' Method for deleting expression.
    ''' </summary>
    Public Function DeleteExpression() As Boolean
        ' Returns True only when both the delete and the cache clear complete. Any failure is
        ' rethrown, so callers never see False from a failed delete.
        Dim db As DataAccess.DBAccess = New CommonServices.DataAccess.DBAccess()
        Dim arParams As ArrayList = New ArrayList
        Dim sbSQL As String = String.Empty
        Dim result As String = String.Empty
        Dim bRet As Boolean = False
        Try
            ' An id with no matching row is not an error: the statement affects zero rows and the
            ' method still returns True.
            sbSQL = "DELETE UDFConditionExpression WHERE ConditionExpressionId=? "
            arParams.Add(New DataAccess.CPDBParameter("@ConditionExpressionId", DbType.Guid, Utility.GetGUID(ExpressionId)))
            db.ExecuteNonQuery(sbSQL, arParams, CommandType.Text, 0)

            ' Runs after the delete so that later reads through the UDF cache region cannot return
            ' the removed expression.
            CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.UDFCache, True)
            bRet = True
        Catch excep As System.Exception
            ' The wrapper keeps the original exception as InnerException and copies its message.
            Throw New System.Exception(excep.Message, excep)
        Finally
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If

            arParams = Nothing
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Method for updating or creating expression object.
    ''' </summary>
    Public Function SaveExpression(Optional ByRef sExpName As String = "") As String
        ' Picks update or insert from ExpressionId and runs one statement. It returns
        ' ExpressionId, which is a fresh Guid string after an insert. The ByRef sExpName receives
        ' the generated name only when ExpName was empty; otherwise it is left as the caller
        ' passed it.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess()
        Dim parameters As ArrayList = New ArrayList
        Dim result As String = String.Empty
        Dim sbSQL As New System.Text.StringBuilder()

        Try
            ' A non-empty id is taken as an existing row. An id with no matching row updates
            ' nothing and is still returned as the result.
            If Me.ExpressionId.Length > 0 Then 'Update
                With sbSQL
                    .Append("UPDATE UDFConditionExpression ")
                    ' The SQL uses positional ? markers. The eight parameters below are added in
                    ' exactly this order: name, field, operand, value, display value, value type,
                    ' UpdatedBy, id.
                    .Append("SET ExpressionName=?, ExpressionField=?, Operand=?, ExpressionValue=?, ExpressionDispValue=?, ")
                    .Append("ExpressionValueType=?, UpdatedOn = GetDate(), UpdatedBy = ? WHERE ConditionExpressionId=?")
                End With

                parameters.Add(New CPDBParameter("@ExpressionName", DbType.String, ExpName))
                parameters.Add(New CPDBParameter("@ExpressionField", DbType.String, ExpField))
                parameters.Add(New CPDBParameter("@Operand", DbType.String, Operand))
                ' The value is upper-cased before storage, so any later comparison against
                ' ExpressionValue sees upper-case text.
                parameters.Add(New CPDBParameter("@ExpressionValue", DbType.String, ExpValue.ToUpper))

                ' An empty display value goes in as NULL, not as an empty string.
                If ExpDispValue.Length > 0 Then
                    parameters.Add(New CPDBParameter("@ExpressionDispValue", DbType.String, ExpDispValue))
                Else
                    parameters.Add(New CPDBParameter("@ExpressionDispValue", DbType.String, DBNull.Value))
                End If

                ' CShort converts the text, e.g. "2" becomes 2. Non-numeric text throws there, and
                ' the Catch below rewraps it.
                If ValueType.Length > 0 Then
                    parameters.Add(New CPDBParameter("@ExpressionValueType", DbType.Int16, CShort(ValueType)))
                Else
                    parameters.Add(New CPDBParameter("@ExpressionValueType", DbType.Int16, DBNull.Value))
                End If

                ' The current ResourceId becomes UpdatedBy; UpdatedOn comes from the database
                ' clock.
                parameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(ResourceId)))
                parameters.Add(New CPDBParameter("@ConditionExpressionId", DbType.Guid, Utility.GetGUID(ExpressionId)))
            Else 'Create
                ' The new Guid is assigned before the insert runs, so it is both the key written
                ' and the returned value. If the insert then fails, the field already holds this
                ' Guid, and a later SaveExpression on the same object takes the update branch.
                ExpressionId = System.Guid.NewGuid.ToString
                'do insert
                With sbSQL
                    .Append("INSERT INTO UDFConditionExpression( ")
                    .Append("ConditionExpressionId,Entity,ExpressionName,ExpressionField,")
                    .Append("Operand,ExpressionValue,ExpressionDispValue,ExpressionValueType,")
                    .Append("Selected,AvailToPR,BillingOfficeId,CreatedOn,CreatedBy,UpdatedOn,UpdatedBy) ")
                    ' There are eleven ? markers. Selected is fixed at 0 and UpdatedOn/UpdatedBy
                    ' at NULL, so a new row starts unselected and never updated.
                    .Append("Values(?,?,?,?,?,?,?,?,0,?,?,getdate(),?,NULL,NULL) ")
                End With

                ' Parameters follow the marker order: id, entity, name, field, operand, value,
                ' display value, value type, AvailToPR, billing office, and then the creator.
                parameters.Add(New CPDBParameter("@ConditionExpressionId", DbType.Guid, Utility.GetGUID(ExpressionId)))
                parameters.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                parameters.Add(New CPDBParameter("@ExpressionName", DbType.String, ExpName))
                parameters.Add(New CPDBParameter("@ExpressionField", DbType.String, ExpField))
                parameters.Add(New CPDBParameter("@Operand", DbType.String, Operand))
                parameters.Add(New CPDBParameter("@ExpressionValue", DbType.String, ExpValue.ToUpper))

                If ExpDispValue.Length > 0 Then
                    parameters.Add(New CPDBParameter("@ExpressionDispValue", DbType.String, ExpDispValue))
                Else
                    parameters.Add(New CPDBParameter("@ExpressionDispValue", DbType.String, DBNull.Value))
                End If

                If ValueType.Length > 0 Then
                    parameters.Add(New CPDBParameter("@ExpressionValueType", DbType.Int16, CShort(ValueType)))
                Else
                    parameters.Add(New CPDBParameter("@ExpressionValueType", DbType.Int16, DBNull.Value))
                End If

                ' AvailToPR is set only here; the update branch never changes it.
                parameters.Add(New CPDBParameter("@AvailToPR", DbType.Boolean, bUseInPR))

                ' An empty BillingOfficeId stores NULL, which makes the new row entity-scoped for
                ' the listing queries.
                If BillingOfficeId.Length > 0 Then
                    parameters.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
                Else
                    parameters.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
                End If

                ' Named @UpdatedBy but it fills the eleventh marker, which is the CreatedBy
                ' column.
                parameters.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(ResourceId)))
            End If

            ' Both branches end up here with one statement and a parameter list that matches its
            ' markers.
            db.ExecuteNonQuery(sbSQL.ToString, parameters, CommandType.Text, 0)

            ' ExpressionId is non-empty at this point in both branches, so the length check below
            ' depends only on ExpName.
            result = ExpressionId

            ' Naming runs after the row exists, because UpdateExpessionName reads AliasNum back
            ' from the stored row. For example, AliasNum 7 gives the name Exp7, which is written
            ' to the row and returned through sExpName. ExpName on this object itself is not
            ' changed.
            If (Me.ExpName.Length = 0) And (result.Length > 0) Then
                sExpName = UpdateExpessionName()
            End If

            ' UpdateExpessionName has already cleared the region once when it ran; this clear
            ' covers the save in every case.
            CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.UDFCache, True)
        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If

            parameters = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Method for updating the Selected option of expressions.
    ''' </summary>
    ''' <remarks>Update Expression Selected value for given entity or for given billing office.</remarks>
    Public Function UpdateExpressionSelectedOption() As Integer
        ' Returns the affected row count reported by ExecuteNonQuery. With ExpressionId set it
        ' targets one row; otherwise it targets every row of the billing office, or of the entity
        ' when BillingOfficeId is empty.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess()
        Dim arParams As ArrayList = New ArrayList
        Dim sbSQL As String = String.Empty
        Dim rowsAffected As Integer = 0
        Try
            ' A non-empty id limits the change to that single expression, whatever the scope
            ' fields hold.
            If Me.ExpressionId.Length > 0 Then
                'Selected or Deseleted for Expression
                sbSQL = "UPDATE UDFConditionExpression SET Selected =?, UpdatedOn = GetDate(), UpdatedBy = ? WHERE ConditionExpressionId=?"
                arParams.Add(New DataAccess.CPDBParameter("@Selected", DbType.Boolean, Me.Selected))
                arParams.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(ResourceId)))
                ' The parameter name does not match the column, but the statement uses positional
                ' markers. The three parameters follow the marker order Selected, UpdatedBy, id.
                arParams.Add(New DataAccess.CPDBParameter("@ExpId", DbType.Guid, Utility.GetGUID(ExpressionId)))
                rowsAffected = db.ExecuteNonQuery(sbSQL, arParams, CommandType.Text, 0)
            Else
                'Selected or Deselected All
                'Case 1: BillingOfficeId
                'Case 2: Entity
                If Me.BillingOfficeId.Length > 0 Then
                    ' Billing-office scope wins over Entity, in the same way as in the query
                    ' methods.
                    sbSQL = "UPDATE UDFConditionExpression SET Selected = ?, UpdatedOn = GetDate(), UpdatedBy = ? WHERE BillingOfficeId=?"
                Else
                    sbSQL = "UPDATE UDFConditionExpression SET Selected = ?, UpdatedOn = GetDate(), UpdatedBy = ? WHERE Entity=?"
                End If
                arParams.Add(New DataAccess.CPDBParameter("@Selected", DbType.Boolean, Me.Selected))
                arParams.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(ResourceId)))
                ' This test must match the one that chose the SQL, so that the third parameter
                ' fits the column in the WHERE clause.
                If Me.BillingOfficeId.Length > 0 Then
                    arParams.Add(New DataAccess.CPDBParameter("@BOId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
                Else
                    arParams.Add(New DataAccess.CPDBParameter("@Entity", DbType.String, Me.Entity))
                End If
                ' For a scope with no rows this returns 0 and is not treated as an error.
                rowsAffected = db.ExecuteNonQuery(sbSQL, arParams, CommandType.Text, 0)
            End If

            ' The cache is cleared even when no rows changed.
            CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.UDFCache, True)
        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
            arParams = Nothing
        End Try
        Return rowsAffected
    End Function

    ''' <summary>
    ''' Method for validating that expression is valid.
    ''' </summary>
    Public Function ValidateExpression(ByVal sExpression As String) As Boolean
        ' Checks a formula made of expression names, AND/OR/NOT and parentheses. Each known name
        ' is replaced by (1=1), any other leftover text raises an exception, and the resulting
        ' predicate is run in a SELECT so the database checks its syntax. The method returns True
        ' or throws; it never returns False.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess()
        Dim params As ArrayList = New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sSQL As String = String.Empty
        Dim result As Boolean = False
        Dim xmlDoc As New Xml.XmlDocument()
        Dim i As Integer
        Dim sWord As String = String.Empty
        Dim expression As Object
        Dim allExpressions As New Hashtable
        Dim identifiedExpressions As New Hashtable
        Dim dsAllExp As New DataSet

        Try
            ' Valid names come from GetExpressions, so BillingOfficeId, Entity and bUseInPR decide
            ' which names this formula may use.
            dsAllExp = GetExpressions()

            For Each drExp As DataRow In dsAllExp.Tables(0).Rows
                ' Keyed by column 0 (id) with column 1 (name) as the value. The names are what
                ' ContainsValue searches, and that comparison is case-sensitive.
                allExpressions.Add(drExp(0).ToString, drExp(1).ToString)
            Next

            Dim chars() As String
            ' Splits on AND/OR surrounded by spaces (in any case), parentheses, spaces, line
            ' breaks and tabs. For example, "Exp1 and (Exp2 OR Exp3)" yields Exp1, an empty piece,
            ' Exp2 and Exp3; the length check below drops the empty pieces.
            chars = System.Text.RegularExpressions.Regex.Split(sExpression, " AND | OR |\(|\)| |\n|\r|\t", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            For i = 0 To chars.Length - 1
                sWord = chars(i).Trim
                If (sWord.Length > 0) AndAlso allExpressions.ContainsValue(sWord) Then
                    ' A name used several times in the formula is recorded once, so each is
                    ' replaced in a single pass later.
                    If Not identifiedExpressions.ContainsKey(sWord) Then
                        identifiedExpressions.Add(sWord, sWord)
                    End If
                End If
            Next

            ' Chr(255) serves as the token delimiter from here on. The leading one lets a name at
            ' the very start of the formula match the delimiter-name-delimiter pattern.
            sExpression = Chr(255) & sExpression 'The first expression should be found without parentheses.  ie: SY.Active=1 or (ST.L0...

            ' Spaces become delimiters, and parentheses get a delimiter on both sides, so names
            ' touching a parenthesis, as in "(Exp2)", are still bounded. Tabs and line breaks are
            ' not converted.
            sExpression = sExpression.Replace(" ", Chr(255))
            sExpression = sExpression.Replace("(", Chr(255) & "(" & Chr(255))
            sExpression = sExpression.Replace(")", Chr(255) & ")" & Chr(255))
            ' Trace for "Exp1 OR (Exp2)": after the steps above and this trailing delimiter the
            ' text is ÿExp1ÿORÿÿ(ÿExp2ÿ)ÿÿ, with ÿ standing for Chr(255). Replacement then gives
            ' ÿ(1=1)ÿORÿÿ(ÿ(1=1)ÿ)ÿÿ, and the cleanup below gives "(1=1) OR ( (1=1) )".
            sExpression = sExpression & Chr(255) 'Add space at end of expression.  This is to prevent the next for loop from failing on expressions that end with )

            Dim sReplaceWith As String = Chr(255) & "(1=1)" & Chr(255)

            ' Because each match must be bounded by delimiters, a name is not replaced inside a
            ' longer one: Exp1 does not match within Exp10. Items of a Hashtable enumerate as
            ' DictionaryEntry, and value is read late-bound from the Object variable.
            For Each expression In identifiedExpressions
                sExpression = sExpression.Replace(Chr(255) & expression.value.ToString & Chr(255), sReplaceWith)
            Next

            ' Turns delimiters back into spaces. A single pass of double-to-single only halves
            ' runs of spaces, but the leftover whitespace is harmless because the remainder check
            ' strips all of it.
            sExpression = sExpression.Replace(Chr(255), " ").Trim()
            sExpression = sExpression.Replace("  ", " ")

            'Only replaced expressions, logical operators and parentheses may remain in the formula.
            Dim sRemainder As String = System.Text.RegularExpressions.Regex.Replace(sExpression, "\(1=1\)|\bAND\b|\bOR\b|\bNOT\b|[()\s]", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Whatever the pattern above does not remove stays in the remainder: an unknown name,
            ' a literal, or an operator such as "=". It is echoed in the message; for example
            ' "Exp1 OR Foo" throws "Invalid expression: Foo".
            If sRemainder.Length > 0 Then
                Throw New System.Exception("Invalid expression: " & sRemainder)
            End If

            ' An empty or whitespace-only formula skips the database call and returns True.
            If (sExpression.Length > 0) Then
                ' When the provider string is OLEDB the predicate goes after FROM dual; otherwise
                ' it runs as a SELECT with no FROM clause.
                If db.DataProvider.Provider.ToUpper.CompareTo("OLEDB") = 0 Then
                    sExpression = "SELECT 1 FROM dual WHERE " & sExpression
                Else
                    sExpression = "SELECT 1 WHERE " & sExpression
                End If

                ' Reading one row makes the database evaluate the predicate. A syntax error in the
                ' formula's operators or parentheses surfaces here as an exception and is
                ' rewrapped. With CloseConnection, closing the reader in Finally also closes its
                ' connection.
                dr = db.ExecuteReader(sExpression, Nothing, CommandType.Text, CommandBehavior.CloseConnection, 0)
                dr.Read()
            End If

            result = True
        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
                dr = Nothing
            End If
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Method for retrieving the list of Condition Expressions
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function GetExpressionList(ByVal LangId As String, ByVal bITD As Boolean, ByVal bPlanningRequest As Boolean) As DataSet
        ' Builds one of three queries according to scope and returns a copy of the result. Every
        ' branch yields the same columns, including ColumnId, FieldName (a localized caption),
        ' Description (the operand text), ConditionValue and the bExpressionUsedByFormula flag.
        ' GetExpressionListByXML reads these columns by name.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess()
        Dim parameters As ArrayList = New ArrayList
        Dim ds As New DataSet
        Dim sbSQL As New System.Text.StringBuilder()

        Try
            'Case 1: BillingOfficeId
            'Case 2: Entity
            If Me.BillingOfficeId.Length = 0 Then
                ' Entity scope for ordinary lists. This query is a UNION of two halves: rows whose
                ' ExpressionField contains a dot ("Entity.Field") and rows whose field is plain.
                If Not bPlanningRequest Then
                    With sbSQL
                        .Append("SELECT DISTINCT uc.ConditionExpressionId, ")
                        ' ColumnId is the field doubled for UDFEDITOR, otherwise entity plus
                        ' field; for example Task with ProjMgr gives TaskProjMgr.
                        .Append("CASE WHEN uc.expressionfield = 'UDFEDITOR' THEN uc.ExpressionField+uc.ExpressionField ELSE uc.Entity+uc.ExpressionField END AS ColumnId, ")
                        .Append("uc.Operand, ")
                        .Append("uc.ExpressionValue, ")
                        .Append("uc.ExpressionDispValue, ")
                        .Append("uc.ExpressionValue AS FiscalName, ")
                        .Append("uc.ExpressionValueType, ")
                        .Append("uc.ExpressionName AS Name, ")
                        ' Takes the part after the first dot, so Customer.ContractType becomes
                        ' ContractType and matches a fixed-caption branch below. Any name not
                        ' listed falls through to the ELSE chain.
                        .Append("CASE SUBSTRING(uc.ExpressionField, CHARINDEX('.', uc.ExpressionField) + 1, LEN(uc.ExpressionField) - CHARINDEX('.', uc.ExpressionField)) ")
                        .Append("WHEN 'ProjMgr' THEN dbo.F_GetPageContent('42564',@Lang,@ITD) ")
                        .Append("WHEN 'ParentCategoryName' THEN dbo.F_GetPageContent('42566',@Lang, @ITD) ")
                        .Append("WHEN 'UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                        .Append("WHEN 'ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                        .Append("WHEN 'StaffingWorkgroupId' THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                        .Append("WHEN 'AssociatedWG' THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                        .Append("WHEN 'ResourceRequestStatus' THEN dbo.F_GetPageContent('42779',@Lang,@ITD) ")
                        .Append("WHEN 'Initiator' THEN dbo.F_GetPageContent('42789',@Lang,@ITD) ")
                        .Append("WHEN 'ResourceRequestType' THEN dbo.F_GetPageContent('42790',@Lang,@ITD) ")
                        .Append("WHEN 'StaffingWorkgroup' THEN dbo.F_GetPageContent('42791',@Lang,@ITD) ")
                        .Append("WHEN 'BillingOffice' THEN dbo.F_GetPageContent('42792',@Lang,@ITD) ")
                        .Append("WHEN 'BillingRole' THEN dbo.F_GetPageContent('42793',@Lang,@ITD) ")
                        .Append("WHEN 'EngagementManager' THEN dbo.F_GetPageContent('42794',@Lang,@ITD) ")
                        .Append("WHEN 'Function' THEN dbo.F_GetPageContent('42795',@Lang,@ITD) ")
                        .Append("WHEN 'ResourceManager' THEN dbo.F_GetPageContent('42796',@Lang,@ITD) ")
                        .Append("WHEN 'RequestedResource' THEN dbo.F_GetPageContent('42797',@Lang,@ITD) ")
                        .Append("WHEN 'OpportunityCategory' THEN dbo.F_GetPageContent('42863',@Lang,@ITD) ")
                        .Append("WHEN 'RevisionType' THEN dbo.F_GetPageContent('50584',@Lang,@ITD) ")
                        .Append("WHEN 'EngagementFixedFee' THEN dbo.F_GetPageContent('44758',@Lang,@ITD) ")
                        .Append("WHEN 'FixedFee' THEN dbo.F_GetPageContent('44757',@Lang,@ITD) ")
                        ' Fallback caption order: the metadata page content with colons removed,
                        ' then the first non-empty caption from tdd1, tdd2, tdd3 and tdd4 in that
                        ' order, and finally the raw cm.Field name.
                        .Append("ELSE ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END, CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE cm.Field END END END END) ")
                        .Append("END AS FieldName, ")
                        .Append("CASE WHEN RC.PCID IS NULL THEN RC.Description ")
                        .Append("ELSE dbo.F_GetStringLookUp(@lang, RC.PCID, @itd) END ")
                        .Append("AS Description, ")
                        ' Both comparisons are made on the NVARCHAR(4000) cast. A NULL or empty
                        ' display value gives way to ExpressionValue.
                        .Append("CASE WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) IS NULL THEN uc.ExpressionValue ")
                        .Append("WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) = '' THEN uc.ExpressionValue ")
                        .Append("ELSE uc.ExpressionDispValue END AS ConditionValue, ")
                        ' Set to 1 when any UDFConditionFormula row's Formula text contains the
                        ' expression id as a substring. DISTINCT folds the duplicate rows that
                        ' appear when several formulas match.
                        .Append("CASE WHEN (ucf.ConditionFormulaId IS NULL) THEN 0 ELSE 1 END bExpressionUsedByFormula ")
                        .Append("FROM UDFConditionExpression uc WITH (NOLOCK) ")
                        ' The dotted field is split at its first dot, so Customer.ContractType
                        ' joins metadata on entity Customer and field ContractType.
                        .Append("LEFT OUTER JOIN cpmetadata cm WITH (NOLOCK) ON cm.entity=SUBSTRING(uc.ExpressionField, 1, CHARINDEX('.', uc.ExpressionField) - 1) ")
                        .Append("AND cm.field=SUBSTRING(uc.ExpressionField, CHARINDEX('.', uc.ExpressionField) + 1, LEN(uc.ExpressionField) - CHARINDEX('.', uc.ExpressionField)) ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1 WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2 WITH (NOLOCK) ON uc.ExpressionField LIKE '%'+tdd2.Item+'%' ")
                        .Append("AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                        ' tdd3 matches characters 5 to 8 of the field against the first four
                        ' characters of an Address item, and character 4 against that item's last
                        ' character.
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3 WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1) ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4 WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item ")
                        .Append("LEFT OUTER JOIN UDFConditionFormula ucf WITH (NOLOCK) ON ucf.Formula LIKE '%' + CAST(uc.ConditionExpressionId AS VARCHAR(38)) + '%' ")
                        ' An INNER JOIN, so an expression whose Operand has no row in
                        ' UDFCondCriteriaOperand does not appear in the list.
                        .Append("INNER JOIN UDFCondCriteriaOperand RC WITH (NOLOCK) ON uc.Operand = RC.Code ")
                        .Append("WHERE uc.entity=@Entity ")
                        ' This restricts the first half to dotted fields; the second half below
                        ' takes the fields without a dot, so no row is counted twice.
                        .Append("AND CHARINDEX('.', uc.ExpressionField) > 0 ")
                        ' Keeps rows not marked available to PR, plus Opportunity and Request rows
                        ' that are marked, as long as their field does not start with "code" and
                        ' is not "Category".
                        .Append("AND (uc.AvailToPR=0 OR (uc.entity in('Opportunity','Request') AND uc.AvailToPR=1 AND substring(uc.expressionfield,1,4)<>'code' AND uc.expressionfield<>'Category')) ")

                        ' UNION also removes any identical rows between the two halves.
                        .Append("UNION ")

                        .Append("SELECT DISTINCT uc.ConditionExpressionId, CASE WHEN uc.expressionfield = 'UDFEDITOR' THEN uc.ExpressionField+uc.ExpressionField ELSE uc.Entity+uc.ExpressionField END As ColumnId, uc.Operand, uc.ExpressionValue, uc.ExpressionDispValue, uc.ExpressionValue AS FiscalName, ")
                        .Append("uc.ExpressionValueType, uc.ExpressionName as Name, ")
                        ' In this half the whole field is compared, since there is no dot to
                        ' strip.
                        .Append("CASE WHEN uc.ExpressionField='ProjMgr' THEN dbo.F_GetPageContent('42564',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='ParentCategoryName' THEN dbo.F_GetPageContent('42566',@Lang, @ITD) ")
                        .Append("WHEN uc.ExpressionField='UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                        .Append("WHEN uc.ExpressionField='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                        .Append("WHEN (uc.ExpressionField='StaffingWorkgroupId' OR uc.ExpressionField='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                        .Append("WHEN uc.ExpressionField='ResourceRequestStatus' THEN dbo.F_GetPageContent('42779',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='Initiator' THEN dbo.F_GetPageContent('42789',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='ResourceRequestType' THEN dbo.F_GetPageContent('42790',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='StaffingWorkgroup' THEN dbo.F_GetPageContent('42791',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='BillingOffice' THEN dbo.F_GetPageContent('42792',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='BillingRole' THEN dbo.F_GetPageContent('42793',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='EngagementManager' THEN dbo.F_GetPageContent('42794',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='Function' THEN dbo.F_GetPageContent('42795',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='ResourceManager' THEN dbo.F_GetPageContent('42796',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='RequestedResource' THEN dbo.F_GetPageContent('42797',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='OpportunityCategory' THEN dbo.F_GetPageContent('42863',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='RevisionType' THEN dbo.F_GetPageContent('50584',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='EngagementFixedFee' THEN dbo.F_GetPageContent('44758',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='FixedFee' THEN dbo.F_GetPageContent('44757',@Lang,@ITD) ")

                        .Append("ELSE ")
                        .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                        .Append("cm.Field END END END END ")
                        .Append(") END As FieldName, ")
                        .Append("CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetStringLookUp(@Lang, RC.PCID, @ITD) END AS Description, ")
                        .Append("CASE WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) IS NULL THEN uc.ExpressionValue WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) = '' THEN uc.ExpressionValue ELSE uc.ExpressionDispValue END AS ConditionValue, ")
                        .Append("CASE WHEN (ucf.ConditionFormulaId IS NULL) THEN 0 ELSE 1 END bExpressionUsedByFormula ")
                        .Append("FROM UDFConditionExpression uc  WITH (NOLOCK) ")
                        ' Plain fields join metadata on the expression's own entity and field.
                        .Append("LEFT OUTER JOIN cpmetadata cm  WITH (NOLOCK) on cm.entity=uc.entity and cm.field=uc.expressionfield  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.ExpressionField LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                        .Append("LEFT OUTER JOIN UDFConditionFormula ucf WITH (NOLOCK) ON ucf.Formula LIKE '%' + CAST(uc.ConditionExpressionId AS VARCHAR(38)) + '%'  ")
                        .Append("INNER JOIN UDFCondCriteriaOperand RC  WITH (NOLOCK) ON uc.Operand = RC.Code  ")
                        ' Same AvailToPR rule as the first half, applied to fields without a dot.
                        .Append("WHERE uc.entity=@Entity AND CHARINDEX('.', uc.ExpressionField) = 0 And (uc.AvailToPR=0 OR (uc.entity in('Opportunity','Request') and uc.AvailToPR=1 And substring(uc.expressionfield,1,4)<>'code' And uc.expressionfield<>'Category' )) ")

                        ' This ORDER BY sorts the combined UNION result by expression name.
                        .Append("ORDER BY uc.expressionname ")

                    End With
                    ' This query uses named parameters, @Lang, @ITD and @Entity, each of which can
                    ' appear many times, rather than positional ? markers.
                    parameters.Add(New CPDBParameter("@Lang", DbType.String, LangId))
                    parameters.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))
                    parameters.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                Else
                    ' Planning-request list: Entity is ignored and every Opportunity/Request row
                    ' marked available to PR is listed, so no @Entity parameter is added.
                    With sbSQL
                        .Append("SELECT DISTINCT uc.ConditionExpressionId, CASE WHEN uc.expressionfield = 'UDFEDITOR' THEN uc.ExpressionField+uc.ExpressionField ELSE uc.Entity+uc.ExpressionField END As ColumnId, uc.Operand, uc.ExpressionValue, uc.ExpressionDispValue, uc.ExpressionValue AS FiscalName, ")
                        .Append("uc.ExpressionValueType, uc.ExpressionName as Name, ")
                        .Append("CASE WHEN uc.ExpressionField='ProjMgr' THEN dbo.F_GetPageContent('42564',@Lang,@ITD) ")
                        .Append("WHEN uc.ExpressionField='ParentCategoryName' THEN dbo.F_GetPageContent('42566',@Lang, @ITD) ")
                        .Append("WHEN uc.ExpressionField='UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                        .Append("WHEN uc.ExpressionField='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                        .Append("WHEN (uc.ExpressionField='StaffingWorkgroupId' OR uc.ExpressionField='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                        .Append("ELSE ")
                        .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                        .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                        .Append("cm.Field END END END END ")
                        .Append(") END As FieldName, ")
                        .Append("CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetStringLookUp(@Lang, RC.PCID, @ITD) END AS Description, ")
                        .Append("CASE WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) IS NULL THEN uc.ExpressionValue WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) = '' THEN uc.ExpressionValue ELSE uc.ExpressionDispValue END AS ConditionValue, ")
                        .Append("CASE WHEN (ucf.ConditionFormulaId IS NULL) THEN 0 ELSE 1 END bExpressionUsedByFormula ")
                        .Append("FROM UDFConditionExpression uc  WITH (NOLOCK) ")
                        .Append("LEFT OUTER JOIN cpmetadata cm  WITH (NOLOCK) on cm.entity=uc.entity and cm.field=uc.expressionfield  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.ExpressionField LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                        .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                        .Append("LEFT OUTER JOIN UDFConditionFormula ucf WITH (NOLOCK) ON ucf.Formula LIKE '%' + CAST(uc.ConditionExpressionId AS VARCHAR(38)) + '%'  ")
                        .Append("INNER JOIN UDFCondCriteriaOperand RC  WITH (NOLOCK) ON uc.Operand = RC.Code  ")
                        .Append("WHERE uc.entity in('Opportunity','Request') And uc.AvailToPR=1 ")
                        .Append("ORDER BY uc.expressionname ")
                    End With
                    ' Only the language and ITD flag are needed, because this query has no entity
                    ' filter.
                    parameters.Add(New CPDBParameter("@Lang", DbType.String, LangId))
                    parameters.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))
                End If
            Else
                ' Billing-office scope: rows must match both Entity and the office.
                With sbSQL
                    'in order to know BO id, CPMetadata extension table is required.
                    .Append("SELECT DISTINCT uc.ConditionExpressionId, CASE WHEN uc.expressionfield = 'UDFEDITOR' THEN uc.ExpressionField+uc.ExpressionField ELSE uc.Entity+uc.ExpressionField END As ColumnId, uc.Operand, uc.ExpressionValue, uc.ExpressionDispValue, uc.ExpressionValue AS FiscalName, ")
                    .Append("uc.ExpressionValueType, uc.ExpressionName as Name, ")
                    ' An engagement code matching entity+field in the same office takes precedence
                    ' for the caption, with an empty string if its caption is NULL.
                    .Append("CASE WHEN ec.engagementcodeId is not null THEN ISNULL(ec.caption,'') ELSE ")
                    .Append("CASE WHEN uc.expressionfield='UDFEDITOR' THEN dbo.F_GetPageContent('42565',@Lang, @ITD) ")
                    .Append("WHEN uc.expressionfield='ContractType' THEN dbo.F_GetCaption(@Lang,'customer','ContractType',@ITD) ")
                    .Append("WHEN (uc.expressionfield='StaffingWorkgroupId' OR uc.expressionfield='AssociatedWG') THEN dbo.F_GetStringLookUp(@Lang, '42567',@ITD) ")
                    .Append("ELSE ")
                    .Append("ISNULL(CASE WHEN dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD) IS NOT NULL THEN REPLACE(dbo.F_GetPageContent(cm.PageContentId,@Lang,@ITD),':','') END,  ")
                    .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd1.titledefinitiontype, tdd1.item,@ITD) ELSE  ")
                    .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd2.titledefinitiontype, tdd2.item,@ITD) ELSE   ")
                    .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd3.titledefinitiontype, tdd3.item,@ITD) ELSE   ")
                    .Append("CASE WHEN LEN(dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD))>0 THEN dbo.F_GetCaption(@Lang, tdd4.titledefinitiontype, tdd4.item,@ITD) ELSE   ")
                    .Append("cm.Field END END END END ")
                    .Append(") END END As FieldName, ")
                    ' In this branch the operand description comes from F_GetPageContent; the
                    ' entity branches use F_GetStringLookUp.
                    .Append("CASE WHEN RC.PCID IS NULL THEN RC.Description ELSE dbo.F_GetPageContent(RC.PCID, @Lang, @ITD) END AS Description, ")
                    .Append("CASE WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) IS NULL THEN uc.ExpressionValue WHEN CAST(uc.ExpressionDispValue AS NVARCHAR(4000)) = '' THEN uc.ExpressionValue ELSE uc.ExpressionDispValue END AS ConditionValue, ")
                    .Append("CASE WHEN (ucf.ConditionFormulaId IS NULL) THEN 0 ELSE 1 END bExpressionUsedByFormula ")

                    'in order to know BO id, CPMetadata extension table is required.
                    .Append("FROM UDFConditionExpression uc  WITH (NOLOCK) ")
                    .Append("LEFT OUTER JOIN cpmetadata cm  WITH (NOLOCK) on cm.entity=uc.entity and cm.field=uc.expressionfield  ")
                    ' The join key is entity plus field, which is the same value built for
                    ' ColumnId.
                    .Append("LEFT OUTER JOIN engagementcodes ec  WITH (NOLOCK) on ec.engagementcodeId = uc.Entity+uc.expressionfield and ec.billingofficeid=uc.billingofficeid ")
                    .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd1  WITH (NOLOCK) ON cm.Entity + cm.Field = tdd1.Item  ")
                    .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd2  WITH (NOLOCK) ON uc.expressionfield LIKE '%'+tdd2.Item+'%' AND tdd2.TitleDefinitionType = 'SingularTitle' ")
                    .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd3  WITH (NOLOCK) ON SUBSTRING(cm.Field,5,4) = LEFT(tdd3.Item,4) AND tdd3.TitleDefinitionType = 'Address' AND SUBSTRING(cm.Field,4,1) = RIGHT(tdd3.Item,1)  ")
                    .Append("LEFT OUTER JOIN TitleDefinitionDescription tdd4  WITH (NOLOCK) ON tdd4.TitleDefinitionType = 'Customer' AND cm.Field = tdd4.Item  ")
                    .Append("LEFT OUTER JOIN UDFConditionFormula ucf WITH (NOLOCK) ON ucf.Formula LIKE '%' + CAST(uc.ConditionExpressionId AS VARCHAR(38)) + '%'  ")
                    .Append("INNER JOIN UDFCondCriteriaOperand RC  WITH (NOLOCK) ON uc.Operand = RC.Code  ")
                    .Append("WHERE uc.Entity=@Entity And uc.BillingOfficeId=@BillingOfficeId ")
                    .Append("ORDER BY uc.expressionname ")
                End With
                parameters.Add(New CPDBParameter("@Lang", DbType.String, LangId))
                parameters.Add(New CPDBParameter("@ITD", DbType.Boolean, bITD))
                parameters.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                ' The office id goes in as a Guid to match uc.BillingOfficeId in the WHERE clause.
                parameters.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, CommonServices.Utility.GetGUID(BillingOfficeId)))
            End If

            ds = db.ExecuteDataSet(sbSQL.ToString, parameters, CommandType.Text, MissingSchemaAction.Add, 0)
            ' A copy is returned because Finally disposes ds before the method exits, even when it
            ' returns from inside Try.
            Return ds.Copy

        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally

            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If

            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If

            parameters = Nothing
            sbSQL = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Method for returning the Condition Expressions list as a xml string.
    ''' </summary>
    ''' <returns>xml string</returns>
    Public Function GetExpressionListByXML(ByVal LangId As String, ByVal bITD As Boolean, ByVal bPlanningRequest As Boolean) As String

        ' Unlike the other methods, this one does not throw on failure. The document is replaced
        ' by an error element holding the message, so callers must check the root element name.
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim oRootNode As Xml.XmlElement
        Dim oItemNode As Xml.XmlElement
        Dim dr As DataRow
        Dim ds As DataSet = New DataSet

        Try

            ' With no rows the result is just an empty lists element.
            oXMLDoc.LoadXml("<lists/>")
            oRootNode = oXMLDoc.DocumentElement

            ds = GetExpressionList(LangId, bITD, bPlanningRequest)

            For Each dr In ds.Tables(0).Rows
                oItemNode = oXMLDoc.CreateElement("list")

                ' The id is passed through AppendBracesToId before use as the expressionid
                ' attribute.
                oItemNode.SetAttribute("expressionid", CommonServices.Utility.AppendBracesToId(dr("ConditionExpressionId").ToString))

                ' Each NULL column becomes an empty attribute, so every list element always
                ' carries all five attributes.
                If dr.IsNull("Name") Then
                    oItemNode.SetAttribute("expressionname", String.Empty)
                Else
                    oItemNode.SetAttribute("expressionname", dr("Name").ToString())
                End If

                If dr.IsNull("FieldName") Then
                    oItemNode.SetAttribute("expressionfield", String.Empty)
                Else
                    ' expressionfield carries the caption (FieldName), not the stored
                    ' ExpressionField.
                    oItemNode.SetAttribute("expressionfield", dr("FieldName").ToString())
                End If

                If dr.IsNull("Description") Then
                    oItemNode.SetAttribute("expressionoperand", String.Empty)
                Else
                    ' expressionoperand carries the operand description, not the operand code.
                    oItemNode.SetAttribute("expressionoperand", dr("Description").ToString())
                End If

                If dr.IsNull("ConditionValue") Then
                    oItemNode.SetAttribute("expressionvalue", String.Empty)
                Else
                    ' expressionvalue is ConditionValue, which is the display value when present
                    ' and the stored value otherwise.
                    oItemNode.SetAttribute("expressionvalue", dr("ConditionValue").ToString())
                End If

                oRootNode.AppendChild(oItemNode)
            Next

        Catch excep As System.Exception
            ' Any exception, including one from GetExpressionList, ends up here; elements built so
            ' far are discarded.
            oXMLDoc.LoadXml("<error/>")
            oXMLDoc.DocumentElement.InnerText = excep.Message
        Finally
            oRootNode = Nothing
            oItemNode = Nothing
        End Try

        Return oXMLDoc.OuterXml

    End Function

    ''' <summary>
    ''' Method for returning a valid sub part of the conditions formula.
    ''' </summary>
    ''' <remarks>Used to populate formula expression list</remarks>
    Public Function GetExpressions() As DataSet

        ' Returns the id, name, AvailToPR, field and Selected columns in the scope set by the
        ' fields. Callers depend on the column order: ValidateExpression reads columns 0 and 1 by
        ' position.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess
        Dim arParams As ArrayList = New ArrayList
        Dim dsResult As New DataSet
        Dim sbSQL As New System.Text.StringBuilder()

        Try
            'Case 1: BillingOfficeId
            'Case 2: Entity
            If BillingOfficeId.Length = 0 Then
                ' With bUseInPR set, the query ignores Entity and covers all Opportunity/Request
                ' rows available to PR.
                If Not bUseInPR Then
                    'case 2.1)
                    With sbSQL
                        .Append("SELECT F.ConditionExpressionId, F.ExpressionName, AvailToPR, ExpressionField, Selected ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity=? ")
                    End With
                Else
                    'case 2.2)
                    With sbSQL
                        .Append("SELECT F.ConditionExpressionId, F.ExpressionName, AvailToPR, ExpressionField, Selected ")
                        ' This variant has no ? marker, so the block below adds no parameter for
                        ' it.
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE Entity in('Opportunity','Request') And AvailToPR = 1 ")
                    End With
                End If
            Else
                'case 1)
                With sbSQL
                    .Append("SELECT F.ConditionExpressionId, F.ExpressionName, AvailToPR, ExpressionField, Selected ")
                    ' Billing-office scope does not filter on Entity at all.
                    .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.BillingOfficeId=? ")
                End With
            End If

            ' Adds exactly one parameter for the single marker in the office and entity variants,
            ' and none for the PR variant.
            If BillingOfficeId.Length > 0 Then
                arParams.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
            Else
                If bUseInPR = False Then
                    arParams.Add(New CPDBParameter("@Entity", DbType.String, Entity))
                End If
            End If

            ' Returns a copy of the DataSet that ExecuteDataSet produced.
            Return db.ExecuteDataSet(sbSQL.ToString, arParams, CommandType.Text, MissingSchemaAction.Add, 0).Copy

        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If

            arParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Method for returning a valid sub part of the conditions formula in a map.
    ''' </summary>
    ''' <remarks>Used to populate formula expression list.</remarks>
    Public Function GetExpressionsHashtable() As Hashtable
        ' Maps "{ID}" keys, upper-cased and in braces, to expression names. For example id
        ' "ab12..." becomes key "{AB12...}". There is no Catch here, so failures from
        ' GetExpressions propagate already wrapped.
        Dim xMap As New Hashtable()
        Dim dsAllExp As DataSet = GetExpressions()
        Dim dtExp As DataColumn() = New DataColumn(0) {}

        Dim sExpId As String = String.Empty

        ' Setting column 0 as the primary key makes the table reject duplicate or null ids;
        ' setting it fails if they are already present.
        dtExp(0) = dsAllExp.Tables(0).Columns(0)
        dsAllExp.Tables(0).PrimaryKey = dtExp

        For Each dr As DataRow In dsAllExp.Tables(0).Rows

            sExpId = dr("ConditionExpressionId").ToString.ToUpper

            ' Braces are added only when missing, so the key looks the same whether or not the id
            ' text already had them.
            If Not sExpId.StartsWith("{") Then
                sExpId = "{" + sExpId + "}"
            End If

            ' Hashtable.Add throws if two rows produce the same key.
            xMap.Add(sExpId, dr("ExpressionName").ToString)
        Next

        Return xMap
    End Function

    ''' <summary>
    ''' Method for checking whether the expression is selected for given entity or not.
    ''' </summary>
    ''' <returns>True if atleast one expression selected for given entity and expression field with Code</returns>
    Public Function IsEntityHasConditionExpression() As Boolean
        ' Uses the scope from GetExpressions and returns True when at least one row is Selected
        ' and has an ExpressionField starting with "Code".
        Dim bRetVal As Boolean = False
        Dim dsExpressions As New DataSet
        Dim dView As DataView = New DataView
        dsExpressions = GetExpressions()
        dView.Table = dsExpressions.Tables(0)
        ' SUBSTRING in a RowFilter is 1-based, so this compares the first four characters of the
        ' field.
        dView.RowFilter = "Selected=1 And substring(ExpressionField,1,4)='Code' "
        If dView.Count > 0 Then 'Atleast one Selected
            bRetVal = True
        End If
        Return bRetVal
    End Function

    ''' <summary>
    ''' Method for Purge Selected Options.
    ''' </summary>
    Public Function Get_UDF_PurgeSelectedOptions( _
                                                ByVal ResourceId As String, _
                                                ByVal UDFCONDITIONXML As String, _
                                                ByVal UDFUDFVALUEXML As String) As String

        ' Runs the stored procedure UDF_PurgeSelectedOptions and sorts its rows into three groups
        ' by column 3. Value 0 and value 2 each collect pipe-joined ids per entity name; any other
        ' value records a billing office id per entity name. The result is a root element of udfs
        ' items.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess()
        Dim params As ArrayList = New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sResult As New Text.StringBuilder()

        Dim sEntityName As String = String.Empty
        Dim sProductId As String = String.Empty
        Dim sBillingOfficeId As String = String.Empty
        Dim bIsDeleted As Integer = 0

        Dim ExpOut As String = String.Empty
        Dim ExpInValue As String = String.Empty
        Dim ExpIn As String = String.Empty

        Dim UDFEXP_OUT As New Hashtable
        Dim UDFEXP_IN_VALUE As New Hashtable
        Dim UDFEXP_IN As New Hashtable

        Try

            ' The ResourceId parameter shadows the field of the same name, so the caller's value
            ' is what the procedure receives.
            params.Add(New CPDBParameter("@ResourceId", DbType.Guid, Utility.GetGUID(ResourceId)))
            params.Add(New CPDBParameter("@Entity", DbType.String, Entity))
            params.Add(New CPDBParameter("@UDFCONDITIONXML", DbType.String, UDFCONDITIONXML))
            params.Add(New CPDBParameter("@UDFUDFVALUEXML", DbType.String, UDFUDFVALUEXML))
            ' An empty office id is sent as NULL.
            If BillingOfficeId.Length = 0 Then
                params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, DBNull.Value))
            Else
                params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
            End If

            dr = db.ExecuteReader("UDF_PurgeSelectedOptions", params, CommandType.StoredProcedure, CommandBehavior.CloseConnection, 0)

            ' Upper-cased in place so that the Replace calls below remove upper-case entity text
            ' from item names. For example, with Entity "Task" and a row name "TASKCODE1", the
            ' itemname is "CODE1". Replace removes every occurrence, not just a leading one.
            Entity = Entity.ToUpper

            While (dr.Read())

                ' Rows with a NULL entity name in column 0 are skipped entirely.
                If Not dr.IsDBNull(0) Then

                    sEntityName = dr.GetString(0)

                    If Not dr.IsDBNull(1) Then
                        ' The product Guid is upper-cased text; a NULL contributes an empty id,
                        ' which still adds a pipe.
                        sProductId = dr.GetGuid(1).ToString.ToUpper
                    Else
                        sProductId = ""
                    End If

                    If Not dr.IsDBNull(2) Then
                        sBillingOfficeId = dr.GetString(2)
                    Else
                        sBillingOfficeId = ""
                    End If

                    ' GetInt32 expects an integer column. 0 means include, 2 means in-values, and
                    ' anything else is handled as exclude.
                    bIsDeleted = dr.GetInt32(3)

                    If bIsDeleted = 0 Then 'Include
                        ' Ids are appended with a trailing pipe, so two rows give "A|B|". The
                        ' output loop later trims this to "A|B".
                        If UDFEXP_OUT.ContainsKey(sEntityName) Then
                            UDFEXP_OUT.Item(sEntityName) = UDFEXP_OUT.Item(sEntityName) + sProductId + "|"
                        Else
                            ExpOut = sProductId + "|"
                            UDFEXP_OUT.Add(sEntityName, ExpOut)
                        End If

                    ElseIf bIsDeleted = 2 Then 'UDF-InValues
                        If UDFEXP_IN_VALUE.ContainsKey(sEntityName) Then
                            UDFEXP_IN_VALUE.Item(sEntityName) = UDFEXP_IN_VALUE.Item(sEntityName) + sProductId + "|"
                        Else
                            ExpInValue = sProductId + "|"
                            UDFEXP_IN_VALUE.Add(sEntityName, ExpInValue)
                        End If

                    Else 'Exclude

                        ' Exclude rows are recorded only when they carry a billing office id.
                        If (sBillingOfficeId.Length > 0) Then

                            ' Records an entity name's office id the first time it is seen; a
                            ' repeat with the same entity name and office id is skipped.
                            If (Not UDFEXP_IN.ContainsKey(sEntityName)) Or _
                                (UDFEXP_IN.ContainsKey(sEntityName) And (UDFEXP_IN(sEntityName) <> sBillingOfficeId)) Then

                                UDFEXP_IN.Add(sEntityName, sBillingOfficeId)
                            End If
                        End If
                    End If

                End If

            End While


            ' Items are written in group order: type 2, then type 0, then type 1. Within a group
            ' the order is the Hashtable's enumeration order, not the reader's row order.
            sResult.Append("<root>")

            For Each objDE As DictionaryEntry In UDFEXP_IN_VALUE

                ExpInValue = objDE.Value

                If ExpInValue.Length > 0 Then
                    ' Drops the single trailing pipe left by the accumulation above.
                    ExpInValue = ExpInValue.Substring(0, ExpInValue.Length - 1)
                End If

                ' Values are concatenated directly into the markup as text.
                sResult.Append("<udfs>" & _
                               "<itemname>" & objDE.Key.Replace(Entity, "") & "</itemname>" & _
                               "<itemvalues>" & ExpInValue & "</itemvalues>" & _
                               "<type>2</type>" & _
                               "</udfs>")
            Next


            For Each objDE As DictionaryEntry In UDFEXP_OUT

                ExpOut = objDE.Value

                If ExpOut.Length > 0 Then
                    ExpOut = ExpOut.Substring(0, ExpOut.Length - 1)
                End If

                sResult.Append("<udfs>" & _
                               "<itemname>" & objDE.Key.Replace(Entity, "") & "</itemname>" & _
                               "<itemvalues>" & ExpOut & "</itemvalues>" & _
                               "<type>0</type>" & _
                               "</udfs>")

            Next

            For Each objDE As DictionaryEntry In UDFEXP_IN

                sResult.Append("<udfs>" & _
                               "<itemname>" & objDE.Key.Replace(Entity, "") & "</itemname>" & _
                               "<itemvalues>" & objDE.Value & "</itemvalues>" & _
                               "<type>1</type>" & _
                               "</udfs>")
            Next
            sResult.Append("</root>")

            ' Assigning to the function name sets the return value.
            Get_UDF_PurgeSelectedOptions = sResult.ToString()

        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
                dr = Nothing
            End If
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
            params = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Method for returning the list of selected expressions.
    ''' </summary>
    ''' <returns>xml string</returns>
    Public Function GetSelectedExpressions() As String
        ' Returns root/entity markup with an empty id element and one field/name element per
        ' distinct selected field, or an empty string when no rows come back.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess
        Dim params As ArrayList = New ArrayList
        Dim sbSQL As New System.Text.StringBuilder()
        Dim dr As IDataReader = Nothing
        Dim sResult As String = String.Empty
        Dim sbResult As New System.Text.StringBuilder()
        Dim sField As String = String.Empty
        Try
            'Case 1: BillingOfficeId
            'Case 2: Entity
            If BillingOfficeId.Length = 0 Then
                With sbSQL
                    .Append("SELECT DISTINCT ExpressionField ")
                    .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity=? ")
                    ' Skips UDFEDITOR and fields beginning with CODE.
                    .Append("AND SELECTED=1 AND EXPRESSIONFIELD<>'UDFEDITOR' AND SUBSTRING(EXPRESSIONFIELD,1,4)<>'CODE' ")
                    ' String.Compare here is case-sensitive, so only the exact spellings Request,
                    ' Product, Resource, Task and ResourceRequest get the extra UNION rows.
                    If String.Compare(Entity, "Request") = 0 Then
                        .Append("UNION ")
                        .Append("SELECT 'Type' ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity='Request' ")
                        .Append("AND SELECTED=1 AND SUBSTRING(EXPRESSIONFIELD,1,4)<>'CODE' ")
                    ElseIf String.Compare(Entity, "Product") = 0 Then
                        .Append("UNION ")
                        ' For example, a Product with a selected ParentCategoryName expression
                        ' also lists CategoryName. UNION removes duplicates against the first
                        ' select.
                        .Append("SELECT 'CategoryName' ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity='Product' ")
                        .Append("AND SELECTED=1 AND ExpressionField='ParentCategoryName' ")
                    ElseIf String.Compare(Entity, "Resource") = 0 Then
                        .Append("UNION ")
                        .Append("SELECT 'Workgroup' ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity='Resource' ")
                        .Append("AND SELECTED=1 AND SELECTED=1 AND SUBSTRING(EXPRESSIONFIELD,1,4)<>'CODE' ")
                    ElseIf String.Compare(Entity, "Task") = 0 Then
                        .Append("UNION ")
                        .Append("SELECT 'Project' ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity='Task' ")
                        .Append("AND SELECTED=1 AND ExpressionField in ('Customer','Engagement','ProjMgr') ")
                    ElseIf String.Compare(Entity, "ResourceRequest") = 0 Then
                        .Append("UNION ")
                        .Append("SELECT 'Engagement' ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity='ResourceRequest' ")
                        .Append("AND SELECTED=1 AND ExpressionField in ('StaffingWorkgroup','EngagementManager','BillingOffice', 'ResourceRequestType') ")

                        .Append("UNION ")
                        .Append("SELECT 'Project' ")
                        .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.Entity='ResourceRequest' ")
                        .Append("AND SELECTED=1 AND ExpressionField='ProjMgr' ")
                    End If
                End With

            Else
                'case 1)
                With sbSQL
                    .Append("SELECT DISTINCT ExpressionField ")
                    .Append("FROM UDFConditionExpression F  WITH (NOLOCK) WHERE F.BillingOfficeId=? ")
                    .Append("AND SELECTED=1 AND EXPRESSIONFIELD<>'UDFEDITOR' AND SUBSTRING(EXPRESSIONFIELD,1,4)<>'CODE' ")
                End With
            End If

            ' One parameter fills the single ? marker. The UNION parts use literal entity names,
            ' so they need none.
            If BillingOfficeId.Length > 0 Then
                params.Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, Utility.GetGUID(BillingOfficeId)))
            Else
                params.Add(New CPDBParameter("@Entity", DbType.String, Entity))
            End If

            dr = db.ExecuteReader(sbSQL.ToString, params, CommandType.Text, CommandBehavior.CloseConnection, 0)

            While (dr.Read())
                ' Both the stored fields and the synthetic literals are strings, so GetString(0)
                ' reads every row.
                sField = dr.GetString(0)
                ' The first row opens the root and entity elements, and later rows add only field
                ' elements.
                If sbResult.Length = 0 Then
                    sbResult.Append("<root><entity><id></id><field><name>" + sField + "</name></field>")
                Else
                    sbResult.Append("<field><name>" + sField + "</name></field>")
                End If
            End While

            ' Closing tags are written only when something was opened, so no rows gives "".
            If sbResult.Length > 0 Then
                sbResult.Append("</entity></root>")
            End If

            sResult = sbResult.ToString
        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
                dr = Nothing
            End If
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
            params = Nothing
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' Method for retrieving the Condition Expression properties from the database.
    ''' </summary>
    ''' <returns>True if dataload is successful otherwise False</returns>
    Private Function GetProperties() As Boolean

        ' Reads six columns by ordinal, so the reader calls must keep the SELECT order: 0 name, 1
        ' operand, 2 value, 3 AvailToPR, 4 value type, 5 entity. It returns True whenever no
        ' exception occurs, even when no row matched.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess
        Dim params As ArrayList = New ArrayList
        Dim dr As IDataReader = Nothing
        Dim sSQL As String = String.Empty
        Dim bRet As Boolean = False

        Try
            sSQL = "SELECT ExpressionName, Operand, ExpressionValue, AvailToPR, ExpressionValueType, Entity " & _
            " FROM UDFConditionExpression  WITH (NOLOCK) WHERE ConditionExpressionId=? "
            params.Add(New CPDBParameter("@Id", DbType.Guid, Utility.GetGUID(ExpressionId)))
            dr = db.ExecuteReader(sSQL, params, CommandType.Text, CommandBehavior.CloseConnection, 0)

            ' With no matching row the fields keep their current values.
            If dr.Read() Then
                ' Entity, name and operand are read without NULL checks, and AvailToPR is read as
                ' a Boolean.
                Me.Entity = dr.GetString(5)
                Me.ExpName = dr.GetString(0)
                Me.Operand = dr.GetString(1)
                If Not dr.IsDBNull(2) Then
                    Me.ExpValue = dr.GetString(2)
                End If
                Me.bUseInPR = dr.GetBoolean(3)
                If Not dr.IsDBNull(4) Then
                    ' The value is converted to its string form, e.g. 3 becomes "3", which is the
                    ' form SaveExpression later passes to CShort.
                    Me.ValueType = dr.GetValue(4)
                End If
            End If

            bRet = True

        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If Not dr Is Nothing Then
                dr.Close()
                dr.Dispose()
                dr = Nothing
            End If
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If
            params = Nothing
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Method for updating the name for the new expression as: "Exp" & ExpressionAliasNumber 
    ''' </summary>
    Private Function UpdateExpessionName() As String
        ' Reads the stored row's AliasNum and writes "Exp" followed by that number as its name.
        ' SaveExpression calls it only after the row exists.
        Dim db As DataAccess.DBAccess = New DataAccess.DBAccess
        Dim params As ArrayList = New ArrayList
        Dim sSQL As String = String.Empty
        Dim rowsAffected As Integer = 0
        Dim sResult As String = String.Empty
        Dim sNewName As String = String.Empty
        Dim iNum As Integer = 0

        Try
            sSQL = "SELECT AliasNum FROM UDFConditionExpression WHERE ConditionExpressionId=? "
            params.Add(New CPDBParameter("@ExpId", DbType.Guid, Utility.GetGUID(Me.ExpressionId)))
            ' The scalar result is assigned to an Integer.
            iNum = db.ExecuteScalar(sSQL, params, CommandType.Text, 0)
            If (IsNumeric(iNum)) Then
                iNum = CType(iNum, Integer)
            Else
                iNum = 0
            End If
            ' For example, AliasNum 12 gives "Exp12".
            sNewName = "Exp" & iNum.ToString
            ' The list is cleared so that the same DBAccess and ArrayList can carry the two
            ' parameters of the second statement, in marker order name then id.
            params.Clear()

            sSQL = "UPDATE UDFConditionExpression SET ExpressionName=? WHERE ConditionExpressionId=? "
            params.Add(New CPDBParameter("@Name", DbType.String, sNewName))
            params.Add(New CPDBParameter("@ExpId", DbType.Guid, Utility.GetGUID(Me.ExpressionId)))
            ' The row count is stored but does not affect the returned name.
            rowsAffected = db.ExecuteNonQuery(sSQL, params, CommandType.Text, 0)

            sResult = sNewName

            ' The cache region is cleared here as well as in SaveExpression, which calls this
            ' method.
            CPCache.MemCache.CacheClearRegion(CPCache.CacheRegion.UDFCache, True)
        Catch excep As System.Exception
            Throw New System.Exception(excep.Message, excep)
        Finally
            If db IsNot Nothing Then
                db.ReleaseObjects()
                db = Nothing
            End If

            params = Nothing
        End Try
        Return sResult
    End Function


End Class
End Namespace
