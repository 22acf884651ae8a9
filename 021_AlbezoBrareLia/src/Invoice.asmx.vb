' Exposes invoice lookups and payment recording as ASMX web methods that hand the work to an
' ApiInvoice object, or to ApiLookup for billing offices. Every web method follows the same
' sequence. It registers its call frame with the inherited mWSEx object and logs its inputs, then
' checks them. Next it creates the API object, attaches a connection from getConnection, makes the
' call and copies the API's CPException into mWSEx. In Finally it clears the API object, copies
' mWSEx into the result's WSException and writes the logs. List results arrive as Hashtables and
' are copied into the typed array wrappers nested below.
Imports System.Collections
Imports System.ComponentModel
Imports System.Web.Services

Imports Albezo.CysaLia
Imports Albezo.Base.UIBase

''' <summary>
''' The namespace in this attribute qualifies the SOAP messages and WSDL that clients bind to.
''' Changing it breaks clients generated against the current value.
''' </summary>
<WebService(Namespace:="http://albezo.com/albezo/BrareLia/Invoice")> _
Public Class Invoice
    Inherits WSBase

    ''' <summary>
    ''' Container created by InitializeComponent and released in Dispose; no components are added to
    ''' it in this class.
    ''' </summary>
    Private components As IContainer
    ''' <summary>
    ''' Per-call worker shared by all web methods. Each method creates a fresh ApiInvoice here, uses
    ''' it for one call and sets it to Nothing in its Finally block, so no instance survives between
    ''' requests.
    ''' </summary>
    Private apiObj As ApiInvoice

    ''' <summary>
    ''' The base constructor runs first so the inherited members (mWSEx, getConnection) exist before
    ''' InitializeComponent and before any web method runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: the container is released only on an explicit Dispose (disposing =
    ''' True), and the base class always gets the call so its own cleanup runs.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "                               SUPPORTING CLASSES"
    ''' ************************************
    ''' ** DESC: Return class for WSInvoice
    ''' ************************************
    Public Class WSInvoice
        Inherits WSReturnBase
        ''' <summary>
        ''' Holds one invoice from GetInvoice or GetInvoiceById. It stays Nothing when the API call
        ''' is skipped or throws, and callers then read the reason from the inherited WSException.
        ''' </summary>
        Public Property value As ApiInvoice
    End Class

    ''' ****************************************
    ''' ** DESC: Return class for WSPaymentsInfo
    ''' ****************************************
    Public Class WSPaymentsInfo
        Inherits WSReturnBase
        ''' <summary>
        ''' Single-payment wrapper; the payment web methods in this class return WSPaymentsInfoArray
        ''' or WSInt32 rather than this type.
        ''' </summary>
        Public Property value As ApiInvPaymentInfo
    End Class

    ''' *********************************************
    ''' ** DESC: Return class for WSPaymentsInfoArray
    ''' *********************************************
    Public Class WSPaymentsInfoArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Payment records copied from the Hashtable returned by ApiInvoice.GetPaymentInfo. It
        ''' stays Nothing when that table is empty.
        ''' </summary>
        Public Property value As ApiInvPaymentInfo()

        ''' <summary>
        ''' The parameterless constructor leaves value as Nothing; XML serialization also needs it
        ''' to rebuild the object on the client side.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Pre-sizes the array so callers can fill it by index. Size 3 gives ReDim _value(2), which
        ''' means slots 0, 1 and 2. A Size of 0 or less leaves value as Nothing instead of creating
        ''' an empty array.
        ''' </summary>
        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ' _value is the hidden backing field of the auto-property value. Resizing it
                ' directly allocates the array that value returns.
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ***********************************************
    ''' ** DESC: Return class for WSAdditionalItemArray
    ''' ***********************************************
    Public Class WSAdditionalItemArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Additional invoice items, filled the same way as WSPaymentsInfoArray. The sizing
        ''' constructor allocates exactly Size slots and leaves value as Nothing when Size is below
        ''' 1.
        ''' </summary>
        Public Property value As ApiInvAdditionalItem()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ************************************************
    ''' ** DESC: Return class for WSExpenseWriteOffArray
    ''' ************************************************
    Public Class WSExpenseWriteOffArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Expense write-off rows for GetExpenseWriteOffs. It is sized from the Hashtable count, so
        ''' value is Nothing rather than an empty array when there are no rows.
        ''' </summary>
        Public Property value As ApiInvWOExpenses()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ************************************************
    ''' ** DESC: Return class for WSInvoicedExpenseArray
    ''' ************************************************
    Public Class WSInvoicedExpenseArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Invoiced expense rows for GetInvoicedExpenses. The sizing rule is the same as the other
        ''' array wrappers: Size N allocates indices 0 to N-1.
        ''' </summary>
        Public Property value As ApiInvExpense()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ***********************************************
    ''' ** DESC: Return class for WSInvoicedFixedFeeArray
    ''' ***********************************************
    Public Class WSInvoicedFixedFeeArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Fixed-fee rows for GetInvoicedFixedFees. The value stays Nothing unless the sizing
        ''' constructor receives a Size of 1 or more.
        ''' </summary>
        Public Property value As ApiInvFixedFee()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ************************************************
    ''' ** DESC: Return class for WSInvoicedProductArray
    ''' ************************************************
    Public Class WSInvoicedProductArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Product rows for GetInvoicedProduct, filled slot by slot after the sizing constructor
        ''' allocates them.
        ''' </summary>
        Public Property value As ApiInvProduct()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ******************************************************
    ''' ** DESC: Return class for WSInvoicedSupportTimeArray
    ''' ******************************************************
    Public Class WSInvoicedSupportTimeArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Support-time rows for GetInvoicedSupportTime. An empty or failed lookup leaves value as
        ''' Nothing.
        ''' </summary>
        Public Property value As ApiInvSupportTime()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ********************************************
    ''' ** DESC: Return class for WSInvoicedTimeArray
    ''' ********************************************
    Public Class WSInvoicedTimeArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Time rows for GetInvoicedTime, allocated by the sizing constructor and filled from the
        ''' API's Hashtable.
        ''' </summary>
        Public Property value As ApiInvTime()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ****************************************************
    ''' ** DESC: Return class for WSProductWriteOffArray
    ''' ****************************************************
    Public Class WSProductWriteOffArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Product write-off rows for GetProductWriteOffs, following the same Nothing-when-empty
        ''' rule as the other wrappers.
        ''' </summary>
        Public Property value As ApiInvWOProduct()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ********************************************************
    ''' ** DESC: Return class for WSSupportTimeWriteOffArray
    ''' ********************************************************
    Public Class WSSupportTimeWriteOffArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Support write-off rows returned by GetSupportWriteOffs.
        ''' </summary>
        Public Property value As ApiInvWOSupport()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

    ''' ****************************************************
    ''' ** DESC: Return class for WSTimeWriteOffArray
    ''' ****************************************************
    Public Class WSTimeWriteOffArray
        Inherits WSReturnBase
        ''' <summary>
        ''' Time write-off rows returned by GetTimeWriteOffs; it is the last of the typed array
        ''' wrappers and sizes itself the same way.
        ''' </summary>
        Public Property value As ApiInvWOTime()

        Public Sub New()
        End Sub

        Public Sub New(ByVal Size As Integer)
            If Size >= 1 Then
                ReDim _value(Size - 1)
            End If
        End Sub
    End Class

#End Region

#Region "                               API FUNCTIONS"
    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoices
    ''' ** INPUT:         bBatched - Batched status flag:
    ''' **                      = True: All current invoices but those batched in BO
    ''' **                      = False: All current invoices
    ''' **                iStatus - status filter
    ''' **                sCustomerId - customer ID to filter
    ''' **                sEngagementId - engagement ID to filter
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoices(ByVal bBatched As Boolean, ByVal iStatus As Integer, _
                                ByVal sCustomerId As String, ByVal sEngagementId As String) As WSDataSet
        ' The result object is created before Try so that Finally can always attach the collected
        ' errors to it, even when an early step throws.
        Dim oRet As New WSDataSet
        ' Records this method's stack frame as the error and log source. It must run before any
        ' SetLogs or SetError so that their entries are attributed to GetInvoices.
        mWSEx.SetSource(New StackFrame())
        Try
            ' Each argument is logged at debug level under its own name, before any validation
            ' changes it.
            mWSEx.SetLogs(CPLogLevelType.mDebugging, CStr(bBatched), "bBatched")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, CStr(iStatus), "iStatus")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sCustomerId, "sCustomerId")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sEngagementId, "sEngagementId")
            ' An invalid customer or engagement ID is turned into an empty string instead of being
            ' rejected, so a malformed filter reaches the API as an empty one.
            If Not COMUtility.IsValidId(sCustomerId, False) Then sCustomerId = ""
            If Not COMUtility.IsValidId(sEngagementId, False) Then sEngagementId = ""
            ' The value -1000000 skips the range check and is passed to the API unchanged. Any
            ' other value must lie in 0 to 7; for example, 8 or -1 records
            ' Missing_Invalid_Parameter against iStatus.
            If iStatus <> -1000000 Then
                If iStatus < 0 Or iStatus > 7 Then
                    mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "iStatus", True, "")
                End If
            End If

            ' A new ApiInvoice is built for every request and needs CPConnection set before any
            ' query method is called on it.
            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The API returns the dataset directly, so no conversion is needed here, unlike the
            ' array-returning methods.
            oRet.value = apiObj.GetInvoices(bBatched, iStatus, sCustomerId, sEngagementId)
            ' Problems the API reports without throwing are held in its CPException. Copying them
            ' here merges them with any validation errors already in mWSEx.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            ' Any exception raised in the Try block is absorbed into mWSEx, so the caller sees it
            ' in WSException instead of as a fault.
            mWSEx.CopyError(ex, False)
        Finally
            ' Finally runs on every path, including Exit Try and caught exceptions, so the
            ' per-call API object is always released.
            apiObj = Nothing
            ' The errors are copied into the result only after every step that can add one has
            ' finished; moving this line earlier would lose later errors.
            oRet.WSException.CopyError(mWSEx, False)
            ' Logs are written once per call, after all SetLogs and SetError entries for this
            ' request have been collected.
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoice
    ''' ** INPUT:         sInvoiceNumber - user visible invoice nubmer
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoice(ByVal sInvoiceNumber As String) As WSInvoice
        ' The result is built up front so that Finally always has an object to attach the error
        ' to, including on the early exit below.
        Dim oRet As New WSInvoice
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceNumber, "sInvoiceNumber")
            ' An empty invoice number records error -10 and uses Exit Try to skip the API call
            ' entirely; Finally still runs and returns the empty WSInvoice. A Nothing argument
            ' throws here and is handled by the Catch block.
            If (sInvoiceNumber.Length = 0) Then
                mWSEx.SetError(-10, "", False, "")
                Exit Try
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' This lookup is by the number shown to users; GetInvoiceById below does the lookup by
            ' internal ID.
            oRet.value = apiObj.GetInvoice(sInvoiceNumber)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoiceById
    ''' ** INPUT:         sInvoiceId - invoice ID (received from invoice)
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoiceById(ByVal sInvoiceId As String) As WSInvoice
        ' The structure matches GetInvoice, but the check here uses COMUtility.IsValidId rather
        ' than a length test.
        Dim oRet As New WSInvoice
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            ' When the ID is invalid, Missing_Invalid_Parameter is recorded and Exit Try skips the
            ' API call, so value stays Nothing.
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
                Exit Try
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The API method name here is spelled GetInvoiceByID, which differs in case from this
            ' web method's name.
            oRet.value = apiObj.GetInvoiceByID(sInvoiceId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetPaymentInfo
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetPaymentInfo(ByVal sInvoiceId As String) As WSPaymentsInfoArray
        ' This empty Hashtable is replaced by whatever the API returns at the htTable assignment
        ' below.
        Dim htTable As New Hashtable
        ' The unsized wrapper is the default result; it is replaced by a sized one only when the
        ' API returns rows, so an empty result has value = Nothing.
        Dim oRet As New WSPaymentsInfoArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            ' An invalid ID records Missing_Invalid_Parameter, and this method has no Exit Try
            ' after it; the API call below still receives the ID as given.
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The API returns its rows as Hashtable values. Only the values are kept, and the keys
            ' are dropped during the copy below.
            htTable = apiObj.GetPaymentInfo(sInvoiceId)
            ' The Count check keeps the sizing constructor from being called with 0, which would
            ' leave value as Nothing anyway.
            If htTable.Count > 0 Then
                ' Sized to the table's Count, so the index i below runs from 0 to Count-1 and
                ' exactly fills the array. For example, 4 entries give slots 0 to 3.
                oRet = New WSPaymentsInfoArray(htTable.Count)
                ' Hashtable enumeration order is unspecified, so the array order does not follow
                ' key or insertion order. Callers must not rely on the position of a row.
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    ' SetValue stores each entry as Object; it fails at run time if an entry is
                    ' not an ApiInvPaymentInfo, and the Catch block records that failure.
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            ' The API's own error state is copied after the array is built. An API error can
            ' therefore arrive alongside any rows already copied.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetAdditionalItems
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetAdditionalItems(ByVal sInvoiceId As String) As WSAdditionalItemArray
        Dim htTable As New Hashtable
        ' Left unsized unless the API returns items, so a call with no items returns value =
        ' Nothing.
        Dim oRet As New WSAdditionalItemArray
        mWSEx.SetSource(New StackFrame())
        Try

            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Same Hashtable-to-array copy as GetPaymentInfo; the array order follows the
            ' hashtable's enumeration, not the item order.
            htTable = apiObj.GetAdditionalItems(sInvoiceId)
            If htTable.Count > 0 Then
                ' One slot is allocated per hashtable entry, so the loop's final i equals Count.
                oRet = New WSAdditionalItemArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            ' The API's CPException is merged after the copy so that its errors reach the caller's
            ' WSException through the Finally block.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetExpenseWriteOffs
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetExpenseWriteOffs(ByVal sInvoiceId As String) As WSExpenseWriteOffArray
        ' The Hashtable placeholder is replaced by the API's return value before its count is
        ' read.
        Dim htTable As New Hashtable
        Dim oRet As New WSExpenseWriteOffArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            ' A validation failure is recorded but does not skip the call below.
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Expense write-off entries are keyed in the returned Hashtable; only the values are
            ' copied out.
            htTable = apiObj.GetExpenseWriteOffs(sInvoiceId)
            If htTable.Count > 0 Then
                ' The array is allocated only for a non-empty table; for 2 entries it holds
                ' indices 0 and 1.
                oRet = New WSExpenseWriteOffArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            ' The API's error state is merged only after the array is filled, so any rows copied
            ' before an API error are still returned.
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoicedExpenses
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoicedExpenses(ByVal sInvoiceId As String) As WSInvoicedExpenseArray
        Dim htTable As New Hashtable
        ' An empty result keeps this unsized wrapper with value = Nothing.
        Dim oRet As New WSInvoicedExpenseArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The API result is expected to be a non-Nothing Hashtable; reading Count on Nothing
            ' would throw, and the Catch block would record the exception.
            htTable = apiObj.GetInvoicedExpenses(sInvoiceId)
            If htTable.Count > 0 Then
                oRet = New WSInvoicedExpenseArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    ' Entries are placed in enumeration order, which a Hashtable does not define.
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoicedFixedFees
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoicedFixedFees(ByVal sInvoiceId As String) As WSInvoicedFixedFeeArray
        Dim htTable As New Hashtable
        ' Default result for an invoice with no fixed fees: value = Nothing and WSException filled
        ' in Finally.
        Dim oRet As New WSInvoicedFixedFeeArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Fixed-fee rows come back as Hashtable values and are flattened into the array below.
            htTable = apiObj.GetInvoicedFixedFees(sInvoiceId)
            If htTable.Count > 0 Then
                ' Sized from Count so the while loop never writes past the last slot.
                oRet = New WSInvoicedFixedFeeArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoicedProduct
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoicedProduct(ByVal sInvoiceId As String) As WSInvoicedProductArray
        Dim htTable As New Hashtable
        ' Stays unsized when the invoice has no product rows.
        Dim oRet As New WSInvoicedProductArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Products are copied with the same enumerator loop as the other list methods; a
            ' change to the wrapper type must match the value type in this table.
            htTable = apiObj.GetInvoicedProduct(sInvoiceId)
            If htTable.Count > 0 Then
                oRet = New WSInvoicedProductArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    ' Each value goes to slot i, and i increases once per entry, so i equals Count
                    ' when the loop ends.
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoicedSupportTime
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoicedSupportTime(ByVal sInvoiceId As String) As WSInvoicedSupportTimeArray
        Dim htTable As New Hashtable
        ' value stays Nothing when the lookup yields no support-time rows.
        Dim oRet As New WSInvoicedSupportTimeArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Support-time rows are read into a Hashtable and then moved into the typed array.
            htTable = apiObj.GetInvoicedSupportTime(sInvoiceId)
            If htTable.Count > 0 Then
                ' One slot is allocated per entry; 0 entries skip this branch entirely.
                oRet = New WSInvoicedSupportTimeArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetInvoicedTime
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetInvoicedTime(ByVal sInvoiceId As String) As WSInvoicedTimeArray
        Dim htTable As New Hashtable
        ' The unsized default is returned when the invoice has no time rows.
        Dim oRet As New WSInvoicedTimeArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Time entries arrive as Hashtable values; the array order afterwards is the
            ' enumerator's order.
            htTable = apiObj.GetInvoicedTime(sInvoiceId)
            If htTable.Count > 0 Then
                ' Sized so that index Count-1 is the last one written.
                oRet = New WSInvoicedTimeArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetProductWriteOffs
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetProductWriteOffs(ByVal sInvoiceId As String) As WSProductWriteOffArray
        Dim htTable As New Hashtable
        ' value stays Nothing when there are no product write-offs.
        Dim oRet As New WSProductWriteOffArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Product write-offs use the same copy loop; only the wrapper type differs from the
            ' other list methods.
            htTable = apiObj.GetProductWriteOffs(sInvoiceId)
            If htTable.Count > 0 Then
                oRet = New WSProductWriteOffArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetSupportWriteOffs
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetSupportWriteOffs(ByVal sInvoiceId As String) As WSSupportTimeWriteOffArray
        Dim htTable As New Hashtable
        ' The wrapper for this method's name is WSSupportTimeWriteOffArray.
        Dim oRet As New WSSupportTimeWriteOffArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' Support write-offs are copied out of the Hashtable by value; their keys are dropped.
            htTable = apiObj.GetSupportWriteOffs(sInvoiceId)
            If htTable.Count > 0 Then
                oRet = New WSSupportTimeWriteOffArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetTimeWriteOffs
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetTimeWriteOffs(ByVal sInvoiceId As String) As WSTimeWriteOffArray
        Dim htTable As New Hashtable
        ' value stays Nothing unless time write-offs are found.
        Dim oRet As New WSTimeWriteOffArray
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' This is the last of the list methods; each follows the same count-then-copy
            ' sequence.
            htTable = apiObj.GetTimeWriteOffs(sInvoiceId)
            If htTable.Count > 0 Then
                oRet = New WSTimeWriteOffArray(htTable.Count)
                Dim oEnum As IDictionaryEnumerator = htTable.GetEnumerator()
                Dim i As Integer = 0
                While oEnum.MoveNext()
                    oRet.value.SetValue(oEnum.Value, i)
                    i += 1
                End While
            End If
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function MarkInvoiceAsBatched
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function MarkInvoiceAsBatched(ByVal sInvoiceId As String) As WSInt32
        ' WSInt32 carries a single integer status back to the caller, along with the errors.
        Dim oRet As New WSInt32
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                ' The error code is stored as the return value as well as in mWSEx. The API result
                ' assigned below replaces it whenever that call completes.
                oRet.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The integer the API returns becomes the web method's result; its meaning is defined
            ' by ApiInvoice.MarkInvoiceAsBatched.
            oRet.value = apiObj.MarkInvoiceAsBatched(sInvoiceId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function CheckPaymentTotal
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' **                dInvoiceTotal - total to be verified
    ''' ***************************************************************
    <WebMethod()> Public Function CheckPaymentTotal(ByVal sInvoiceId As String, ByVal dInvoiceTotal As Decimal) As WSInt32
        Dim oRet As New WSInt32
        mWSEx.SetSource(New StackFrame())
        Try
            ' The log labels here end with a colon, unlike the labels in the other methods.
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId:")
            ' CStr formats the decimal using the current culture before logging.
            mWSEx.SetLogs(CPLogLevelType.mDebugging, CStr(dInvoiceTotal), "dInvoiceTotal:")

            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The supplied total is passed through unchanged; the comparison and the meaning of
            ' the returned integer belong to the API.
            oRet.value = apiObj.CheckPaymentTotal(sInvoiceId, dInvoiceTotal)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function GetPaymentTotal
    ''' ** INPUT:         sInvoiceId - invoice ID
    ''' ***************************************************************
    <WebMethod()> Public Function GetPaymentTotal(ByVal sInvoiceId As String) As WSDecimal
        ' WSDecimal wraps the payment total; its value keeps its default unless the API call below
        ' completes.
        Dim oRet As New WSDecimal
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sInvoiceId, "sInvoiceId")
            If Not COMUtility.IsValidId(sInvoiceId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' The total comes straight from the API, with no conversion in this method.
            oRet.value = apiObj.GetPaymentTotal(sInvoiceId)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function AddPaymentInfoByClass
    ''' ** INPUT:         oPayment - ApiInvPaymentInfo
    ''' ***************************************************************
    <WebMethod()> Public Function AddPaymentInfoByClass(ByRef sId As String, ByVal oPayment As ApiInvPaymentInfo) As WSInt32
        ' This local is never used; the payment passed in by the caller is what gets submitted.
        Dim ApiPayment As New ApiInvPaymentInfo
        Dim oRet As New WSInt32
        mWSEx.SetSource(New StackFrame())
        Try
            ' A missing payment object records Missing_Invalid_Parameter and also stores that code
            ' as the result.
            If IsNothing(oPayment) Then
                oRet.value = ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            ' Each field check writes its own error number to oRet.value and mWSEx. Checks later
            ' in this block overwrite the value set by earlier ones, so the last failing check's
            ' code remains unless the API call below replaces it.
            With oPayment
                If Not COMUtility.IsValidId(.InvoiceId, True) Then
                    oRet.value = -204
                    mWSEx.SetError(-204, "", True, "")
                End If

                ' Only an amount of exactly zero is flagged; negative amounts pass this check.
                If .PaymentAmount = 0 Then
                    oRet.value = -209
                    mWSEx.SetError(-209, "", True, "")
                End If

                ' IsDate is True for a value that is a Date or can be converted to one, so any
                ' valid Date field passes.
                If Not IsDate(.PaymentDate) Then
                    oRet.value = -210
                    mWSEx.SetError(-210, "", True, "")
                End If

                ' Only an empty currency code is rejected here. AddPaymentInfo also limits the
                ' length to 3 characters.
                If .PaymentCurrencyCode.Length = 0 Then
                    oRet.value = -211
                    mWSEx.SetError(-211, "", True, "")
                End If
            End With

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            ' sId is declared ByRef on this web method, so any value the call leaves in it is
            ' returned to the SOAP caller as an in/out parameter.
            oRet.value = apiObj.AddPaymentInfo(sId, oPayment)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' ***************************************************************
    ''' ** DESC:          API Function AddPaymentInfo
    ''' ***************************************************************
    <WebMethod()> Public Function AddPaymentInfo(ByRef sId As String, ByVal sInvoiceId As String, _
                                ByVal sCustomerId As String, ByVal sBillingOfficeId As String, _
                                ByVal sEngagementId As String, ByVal sPaymentCurrencyCode As String, _
                                ByVal dPaymentAmount As Decimal, ByVal dtaPaymentDate As Date, _
                                ByVal sPaymentExRate As String, ByVal dPaymentExRate As Decimal) As WSInt32
        ' A payment object is built from the separate arguments and then goes through the same API
        ' call as AddPaymentInfoByClass.
        Dim oPayment As New ApiInvPaymentInfo
        Dim oRet As New WSInt32
        Dim oStackTrace As New StackFrame(True)
        mWSEx.SetSource(New StackFrame())
        Try
            ' The arguments are logged positionally as P1 to P9 with an empty label, in the order
            ' of the parameter list.
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P1=" & sInvoiceId, "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P2=" & sCustomerId, "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P3=" & sBillingOfficeId, "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P4=" & sEngagementId, "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P5=" & sPaymentCurrencyCode, "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P6=" & dPaymentAmount.ToString(), "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P7=" & dtaPaymentDate.ToString(), "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P8=" & sPaymentExRate, "")
            mWSEx.SetLogs(CPLogLevelType.mDebugging, "P9=" & dPaymentExRate.ToString(), "")

            ' Each ID is replaced by COMUtility.ValidatedId's result; the length checks below
            ' treat an empty or Nothing result as missing.
            sInvoiceId = COMUtility.ValidatedId(sInvoiceId, False, False)
            sCustomerId = COMUtility.ValidatedId(sCustomerId, False, False)
            sBillingOfficeId = COMUtility.ValidatedId(sBillingOfficeId, False, False)
            sEngagementId = COMUtility.ValidatedId(sEngagementId, False, False)

            ' All four IDs must be non-empty, and the currency code must be 1 to 3 characters
            ' long. For example, "USD" passes and "EURO" fails. The Or operator evaluates every
            ' condition, so a Nothing currency code throws here and is handled by the Catch block.
            If Len(sInvoiceId) = 0 Or Len(sCustomerId) = 0 Or Len(sBillingOfficeId) = 0 _
                Or Len(sEngagementId) = 0 Or sPaymentCurrencyCode.Length = 0 Or sPaymentCurrencyCode.Length > 3 Then
                oRet.value = ErrorNumber.Missing_Invalid_Parameter
                ' The missing-parameter code already stored in oRet.value is reused as the error
                ' number.
                mWSEx.SetError(oRet.value, "", True, "")  'Invalid parameter value
            End If

            apiObj = New ApiInvoice
            apiObj.CPConnection = getConnection()

            With oPayment
                .InvoiceId = sInvoiceId
                .CustomerId = sCustomerId
                .BillingOfficeId = sBillingOfficeId
                .EngagementId = sEngagementId
                .PaymentCurrencyCode = sPaymentCurrencyCode
                .PaymentAmount = dPaymentAmount
                .PaymentDate = dtaPaymentDate
                ' sPaymentExRate goes into the exchange-rate ID field, and the decimal rate goes
                ' into the rate field itself.
                .PaymentExchangeRateID = sPaymentExRate
                ' The decimal rate is converted to Double because the PaymentExchangeRate property
                ' is assigned as a Double.
                .PaymentExchangeRate = CDbl(dPaymentExRate)
            End With

            ' The call is the same as in AddPaymentInfoByClass, so both entry points share the
            ' API's insert logic and its handling of sId.
            oRet.value = apiObj.AddPaymentInfo(sId, oPayment)
            mWSEx.CopyError(apiObj.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

    ''' <summary>
    ''' The billing office is fetched through ApiLookup instead of ApiInvoice, using the same
    ''' connection, logging and error-copying steps.
    ''' </summary>
    <WebMethod()> Public Function GetBillingOfficeById(ByVal sBillingOfficeId As String) As WSDataSet
        ' Declared without New; the object is created only after validation, so it is still
        ' Nothing if a failure happens earlier.
        Dim oLookup As ApiLookup
        Dim oRet As New WSDataSet
        mWSEx.SetSource(New StackFrame())
        Try
            mWSEx.SetLogs(CPLogLevelType.mDebugging, sBillingOfficeId, "sBillingOfficeId")
            If Not COMUtility.IsValidId(sBillingOfficeId, True) Then
                mWSEx.SetError(ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            oLookup = New ApiLookup
            oLookup.CPConnection = getConnection()

            ' The billing-office ID is passed as a filter to GetBillingOffices, and the resulting
            ' dataset is returned as is.
            oRet.value = oLookup.GetBillingOffices(sBillingOfficeId)
            ' Errors come from oLookup's CPException, because apiObj is not used in this method.
            mWSEx.CopyError(oLookup.CPException, False)
        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ' The lookup object is released together with the shared field before the errors are
            ' copied and the logs written.
            oLookup = Nothing
            oRet.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try
        Return oRet
    End Function

#End Region

End Class
