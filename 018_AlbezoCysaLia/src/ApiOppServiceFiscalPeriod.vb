' Holds one fiscal period of a service on an opportunity and keeps every field in the shared
' property bag mCPVars, keyed by name and tagged with a DbType. SetPropertiesByXML fills those
' fields from an XML fragment, using rates passed in from the parent service in some cases.
' ValidateMe checks the stored values against the parent's date window and numeric ranges. Both
' methods log to a clone of mCPEx and copy its errors back into mCPEx in their Finally blocks. The
' Delete flag gates both methods: a period marked for deletion is neither read further nor
' range-checked.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

#Region "OppServiceFiscalPeriod API"

<Serializable()> _
Public Class ApiOppServiceFiscalPeriod
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase

#Region "Interface Properties"
    ''' <summary>
    ''' Every property reads and writes mCPVars by name, so a property's value is whatever was last
    ''' set under that key.
    ''' </summary>
    Public Property Effort As Double Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.Effort
        Get
            Return mCPVars.GetProperty("Effort")
        End Get
        Set(ByVal value As Double)
            mCPVars.SetProperty("Effort", DbType.Double, value)
        End Set
    End Property

    Public Property BillingRate As Decimal Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.BillingRate
        Get
            Return mCPVars.GetProperty("BillingRate")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("BillingRate", DbType.Decimal, value)
        End Set
    End Property

    Public Property CostRate As Decimal Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.CostRate
        Get
            Return mCPVars.GetProperty("CostRate")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("CostRate", DbType.Decimal, value)
        End Set
    End Property

    Public Property StartDate As Date Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.StartDate
        Get
            Return mCPVars.GetProperty("StartDate")
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("StartDate", DbType.Date, value)
        End Set
    End Property

    Public Property BillingAmount As Decimal Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.BillingAmount
        Get
            Return mCPVars.GetProperty("BillingAmount")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("BillingAmount", DbType.Decimal, value)
        End Set
    End Property

    Public Property CostAmount As Decimal Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.CostAmount
        Get
            Return mCPVars.GetProperty("CostAmount")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("CostAmount", DbType.Decimal, value)
        End Set
    End Property

    Public Property Margin As Decimal Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.Margin
        Get
            Return mCPVars.GetProperty("Margin")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Margin", DbType.Decimal, value)
        End Set
    End Property

    Public Property FPStartDate As Date Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.FPStartDate
        Get
            Return mCPVars.GetProperty("FPStartDate")
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("FPStartDate", DbType.Decimal, value)
        End Set
    End Property

    Public Property FPEndDate As Date Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.FPEndDate
        Get
            Return mCPVars.GetProperty("FPEndDate")
        End Get
        Set(ByVal value As Date)
            mCPVars.SetProperty("FPEndDate", DbType.Decimal, value)
        End Set
    End Property

    Public Property [Delete] As Boolean Implements Albezo.Base.BusinessBase.IOppServiceFiscalPeriodBase.Delete
        Get
            Return mCPVars.GetProperty("Delete")
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("Delete", DbType.Boolean, value)
        End Set
    End Property
#End Region

#Region "initialization"
    Protected Overrides Sub initial()
        MyBase.initial()
        ' Records the frame of initial as the error source on mCPEx, which the methods below
        ' clone.
        mCPEx.SetSource(New StackFrame())
    End Sub
#End Region

