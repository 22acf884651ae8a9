' Describes an opportunity for the API layer: an XML skeleton of the record's layout, two lookups
' (customers, and an opportunity id found by a UDF value), and the construction and
' deserialization setup that keeps members non-Nothing. Both lookups follow one pattern: clone the
' shared mCPEx into a local exception, log the inputs, run an ApiLookup over this object's mCPCon
' connection, and copy any lookup error into the local object. On error or exception the result is
' cleared, and in Finally the local error is merged back into mCPEx, so callers check mCPEx after
' the call returns.
Imports System.Web.Services
Imports System.Web.HttpContext
Imports System.EnterpriseServices
Imports Csla
Imports System.Data.SqlClient
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.Base.CommonServices
Imports Albezo.Base.BusinessServices
Imports Albezo.Base.BusinessServices.EntityException

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements IOpportunityBase

#Region "Constant and Structures"
#End Region

#Region "Properites"

    ''' <summary>
    ''' Starts as String.Empty rather than Nothing, so string operations on it work before any value
    ''' is assigned.
    ''' </summary>
    Private _sxmlUDF As String = String.Empty
    ''' <summary>
    ''' Lists every opportunity element once. Each repeating collection (sales teams, competitors,
    ''' fixed fees, products, services, expenses) holds a single sample child. Flags default to
    ''' false, except availabletoall, which defaults to true. Products use adjustedprice as their
    ''' calculation base and services use negotiatedrate.
    ''' </summary>
    Private _OpportunityXMLTemplate As String = "<root>" _
  & "<opportunity><bypassmetadatacheck /><bypassworkflow /><createdbyid /><updatedbyid /><opportunityid /><name /><alternatename /><customer><id /><name /><alternatename /><userdefinedid /></customer><description /><salesrep><id /><name /><alternatename />" _
    & "<firstname /><lastname /><userdefinedid /></salesrep><request><id /><name /><alternatename />" _
    & "</request><primarycontact><id /><name /><alternatename /><firstname /><lastname /><email1 /></primarycontact><opportunitytype><id /><name /><alternatename />" _
    & "</opportunitytype><billingoffice><id /><name /><alternatename /></billingoffice><billingtype><id /><name /><alternatename />" _
    & "</billingtype><fpbillingoffice><id /><name /><alternatename /></fpbillingoffice><staffingworkgroup><id /><name /><alternatename />" _
    & "<userdefinedid /></staffingworkgroup><status><id /><name /><alternatename /></status><probability /><includeinforecast>false</includeinforecast>" _
    & "<revenueforecast /><initialclose /><revisedclose /><actualclose /><availabletoall>true</availabletoall><outcomewon>false</outcomewon>" _
    & "<outcomelost>false</outcomelost><outcomenodecision>false</outcomenodecision><outcomeother>false</outcomeother>" _
    & "<awardedtocompetitor><id /><name /><alternatename /></awardedtocompetitor><outcomedescription /><opportunitycurrency><id /><name />" _
    & "<alternatename /></opportunitycurrency><opportunitypriority><id /><name /><alternatename /></opportunitypriority><product><id /><name />" _
    & "<alternatename /></product><campaign><id /><name /><alternatename /></campaign><costcenter><id /><name /><alternatename /></costcenter>" _
    & "<lockbudget>false</lockbudget><deleted>false</deleted><salesteams><salesteam><id /><name /><alternatename /><firstname /><lastname /><userdefinedid />" _
    & "</salesteam></salesteams><competitors><competitor><id /><name /><alternatename /></competitor>" _
    & "</competitors><udf /><opportunityfixedfees><opportunityfixedfee><opportunityfixedfeeid /><fixedfeedate /><description /><comments />" _
    & "<capital>false</capital><fixedfeeamount /><action/></opportunityfixedfee></opportunityfixedfees><opportunityproducts>" _
    & "<opportunityproduct><product><id /><name /><alternatename /></product><opportunitydetailid /><detaildate /><qty /><price /><adjustedprice />" _
    & "<cost /><discount /><capital>false</capital><comments /><action /><calculationbase>adjustedprice</calculationbase>" _
    & "</opportunityproduct></opportunityproducts><opportunityservices><opportunityservice><action /><serviceid /><billingrole><id />" _
    & "<name /><alternatename /></billingrole><standardbillingrate /><negotiatedbillingrate /><standardcostrate /><negotiatedcostrate />" _
    & "<startdate /><enddate /><estimatedtime /><osfunction><id /><name /><alternatename /></osfunction><resource><id /><name /><alternatename />" _
    & "<firstname /><lastname /><userdefinedid /></resource><cost /><totalcost /><servicetotal /><iscapital /><resourcecostrate /><rolecostrate />" _
    & "<billingoffice><id /><name /><alternatename /></billingoffice><bobillingrate /><borolecostrate /><boresourcecostrate /><bobillingcurrency><id />" _
    & "<name /><alternatename /></bobillingcurrency><discount /><fixedfee><id /><name /><alternatename /></fixedfee><isfixedfee>false</isfixedfee>" _
    & "<comments /><calculationbase>negotiatedrate</calculationbase><fpdistribution><fp><effort /><billingrate /><costrate /><billingamount />" _
    & "<costamount /><margin /><startdate /><fpstartdate /><fpenddate /><delete>false</delete></fp></fpdistribution></opportunityservice>" _
    & "</opportunityservices><opportunityexpenses><opportunityexpense><opportunityexpenseid /><category><id /><name /><alternatename />" _
    & "</category><expensetype><id /><name /><alternatename /></expensetype><expensedate /><quantity /><unitcost /><billable>false</billable>" _
    & "<expensemultiplier /><capital>false</capital><comments /><action /></opportunityexpense></opportunityexpenses></opportunity></root>"
#End Region

#Region "Update"

#End Region

#Region "Validate"

#End Region

#Region "Reverse AutoPopulate"

#End Region

#Region "Operations"

    Public Function GetCustomers(Optional ByVal sSearchString As String = "") As DataSet
        'create a new object reference for lookups
        Dim cClient As ApiLookup
        ' A clone keeps this call's logs and errors apart until Finally merges them into mCPEx.
        Dim cmyException As ApiException = mCPEx.Clone
        cmyException.SetSource(New StackFrame)
        Dim dsResults As DataSet
        cmyException.SetLogs(CPLogLevelType.Info, "Get opportunity customer list.", "[GetCustomers]")
        Try

            'log the parameters
            cmyException.SetLogs(CPLogLevelType.Parameters, sSearchString, "sSearchString:")

            'validate the connection to ensure that the logon information is good
            validateConnection()

            'create a new object reference for lookups and set credentials
            cClient = New ApiLookup
            ' The lookup has no credentials of its own, so the connection must be assigned before
            ' GetCustomers runs against it.
            cClient.CPConnection = mCPCon

            'attempt to retrieve the requested information 
            dsResults = cClient.GetCustomers(mCPCon.AlbezoUserId, sSearchString)
            ' ApiLookup reports failure through its CPException instead of throwing, so a partial
            ' result is dropped and the caller gets Nothing.
            If cClient.CPException.HasError Then
                cmyException.CopyError(cClient.CPException, False)
                dsResults = Nothing
            End If
        Catch ex As Exception
            ' A thrown exception also yields Nothing, with the exception recorded on the local
            ' error object.
            dsResults = Nothing
            cmyException.CopyError(ex, True)
        Finally ' clean up.
            ' Runs on success and failure alike. mCPEx is where callers look for the error, and
            ' the logs are written from the local clone.
            mCPEx.CopyError(cmyException, False)
            cmyException.WriteLogs(False)
            cmyException = Nothing
            cClient = Nothing
        End Try
        ' Nothing means an error occurred; otherwise this is the DataSet from the lookup.
        Return dsResults
    End Function

    ''' <summary>
    ''' For given entity returns the Id based on matching UDF value.
    ''' </summary>
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String

        ' Used only to give the cloned exception its source; it is released right after.
        Dim cStackFrame As New StackFrame
        Dim cmyException As ApiException = mCPEx.Clone
        Dim dsResults As New DataSet
        Dim cLookup As New ApiLookup
        Dim sResults As String = String.Empty

        Try

            'update the stack frame so that any errors returned to the caller include the source
            cmyException.SetSource(cStackFrame)
            cStackFrame = Nothing

            ' Both inputs are logged before validation, so empty values still show up in the logs.
            cmyException.SetLogs(Base.UIBase.CPLogLevelType.Parameters, sUDFField, "sUDFField: ")
            cmyException.SetLogs(Base.UIBase.CPLogLevelType.Parameters, sUDFValue, "sUDFValue: ")

            'check that we have a field to lookup against
            If Len(sUDFField) = 0 Or Len(sUDFValue) = 0 Then
                'call the SetError function to set the error information and indicate that no action is required
                cmyException.SetError(Base.UIBase.APIExceptionCode.APIError_InvalidParameters, "", True, "")
            End If

            'assign the connection values to the object used to access the information
            cLookup.CPConnection = mCPCon

            'call an general function that isn't dependant on the actual action
            sResults = cLookup.GetIdByUDFText(CPEntity.Opportunity, sUDFField, sUDFValue)

            'if we have an error, copy it to this object and set the response information to empty
            If cLookup.CPException.HasError Then

                ' A lookup failure gives an empty string instead of Nothing, so callers can test
                ' the result with Len or String.IsNullOrEmpty.
                cmyException.CopyError(cLookup.CPException, False)
                sResults = ""

            End If

        Catch ex As Exception
            ' Exceptions also end in an empty id, with the exception captured on the clone.
            sResults = ""
            cmyException.CopyError(ex, True)

        Finally ' clean up.

            ' Merging into mCPEx comes first, so the logs written from mCPEx include this call's
            ' error.
            mCPEx.CopyError(cmyException, False)
            mCPEx.WriteLogs(False)

            ' The clone is disposed only after its error has been copied, because mCPEx now holds
            ' the result the caller reads.
            cmyException.Dispose()
            cLookup = Nothing

        End Try

        'return the id to the caller
        Return (sResults)

    End Function

    ''' <summary>
    ''' All setup goes through initial(), so state from a new instance comes from there and not from
    ''' field defaults alone.
    ''' </summary>
    Public Sub New()
        initial()
    End Sub

    ''' <summary>
    ''' Runs after deserialization, where members missing from the payload can arrive as Nothing.
    ''' Each one is replaced only when it is Nothing, so values that came with the payload are kept.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized>
    Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
        ' For example, a payload with no competitors leaves _Competitors as Nothing; after this
        ' block it is an empty list with Count 0, so loops over it need no null check.
        If _Competitors Is Nothing Then
            _Competitors = New List(Of Identity)
        End If
        If _SalesTeam Is Nothing Then
            _SalesTeam = New List(Of Identity)
        End If
        If OppFixedFees Is Nothing Then
            OppFixedFees = New List(Of ApiOppFixedFee)
        End If
        If OppProducts Is Nothing Then
            OppProducts = New List(Of ApiOppProduct)
        End If
        If OppExpenses Is Nothing Then
            OppExpenses = New List(Of ApiOppExpense)
        End If
        If OppServices Is Nothing Then
            OppServices = New List(Of ApiOppService)
        End If
        ' The string members get the same treatment: a missing date, name or id becomes
        ' String.Empty, so string comparisons and concatenation never meet Nothing.
        If ActualClose Is Nothing Then
            ActualClose = String.Empty
        End If
        If AlternateName Is Nothing Then
            AlternateName = String.Empty
        End If
        If Description Is Nothing Then
            Description = String.Empty
        End If
        If InitialClose Is Nothing Then
            InitialClose = String.Empty
        End If
        If Name Is Nothing Then
            Name = String.Empty
        End If
        If OpportunityId Is Nothing Then
            OpportunityId = String.Empty
        End If
        If OutcomeDescription Is Nothing Then
            OutcomeDescription = String.Empty
        End If
        If Probability Is Nothing Then
            Probability = String.Empty
        End If
        If RevenueForecast Is Nothing Then
            RevenueForecast = String.Empty
        End If
        If RevisedClose Is Nothing Then
            RevisedClose = String.Empty
        End If
        ' Filled in last, so sxmlUDF is also empty rather than Nothing when no UDF XML was
        ' deserialized.
        If sxmlUDF Is Nothing Then
            sxmlUDF = String.Empty
        End If
    End Sub
#End Region
End Class
