' Runs the database reads and writes for an opportunity's forecast: billing-role and currency
' lookups, product and service detail reads, and inserts, updates and deletes on
' OpportunityDetails and OpportunityServices. Each read method creates its own DBAccess, releases
' it in a Finally block, and returns Nothing on bad input or on any exception. Each write method
' goes through the one DBAccess held by the instance, which the constructor sets, and runs it with
' ExecuteWithTran. When a write fails, it rolls that object back, releases it, and returns
' Guid.Empty or False. None of the write methods commits or releases on success, so the holder of
' DbAccessWrite decides when the write object is finished.
Imports Albezo.CommonServices.DataAccess
Imports System.Data
Imports System.Text

Namespace Opportunity

    Public Class Forecast
        ''' <summary>
        ''' Write connection shared by every Add, Update and Remove method of this instance. It is
        ''' set once in the constructor and released only inside a write method's failure handler.
        ''' </summary>
        Private m_DbAccessWrite As DBAccess
        ''' <summary>
        ''' Provides access to the DBAccess object used to opportunity write queries.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>It is important not to call ReleaseObjects until all functions in the Forecast object have been called and the object is no longer required, since the Release will destroy the DBAccess object.</remarks>
        Public ReadOnly Property DbAccessWrite As DBAccess
            Get
                Return m_DbAccessWrite
            End Get
        End Property

        ''' <summary>
        ''' Retrieves Billing Roles for a given Billing Office and Currency.
        ''' </summary>
        ''' <param name="parBillingOfficeId"></param>
        ''' <param name="parCurrency"></param>
        ''' <returns>DataSet</returns>
        ''' <history>
        ''' 	8/9/2006	Created
        ''' 	10/13/2006	Removed determination of available custom extension slots
        ''' </history>
        Public Function PopulateBillingRole(ByVal parBillingOfficeId As Guid, ByVal parCurrency As String) As DataSet
            ' An empty office id or an empty currency returns Nothing without touching the
            ' database. That is the same result as a failed query, so callers cannot tell the two
            ' apart.
            If parBillingOfficeId = Guid.Empty OrElse parCurrency.Length = 0 Then
                Return Nothing
            End If

            Dim myDataSet As DataSet = Nothing
            Dim objDataAccess As DBAccess = Nothing
            Try
                ' The read uses its own DBAccess instead of DbAccessWrite. It therefore stays
                ' outside any open write transaction, and releasing it in Finally leaves the
                ' shared write object untouched.
                objDataAccess = New DBAccess()
                Dim parameters As New ArrayList
                With parameters
                    .Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, parBillingOfficeId))
                    .Add(New CPDBParameter("@Currency", DbType.String, parCurrency))
                End With
                ' The stored procedure is called through a text command. The placeholders in the
                ' string must match the names of the parameters added above.
                Dim strSQL As String = "EXEC MTS_PopulateBillingRole @BillingOfficeId, @Currency"
                myDataSet = objDataAccess.ExecuteDataSet(strSQL, parameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
            Catch ex As Exception
                ' Any exception becomes Nothing, so a query error looks the same to the caller as
                ' rejected input.
                myDataSet = Nothing
            Finally
                ' Finally runs on success and on failure. The local DBAccess is therefore released
                ' on both paths before the DataSet or Nothing is returned.
                If objDataAccess IsNot Nothing Then
                    objDataAccess.ReleaseObjects()
                End If
                objDataAccess = Nothing
            End Try
            Return myDataSet
        End Function

        ''' <summary>
        ''' Retrieves Billing Roles for a given Billing Office with the searched string on Description field.
        ''' </summary>
        ''' <param name="parBillingOfficeId"></param>
        ''' <returns>DataSet</returns>
        ''' <history>
        ''' 	8/9/2006	Created
        ''' 	A057 CP-12982 Modify MTS_PopulateBillingRole so it returns all records that match the typed in value in the Engagienet Billing form
        ''' </history>
        Public Function GetBillingRolesWithTypeAhead(ByVal parBillingOfficeId As Guid, ByVal parTypeAhead As String) As DataSet
            ' NOTE: A Lookup, so do NOT filter by permissions.

            If parBillingOfficeId = Guid.Empty OrElse parTypeAhead.Length = 0 Then
                Return Nothing
            End If

            Dim myDataSet As DataSet = Nothing
            Dim objDataAccess As DBAccess = Nothing
            Try
                objDataAccess = New DBAccess()
                Dim parameters As New ArrayList
                With parameters
                    .Add(New CPDBParameter("@BillingOfficeId", DbType.Guid, parBillingOfficeId))
                    ' The text is upper-cased before CovertSQLLikeString converts it. The result
                    ' is compared with UPPER(Description), so matching ignores case, and the query
                    ' declares '|' as the LIKE escape character for this value.
                    .Add(New CPDBParameter("@TypeAhead", DbType.String, CommonServices.Utility.CovertSQLLikeString(parTypeAhead.ToUpper, False)))
                End With
                ' The join to BillingOfficeRate keeps only roles that have at least one active,
                ' non-deleted rate. DISTINCT collapses a role that has several such rates into one
                ' row, and rows come back sorted by description.
                Dim strSQL As String = "SELECT DISTINCT br.BillingRoleId, br.Description " _
                                       & "FROM BillingRole br WITH (NOLOCK), BillingOfficeRate bo WITH (NOLOCK) " _
                                       & "WHERE br.BillingRoleId = bo.BillingRoleId AND br.BillingOfficeId = @BillingOfficeId AND UPPER(Description) LIKE @TypeAhead ESCAPE '|'" _
                                       & " AND br.Deleted = 0 AND bo.Deleted = 0 AND bo.Active = 1" _
                                       & " ORDER BY br.Description"
                myDataSet = objDataAccess.ExecuteDataSet(strSQL, parameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
            Catch ex As Exception
                myDataSet = Nothing
            Finally
                If objDataAccess IsNot Nothing Then
                    objDataAccess.ReleaseObjects()
                End If
                objDataAccess = Nothing
            End Try
            Return myDataSet
        End Function


        ''' <summary>
        ''' Retrieves Currencies for a given Billing Role
        ''' </summary>
        ''' <param name="parBillingRoleId"></param>
        ''' <param name="parEffectiveDate"></param>
        ''' <returns>DataSet</returns>
        ''' <history>
        ''' 	06/20/2016	CP-45255 BillingCurrency dropdown in Engagement Forecast Billing Detail should not display non-effective rates
        ''' </history>
        Public Function PopulateBillingRoleCurrency(ByVal parBillingRoleId As Guid, ByVal parEffectiveDate As Date) As DataSet
            ' Only the role id is checked. Whatever date is passed is used as the cut-off for rate
            ' effective dates.
            If parBillingRoleId = Guid.Empty Then
                Return Nothing
            End If

            Dim objDataAccess As DBAccess = Nothing

            Try
                objDataAccess = New DBAccess()

                ' A currency is returned when it is not deleted and the role has an active,
                ' non-deleted rate billed in it with EffectiveDate on or before @EffectiveDate.
                ' For example, a rate that becomes effective one day after the given date does not
                ' make its currency appear. The join to Version selects the description in the
                ' database language.
                Dim strSQL As String = "SELECT cd.Code, cd.Description " _
                                       & "FROM Currency c WITH (NOLOCK) " _
                                       & "INNER JOIN CurrencyDescription cd WITH (NOLOCK) ON c.Code = cd.Code AND c.Deleted = 0 " _
                                       & "AND EXISTS(SELECT 1 FROM BillingOfficeRate b WITH (NOLOCK) WHERE b.BillingCurrency = cd.Code " _
                                       & " AND b.BillingRoleId = @BillingRoleId AND b.Active = 1 AND b.Deleted=0 AND b.EffectiveDate <= @EffectiveDate) " _
                                       & "INNER JOIN Version v WITH (NOLOCK) ON cd.Language = v.dbLanguage ORDER BY cd.Description"
                Dim parameters As New ArrayList
                With parameters
                    .Add(New CPDBParameter("@BillingRoleId", DbType.Guid, parBillingRoleId))
                    .Add(New CPDBParameter("@EffectiveDate", DbType.DateTime, parEffectiveDate))
                End With
                ' The Return sits inside the Try, but Finally still runs and releases the DBAccess
                ' before the caller receives the DataSet.
                Return objDataAccess.ExecuteDataSet(strSQL, parameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
            Catch ex As Exception
                Return Nothing
            Finally
                If objDataAccess IsNot Nothing Then
                    objDataAccess.ReleaseObjects()
                End If
                objDataAccess = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Get the Product Details for the customer
        ''' </summary>
        ''' <param name="parCustomerId"></param>
        ''' <param name="parOpportunityId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetProductDetails(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid) As DataSet
            ' Both ids are required. If either is Guid.Empty, the method returns Nothing without
            ' running the procedure.
            If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty Then
                Return Nothing
            End If

            Dim myDataSet As DataSet = Nothing
            Dim objDataAccess As DBAccess = Nothing
            Try
                objDataAccess = New DBAccess()
                Dim parameters As New ArrayList
                With parameters
                    .Add(New CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                    ' The shared procedure receives the fixed form type "OPP", and the opportunity
                    ' id is passed under the generic name @ParamId.
                    .Add(New CPDBParameter("@FormType", DbType.String, "OPP"))
                    .Add(New CPDBParameter("@ParamId", DbType.Guid, parOpportunityId))
                End With
                Dim strSQL As String = "EXEC MTS_GetEngOppProduct @CustomerId, @FormType, @ParamId"
                myDataSet = objDataAccess.ExecuteDataSet(strSQL, parameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
            Catch ex As Exception
                myDataSet = Nothing
            Finally
                If objDataAccess IsNot Nothing Then
                    objDataAccess.ReleaseObjects()
                End If
                objDataAccess = Nothing
            End Try
            Return myDataSet
        End Function

        ''' <summary>
        ''' Retrieves Service Details
        ''' </summary>
        ''' <param name="parOpportunityId"></param>
        ''' <returns>DataSet</returns>
        ''' <history>
        ''' 	2/3/2009	Created
        ''' </history>
        Public Function GetServiceDetails(ByVal parOpportunityId As Guid) As DataSet
            ' An empty opportunity id returns Nothing, the same result as a failed read.
            If parOpportunityId = Guid.Empty Then
                Return Nothing
            End If

            Dim myDataSet As DataSet = Nothing
            Dim objDataAccess As DBAccess = Nothing
            Try
                objDataAccess = New DBAccess()
                Dim parameters As New ArrayList
                With parameters
                    .Add(New CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
                End With
                Dim strSQL As String = "EXEC MTS_GetOppService @OpportunityId"
                myDataSet = objDataAccess.ExecuteDataSet(strSQL, parameters, System.Data.CommandType.Text, System.Data.MissingSchemaAction.Add, 0)
            Catch ex As Exception
                myDataSet = Nothing
            Finally
                If objDataAccess IsNot Nothing Then
                    objDataAccess.ReleaseObjects()
                End If
                objDataAccess = Nothing
            End Try
            Return myDataSet
        End Function

        ''' <summary>
        ''' Adds Product Detail
        ''' </summary>
        ''' <param name="parCustomerId">Customer Id</param>
        ''' <param name="parOpportunityId">Opportunity Id</param>
        ''' <param name="parCreatedBy">Created By</param>
        ''' <param name="parProductId">Product Id</param>
        ''' <param name="parOtherParams">Other parameters</param>
        ''' <returns>DetailId</returns>
        ''' <remarks></remarks>
        ''' <history>
        ''' 	4/2/2014	Created
        ''' </history>
        Public Function AddProductDetail(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid,
                                       ByVal parCreatedBy As Guid, ByVal parProductId As Guid, Optional ByVal parOtherParams As ArrayList = Nothing) As Guid

            ' Guid.Empty is the failure value. It is returned both for rejected input and for a
            ' failed insert.
            Dim detailId As Guid = Guid.Empty
            If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parCreatedBy = Guid.Empty OrElse parProductId = Guid.Empty Then
                Return detailId
            End If

            Try
                Dim parameters As ArrayList
                Dim strParamName As New StringBuilder()
                Dim strParamValue As New StringBuilder()
                Dim strSQL As String = String.Empty

                ' Optional caller parameters become extra columns in the INSERT. Each
                ' CPDBParameter's name supplies both the column and the value placeholder.
                If parOtherParams IsNot Nothing AndAlso parOtherParams.Count > 0 Then
                    ' The list is copied so that the fixed parameters appended below do not change
                    ' the caller's ArrayList.
                    parameters = New ArrayList(parOtherParams)
                    For Each parameter As CPDBParameter In parOtherParams
                        Dim paramName As String = parameter.ParameterName
                        ' Only a leading "@" is stripped for the column name, while the value list
                        ' keeps the full name. For example, "@Price" gives the column Price and
                        ' the value @Price.
                        If paramName.StartsWith("@") Then
                            paramName = paramName.Substring(1)
                        End If
                        strParamName.Append(paramName & ", ")
                        strParamValue.Append(parameter.ParameterName & ", ")
                    Next
                Else
                    parameters = New ArrayList
                End If

                ' The key is generated in code before the insert, so the new row's id can be
                ' returned without reading it back.
                detailId = Guid.NewGuid()

                With parameters
                    .Add(New CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                    .Add(New CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
                    .Add(New CPDBParameter("@DetailId", DbType.Guid, detailId))
                    .Add(New CPDBParameter("@ProductId", DbType.Guid, parProductId))
                    .Add(New CPDBParameter("@CreatedBy", DbType.Guid, parCreatedBy))
                    .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, parCreatedBy))
                End With

                ' With extra parameters @Price and @Qty, the SQL becomes "INSERT INTO
                ' OpportunityDetails (Price, Qty, CustomerId, …) VALUES (@Price, @Qty,
                ' @CustomerId, …)". The ", " left after each extra item joins it to the fixed
                ' columns, and without extras both lists start at CustomerId.
                strSQL = "INSERT INTO OpportunityDetails (" & strParamName.ToString() & "CustomerId, OpportunityId, DetailId, ProductId, CreatedBy, UpdatedBy, CreatedOn, UpdatedOn) VALUES (" & strParamValue.ToString() & "@CustomerId, @OpportunityId, @DetailId, @ProductId, @CreatedBy, @UpdatedBy, GETDATE(), GETDATE())"

                ' The statement runs in the shared write object's transaction, and nothing here
                ' commits it.
                Me.DbAccessWrite.ExecuteWithTran(strSQL, parameters, CommandType.Text, 0)

            Catch ex As Exception
                ' On failure, the generated id is discarded so the caller gets Guid.Empty. The
                ' shared write object is rolled back and released, which also discards earlier
                ' uncommitted writes made through it.
                detailId = Guid.Empty
                If Me.DbAccessWrite IsNot Nothing Then
                    Me.DbAccessWrite.RollbackTran()
                    Me.DbAccessWrite.ReleaseObjects()
                End If
            End Try

            Return detailId
        End Function

        ''' <summary>
        ''' Updates Product Detail
        ''' </summary>
        ''' <param name="parDetailId">Detail Id</param>
        ''' <param name="parOtherParams">Other parameters</param>
        ''' <returns>Success/Failure</returns>
        ''' <remarks></remarks>
        ''' <history>
        '''  4/2/2014   Created
        ''' </history>
        Public Function UpdateProductDetail(ByVal parDetailId As Guid, ByVal parUpdatedBy As Guid, Optional ByVal parOtherParams As ArrayList = Nothing) As Boolean
            ' Both the detail id and the updating user are required. Without them, the method
            ' returns False before building any SQL.
            If parDetailId = Guid.Empty OrElse parUpdatedBy = Guid.Empty Then
                Return False
            End If

            Dim parameters As ArrayList
            Dim strParamName As StringBuilder
            Dim strSQL As String = String.Empty
            Dim success As Boolean = True
            Try
                strParamName = New StringBuilder()
                ' Each optional parameter becomes one "column = @name" pair in the SET clause, so
                ' only the columns passed are changed.
                If parOtherParams IsNot Nothing AndAlso parOtherParams.Count > 0 Then
                    parameters = New ArrayList(parOtherParams)
                    For Each parameter As CPDBParameter In parOtherParams
                        Dim paramName As String = parameter.ParameterName
                        If paramName.StartsWith("@") Then
                            paramName = paramName.Substring(1)
                        End If
                        ' For example, "@Price" appends "Price = @Price, ", and the trailing
                        ' separator is consumed by the fixed UpdatedBy assignment.
                        strParamName.Append(paramName & " = " & parameter.ParameterName & ", ")
                    Next
                Else
                    parameters = New ArrayList
                End If

                With parameters
                    .Add(New CPDBParameter("@DetailId", DbType.Guid, parDetailId))
                    .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, parUpdatedBy))
                End With

                ' With no extra parameters, the statement only stamps UpdatedBy and UpdatedOn on
                ' the row whose DetailId matches.
                strSQL = "UPDATE OpportunityDetails SET " & strParamName.ToString() & "UpdatedBy = @UpdatedBy, UpdatedOn = GETDATE() WHERE DetailId = @DetailId"

                ' This runs in the same shared transaction as the other writes. An id that matches
                ' no row raises no error here, so the method still returns True.
                Me.DbAccessWrite.ExecuteWithTran(strSQL, parameters, CommandType.Text, 0)

            Catch ex As Exception
                ' Rolling back and releasing affects every uncommitted change made through
                ' DbAccessWrite, not only this update.
                success = False
                If Me.DbAccessWrite IsNot Nothing Then
                    Me.DbAccessWrite.RollbackTran()
                    Me.DbAccessWrite.ReleaseObjects()
                End If
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Removes Product Detail
        ''' </summary>
        ''' <param name="parDetailId">Detail Id</param>
        ''' <returns>Success/Failure</returns>
        ''' <remarks></remarks>
        '''  4/2/2014   Created
        Public Function RemoveProductDetail(ByVal parDetailId As Guid) As Boolean
            ' An empty id returns False. Otherwise, success stays True unless the delete throws.
            If parDetailId = Guid.Empty Then
                Return False
            End If
            Dim strSQL As String = String.Empty
            Dim success As Boolean = True
            Try
                Dim parameters As New ArrayList

                With parameters
                    .Add(New CPDBParameter("@DetailId", DbType.Guid, parDetailId))
                End With

                ' A DetailId that matches no row deletes nothing but still counts as success.
                strSQL = "DELETE FROM OpportunityDetails WHERE DetailId = @DetailId"

                ' The delete joins the shared write transaction and is not committed here.
                Me.DbAccessWrite.ExecuteWithTran(strSQL, parameters, CommandType.Text, 0)

            Catch ex As Exception
                ' On failure, the method returns False after the shared write object has been
                ' rolled back and released.
                success = False
                If Me.DbAccessWrite IsNot Nothing Then
                    Me.DbAccessWrite.RollbackTran()
                    Me.DbAccessWrite.ReleaseObjects()
                End If
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Adds Service Detail
        ''' </summary>
        ''' <param name="parCustomerId">Customer Id</param>
        ''' <param name="parOpportunityId">Opportunity Id</param>
        ''' <param name="parCreatedBy">Created By</param>
        ''' <param name="parOtherParams">Other parameters</param>
        ''' <returns>DetailId</returns>
        ''' <remarks></remarks>
        ''' <history>
        ''' 	12/9/2013	Created
        ''' </history>
        Public Function AddServiceDetail(ByVal parCustomerId As Guid, ByVal parOpportunityId As Guid,
                                       ByVal parCreatedBy As Guid, Optional ByVal parOtherParams As ArrayList = Nothing) As Guid

            ' Guid.Empty is returned both for missing required ids and for a failed insert.
            Dim serviceId As Guid = Guid.Empty
            If parCustomerId = Guid.Empty OrElse parOpportunityId = Guid.Empty OrElse parCreatedBy = Guid.Empty Then
                Return serviceId
            End If

            Try
                Dim parameters As ArrayList
                Dim strParamName As New StringBuilder()
                Dim strParamValue As New StringBuilder()
                Dim strSQL As String = String.Empty

                ' The column and value lists are built the same way as in AddProductDetail. The
                ' caller's list is copied, and a leading "@" is stripped only for column names.
                If parOtherParams IsNot Nothing AndAlso parOtherParams.Count > 0 Then
                    parameters = New ArrayList(parOtherParams)
                    For Each parameter As CPDBParameter In parOtherParams
                        Dim paramName As String = parameter.ParameterName
                        If paramName.StartsWith("@") Then
                            paramName = paramName.Substring(1)
                        End If
                        strParamName.Append(paramName & ", ")
                        strParamValue.Append(parameter.ParameterName & ", ")
                    Next
                Else
                    parameters = New ArrayList
                End If

                ' The new ServiceId is created in code, so it can be returned and also passed to
                ' the recalculation step in the same batch.
                serviceId = Guid.NewGuid()

                With parameters
                    .Add(New CPDBParameter("@CustomerId", DbType.Guid, parCustomerId))
                    .Add(New CPDBParameter("@OpportunityId", DbType.Guid, parOpportunityId))
                    .Add(New CPDBParameter("@ServiceId", DbType.Guid, serviceId))
                    .Add(New CPDBParameter("@CreatedBy", DbType.Guid, parCreatedBy))
                    .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, parCreatedBy))
                    ' Qty is always inserted as 1 and sits last in both the column and value
                    ' lists.
                    .Add(New CPDBParameter("@Qty", DbType.Int16, 1))
                End With

                ' One batch inserts the service row, loads its new id into a TT_EntityData table
                ' variable, and executes SaveServiceDailyDistribution. The TT_EntityDailyData
                ' variable is declared but receives no rows here.
                strSQL = "INSERT INTO OpportunityServices (" & strParamName.ToString() & "CustomerId, OpportunityId, ServiceId, CreatedBy, UpdatedBy, CreatedOn, UpdatedOn, Qty) VALUES (" & strParamValue.ToString() & "@CustomerId, @OpportunityId, @ServiceId, @CreatedBy, @UpdatedBy, GETDATE(), GETDATE(), @Qty) " & _
                       " DECLARE  @TT_ServicesData AS TT_EntityData , @TT_ServicesDailyData  AS TT_EntityDailyData   INSERT INTO  @TT_ServicesData ( EntityId) SELECT @ServiceId  EXEC SaveServiceDailyDistribution  @TT_ServicesData  , @TT_ServicesDailyData "


                ' The insert and the distribution call go in one ExecuteWithTran call on the
                ' shared write object, so a failure in either one reaches the Catch below.
                Me.DbAccessWrite.ExecuteWithTran(strSQL, parameters, CommandType.Text, 0)

            Catch ex As Exception
                ' On failure, the caller gets Guid.Empty, and the shared write object is rolled
                ' back and released.
                serviceId = Guid.Empty
                If Me.DbAccessWrite IsNot Nothing Then
                    Me.DbAccessWrite.RollbackTran()
                    Me.DbAccessWrite.ReleaseObjects()
                End If
            End Try

            Return serviceId
        End Function


        ''' <summary>
        ''' Updates Service Detail
        ''' </summary>
        ''' <param name="parServiceId">Service Id</param>
        ''' <param name="parOtherParams">Other parameters</param>
        ''' <returns>Success/Failure</returns>
        ''' <remarks></remarks>
        '''  1/27/2014   Created
        Public Function UpdateServiceDetail(ByVal parServiceId As Guid, ByVal parUpdatedBy As Guid, Optional ByVal parOtherParams As ArrayList = Nothing) As Boolean
            ' Both the service id and the updating user are required. If either is empty, the
            ' method returns False.
            If parServiceId = Guid.Empty OrElse parUpdatedBy = Guid.Empty Then
                Return False
            End If

            Dim parameters As ArrayList
            Dim strParamName As StringBuilder
            Dim strSQL As String = String.Empty
            Dim success As Boolean = True
            Try
                strParamName = New StringBuilder()
                ' As in UpdateProductDetail, each optional parameter adds a "column = @name, "
                ' pair ahead of the fixed UpdatedBy assignment.
                If parOtherParams IsNot Nothing AndAlso parOtherParams.Count > 0 Then
                    parameters = New ArrayList(parOtherParams)
                    For Each parameter As CPDBParameter In parOtherParams
                        Dim paramName As String = parameter.ParameterName
                        If paramName.StartsWith("@") Then
                            paramName = paramName.Substring(1)
                        End If
                        strParamName.Append(paramName & " = " & parameter.ParameterName & ", ")
                    Next
                Else
                    parameters = New ArrayList
                End If

                With parameters
                    .Add(New CPDBParameter("@ServiceId", DbType.Guid, parServiceId))
                    .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, parUpdatedBy))
                End With

                ' After the update, the same batch reruns SaveServiceDailyDistribution for
                ' @ServiceId, as AddServiceDetail does, so the update and the recalculation are
                ' sent together.
                strSQL = "UPDATE OpportunityServices SET " & strParamName.ToString() & "UpdatedBy = @UpdatedBy, UpdatedOn = GETDATE() WHERE ServiceId = @ServiceId " & _
                " DECLARE  @TT_ServicesData AS TT_EntityData , @TT_ServicesDailyData  AS TT_EntityDailyData   INSERT INTO  @TT_ServicesData ( EntityId) SELECT @ServiceId  EXEC SaveServiceDailyDistribution  @TT_ServicesData  , @TT_ServicesDailyData "

                ' This runs in the shared write transaction. An unmatched ServiceId raises no
                ' error here and returns True.
                Me.DbAccessWrite.ExecuteWithTran(strSQL, parameters, CommandType.Text, 0)

            Catch ex As Exception
                ' Any failure in the update or in the distribution call gives False and rolls back
                ' everything pending on DbAccessWrite.
                success = False
                If Me.DbAccessWrite IsNot Nothing Then
                    Me.DbAccessWrite.RollbackTran()
                    Me.DbAccessWrite.ReleaseObjects()
                End If
            End Try
            Return success
        End Function

        ''' <summary>
        ''' Removes Service Detail
        ''' </summary>
        ''' <param name="parServiceId">Service Id</param>
        ''' <returns>Success/Failure</returns>
        ''' <remarks></remarks>
        '''  1/27/2014   Created
        Public Function RemoveServiceDetail(ByVal parServiceId As Guid) As Boolean
            ' An empty id returns False. Otherwise, the result is True unless the delete throws.
            If parServiceId = Guid.Empty Then
                Return False
            End If
            Dim strSQL As String = String.Empty
            Dim success As Boolean = True
            Try
                Dim parameters As New ArrayList

                With parameters
                    .Add(New CPDBParameter("@ServiceId", DbType.Guid, parServiceId))
                End With

                ' Only OpportunityServices rows are deleted here, and a ServiceId that matches no
                ' row still counts as success.
                strSQL = "DELETE FROM OpportunityServices WHERE ServiceId = @ServiceId"

                Me.DbAccessWrite.ExecuteWithTran(strSQL, parameters, CommandType.Text, 0)

            Catch ex As Exception
                ' On failure, the method returns False after rollback and release of the shared
                ' write object.
                success = False
                If Me.DbAccessWrite IsNot Nothing Then
                    Me.DbAccessWrite.RollbackTran()
                    Me.DbAccessWrite.ReleaseObjects()
                End If
            End Try
            Return success
        End Function

        ''' <summary>
        ''' When a DBAccess is passed in, every write of this instance goes through that object and
        ''' its transaction. Otherwise, a new DBAccess is created and used for all writes.
        ''' </summary>
        Public Sub New(Optional ByVal parDbAccessWrite As DBAccess = Nothing)
            If parDbAccessWrite Is Nothing Then
                m_DbAccessWrite = New DBAccess
            Else
                m_DbAccessWrite = parDbAccessWrite
            End If
        End Sub
    End Class

End Namespace
