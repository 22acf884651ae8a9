' Provides the database reads and the single write used to copy allocations from one opportunity
' to another. The lookups find customers the given resource can access, matched by a name or
' user-defined id prefix, and read single customer fields by id. Further reads check the source
' opportunity's allocations and fiscal periods and fetch its billing defaults. Each read method
' opens and disposes its own DBAccess and returns a DataSet, while SaveCopyOpportunityAllocations
' runs the copy procedure on a DBAccess the caller supplies and keeps open. The methods share no
' state.
Imports System.Web
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.ServiceUtilities
Imports Albezo.Opportunity.BusinessServices

Namespace Opportunity

    ''' <summary>
    ''' Has no fields, so each method depends only on its arguments and the database.
    ''' </summary>
    Public Class OpportunityCopyAllocations

#Region "Get Customer Id (searching from local cache on client side on web layer) "

        ''' <summary>
        ''' Returns CustomerId and Name for customers whose name starts with sCriteria, keeping only
        ''' customers that have an AccessCheck_Customer row for the resource with Accessible set,
        ''' sorted by name. For example, "Ac" becomes the pattern "Ac%". An empty or Nothing
        ''' sCriteria gives "%", so every accessible customer is returned. Any % or _ inside
        ''' sCriteria still acts as a LIKE wildcard.
        ''' </summary>
        Public Function GetClients(ByVal sResourceId As String, ByVal sCriteria As String) As DataSet
            Dim sSql As String
            Dim oDBParams As ArrayList
            Dim oDS As DataSet
            Try
                Using oDbAccess As New DBAccess
                    oDBParams = New ArrayList
                    ' The query uses two positional "?" placeholders, the resource id first. The parameters
                    ' below are added in the order they appear in the text, so keep that order if
                    ' the SQL is reordered.
                    sSql = "select c.CustomerId, c.Name from Customer c WITH (NOLOCK) " &
                            "INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = ? AND ac.Accessible = 0x1 WHERE c.Name like ? " &
                            "ORDER BY c.Name"
                    ' New Guid throws on a string that is not a GUID before the query runs, and
                    ' the Catch below turns that error into a plain Exception.
                    oDBParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                    oDBParams.Add(New CPDBParameter("@criteria", DbType.String, sCriteria & "%"))
                    oDS = oDbAccess.ExecuteDataSet(sSql, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                ' Rethrows the inner exception if there is one, otherwise the caught one,
                ' flattened into the message text with its stack trace. Callers therefore see only
                ' System.Exception, never the original exception type.
                Throw New Exception(If(ex.InnerException, ex).ToString())
            End Try
            Return oDS
        End Function

#End Region

#Region "Get Customer Id (searching from local cache on client side on web layer) "

        ''' <summary>
        ''' Same access filter and prefix rule as GetClients, but it matches and sorts on
        ''' UserDefinedCustomerId and returns it instead of Name. For example, "10" matches "100"
        ''' and "10A".
        ''' </summary>
        Public Function GetClientIds(ByVal sResourceId As String, ByVal sCriteria As String) As DataSet
            Dim sSql As String
            Dim oDBParams As ArrayList
            Dim oDS As DataSet
            Try
                Using oDbAccess As New DBAccess
                    oDBParams = New ArrayList
                    sSql = "select c.CustomerId, c.UserDefinedCustomerId from Customer c WITH (NOLOCK) " &
                            "INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = ? AND ac.Accessible = 0x1 " &
                            "where c.UserDefinedCustomerId like ? ORDER BY c.UserDefinedCustomerId"
                    ' Keep this order: the resource id "?" comes before the criteria "?" in the SQL
                    ' text.
                    oDBParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                    ' Appending % turns the criteria into a prefix match, and empty criteria
                    ' matches every accessible customer.
                    oDBParams.Add(New CPDBParameter("@criteria", DbType.String, sCriteria & "%"))
                    oDS = oDbAccess.ExecuteDataSet(sSql, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                Throw New Exception(If(ex.InnerException, ex).ToString())
            End Try
            Return oDS
        End Function

#End Region

#Region "Get UDCustomerId Against CustomerId"

        ''' <summary>
        ''' Returns a one-column DataSet holding the customer's UserDefinedCustomerId. If no
        ''' customer has that id, the table is empty rather than an error, so callers must check the
        ''' row count.
        ''' </summary>
        Public Function GetUDCustomerId(ByVal sCustomerId As String, ByVal sError As String) As DataSet
            Dim sSql As String
            Dim oDBParams As ArrayList
            Dim oDS As DataSet
            Try
                Using oDbAccess As New DBAccess
                    oDBParams = New ArrayList
                    oDBParams.Add(New CPDBParameter("@customerId", DbType.Guid, New Guid(sCustomerId)))
                    sSql = "select c.UserDefinedCustomerId " & _
                        "from Customer c WITH (NOLOCK) " & _
                        "WHERE CustomerId=?"
                    oDS = oDbAccess.ExecuteDataSet(sSql, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                Throw New Exception(If(ex.InnerException, ex).ToString())
            End Try
            Return oDS
        End Function

#End Region

#Region "Get Customer by Id"

        ''' <summary>
        ''' Same single-row lookup as GetUDCustomerId, returning the customer's Name. The table has
        ''' no rows when the id is not found.
        ''' </summary>
        Public Function GetCustomerById(ByVal sCustomerId As String, ByVal sError As String) As DataSet
            Dim sSql As String
            Dim oDBParams As ArrayList
            Dim oDS As DataSet
            Try
                Using oDbAccess As New DBAccess
                    oDBParams = New ArrayList
                    oDBParams.Add(New CPDBParameter("@customerId", DbType.Guid, New Guid(sCustomerId)))
                    sSql = "select c.Name " & _
                        "from Customer c WITH (NOLOCK) " & _
                        "WHERE CustomerId=?"
                    oDS = oDbAccess.ExecuteDataSet(sSql, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                Throw New Exception(If(ex.InnerException, ex).ToString())
            End Try
            Return oDS
        End Function

#End Region

#Region "Check Assignment"

        ''' <summary>
        ''' Runs the Opp_HasAllocations stored procedure for the source opportunity, and that
        ''' procedure defines the shape of the result. Unlike the text-query methods, this one
        ''' rethrows the caught exception itself, so its type reaches the caller.
        ''' </summary>
        Public Function HasAllocations(ByVal sOpportunityId As Guid) As DataSet
            Dim oDBParams As ArrayList

            Dim oDS As DataSet

            Try
                Using oDbAccess As New DBAccess()
                    oDBParams = New ArrayList()
                    oDBParams.Add(New CPDBParameter("@OpportunityId", System.Data.DbType.Guid, sOpportunityId))

                    oDS = oDbAccess.ExecuteDataSet("Opp_HasAllocations", oDBParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oDS
        End Function


        ''' <summary>
        ''' Runs Opp_CheckCopyFiscalPeriods with the same period-number and flag inputs that
        ''' SaveCopyOpportunityAllocations passes to the copy procedure. This lets a caller run the
        ''' check with the exact values it will later copy with.
        ''' </summary>
        Public Function CheckCopyFiscalPeriodsAvailable(ByVal sOpportunityId As Guid, _
                                                        ByVal FFNum As String, _
                                                        ByVal SNum As String, ByVal ExpNum As String, _
                                                        ByVal PNum As String, ByVal MPP As Boolean) As DataSet
            Dim oDBParams As ArrayList

            Dim oDS As DataSet

            Try
                Using oDbAccess As New DBAccess()
                    oDBParams = New ArrayList()
                    oDBParams.Add(New CPDBParameter("@SourceOpportunityId", System.Data.DbType.Guid, sOpportunityId))
                    ' VB string equality treats Nothing as equal to String.Empty, so both map to
                    ' DBNull. Otherwise the text is parsed as Integer, so "3" is sent as 3, while
                    ' "abc" throws FormatException before the procedure runs.
                    If FFNum = String.Empty Then
                        oDBParams.Add(New CPDBParameter("@FFNum", System.Data.DbType.Int16, System.DBNull.Value))
                    Else
                        oDBParams.Add(New CPDBParameter("@FFNum", System.Data.DbType.Int16, Integer.Parse(FFNum)))

                    End If
                    If SNum = String.Empty Then
                        oDBParams.Add(New CPDBParameter("@SNum", System.Data.DbType.Int16, System.DBNull.Value))
                    Else
                        oDBParams.Add(New CPDBParameter("@SNum", System.Data.DbType.Int16, Integer.Parse(SNum)))
                    End If
                    ' ExpNum is sent under the parameter name @ENum.
                    If ExpNum = String.Empty Then
                        oDBParams.Add(New CPDBParameter("@ENum", System.Data.DbType.Int16, System.DBNull.Value))
                    Else
                        oDBParams.Add(New CPDBParameter("@ENum", System.Data.DbType.Int16, Integer.Parse(ExpNum)))
                    End If
                    If PNum = String.Empty Then
                        oDBParams.Add(New CPDBParameter("@PNum", System.Data.DbType.Int16, System.DBNull.Value))
                    Else
                        oDBParams.Add(New CPDBParameter("@PNum", System.Data.DbType.Int16, Integer.Parse(PNum)))
                    End If
                    ' CStr(True) gives "True", and Boolean.Parse turns that back into True, so the
                    ' value sent is just MPP.
                    oDBParams.Add(New CPDBParameter("@MPP", System.Data.DbType.Boolean, Boolean.Parse(CStr(MPP))))

                    oDS = oDbAccess.ExecuteDataSet("Opp_CheckCopyFiscalPeriods", oDBParams, CommandType.StoredProcedure, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                Throw ex
            End Try

            Return oDS
        End Function

#End Region

#Region "Get Default Value"

        ''' <summary>
        ''' Reads the source opportunity's billing office, fixed-price billing office, billing type
        ''' and currency. BillingOffice is joined twice: bo1 matches BillingOfficeId and bo2 matches
        ''' FPBillingOfficeId. Both offices must be undeleted and active, or no row comes back. The
        ''' billing type description comes from a correlated subquery on the billingtype code.
        ''' </summary>
        Public Function GetSourceOppDefaultValue(ByVal sOpportunityId As String) As DataSet
            Dim sSql As String
            Dim oDBParams As ArrayList
            Dim oDS As DataSet

            Try
                Using oDbAccess As New DBAccess()
                    oDBParams = New ArrayList()
                    sSql = "select o.BillingOfficeId, " & _
                                "bo1.Description as BillingOffice, " & _
                                "o.FPBillingOfficeId, " & _
                                "bo2.Description as FPBillingOffice, " & _
                                "o.BillingType, " & _
                                "o.OpportunityCurrency, (select Description  from billingtype where code=o.billingtype) as BillingTypeDescription " & _
                                "from Opportunity o WITH (NOLOCK), " & _
                                "BillingOffice bo1 WITH (NOLOCK), " & _
                                "BillingOffice bo2 WITH (NOLOCK)" & _
                                "where o.BillingOfficeId = bo1.BillingOfficeId And " & _
                                "o.FPBillingOfficeId = bo2.BillingOfficeId and " & _
                                "o.opportunityid=? and " & _
                                "bo1.Deleted=0 and bo1.Active=1 and " & _
                                "bo2.Deleted=0 and bo2.Active=1"
                    ' This one parameter fills the single placeholder for the opportunity id.
                    oDBParams.Add(New CPDBParameter("@opportunityId", System.Data.DbType.Guid, New Guid(sOpportunityId)))
                    oDS = oDbAccess.ExecuteDataSet(sSql, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    oDBParams = Nothing
                End Using
            Catch ex As Exception
                Throw New Exception(If(ex.InnerException, ex).ToString())
            End Try
            Return oDS
        End Function

#End Region

#Region "Save Copyping of allocations."

        Public Sub SaveCopyOpportunityAllocations(ByRef oDbAccess As DBAccess, _
                                ByVal SourceOpportunityId As System.Guid, _
                                ByVal TargetOpportunityId As System.Guid, _
                                ByVal TargetCustomerId As System.Guid, _
                                ByVal FPBillingOfficeId As System.Guid, _
                                ByVal ResourceId As System.Guid, _
                                ByVal FFNum As String, _
                                ByVal SNum As String, ByVal ExpNum As String, _
                                ByVal PNum As String, ByVal bEditPastPeriods As Boolean)
            Dim oDbParameters As ArrayList

            oDbParameters = New ArrayList
            Try
                oDbParameters.Add(New CPDBParameter("@SourceOpportunityId", System.Data.DbType.Guid, SourceOpportunityId))
                oDbParameters.Add(New CPDBParameter("@TargetOpportunityId", System.Data.DbType.Guid, TargetOpportunityId))
                oDbParameters.Add(New CPDBParameter("@TargetCustomerId", System.Data.DbType.Guid, TargetCustomerId))
                oDbParameters.Add(New CPDBParameter("@BillingOfficeId", System.Data.DbType.Guid, FPBillingOfficeId))
                oDbParameters.Add(New CPDBParameter("@ResourceId", System.Data.DbType.Guid, ResourceId))
                ' Same empty-to-DBNull rule as in CheckCopyFiscalPeriodsAvailable. Any parse
                ' failure here is raised while the list is being built, so the stored procedure is
                ' never called.
                If FFNum = String.Empty Then
                    oDbParameters.Add(New CPDBParameter("@FFNum", System.Data.DbType.Int16, System.DBNull.Value))
                Else
                    oDbParameters.Add(New CPDBParameter("@FFNum", System.Data.DbType.Int16, Integer.Parse(FFNum)))

                End If
                If SNum = String.Empty Then
                    oDbParameters.Add(New CPDBParameter("@SNum", System.Data.DbType.Int16, System.DBNull.Value))
                Else
                    oDbParameters.Add(New CPDBParameter("@SNum", System.Data.DbType.Int16, Integer.Parse(SNum)))
                End If
                If ExpNum = String.Empty Then
                    oDbParameters.Add(New CPDBParameter("@ENum", System.Data.DbType.Int16, System.DBNull.Value))
                Else
                    oDbParameters.Add(New CPDBParameter("@ENum", System.Data.DbType.Int16, Integer.Parse(ExpNum)))
                End If
                If PNum = String.Empty Then
                    oDbParameters.Add(New CPDBParameter("@PNum", System.Data.DbType.Int16, System.DBNull.Value))
                Else
                    oDbParameters.Add(New CPDBParameter("@PNum", System.Data.DbType.Int16, Integer.Parse(PNum)))
                End If
                oDbParameters.Add(New CPDBParameter("@MPP", System.Data.DbType.Boolean, Boolean.Parse(CStr(bEditPastPeriods))))

                ' This is the method's only database call. Everything it copies is decided by the
                ' stored procedure and the parameters built above.
                oDbAccess.ExecuteWithTran("Opp_CopyOpportunityAllocations", oDbParameters, CommandType.StoredProcedure, 0)

            Catch ex As Exception
                ' Passes the caught exception on with its own type, as HasAllocations does, rather
                ' than wrapping it as the text-query methods do.
                Throw ex
            Finally
                ' Runs on both the success and the failure path, clearing the parameter list after
                ' the call.
                oDbParameters = Nothing
            End Try
        End Sub

#End Region


    End Class


End Namespace
