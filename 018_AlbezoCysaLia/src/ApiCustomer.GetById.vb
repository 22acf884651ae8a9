' Exposes customer records through this API object by validating identifiers, checking existence,
' loading, deleting and listing customers. Each method clones the shared error object mCPEx into a
' local ApiException and records errors and trace logs on the clone. In Finally it merges the
' clone back into mCPEx and writes the logs, so callers read failures from mCPEx as well as from
' the returned code, Boolean or DataSet. Delete and GetById validate the id and call Exists before
' fetching the business entity by Guid through CustomerEntity.GetCustomer; GetById then copies the
' entity's fields onto this object's properties. SQL access goes through ApiLookup, using this
' object's mCPCon connection after validateConnection.
#Region "Imports"
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.BO
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
#End Region

Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.ICustomerBase

#Region "Functions"
    ''' <summary>
    ''' Returns 0 on success, -7 for an invalid id, -10 when Exists reports no live customer, -156
    ''' when saving raises RecordNotDeletedWarning, and -1 for any other exception. When the entity
    ''' is saved, the result of DeleteUDF becomes the return value. The starting value -9 is
    ''' returned when the entity does not report IsDeleted after Delete(); in that case nothing is
    ''' saved and no UDF data is removed.
    ''' </summary>
    Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        ' Errors from this call are collected on a private clone and merged into the shared mCPEx
        ' only in Finally.
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame())
        ' The action is recorded before any validation, so it is set even when the call returns
        ' early with an error code.
        Me.mAction = CPObjectAction.Delete

        Dim iRet As Integer = -9

        Try
            Me.InitializeGlobalContext() ' to setup the global context information for workflow
            cpEx.SetLogs(CPLogLevelType.DebugTrace, sId, "[sId]:")

            ' Exit Try skips straight to Finally, where the -7 code is still returned, merged into
            ' mCPEx and logged.
            If Not COMUtility.IsValidId(sId, False) Then
                iRet = -7
                cpEx.SetError(-7, "[sId(CustomerId)]", False, "")
                Exit Try
            End If

            validateConnection() ' validate if CPConnection is valid

            ' Exists filters on Deleted=0, so a customer that was already soft-deleted also yields
            ' -10 here.
            If Not Me.Exists(sId) Then
                iRet = -10
                cpEx.SetError(-10, "The Customer does not exist.", False, "")
                Exit Try
            End If

            ' New Guid(sId) throws on a string that is not in GUID form; the outer Catch turns
            ' that into -1.
            Dim oCustomer As Albezo.BusinessServices.Customer.CustomerEntity = _
                  Albezo.BusinessServices.Customer.CustomerEntity.GetCustomer(New Guid(sId), True)
            ' Delete() only marks the entity. The change is persisted by Save(), which runs only
            ' when IsDeleted confirms the mark.
            oCustomer.Delete()
            If oCustomer.IsDeleted Then
                Try
                    oCustomer.Save()
                    iRet = 0
                Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotDeletedWarning
                    iRet = -156
                    cpEx.SetError(iRet, "", False, "")
                End Try
            End If

            ' UDF rows are removed only after the customer delete succeeded. A nonzero result from
            ' DeleteUDF replaces the 0 even though the customer itself is already deleted.
            If iRet = 0 Then
                iRet = (New ApiLookup() With {.CPConnection = Me.mCPCon}).DeleteUDF(CPEntity.Customer, sId, Me.mCPCon.AlbezoUserId)

            End If

        Catch ex As Exception
            iRet = -1
            cpEx.CopyError(ex, True)
        Finally
            ' Setting the return value in Finally covers every path, including Exit Try and
            ' exceptions.
            Delete = iRet

            ' Merges the local errors into the shared object, flushes the logs and releases the
            ' clone.
            Me.mCPEx.CopyError(cpEx, False)
            cpEx.WriteLogs(False)
            cpEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks if the given Customer Id exists in the Customer table.
    ''' </summary>
    ''' <param name="sId">An unique identifier as the primary key</param>
    ''' <returns>A boolean.</returns>
    Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame())
        Try
            ' An empty argument falls back to this object's CustomerId, so Exists() with no
            ' argument checks the customer already loaded by GetById.
            If Len(sId) = 0 Then
                sId = CustomerId
            End If

            cpEx.SetLogs(CPLogLevelType.DebugTrace, sId, "[sId]:")

            ' An invalid id records -7 but does not leave the method; the query still runs with
            ' whatever String2Guid produces.
            If Not COMUtility.IsValidId(sId, True) Then
                cpEx.SetError(-7, "[sId]", True, "")
            End If

            validateConnection() ' validate if CPConnection is valid
            ' Deleted=0 excludes soft-deleted rows. WITH (NOLOCK) reads without taking shared
            ' locks, so uncommitted rows may be seen. The ? placeholder is bound from alParm by
            ' position.
            Dim sSQL As String = _
    "SELECT 1 FROM Customer WITH (NOLOCK) " & _
    "WHERE Deleted=0 AND CustomerId=?"
            Dim alParm As New ArrayList
            ' The id is passed as a typed Guid parameter rather than concatenated into the SQL
            ' text.
            alParm.Add(New CPDBParameter("@CustomerId", _
                    DbType.Guid, COMUtility.String2Guid(sId, False)))

            Dim oAPILookup As New ApiLookup() With {.CPConnection = Me.mCPCon}
            ' True when the query returns at least one row for the id.
            Exists = oAPILookup.exists(sSQL, alParm)

            cpEx.SetLogs(CPLogLevelType.DebugDetail, CStr(Exists), "")

            alParm = Nothing

        Catch ex As Exception
            ' Any exception yields False, so a failure looks like a missing customer; only mCPEx
            ' tells the two apart.
            Exists = False
            cpEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(cpEx, False)
            cpEx.WriteLogs(False)
            cpEx = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Loads a single Customer into this object given an unique identifier (primary key).
    ''' </summary>
    ''' <param name="sId">An unique identifier as the primary key</param>
    ''' <returns>An integer, zero on success and non-zero on error.</returns>
    Overrides Function GetById(Optional ByVal sId As String = "") As Integer Implements Base.BusinessBase.ICustomerBase.GetById
        Dim oCustomer As New ApiCustomer
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame())
        ' -1 stays the result if an exception occurs before a more specific code is set.
        Dim iRet As Integer = -1

        Try
            cpEx.SetLogs(CPLogLevelType.DebugTrace, sId, "[sId]:")
            Me.InitializeGlobalContext() ' to setup the global context information for workflow
            If Not COMUtility.IsValidId(sId, False) Then
                iRet = -7
                cpEx.SetError(iRet, "[sId]", False, "")
                Exit Try
            End If


            ' Exists checks the connection itself, so this existence check runs before this
            ' method's own validateConnection call.
            If Not Me.Exists(sId) Then
                iRet = -10
                cpEx.SetError(iRet, "Customer: " & sId & " does not exist", False, "")
                Exit Try
            End If

            Dim oApiCustomer As New ApiCustomer()

            validateConnection() ' validate if CPConnection is valid

            Dim oCustomer3 As Albezo.BusinessServices.Customer.CustomerEntity = _
                  Albezo.BusinessServices.Customer.CustomerEntity.GetCustomer(New Guid(sId), True)

            With oCustomer3

                Me.CustomerId = .CustomerId.ToString()

                ' Each reference field becomes an Identity only when its Id is not DBNull or
                ' Nothing. Otherwise the property is left untouched, so a reused object keeps the
                ' previous customer's value there.
                If COMUtility.DBNull2Nothing(.ParentCustomerId.Id) IsNot Nothing Then
                    Me.ParentCustomer = New Identity(.ParentCustomerId.ToString(), .ParentCustomerId.Name, .ParentCustomerId.AlternateName)
                End If

                ' Scalar text fields go through DBNull2Nothing so database nulls arrive as Nothing
                ' rather than DBNull.
                Me.Name = COMUtility.DBNull2Nothing(.Name)
                Me.AlternateName = COMUtility.DBNull2Nothing(.AlternateName)
                Me.Description = COMUtility.DBNull2Nothing(.Description)

                If COMUtility.DBNull2Nothing(.SalesStatus.Id) IsNot Nothing Then
                    Me.SalesStatus = New Identity(.SalesStatus.ToString(), .SalesStatus.Name)
                End If

                'Contact Information:
                Me.CustomerServicePhone = COMUtility.DBNull2Nothing(.CustomerServicePhone)
                Me.ExecutiveOfficePhone = COMUtility.DBNull2Nothing(.ExecutiveOfficePhone)
                Me.FaxPhone = COMUtility.DBNull2Nothing(.FaxPhone)
                Me.HRPhone = COMUtility.DBNull2Nothing(.HRPhone)
                Me.MainPhone = COMUtility.DBNull2Nothing(.MainPhone)
                Me.MarketingPhone = COMUtility.DBNull2Nothing(.MarketingPhone)
                Me.OtherPhone = COMUtility.DBNull2Nothing(.OtherPhone)
                Me.SalesPhone = COMUtility.DBNull2Nothing(.SalesPhone)
                Me.SecurityPhone = COMUtility.DBNull2Nothing(.SecurityPhone)
                Me.TechnicalSupportPhone = COMUtility.DBNull2Nothing(.TechnicalSupportPhone)
                Me.TollfreePhone = COMUtility.DBNull2Nothing(.TollFreePhone)
                Me.WebSite = COMUtility.DBNull2Nothing(.WebSite)

                'Customer Information:
                If COMUtility.DBNull2Nothing(.IndustryType) IsNot Nothing Then
                    Me.IndustryType = New Identity(.IndustryType.ToString(), .IndustryType.Name)
                End If

                If COMUtility.DBNull2Nothing(.AnnualRevenue) IsNot Nothing Then
                    Me.AnnualRevenue = New Identity(.AnnualRevenue.ToString(), .AnnualRevenue.Name)
                End If

                If COMUtility.DBNull2Nothing(.Employees) IsNot Nothing Then
                    Me.Employees = New Identity(.Employees.ToString(), .Employees.Name)
                End If

                If COMUtility.DBNull2Nothing(.AccountManagerId) IsNot Nothing Then
                    ' Person references such as account manager, sales rep and telemarketer carry
                    ' an AlternateName as a third Identity value; lookup-style fields carry only
                    ' id and name.
                    Me.AccountManager = New Identity(.AccountManagerId.ToString(), .AccountManagerId.Name, .AccountManagerId.AlternateName)
                End If

                If COMUtility.DBNull2Nothing(.SalesRepId) IsNot Nothing Then
                    Me.SalesRep = New Identity(.SalesRepId.ToString(), .SalesRepId.Name, .SalesRepId.AlternateName)
                End If

                If COMUtility.DBNull2Nothing(.AccountType) IsNot Nothing Then
                    Me.AccountType = New Identity(.AccountType.ToString(), .AccountType.Name)
                End If

                If COMUtility.DBNull2Nothing(.CustomerStatus) IsNot Nothing Then
                    Me.CustomerStatus = New Identity(.CustomerStatus.ToString(), .CustomerStatus.Name)
                End If

                If COMUtility.DBNull2Nothing(.SalesRegion) IsNot Nothing Then
                    Me.SalesRegion = New Identity(.SalesRegion.ToString(), .SalesRegion.Name)
                End If

                If COMUtility.DBNull2Nothing(.CampaignId) IsNot Nothing Then
                    Me.Campaign = New Identity(.CampaignId.ToString(), .CampaignId.Name)
                End If

                If COMUtility.DBNull2Nothing(.TelemarketerId) IsNot Nothing Then
                    Me.Telemarketer = New Identity(.TelemarketerId.ToString(), .TelemarketerId.Name, .TelemarketerId.AlternateName)
                End If

                Me.UserDefinedCustomerId = COMUtility.DBNull2Nothing(.UserDefinedCustomerId)
                Me.AllowEngagement = COMUtility.DBNull2Nothing(.AllowEngagement)
                Me.AvailableToAll = COMUtility.DBNull2Nothing(.AvailableToAll)
                Me.Reference = COMUtility.DBNull2Nothing(.Reference)
                Me.SANSurveyCustomer = COMUtility.DBNull2Nothing(.SANSurveyCustomer)
                Me.AllowReportCard = COMUtility.DBNull2Nothing(.AllowReportCard)
                ' TaxExempt is copied directly, without the DBNull conversion used for the
                ' neighbouring fields. TaxExemptId is set only when present.
                Me.TaxExempt = .TaxExempt

                If COMUtility.DBNull2Nothing(.TaxExemptID) IsNot Nothing Then
                    Me.TaxExemptId = .TaxExemptID
                End If

                If COMUtility.DBNull2Nothing(.CreatedBy.Id) IsNot Nothing Then
                    ' The signature pairs the creating user's id and names with the Date part of
                    ' CreatedOn; UpdatedBy below follows the same pattern.
                    Me.CreatedBy = New Signature( _
                        .CreatedBy.Id.ToString(), _
                        .CreatedBy.Name, _
                        .CreatedBy.AlternateName, _
                        COMUtility.DBNull2Nothing(.CreatedOn.Date))
                End If

                If COMUtility.DBNull2Nothing(.UpdatedBy.Id) IsNot Nothing Then
                    Me.UpdatedBy = New Signature( _
                        .UpdatedBy.Id.ToString(), _
                        .UpdatedBy.Name, _
                        .UpdatedBy.AlternateName, _
                        COMUtility.DBNull2Nothing(.UpdatedOn.Date))
                End If
            End With

            ' A new ApiCustomerAddress is created for each of the three business addresses, so the
            ' three properties never share one instance.
            Dim oToAddress As ApiCustomerAddress

            'Address 1
            oToAddress = New ApiCustomerAddress
            With oToAddress
                .AddressLine = COMUtility.DBNull2Nothing(oCustomer3.Business1Address)
                .AddressLine2 = COMUtility.DBNull2Nothing(oCustomer3.Business1AddressLine2)
                .AddressLine3 = COMUtility.DBNull2Nothing(oCustomer3.Business1AddressLine3)
                .City = COMUtility.DBNull2Nothing(oCustomer3.Business1City)
                ' Province, country, work location and work location group are optional lookups;
                ' each stays unset on the address when the entity value is null.
                If COMUtility.DBNull2Nothing(oCustomer3.Business1Province) IsNot Nothing Then
                    .StateProvince = New Identity(oCustomer3.Business1Province.ToString(), oCustomer3.Business1Province.Name)
                End If
                If COMUtility.DBNull2Nothing(oCustomer3.Business1Country) IsNot Nothing Then
                    .Country = New Identity(oCustomer3.Business1Country.ToString(), oCustomer3.Business1Country.Name)
                End If
                .PostalCode = COMUtility.DBNull2Nothing(oCustomer3.Business1Postal)
                If COMUtility.DBNull2Nothing(oCustomer3.Business1WorkLocationId) IsNot Nothing Then
                    .WorkLocation = New Identity(oCustomer3.Business1WorkLocationId.ToString(), oCustomer3.Business1WorkLocationId.Name)
                End If
                If COMUtility.DBNull2Nothing(oCustomer3.Business1WorkLocationGroupId) IsNot Nothing Then
                    .WorkLocationGroup = New Identity(oCustomer3.Business1WorkLocationGroupId.ToString(), oCustomer3.Business1WorkLocationGroupId.Name)
                End If
            End With
            ' The address object is always assigned, even when all of its lines are empty.
            Me.BusinessAddress1 = oToAddress

            'Address 2
            oToAddress = New ApiCustomerAddress
            With oToAddress
                .AddressLine = COMUtility.DBNull2Nothing(oCustomer3.Business2Address)
                .AddressLine2 = COMUtility.DBNull2Nothing(oCustomer3.Business2AddressLine2)
                .AddressLine3 = COMUtility.DBNull2Nothing(oCustomer3.Business2AddressLine3)
                .City = COMUtility.DBNull2Nothing(oCustomer3.Business2City)
                If COMUtility.DBNull2Nothing(oCustomer3.Business2Province) IsNot Nothing Then
                    .StateProvince = New Identity(oCustomer3.Business2Province.ToString(), oCustomer3.Business2Province.Name)
                End If
                If COMUtility.DBNull2Nothing(oCustomer3.Business2Country) IsNot Nothing Then
                    .Country = New Identity(oCustomer3.Business2Country.ToString(), oCustomer3.Business2Country.Name)
                End If
                .PostalCode = COMUtility.DBNull2Nothing(oCustomer3.Business2Postal)
                If COMUtility.DBNull2Nothing(oCustomer3.Business2WorkLocationId) IsNot Nothing Then
                    .WorkLocation = New Identity(oCustomer3.Business2WorkLocationId.ToString(), oCustomer3.Business2WorkLocationId.Name)
                End If
                If COMUtility.DBNull2Nothing(oCustomer3.Business2WorkLocationGroupId) IsNot Nothing Then
                    .WorkLocationGroup = New Identity(oCustomer3.Business2WorkLocationGroupId.ToString(), oCustomer3.Business2WorkLocationGroupId.Name)
                End If
            End With
            ' Same mapping as address 1, reading the Business2 columns.
            Me.BusinessAddress2 = oToAddress

            'Address 3
            oToAddress = New ApiCustomerAddress
            With oToAddress
                .AddressLine = COMUtility.DBNull2Nothing(oCustomer3.Business3Address)
                .AddressLine2 = COMUtility.DBNull2Nothing(oCustomer3.Business3AddressLine2)
                .AddressLine3 = COMUtility.DBNull2Nothing(oCustomer3.Business3AddressLine3)
                .City = COMUtility.DBNull2Nothing(oCustomer3.Business3City)
                If COMUtility.DBNull2Nothing(oCustomer3.Business3Province) IsNot Nothing Then
                    .StateProvince = New Identity(oCustomer3.Business3Province.ToString(), oCustomer3.Business3Province.Name)
                End If
                If COMUtility.DBNull2Nothing(oCustomer3.Business3Country) IsNot Nothing Then
                    .Country = New Identity(oCustomer3.Business3Country.ToString(), oCustomer3.Business3Country.Name)
                End If
                .PostalCode = COMUtility.DBNull2Nothing(oCustomer3.Business3Postal)
                If COMUtility.DBNull2Nothing(oCustomer3.Business3WorkLocationId) IsNot Nothing Then
                    .WorkLocation = New Identity(oCustomer3.Business3WorkLocationId.ToString(), oCustomer3.Business3WorkLocationId.Name)
                End If
                If COMUtility.DBNull2Nothing(oCustomer3.Business3WorkLocationGroupId) IsNot Nothing Then
                    .WorkLocationGroup = New Identity(oCustomer3.Business3WorkLocationGroupId.ToString(), oCustomer3.Business3WorkLocationGroupId.Name)
                End If
            End With
            ' Same mapping as address 1, reading the Business3 columns.
            Me.BusinessAddress3 = oToAddress

            Dim i As Integer = 0

            ' With no billing offices the range 0 to -1 is empty and nothing is added. The
            ' collection is appended to and not cleared, so calling GetById twice on one object
            ' adds the offices again.
            For i = 0 To oCustomer3.CustomerBillingOffices.Count - 1
                Me.BillingOffices.Add(New Identity(oCustomer3.CustomerBillingOffices(i).BillingOfficeId.ToString(), oCustomer3.CustomerBillingOffices(i).BillingOfficeId.Name))
            Next

            Me.History = COMUtility.DBNull2Nothing(oCustomer3.HistoryComment)
            Me.VATRegNumber = COMUtility.DBNull2Nothing(oCustomer3.VATRegNumber)

            ' UDF values are fetched as text after CustomerId has been set on this object above.
            Me.sxmlUDF = Me.GetUDF(CPUDFReturnType.Text, "")

            ' Success is reached only after every mapping step completes without throwing.
            iRet = 0

            GetById = iRet

        Catch ex As Exception
            ' iRet is still -1 here, because success is set only at the end of the Try block.
            GetById = iRet
            cpEx.CopyError(ex, True)
        Finally
            ' A nonzero code is also written straight into mCPEx with an empty message before the
            ' clone's details are merged in.
            If iRet <> 0 Then
                GetById = iRet
                mCPEx.SetError(iRet, "", False, "") 'set the error object with the error
            End If
            Me.mCPEx.CopyError(cpEx, False)
            cpEx.WriteLogs(False)
            cpEx = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns a result set of Customers.
    ''' </summary>
    ''' <returns>A DataSet.</returns>
    Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame())

        ' This log call is outside the Try block, so an exception from it propagates to the caller
        ' without being logged.
        cpEx.SetLogs(CPLogLevelType.DebugTrace, iRetRows, "iRetRows:")

        ' Nothing is the result for every failure path; success is the only case that returns a
        ' DataSet.
        GetList = Nothing
        Try

            Dim sSQL As String
            ' iRetRows limits the row count. For example, 50 produces "SELECT TOP 50 ... ORDER BY
            ' Name", 0 produces TOP 0 and an empty result, and the default -1 returns every
            ' non-deleted customer. Because the value is a Short, the concatenation inserts only
            ' digits.
            If iRetRows > -1 Then
                sSQL = "SELECT TOP " & iRetRows & " CustomerId, Name AS CustomerName, UserDefinedCustomerId FROM Customer WITH (NOLOCK) WHERE Deleted=0 ORDER BY Name"
            Else
                sSQL = _
"SELECT CustomerId, Name AS CustomerName, UserDefinedCustomerId FROM Customer WITH (NOLOCK) " + _
"WHERE Deleted=0 " & _
                "ORDER BY Name"
            End If

            validateConnection() ' validate if CPConnection is valid

            Dim l As New ApiLookup()
            l.CPConnection = Me.mCPCon
            ' executeDataSet reports problems through l.CPException rather than by throwing, so
            ' the error flag must be checked and the DataSet discarded when it is set.
            GetList = l.executeDataSet(sSQL, Nothing, CommandType.Text)
            If l.CPException.HasError Then
                cpEx.CopyError(l.CPException, False)
                GetList = Nothing
            End If
            l = Nothing
        Catch ex As Exception
            ' Exceptions such as an invalid connection also return Nothing, with the details in
            ' mCPEx.
            GetList = Nothing
            cpEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(cpEx, False)
            cpEx.WriteLogs(False)
            cpEx = Nothing
        End Try
    End Function


#End Region

End Class
