' Engagement lookups used when invoicing: billing addresses, the split-billing rule, and the
' UseAddress flag. Each method returns Nothing for a blank engagement id, binds the id as a
' positional GUID parameter, and returns the recordset from MainExecute, which is inherited from
' Executor. On error each method clears its result and logs only when Err.Number is non-zero
' before exiting.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Invoice

    <ClassInterface(ClassInterfaceType.AutoDual)>
    <ComVisible(True)>
    <Guid("0c1fa770-c116-4fcc-8396-748254c6fadb")>
    <ProgId("ObraVan.Service")>
    Public Class Service
        Inherits Executor
        Private Const msOBJECT_NAME As String = "Albezo.Invoice.Service"
#Region " Public "
        ''' <summary>
        ''' The optional contact id switches between an engagement-based address query and a direct
        ''' contact lookup.
        ''' </summary>
        Public Function GetAddressByEngagement(ByVal oDBConnection As Object, ByVal sEngagementId As String, Optional ByVal sContactId As String = "") As ADODB.Recordset
            Dim sSQL As String = String.Empty
            Dim avADOParameters(0) As Object
            On Error GoTo ErrHandler
            If Len(Trim(sEngagementId)) = 0 Then
                Return Nothing
            End If
            ' Without a contact id, there is one row for the engagement: the customer's three
            ' business address blocks beside the main contact's business, home and other
            ' addresses. The left join keeps the row when there is no main contact, leaving those
            ' columns null and Name as ''.
            If Len(Trim(sContactId)) = 0 Then
                sSQL = "Select c.Business1Address, c.Business1AddressLine2, c.Business1AddressLine3, c.Business1City, c.Business1Province, c.Business1Country, c.Business1Postal, c.Business2Address, c.Business2AddressLine2, c.Business2AddressLine3, " & _
                        "c.Business2City, c.Business2Province, c.Business2Country, c.Business2Postal, c.Business3Address, c.Business3AddressLine2, c.Business3AddressLine3, c.Business3City, c.Business3Province, c.Business3Country, c.Business3Postal, " & _
                        "ct.BusinessAddress, ct.BusinessAddressLine2, ct.BusinessAddressLine3, ct.BusinessCity, ct.BusinessProvince, ct.BusinessCountry, ct.BusinessPostal, ct.HomeAddress, ct.HomeAddressLine2, ct.HomeAddressLine3, " & _
                        " ct.HomeCity, ct.HomeProvince, ct.HomeCountry, ct.HomePostal, ct.OtherAddress, ct.OtherAddressLine2, ct.OtherAddressLine3, ct.OtherCity, ct.OtherProvince, ct.OtherCountry, ct.OtherPostal, " & _
                        "isnull(ct.Name,'') Name, ct.Prefix From Customer c inner join Engagement e on e.CustomerId = c.CustomerId left outer join Contact ct on e.MainContact = ct.ContactId " & _
                        "where e.EngagementId=?"
                avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            Else
                ' With a contact id, the engagement id serves only for the not-blank check above;
                ' the query reads just that contact's row.
                sSQL = "Select BusinessAddress, BusinessAddressLine2, BusinessAddressLine3, BusinessCity, BusinessProvince, BusinessCountry, BusinessPostal, HomeAddress, HomeAddressLine2, HomeAddressLine3, " & _
                        " HomeCity, HomeProvince, HomeCountry, HomePostal, OtherAddress, OtherAddressLine2, OtherAddressLine3, OtherCity, OtherProvince, OtherCountry, OtherPostal, isnull(Name,'') Name, Prefix From Contact Where ContactId=?"
                avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sContactId}
            End If
            GetAddressByEngagement = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            ' The result is cleared before exiting, so a failure returns Nothing rather than a
            ' partly built recordset.
            GetAddressByEngagement = Nothing
            If Err.Number Then
                RaiseErrorToEventLog(True)
            End If
            Resume ErrHandler_Exit
        End Function
        Public Function GetEngagementBillingRule(ByVal oDBConnection As Object, ByVal sEngagementId As String) As ADODB.Recordset
            Dim sSQL As String = String.Empty
            Dim avADOParameters(2) As Object
            On Error GoTo ErrHandler
            If Len(Trim(sEngagementId)) = 0 Then
                Return Nothing
            End If
            ' The first branch returns one row per split rule where this engagement is the split
            ' engagement, with Percentage divided by 100. The second branch runs only when no such
            ' rule exists and returns the engagement's own ids with -1 as Percentage, marking that
            ' no rule applies.
            sSQL = "Select e.SplitBilling, s.SplitEngagementId, s.MainEngagementId, s.Percentage/100 as Percentage From Engagement e  WITH (NOLOCK) join SplitBillingRule s  WITH (NOLOCK) on e.EngagementId=s.SplitEngagementId and e.EngagementId=?" & _
                   " Union Select e.SplitBilling, e.EngagementId, e.MainEngagementId, -1 From Engagement e  WITH (NOLOCK) Where e.EngagementId=? and not exists(Select * From SplitBillingRule Where SplitEngagementId=?)"
            ' The SQL has three ? placeholders and ADO binds by position, so the same engagement
            ' id is supplied three times.
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            avADOParameters(1) = New Object() {"P2", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            avADOParameters(2) = New Object() {"P3", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            GetEngagementBillingRule = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            GetEngagementBillingRule = Nothing
            If Err.Number Then
                RaiseErrorToEventLog(True)
            End If
            Resume ErrHandler_Exit
        End Function
        ''' <summary>
        ''' Returns the single UseAddress column for one engagement. The recordset is empty when no
        ''' engagement has that id.
        ''' </summary>
        Public Function GetUseAddressByEngagement(ByVal oDBConnection As Object, ByVal sEngagementId As String) As ADODB.Recordset
            Dim sSQL As String = String.Empty
            Dim avADOParameters(0) As Object
            On Error GoTo ErrHandler
            If Len(Trim(sEngagementId)) = 0 Then
                Return Nothing
            End If
            sSQL = "Select UseAddress From Engagement Where engagementId=?"
            avADOParameters(0) = New Object() {"P1", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}
            GetUseAddressByEngagement = MainExecute(oDBConnection, msConnectionString, True, sSQL, avADOParameters)
ErrHandler_Exit:
            Exit Function
ErrHandler:
            GetUseAddressByEngagement = Nothing
            If Err.Number Then
                RaiseErrorToEventLog(True)
            End If
            Resume ErrHandler_Exit
        End Function
#End Region
    End Class
End Namespace