#Region "Validation Functions"
    ''' <summary>
    ''' Checks this period against the parent window boStartDate to boEndDate, and has one side
    ''' effect: with calculationBasedOnDiscount set it overwrites BillingRate with
    ''' serviceBillingRate after the checks.
    ''' </summary>
    Friend Function ValidateMe(objOriginal As ApiOppServiceFiscalPeriod, boStartDate As Date, boEndDate As Date, calculationBasedOnDiscount As Boolean, serviceBillingRate As Decimal) As Boolean
        Dim boolNormal As New StackFrame
        ' Errors collect on a clone first and are merged into mCPEx only in Finally.
        Dim mCPEx_Local As ApiException = mCPEx.Clone
        mCPEx_Local.SetSource(New StackFrame)
        Try
            mCPEx_Local.SetSource(boolNormal)
            boolNormal = Nothing
            mCPEx_Local.SetLogs(CPLogLevelType.ValidationOnly, "Initial Data Validation", "")
            ' A period flagged for deletion skips every check and still returns True.
            If Not Me.Delete Then
                ' DateTime.MinValue is the default of an unset Date, so a period whose start date
                ' was never given is flagged here.
                If StartDate = DateTime.MinValue Then
                    mCPEx_Local.SetError(CPErrorType.OppServiceFiscalPeriodNoStartDate, String.Empty, True)
                End If

                ' The comparisons are strict, so a start date exactly equal to boStartDate or
                ' boEndDate passes, while one a day past boEndDate fails.
                If StartDate < boStartDate OrElse StartDate > boEndDate Then
                    mCPEx_Local.SetError(CPErrorType.OppServiceFiscalPeriodInvalidStartDate, String.Empty, True)
                End If


                ' Zero is rejected but any positive value up to 99999.999 passes, so 0.5 passes
                ' and 100000 fails.
                If Effort <= 0 OrElse Effort > 99999.999 Then
                    mCPEx_Local.SetError(CPErrorType.OppServiceFiscalPeriodInvalidEffort, String.Empty, True)
                End If

                ' Unlike Effort, a rate of zero is accepted here and in the BillingRate check
                ' below.
                If CostRate < 0 OrElse CostRate > 99999999.99 Then
                    mCPEx_Local.SetError(CPErrorType.OppServiceFiscalPeriodInvalidCostRate, String.Empty, True)
                End If

                If BillingRate < 0 OrElse BillingRate > 99999999.99 Then
                    mCPEx_Local.SetError(CPErrorType.OppServiceFiscalPeriodInvalidBillingRate, String.Empty, True)
                End If

                ' This runs after the BillingRate range check, so the rate that was checked may
                ' not be the one left stored.
                If calculationBasedOnDiscount Then
                    BillingRate = serviceBillingRate
                End If
            End If

            ' Range problems go to the local exception object, not the return value; the result is
            ' False only when an exception reaches the Catch.
            ValidateMe = True

        Catch ex As Exception
            ValidateMe = False
            mCPEx_Local.CopyError(ex, True)
        Finally
            ' This runs on success and on failure, so logs are always written and the clone is
            ' disposed.
            mCPEx.CopyError(mCPEx_Local, False)
            mCPEx.WriteLogs()
            mCPEx_Local.dispose()
        End Try

    End Function
#End Region

#Region "XML Set"
    ''' <summary>
    ''' Set opp service fiscal period object value by xml string
    ''' </summary>
    ''' <param name="sXML"></param>
    ''' <param name="calculationBasedOnDiscount"></param>
    ''' <returns>Non-zero number is error number</returns>
    ''' <remarks></remarks>
    Friend Function SetPropertiesByXML(sXML As String, calculationBasedOnDiscount As Boolean, newFiscalPeriod As Boolean, serviceBillingRate As Decimal, serviceCostRate As Decimal) As Integer
        Dim mCPEx_Local As ApiException = mCPEx.Clone
        Dim thisBoolDelete As New StackFrame
        ' Starts as the general error code and becomes 0 only if every step before the end of the
        ' Try completes, so any exception returns the error code.
        Dim boolNormal As Integer = CPErrorType.GeneralError

        Try
            mCPEx_Local.SetSource(thisBoolDelete)
            thisBoolDelete = Nothing
            ' Strips a wrapping root element, so "<root><x><effort>8</effort></x></root>" becomes
            ' "<x><effort>8</effort></x>", and the children of x are then read as fields.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", "").Replace("</root>", "")
            End If

            Dim services As XElement = XElement.Parse(COMUtility.CleanXMLString(sXML))
            If services Is Nothing Then
                mCPEx_Local.SetError(CPErrorType.InvalidValue, String.Empty, True)
            End If
            Dim boolDelete As Boolean

            ' The delete node is read first because a true value makes the method skip every other
            ' field.
            If services.Element("delete") IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(services.Element("delete"))) AndAlso
                Boolean.TryParse(CStr(services.Element("delete")), boolDelete) Then
                Me.Delete = boolDelete
            End If

            If Not Delete Then
                ' The IsNumeric check guards the implicit string to Double conversion, so a
                ' non-numeric effort leaves the old value in place.
                If services.Element("effort") IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(services.Element("effort"))) AndAlso IsNumeric(services.Element("effort").Value) Then
                    Me.Effort = services.Element("effort").Value
                End If

                ' The billing rate is chosen in this order: with calculationBasedOnDiscount set,
                ' the parent's rate always wins; otherwise a numeric billingrate node is used;
                ' otherwise a new period takes serviceBillingRate; and an existing period keeps
                ' its current rate.
                If calculationBasedOnDiscount Then
                    'BillingRate value should be equal to the value from the parent item.
                    Me.BillingRate = serviceBillingRate
                Else
                    If services.Element("billingrate") IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(services.Element("billingrate"))) AndAlso IsNumeric(services.Element("billingrate").Value) Then
                        Me.BillingRate = services.Element("billingrate").Value
                    ElseIf newFiscalPeriod Then
                        'Set FP's billing rate to the value from the parent item if the complete XML does not have any billingrate node and the MPV attr is ticked but still FP XML doesn't have billing rate value.
                        Me.BillingRate = serviceBillingRate
                    End If
                End If
                ' The cost rate follows the same fallback without the discount case: for example,
                ' costrate "abc" on a new period gives serviceCostRate, while on an existing
                ' period it leaves CostRate unchanged.
                If services.Element("costrate") IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(services.Element("costrate"))) AndAlso IsNumeric(services.Element("costrate").Value) Then
                    Me.CostRate = services.Element("costrate").Value
                ElseIf newFiscalPeriod Then
                    'Set FP's cost rate to the value from the parent item if the complete XML does not have any costrate node and the MPV attr is ticked but still FP XML doesn't have cost rate value.
                    Me.CostRate = serviceCostRate
                End If

                ' The text is converted implicitly to Date with no format check, so an empty or
                ' unparsable startdate throws, lands in the Catch, and the method returns the
                ' general error code.
                If services.Element("startdate") IsNot Nothing Then
                    Me.StartDate = services.Element("startdate").Value
                End If

            End If

            boolNormal = 0

        Catch ex As Exception
            mCPEx_Local.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPEx_Local, False)
            mCPEx.WriteLogs()
            mCPEx_Local.dispose()
        End Try

        Return boolNormal
    End Function
#End Region

    'init by nothing
    Public Sub New()
        ' mCPEx must exist before initial runs, because initial calls SetSource on it.
        mCPEx = New ApiException
        initial()
    End Sub

    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
    End Sub
End Class


#End Region
