' Looks up credit notes in the database and also serves as the object that carries a single credit
' note's fields. GetCreditNotes turns an invoice status enum into a status code and returns the
' matching credit notes as a DataSet. GetCreditNote takes a number ending in "CN", strips the
' suffix to get the display invoice ID and finds the credit note ID, then passes it to
' GetCreditNoteById. GetCreditNoteById fills a fresh ApiCreditNote from the record. Each lookup
' records errors on a clone of the shared mCPEx, merges it back into Me.mCPEx in Finally and
' writes logs, so callers must check the error object rather than rely on the returned value.
Option Strict Off
Option Explicit On

Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports Albezo.LegacyInterface
Imports Albezo.BusinessServices
Imports ADODB
Imports Albezo.CommonServices

<ClassInterface(ClassInterfaceType.AutoDual), Guid("A686DF11-92F7-4bec-A1A8-FBC7ADFF580B")> _
Public Class ApiCreditNote
    Inherits APIBase

    ''' <summary>
    ''' Holds the same value as the Guid attribute on the class.
    ''' </summary>
    Friend Const ClassId As String = "A686DF11-92F7-4bec-A1A8-FBC7ADFF580B"

    ''' <summary>
    ''' Status codes matched against CreditNotes.Status. Some cases in GetCreditNotes write the same
    ''' values as string literals instead of using these constants.
    ''' </summary>
    Private Const Draft As String = "D"
    Private Const Pending_Approval As String = "PA"
    Private Const Pending_Second_Level_Approval As String = "P2A"
    Private Const Approved As String = "A"
    Private Const Committed As String = "C"
    Private Const Sent As String = "S"
    Private Const Paid As String = "P"
    Private Const PartialPaid As String = "PP"

    Private msInvoiceId As String
    Private msCreditNoteId As String
    Private msBillingOfficeId As String
    Private msEngagementId As String
    Private msReason As String
    Private msDescription As String
    Private mdaCreditNoteDate As Date
    Private mdAmount As Decimal
    Private mdCreditTax1 As Decimal
    Private mdCreditTax2 As Decimal
    ''' <summary>
    ''' Runs the parameterized SQL in GetCreditNotes and GetCreditNote; a new one is created in
    ''' initial for every instance.
    ''' </summary>
    Private oUtility As LegacyInterface.Utility.Main
#Region "Property Get Set"

    Public Property CreditNoteId() As String
        Get
            CreditNoteId = msCreditNoteId
        End Get
        Set(ByVal Value As String)
            msCreditNoteId = Value
        End Set
    End Property
    Public Property CreditAmount() As Decimal
        Get
            CreditAmount = mdAmount
        End Get
        Set(ByVal Value As Decimal)
            mdAmount = Value
        End Set
    End Property
    Public Property CreditTax1() As Decimal
        Get
            CreditTax1 = mdCreditTax1
        End Get
        Set(ByVal Value As Decimal)
            mdCreditTax1 = Value
        End Set
    End Property
    Public Property CreditTax2() As Decimal
        Get
            CreditTax2 = mdCreditTax2
        End Get
        Set(ByVal Value As Decimal)
            mdCreditTax2 = Value
        End Set
    End Property

    Public Property BillingOfficeId() As String
        Get
            BillingOfficeId = msBillingOfficeId
        End Get
        Set(ByVal Value As String)
            msBillingOfficeId = Value
        End Set
    End Property
    Public Property EngagementId() As String
        Get
            EngagementId = msEngagementId
        End Get
        Set(ByVal Value As String)
            msEngagementId = Value
        End Set
    End Property
    Public Property InvoiceId() As String
        Get
            InvoiceId = msInvoiceId
        End Get
        Set(ByVal Value As String)
            msInvoiceId = Value
        End Set
    End Property
    Public Property Reason() As String
        Get
            Reason = msReason
        End Get
        Set(ByVal Value As String)
            msReason = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Property CreditNoteDate() As Date
        Get
            CreditNoteDate = mdaCreditNoteDate
        End Get
        Set(ByVal Value As Date)
            mdaCreditNoteDate = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Resets every field to its empty default. MyBase.initial runs first because the base state,
    ''' including mCPEx, is used right after it.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New System.Diagnostics.StackFrame)

        msInvoiceId = ""
        msCreditNoteId = ""
        msBillingOfficeId = ""
        msEngagementId = ""
        msReason = ""
        msDescription = ""
        ' Nothing assigned to a Date gives its default value, midnight on 1/1/0001.
        mdaCreditNoteDate = Nothing
        mdAmount = 0
        mdCreditTax1 = 0
        mdCreditTax2 = 0
        oUtility = New LegacyInterface.Utility.Main

    End Sub

    ''' <summary>
    ''' Every instance, including the ones built inside the lookup methods, starts from the defaults
    ''' set in initial.
    ''' </summary>
    Public Sub New()
        initial()
    End Sub

    Public Function GetCreditNotes(ByVal Status As ApiInvoice.ObraVanStatus) As DataSet
        Dim rs As Recordset = New Recordset
        Dim sStatus As String = ""
        Dim sf As New System.Diagnostics.StackFrame
        ' The local clone shadows the field of the same name, so errors set below go to the clone
        ' and reach Me.mCPEx only through the CopyError in Finally.
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        Try
            '  Set the Source property to the Trace string (i.e. which module/method is
            ' calling the 'Throw New ...' below.
            Me.mCPEx.SetSource(sf)
            sf = Nothing

            'Connect to the database.
            Me.mCPCon.ValidateConnection()

            If Len(Status) = 0 Then
                mCPEx.SetError(-228, , True)
                Exit Try
            End If

            ' Maps the enum to the stored code, for example cpInvPending_Approval becomes "PA". A
            ' value that matches no case leaves sStatus as "", so the query then runs with an
            ' empty status parameter.
            Select Case Status

                Case ApiInvoice.ObraVanStatus.cpInvSent
                    sStatus = "S"
                Case ApiInvoice.ObraVanStatus.cpInvPending_Approval
                    sStatus = ApiCreditNote.Pending_Approval
                Case ApiInvoice.ObraVanStatus.cpInvCommited
                    sStatus = "C"
                Case ApiInvoice.ObraVanStatus.cpInvDraft
                    sStatus = "D"
                Case ApiInvoice.ObraVanStatus.cpInvPaid
                    sStatus = "P"
                Case ApiInvoice.ObraVanStatus.cpInvPending_SecondLevel_Approval
                    sStatus = ApiCreditNote.Pending_Second_Level_Approval
                Case ApiInvoice.ObraVanStatus.cpInvApproved
                    sStatus = "A"
                Case ApiInvoice.ObraVanStatus.cpInvPartialPaid
                    sStatus = ApiCreditNote.PartialPaid
            End Select

            ' CreditNoteNumber is the display invoice ID with "CN" appended, e.g. "1001" gives
            ' "1001CN", the form GetCreditNote expects. The parameter size is the length of the
            ' status code.
            rs = oUtility.Execute(mCPCon.ADOConnectionString, "SELECT cn.CreditNoteID, cn.InvoiceId, i.DisplayInvoiceID as InvoiceNumber, i.DisplayInvoiceID + 'CN' as CreditNoteNumber FROM CreditNotes CN WITH (NOLOCK) INNER JOIN Invoice I WITH (NOLOCK) on I.InvoiceId = CN.Invoiceid WHERE cn.Status = ? and cn.deleted = 0 and i.deleted = 0", _
                        "Status", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(sStatus), sStatus)

            ' No rows is recorded as error -229, but the method still goes on to convert rs.
            If rs Is Nothing OrElse rs.EOF Then
                mCPEx.SetError(-229)
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)

            ' If there aren't any exceptions then this should be a fast call with no actual
            ' work done.
            Me.mCPEx.WriteLogs()
        End Try
        ' Runs after Finally even when an error was recorded, on whatever rs holds at that point.
        Return COMUtility.Recordset2DataSet(rs, "NewTable")
    End Function

    Public Function GetCreditNote(ByVal sCreditNoteNumber As String) As ApiCreditNote
        Dim rs As Recordset
        Dim sInvoiceNumber As String = ""
        Dim sCreditNoteId As String = ""
        Dim oCreditNotes As New ApiCreditNote
        Dim sf As New System.Diagnostics.StackFrame
        ' Same clone-and-merge error handling as GetCreditNotes. lRet keeps the last error code
        ' set in this method.
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        Dim lRet As Integer = 0
        Try
            '  Set the Source property to the Trace string (i.e. which module/method is
            ' calling the 'Throw New ...' below.
            Me.mCPEx.SetSource(sf)
            sf = Nothing

            'Connect to the database.
            If Me.mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                lRet = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(lRet, , True)
                Exit Try
            End If

            ' Trimmed before the length and suffix tests so surrounding spaces don't count.
            sCreditNoteNumber = Trim(sCreditNoteNumber)

            ' Examples: "" gives -230; "C" and "ABC" give -231. "CN" passes both tests and leaves
            ' an empty invoice number.
            If Len(sCreditNoteNumber) < 2 Then
                If lRet >= 0 Then
                    If Len(sCreditNoteNumber) = 0 Then
                        mCPEx.SetError(-230, , True)
                    Else
                        mCPEx.SetError(-231, , True)
                    End If
                End If
                Exit Try
            Else
                If Right(sCreditNoteNumber, 2) <> "CN" Then
                    lRet = -231
                    mCPEx.SetError(lRet, , True)
                    Exit Try
                End If
            End If

            ' Drops the two-character suffix, e.g. "1001CN" becomes "1001".
            sInvoiceNumber = Left(sCreditNoteNumber, Len(sCreditNoteNumber) - 2)

            ' ltrim on the column lets stored leading spaces match. TOP 1 picks a single
            ' non-deleted invoice, and if several credit notes point to it, only the first
            ' returned row is read below.
            rs = oUtility.Execute(mCPCon.ADOConnectionString, "Select CreditNoteID from CreditNotes WITH (NOLOCK) where invoiceid = (select TOP 1 invoiceid from invoice WITH (NOLOCK) where Deleted = 0 AND ltrim(DisplayInvoiceId) = ?)", _
                        "DisplayInvoiceId", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(sInvoiceNumber), sInvoiceNumber)

            If Not rs Is Nothing Then
                If rs.EOF Then
                    lRet = -10
                    mCPEx.SetError(lRet, , True)
                    Exit Try
                End If
            Else
                lRet = -10
                mCPEx.SetError(lRet, , True)
                Exit Try
            End If

            ' A null CreditNoteId becomes "", which GetCreditNoteById then rejects with -232.
            sCreditNoteId = COMUtility.DBNull2Empty(rs.Fields("CreditNoteId").Value, DbType.String)

            ' The call records its own errors on Me.mCPEx, and this method's Finally merges its
            ' clone in as well.
            oCreditNotes = GetCreditNoteById(sCreditNoteId)

        Catch ex As Exception
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)

            ' If there aren't any exceptions then this should be a fast call with no actual
            ' work done.
            Me.mCPEx.WriteLogs()
        End Try
        ' On any early exit this is the default-valued instance built at the top of the method.
        Return oCreditNotes
    End Function

    ''' <summary>
    ''' Validates the ID, reads the record through the legacy CreditNotes component and copies its
    ''' columns onto a new ApiCreditNote, which is returned even when a step fails.
    ''' </summary>
    Public Function GetCreditNoteById(ByVal sCreditNoteId As String) As ApiCreditNote
        Dim rs As New Recordset
        Dim oCreditNotes As New ApiCreditNote
        Dim sf As New System.Diagnostics.StackFrame
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        Try
            '  Set the Source property to the Trace string (i.e. which module/method is
            ' calling the 'Throw New ...' below.
            Me.mCPEx.SetSource(sf)
            sf = Nothing

            'Connect to the database.
            If Me.mCPCon.ValidateConnection() <> CPERR_SUCCESS Then
                mCPEx.SetError(CPERR_CONNECTION_NOT_VALID, , True)
                Exit Try
            End If

            ' An empty ID gives -232. An ID that COMUtility.IsValidId rejects gives -233, and no
            ' query is run in either case.
            If Len(sCreditNoteId) = 0 Then
                mCPEx.SetError(-232, , True)
                Exit Try
            Else
                If Not COMUtility.IsValidId(sCreditNoteId) Then
                    mCPEx.SetError(-233, , True)
                    Exit Try
                End If
            End If

            rs = (New Albezo.LegacyInterface.Invoice.CreditNotes).GetCreditNote(Me.mCPCon.ADOConnectionString, sCreditNoteId)

            If Not rs Is Nothing Then
                If rs.EOF Then
                    ' A missing record is recorded as -10, the same code GetCreditNote uses, and
                    ' the empty default object is returned.
                    mCPEx.SetError(-10)
                Else
                    With rs
                        ' These four columns are assigned without a null conversion. Under Option
                        ' Strict Off, a DBNull reaching the String properties raises an exception,
                        ' which the Catch below copies into the error object.
                        oCreditNotes.InvoiceId = .Fields("InvoiceId").Value
                        oCreditNotes.EngagementId = .Fields("EngagementId").Value
                        oCreditNotes.BillingOfficeId = .Fields("BillingOfficeId").Value
                        oCreditNotes.CreditNoteId = .Fields("CreditNoteId").Value
                        ' The amount and tax columns go through DBNull2Empty so a null doesn't
                        ' raise here.
                        oCreditNotes.CreditAmount = COMUtility.DBNull2Empty(.Fields("CreditAmount").Value, DbType.Decimal)
                        oCreditNotes.CreditTax1 = COMUtility.DBNull2Empty(.Fields("CreditTax1").Value, DbType.Decimal)
                        oCreditNotes.CreditTax2 = COMUtility.DBNull2Empty(.Fields("CreditTax2").Value, DbType.Decimal)
                        oCreditNotes.Description = COMUtility.DBNull2Empty(.Fields("CreditNoteDescription").Value, DbType.String)
                        oCreditNotes.Reason = COMUtility.DBNull2Empty(.Fields("CreditNoteReason").Value, DbType.String)
                        oCreditNotes.CreditNoteDate = COMUtility.DBNull2Empty(.Fields("CreditNoteDate").Value, DbType.Date)
                    End With
                End If
            Else
                mCPEx.SetError(-10)
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPEx)

            ' If there aren't any exceptions then this should be a fast call with no actual
            ' work done.
            Me.mCPEx.WriteLogs()
        End Try
        Return oCreditNotes
    End Function

End Class
