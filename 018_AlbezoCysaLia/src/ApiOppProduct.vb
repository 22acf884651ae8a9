' Holds one opportunity product line for a COM-visible API and keeps its data fields as named
' entries in the base class's mCPVars store. SetPropertiesByXML fills the object from an XML
' fragment. ValidateMe then checks ranges and ids, loads product defaults on an add or when the
' product changes, and reconciles Discount with AdjustedPrice. AssignValues copies the fields that
' hold a value onto a fiscal-period entity. setAdditionalParameters must run before ValidateMe,
' because validation reads the billing office ids and currency that it stores. Each method records
' problems in a clone of mCPEx and copies them back into mCPEx when it finishes.
Imports Albezo.BusinessServices
#Region "Imports"
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.BusinessBase
Imports Albezo.Opportunity
Imports System.Runtime.InteropServices
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.[Shared]
#End Region

'Implements Interface
<Guid("4BC3D76B-0A9F-460a-8B83-508D24FDE7A7")>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class ApiOppProduct
    Inherits APIBase
    Implements Base.BusinessBase.IOppProductBase
#Region "Variables declaration"
    ''' <summary>
    ''' Repeats the value of the Guid attribute on the class, so code in this assembly can refer to
    ''' the COM class id as a constant.
    ''' </summary>
    Friend Const ClassId As String = "4BC3D76B-0A9F-460a-8B83-508D24FDE7A7"
    Private Const _Entity As CPEntity = CPEntity.OppProduct
    Private Const _mVersion As String = "15.00"
    ''' <summary>
    ''' ValidateMe compares the fiscal-period billing office id with this text, and an id equal to
    ''' it skips the billing office date range check.
    ''' </summary>
    Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
    ''' <summary>
    ''' The audit signatures and the delete flag live in plain fields rather than in mCPVars, so
    ''' AssignValues and the metadata validation never see them.
    ''' </summary>
    Dim _CreatedBy As Signature
    Dim _UpdatedBy As Signature
    Dim _Deleted As Boolean
    ''' <summary>
    ''' Created in initial and given the current connection at the start of each ValidateMetadata
    ''' call.
    ''' </summary>
    Private _oMetaData As ApiMetadata
    ''' <summary>
    ''' Picks which of Discount and AdjustedPrice ValidateMe treats as the input; the other one is
    ''' recomputed from Price.
    ''' </summary>
    Public Enum ProductCalculationBaseEnum
        Discount
        AdjustedPrice
    End Enum

#End Region
#Region "Interface Methods & Properties implementation"
#Region "ITEM Properties"
    Public Property CreatedBy As Signature Implements Base.BusinessBase.IBusinessPropertyBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(value As Signature)
            _CreatedBy = value
        End Set
    End Property
    Property Deleted As Boolean Implements IBusinessPropertyBase.Deleted
        Set(value As Boolean)
            _Deleted = value
        End Set
        Get
            Return _Deleted
        End Get
    End Property
    Public ReadOnly Property Entity As CPEntity Implements Base.BusinessBase.IBusinessPropertyBase.Entity
        Get
            Return _Entity
        End Get
    End Property
    Public ReadOnly Property mVersion As String Implements Base.BusinessBase.IBusinessPropertyBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    Public Property UpdatedBy As Signature Implements Base.BusinessBase.IBusinessPropertyBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(value As Signature)
            _UpdatedBy = value
        End Set
    End Property
    ''' <summary>
    ''' The data properties from here on store nothing in fields: they read and write named entries
    ''' in mCPVars, which setMetadataFields maps and AssignValues tests with HasValue.
    ''' </summary>
    Public Property Product As Identity Implements IOppProductBase.Product
        Get
            Return CType(mCPVars.GetProperty("Product"), Identity)
        End Get
        Set(value As Identity)
            ' Uses the SetProperty overload without a DbType, because the value is an Identity
            ' object rather than a scalar.
            mCPVars.SetProperty("Product", value, "", "")
        End Set
    End Property
    Public Property Capital As Boolean Implements Base.BusinessBase.IOppProductBase.Capital
        Get
            Return CType(mCPVars.GetProperty("Capital"), Boolean)
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Capital", DbType.Boolean, value, "", "", False)
        End Set
    End Property

    Public Property Comments As String Implements IOppProductBase.Comments
        Get
            Return CType(mCPVars.GetProperty("Comments"), String)
        End Get
        Set(value As String)
            mCPVars.SetProperty("Comments", DbType.String, value, "", "", False)
        End Set
    End Property

    Public Property DetailDate As Date Implements IOppProductBase.DetailDate
        Get
            Return CType(mCPVars.GetProperty("DetailDate"), Date)
        End Get
        Set(value As Date)
            mCPVars.SetProperty("DetailDate", DbType.DateTime, value, "", "", False)
        End Set
    End Property

    Public Property AdjustedPrice As Decimal Implements Base.BusinessBase.IOppProductBase.AdjustedPrice
        Get
            Return CType(mCPVars.GetProperty("AdjustedPrice"), Decimal)
        End Get
        Set(value As Decimal)
            ' Marking the price as caller input stops ValidateMe from overwriting it with the
            ' product's default price.
            mCPVars.SetProperty("AdjustedPrice", DbType.Decimal, value, "", "", False)
            _bAdjustedPriceInput = True
        End Set
    End Property

    Public Property OpportunityDetailId As String Implements Base.BusinessBase.IOppProductBase.OpportunityDetailId
        Get
            Return CType(mCPVars.GetProperty("OpportunityDetailId"), String)
        End Get
        Set(value As String)
            mCPVars.SetProperty("OpportunityDetailId", DbType.String, value, "", "", False)
        End Set
    End Property

    Public Property Qty As Double Implements Base.BusinessBase.IOppProductBase.Qty
        Get
            Return CType(mCPVars.GetProperty("Qty"), Double)
        End Get
        Set(value As Double)
            mCPVars.SetProperty("Qty", DbType.Double, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' LoadProductDefaults writes the Price entry in mCPVars directly, so this getter returns the
    ''' default price loaded for the product and currency.
    ''' </summary>
    Public Property Price As Decimal Implements Base.BusinessBase.IOppProductBase.Price
        Get
            Return CType(mCPVars.GetProperty("Price"), Decimal)
        End Get
        Set(value As Decimal)
        End Set
    End Property

    Public Property Discount As Decimal Implements Base.BusinessBase.IOppProductBase.Discount
        Get
            Return CType(mCPVars.GetProperty("Discount"), Decimal)
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("Discount", DbType.Decimal, value, "", "", False)
        End Set
    End Property

    Public Property Cost As Decimal Implements Base.BusinessBase.IOppProductBase.Cost
        Get
            Return CType(mCPVars.GetProperty("Cost"), Decimal)
        End Get
        Set(value As Decimal)
            ' Marking the cost as caller input stops ValidateMe from replacing it with the
            ' product's default cost.
            mCPVars.SetProperty("Cost", DbType.Decimal, value, "", "", False)
            _bCostInput = True
        End Set
    End Property

    ''' <summary>
    ''' An auto-property: SetPropertiesByXML sets it through ConvertAction, and ValidateMe and
    ''' ValidateMetadata choose their branches from it.
    ''' </summary>
    Public Property Action As CPObjectAction Implements IOppProductBase.Action
#End Region
#End Region

#Region "Properties"
    Dim _Lookup As ApiLookup
    ''' <summary>
    ''' Reset to AdjustedPrice by initial, and by SetPropertiesByXML when the calculationbase
    ''' element is missing or empty.
    ''' </summary>
    Dim _calculationBase As ProductCalculationBaseEnum
    Public Property CalculationBase As ProductCalculationBaseEnum
        Get
            Return _calculationBase
        End Get
        Set(value As ProductCalculationBaseEnum)
            _calculationBase = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults filled by LoadProductDefaults in the opportunity currency; ValidateMe copies them
    ''' into AdjustedPrice and Cost unless the caller supplied those.
    ''' </summary>
    Dim _dPrice As Decimal = 0
    Dim _dCost As Decimal = 0
    ''' <summary>
    ''' Kept as short-date strings by GetBillingOfficeValues and converted back to Date in
    ''' ValidateMe for the range check.
    ''' </summary>
    Dim _dtBillingOfficeStartDate As String
    Dim _dtBillingOfficeEndDate As String
    ''' <summary>
    ''' Set by the AdjustedPrice and Cost setters and by SetPropertiesByXML when the matching
    ''' element is present. initial does not clear them, so once set they stay True for the life of
    ''' the object.
    ''' </summary>
    Dim _bCostInput As Boolean = False
    Dim _bAdjustedPriceInput As Boolean = False
    Private _sCurr As String
    Private _sFPBillingOfficeId As String
    Private _sBillingOfficeId As String
    ''' <summary>
    ''' Until setAdditionalParameters gives another mode, ValidateMe skips the metadata validation
    ''' completely.
    ''' </summary>
    Dim _iBypassMetadataCheck As CPMetadataCheck = CPMetadataCheck.bypassAllCheck
    Private _OppProduct As New Albezo.Opportunity.OpportunityProduct
    ''' <summary>
    ''' mCPEx has to exist before initial runs, because initial calls mCPEx.SetSource.
    ''' </summary>
    Sub New()
        mCPEx = New ApiException
        initial()
    End Sub
#End Region

#Region "Methods"

#Region "Private Methods"
    ''' <summary>
    ''' Restores the defaults of a new product line: AdjustedPrice as the calculation base, an empty
    ''' product identity, today's date, quantity 1 and empty comments. It then registers the
    ''' metadata mapping. SetPropertiesByXML also calls it when bNotInitialize is False.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        CalculationBase = ProductCalculationBaseEnum.AdjustedPrice
        _Lookup = New ApiLookup
        _oMetaData = New ApiMetadata
        ' Product must never be Nothing, because ValidateMe, LoadProductDefaults and AssignValues
        ' all read Product.Id without checking.
        Product = New Albezo.CommonServices.DataTypes.Identity
        DetailDate = Today
        Qty = 1
        Comments = [String].Empty
        setMetadataFields()
    End Sub


    ''' <summary>
    ''' Each call links a property name in mCPVars to two further names and a DbType for the
    ''' metadata validator; Price gets no mapping here.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("AdjustedPrice", "ProdAdjPrice", "adjustedprice", DbType.Decimal)
            .SetMetadata("Cost", "ProdAdjCost", "cost", DbType.Decimal)
            .SetMetadata("Capital", "ProdCapital", "capital", DbType.Boolean)
            .SetMetadata("Comments", "ProdDesc", "comments", DbType.String)
            .SetMetadata("DetailDate", "ProdDate", "detaildate", DbType.DateTime)
            .SetMetadata("Discount", "ProdDiscount", "discount", DbType.Decimal)
            .SetMetadata("Qty", "ProdQty", "qty", DbType.Double)
            .SetMetadata("Product", "Product", "product", DbType.Object)
        End With
    End Sub

    ''' <summary>
    ''' Stores the metadata check mode, the fiscal-period and plain billing office ids and the
    ''' currency. ValidateMe reads _sFPBillingOfficeId.Length and passes the currency and office id
    ''' to LoadProductDefaults, so these strings must be set before validating.
    ''' </summary>
    Friend Sub setAdditionalParameters(ByVal BypassMetadataCheck As CPMetadataCheck, sFPBillingOfficeId As String, sBillingOfficeId As String, sCurr As String)
        _sCurr = sCurr
        _sFPBillingOfficeId = sFPBillingOfficeId
        _sBillingOfficeId = sBillingOfficeId
        _iBypassMetadataCheck = BypassMetadataCheck
    End Sub
    ''' <param name="orgOppProduct">null if for insert mode, not null for update mode </param>
    Friend Function ValidateMe(Optional orgOppProduct As ApiOppProduct = Nothing) As Boolean
        ' Every check records its error and carries on, so a single call reports all failures. The
        ' result is False only when an exception reaches the Catch, and the recorded errors reach
        ' mCPEx in Finally.
        Dim oStackFrame As New StackFrame()
        Dim mCPE As ApiException = mCPEx.Clone()
        Dim bProductChanged As Boolean = False
        mCPE.SetSource(New StackFrame())
        Try
            ' attach current stackframe to the local exception object
            mCPE.SetSource(oStackFrame)
            ' release the resource of stackframe
            oStackFrame = Nothing

            mCPE.SetLogs(CPLogLevelType.Info, "Initial Data Validation", "")

            ' Check OPPORTUNITY Detail Id				
            If COMUtility.IsValidId(OpportunityDetailId, False) = False AndAlso Action <> CPObjectAction.Add Then
                mCPE.SetError(-962, "", True, "")
            End If

            ' Check Product ID
            If COMUtility.IsValidId(Product.Id, False) = False Then
                mCPE.SetError(-963, "", True, "")
            End If
            ' An empty id gets error -963 again. A well-formed id must also match a non-deleted
            ' ProductId row in the Product table, or it gets -964.
            If Trim(Product.Id).Length = 0 Then
                mCPE.SetError(-963, "", True, "")
            ElseIf COMUtility.IsValidId(Product.Id, False) = False OrElse verifyIfIdExists(Product.Id, DbType.String, "Product", "ProductId") = False Then
                mCPE.SetError(-964, "", True, "")
            End If

            ' Check Description
            If COMUtility.IsValidateString(Comments) = False Then
                mCPE.SetError(-931, "", True, "")
            End If

            ' A Date equal to Nothing is the default value, the first day of year 1, so an unset
            ' date is replaced with today instead of being rejected.
            If DetailDate = Nothing Then
                DetailDate = Today
            ElseIf IsDate(DetailDate) = False Then
                mCPE.SetError(-933, "", True, "")
            End If

            ' The quantity must lie between -9999999.99 and 9999999.99; it may be negative.
            If Qty < -9999999.99 Then
                mCPE.SetError(-968, "", True, "")
            ElseIf Qty > 9999999.99 Then
                mCPE.SetError(-969, "", True, "")
            End If

            ' AdjustedPrice and Cost share the bounds of plus or minus 999999999999.9999.
            If AdjustedPrice < -999999999999.9999 OrElse AdjustedPrice > 999999999999.9999 Then
                mCPE.SetError(-970, "", True, "")
            End If
            If Cost < -999999999999.9999 OrElse Cost > 999999999999.9999 Then
                mCPE.SetError(-971, "", True, "")
            End If
            ' The discount may not exceed 100 percent. Large negative values are allowed and act
            ' as a markup over Price.
            If Discount < -99999999.99988 OrElse Discount > 100 Then
                mCPE.SetError(-972, "", True, "")
            End If
            ' Either a negative quantity or a negative cost is accepted on its own, but not both
            ' together. For example, Qty -2 with Cost 10 passes, while Qty -2 with Cost -10 gets
            ' -974.
            If Cost < 0 AndAlso Qty < 0 Then
                mCPE.SetError(-974, "", True, "")
            End If
            If AdjustedPrice < 0 AndAlso Qty < 0 Then
                mCPE.SetError(-975, "", True, "")
            End If
            ' Runs only when a fiscal-period billing office id is set and is not the null GUID
            ' text. A malformed id makes New Guid throw inside GetBillingOfficeValues, and
            ' ValidateMe then returns False.
            If _sFPBillingOfficeId.Length > 0 AndAlso _sFPBillingOfficeId <> _NULLGUID Then
                GetBillingOfficeValues(_sFPBillingOfficeId)
                ' The short-date strings are converted back to dates, and DetailDate must fall
                ' inside the range, both ends included.
                If DetailDate < CType(_dtBillingOfficeStartDate, Date) OrElse DetailDate > CType(_dtBillingOfficeEndDate, Date) Then
                    mCPE.SetError(-976, "", True, "")
                End If
            End If
            ' Both ids are lower-cased before the GUID comparison, so a change in letter case
            ' alone does not count as a product change.
            If orgOppProduct IsNot Nothing AndAlso COMUtility.CompareGuid(orgOppProduct.Product.Id.ToLower, Product.Id.ToLower) = False Then
                bProductChanged = True
            End If
            ' Defaults are reloaded only for a new line or when an update swaps the product.
            ' LoadProductDefaults also sets Price, which the calculation below depends on.
            If (Action = CPObjectAction.Add) OrElse (Action = CPObjectAction.Update AndAlso bProductChanged) Then
                LoadProductDefaults(_sBillingOfficeId, _sCurr)
                ' With no default price there is nothing to discount from, so any discount given
                ' is dropped.
                If _dPrice = 0 Then Discount = 0
                If Not _bAdjustedPriceInput Then AdjustedPrice = _dPrice
                If Not _bCostInput Then Cost = _dCost

            End If
            ' Reconciles the price fields from Price, which is the product's default price here.
            Select Case CalculationBase
                Case ProductCalculationBaseEnum.Discount
                    ' For example, Price 200 with Discount 10 gives 200 * (1 - 10/100) = 180.
                    AdjustedPrice = Price * (1 - Discount / 100)
                    If AdjustedPrice < -999999999999.9999 OrElse AdjustedPrice > 999999999999.9999 Then
                        mCPE.SetError(-970, "", True, "")
                    End If
                Case ProductCalculationBaseEnum.AdjustedPrice
                    If Price <> 0 Then
                        ' For example, Price 200 with AdjustedPrice 150 gives Discount 100 -
                        ' 15000/200 = 25. When Price is 0 the discount keeps its current value,
                        ' which avoids a division by zero.
                        Discount = 100 - (AdjustedPrice * 100) / Price
                    End If
                    If Discount < -99999999.99988 OrElse Discount > 100 Then
                        mCPE.SetError(-972, "", True, "")
                    End If
                ' An unrecognised base is handled like Discount, so AdjustedPrice is derived from
                ' Price.
                Case Else
                    AdjustedPrice = Price * (1 - Discount / 100)
                    If AdjustedPrice < -999999999999.9999 OrElse AdjustedPrice > 999999999999.9999 Then
                        mCPE.SetError(-970, "", True, "")
                    End If
            End Select
            ' This bound check runs whichever base was used, because it recomputes the discounted
            ' price from Price and the final Discount.
            If Price * (1 - Discount / 100) > 999999999999.9999 Then
                mCPE.SetError(-973, "", True, "")
            End If
            ' Metadata checks run only when no error has been recorded so far and the mode is not
            ' bypassAllCheck. orgOppProduct is passed through so updates can compare against the
            ' stored values.
            If Not mCPE.HasError And _iBypassMetadataCheck <> CPMetadataCheck.bypassAllCheck Then
                Dim objMetadataChk As CPLogs
                If orgOppProduct Is Nothing Then
                    objMetadataChk = ValidateMetadata(Nothing)
                Else
                    objMetadataChk = ValidateMetadata(orgOppProduct)
                End If
                If objMetadataChk.Count > 0 Then
                    For i As Integer = 0 To objMetadataChk.Count - 1
                        mCPE.AddLog(objMetadataChk.Item(i))
                    Next i
                    ' All failing items are appended to the log, but they produce one error -89
                    ' whose text carries the count.
                    mCPE.SetError(-89, objMetadataChk.Count & " items failed.", True, "")
                End If
            End If
            ' Returns True even when errors were recorded above; callers learn about those through
            ' mCPEx.
            ValidateMe = True
        Catch ex As Exception
            ValidateMe = False
            mCPE.CopyError(ex, True)
        Finally
            ' Runs on success and on failure, so logs are written and the clone's errors reach
            ' mCPEx either way.
            mCPEx.CopyError(mCPE, False)
            mCPEx.WriteLogs(False)
            mCPE.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the validator's log of failing fields, or an empty CPLogs for any action other than
    ''' Add or Update. If an exception is caught, that empty list is still returned and the error
    ''' goes to mCPEx.
    ''' </summary>
    Private Function ValidateMetadata(Optional objOriginal As ApiOppProduct = Nothing) As CPLogs
        Dim mCPE As ApiException = mCPEx.Clone()
        Dim oStackFrame As New StackFrame()
        Dim objLogs As New CPLogs
        Try
            ' attach current stackframe to the local exception object
            mCPE.SetSource(oStackFrame)
            ' release the resource of stackframe
            oStackFrame = Nothing
            mCPE.SetLogs(CPLogLevelType.Info, "validateMetadata", "")

            ' The validator has to use the same connection as this object before each run.
            _oMetaData.CPConnection = mCPCon

            ' An add has no stored record, so no id and no original values are passed.
            If Action = CPObjectAction.Add Then
                objLogs = _oMetaData.Validate(CPEntity.OppProduct, mCPVars, _iBypassMetadataCheck, Action, String.Empty, Nothing, String.Empty)

            End If
            If Action = CPObjectAction.Update Then

                ' An update compares against the original object's mCPVars, so objOriginal must
                ' not be Nothing on this path.
                objLogs = _oMetaData.Validate(CPEntity.OppProduct, mCPVars, _iBypassMetadataCheck, Action, OpportunityDetailId, objOriginal.mCPVars, [String].Empty)
            End If

            ' Only logs the outcome; the returned list itself is not changed here.
            If objLogs IsNot Nothing Then
                Dim count As Integer = objLogs.Count
                If count = 0 Then
                    mCPE.SetLogs(CPLogLevelType.Debug, "Validate Metadata successfully.", "")
                Else
                    mCPE.SetLogs(CPLogLevelType.Debug, count, "Total not valid fields:")
                    mCPE.Logs.Append(objLogs)
                End If
            End If
        Catch ex As Exception
            mCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPE, False)
            mCPE.WriteLogs(False)
            mCPE.Dispose()
        End Try
        Return objLogs
    End Function

    ''' <summary>
    ''' Returns whether a non-deleted row with the given id exists. Any exception gives False, and
    ''' logs are written only when an error occurred.
    ''' </summary>
    Private Function verifyIfIdExists(ByVal sId As String, ByVal iDbType As Integer, ByVal sTableName As String, ByVal sFilterId As String) As Boolean
        Dim mCPE As ApiException = mCPEx.Clone()
        mCPE.SetSource(New StackFrame)
        mCPE.SetLogs(CPLogLevelType.Trace, sId, "sId:")
        mCPE.SetLogs(CPLogLevelType.Trace, sTableName, "sTableName:")
        Try
            Dim sSQL As String
            Dim aParams As New ArrayList
            Dim lookUp As New ApiLookup
            ' The table and column names are put into the SQL as text, and only the id value is
            ' passed as the single positional parameter.
            sSQL = "SELECT 1 FROM " + sTableName + " WITH (NOLOCK) WHERE Deleted=0 AND " + sFilterId + "=?"
            ' iDbType carries DbType values as integers; a Guid column needs the string converted
            ' to a Guid first, and other types get the string as it is.
            If iDbType = DbType.Guid Then
                aParams.Add(New CPDBParameter("@Id", CType(iDbType, Data.DbType), COMUtility.String2Guid(sId, False)))
            Else
                aParams.Add(New CPDBParameter("@Id", CType(iDbType, Data.DbType), sId))
            End If
            lookUp.CPConnection = mCPCon
            ' The temporary lookup must use this object's connection.
            verifyIfIdExists = lookUp.exists(sSQL, aParams)

            mCPE.SetLogs(CPLogLevelType.Debug, verifyIfIdExists, "")

            aParams = Nothing
            lookUp = Nothing
        Catch ex As Exception
            verifyIfIdExists = False
            mCPE.CopyError(ex, True)
        Finally
            ' Successful lookups write no logs, which keeps the frequent existence checks quiet.
            If mCPE.HasError Then
                mCPE.WriteLogs(False)
            End If
            mCPE = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies onto the target only the fields that hold a value in mCPVars, so unset fields leave
    ''' the entity's existing values alone. Errors go to mCPEx only when there are some.
    ''' </summary>
    Friend Sub AssignValues(ByRef cpOppProduct As Albezo.BusinessServices.Opportunity.WrkDetailFiscalPeriodEntity)
        Dim mCPE As ApiException = mCPEx.Clone()
        mCPE.SetSource(New StackFrame())
        Try
            With cpOppProduct
                ' The detail id string is converted to a GUID for the entity.
                If mCPVars.HasValue("OpportunityDetailId") Then
                    .OpportunityDetailId = COMUtility.GetGUID(OpportunityDetailId)
                End If
                If mCPVars.HasValue("Capital") Then
                    .Capital = Capital
                End If
                If mCPVars.HasValue("Comments") Then
                    .Comments = Comments
                End If
                If mCPVars.HasValue("Qty") Then
                    .Quantity = Qty
                End If
                If mCPVars.HasValue("Price") Then
                    .Price = Price
                End If
                If mCPVars.HasValue("AdjustedPrice") Then
                    .AdjustedPrice = AdjustedPrice
                End If
                If mCPVars.HasValue("Cost") Then
                    .Cost = Cost
                End If
                If mCPVars.HasValue("DetailDate") Then
                    .DetailDate = DetailDate
                End If
                If mCPVars.HasValue("Discount") Then
                    .Discount = Discount
                End If
                If mCPVars.HasValue("Product") Then
                    ' The product id goes through Empty2IdentityField rather than being assigned
                    ' as an Identity object.
                    .Product = COMUtility.Empty2IdentityField(Me.Product.Id)
                End If
                ' Always marks the record as not manual, whichever fields were copied.
                .ManualRecord = False

            End With
        Catch ex As Exception
            mCPE.CopyError(ex, True)
        End Try
        ' A clean run leaves mCPEx untouched and writes no logs.
        If mCPE.HasError Then
            mCPEx.CopyError(mCPE, False)
            mCPE.WriteLogs(False)
        End If
        mCPE.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the billing office start and end dates for the date range check in ValidateMe; an
    ''' empty id leaves the previous values in place.
    ''' </summary>
    Private Sub GetBillingOfficeValues(ByVal sFPBillingOfficeId As String)
        If sFPBillingOfficeId.Length > 0 Then
            ' Formatting as a short date drops the time of day from both boundaries.
            _dtBillingOfficeStartDate = FormatDateTime(Albezo.BusinessServices.Opportunity.OpportunityCommand.GetBillingOfficeDates(New Guid(sFPBillingOfficeId)).StartDate, DateFormat.ShortDate)
            _dtBillingOfficeEndDate = FormatDateTime(Albezo.BusinessServices.Opportunity.OpportunityCommand.GetBillingOfficeDates(New Guid(sFPBillingOfficeId)).EndDate, DateFormat.ShortDate)
        End If
    End Sub

    ''' <summary>
    ''' Loads the product's default price and cost in the opportunity currency sCurr. Price is
    ''' written straight into mCPVars, and the cost goes to _dCost for ValidateMe to use.
    ''' </summary>
    Private Sub LoadProductDefaults(ByVal sBillingOfficeId As String, ByVal sCurr As String)
        Dim ds As DataSet = Nothing
        Dim dsLoggedInUser As DataSet = Nothing
        Dim dExRate As Decimal

        Dim mCPE As ApiException = mCPEx.Clone()
        Dim oStackFrame As New StackFrame()
        Try
            ' attach current stackframe to the local exception object
            mCPE.SetSource(oStackFrame)
            ' release the resource of stackframe
            oStackFrame = Nothing
            ' A missing currency is recorded as an error, but loading still continues.
            If sCurr.Length = 0 Then
                mCPE.SetError(-1, " The opportunity currency is required.", True, "")
            End If
            Dim OppProduct As New Albezo.Opportunity.OpportunityProduct(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, CInt(mCPCon.ServerSettings.CommandTimeOut))
            ds = OppProduct.GetProductDefaults(New Guid(Me.Product.Id))
            ' When the product has no default row, _dCost keeps whatever value it held before.
            If ds.Tables(0).Rows.Count > 0 Then
                ' The product currency is upper-cased before the comparison and sCurr is not, so
                ' sCurr must be upper case to take the direct path.
                If ds.Tables(0).Rows(0)("ProductCurrency").ToString.ToUpper = sCurr Then
                    _dCost = ds.Tables(0).Rows(0)("ProductUnitCost")
                Else
                    ' The logged-in user's workgroup row supplies the two GUIDs, first and second
                    ' columns, that the exchange-rate lookup needs.
                    dsLoggedInUser = OppProduct.GetResourceWorkgroup(New Guid(mCPCon.LoginUser.UserId))
                    If Not dsLoggedInUser Is Nothing Then
                        ' The rate converts from the product currency to sCurr. For example, a
                        ' unit cost of 50 at a rate of 1.2 gives _dCost = 60.
                        dExRate = OppProduct.FindExchangeRate(sBillingOfficeId, New Guid(mCPCon.LoginUser.UserId), Now, ds.Tables(0).Rows(0)("ProductCurrency").ToString, sCurr, CType(dsLoggedInUser.Tables(0).Rows(0)(0), Guid), CType(dsLoggedInUser.Tables(0).Rows(0)(1), Guid))
                        _dCost = dExRate * ds.Tables(0).Rows(0)("ProductUnitCost")
                    End If
                End If
            End If
            ' The default price is looked up in sCurr, so it needs no conversion.
            _dPrice = OppProduct.GetProductDefaultPrice(New Guid(Product.Id), sCurr)
            ' Writes mCPVars directly, because the Price property's setter stores nothing.
            mCPVars.SetProperty("Price", DbType.Decimal, _dPrice, "", "", False)
            OppProduct = Nothing
        Catch ex As Exception
            mCPE.CopyError(ex, True)
        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If Not dsLoggedInUser Is Nothing Then
                dsLoggedInUser.Dispose()
                dsLoggedInUser = Nothing
            End If
            mCPEx.CopyError(mCPE, False)
            mCPEx.WriteLogs(False)
            mCPE.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether the opportunity product record exists; an empty sId falls back to
    ''' OpportunityDetailId.
    ''' </summary>
    Friend Function Exists(Optional sId As String = "") As Boolean
        Dim mCPE As ApiException = mCPEx.Clone()
        mCPE.SetSource(New StackFrame())
        Dim bReturn As Boolean
        Try
            mCPE.SetLogs(CPLogLevelType.Trace, sId, "sId:")
            ' Trim guards against an id made only of spaces.
            If Trim(sId).Length = 0 Then
                sId = OpportunityDetailId
            End If
            ' An invalid id is recorded as error -7, but the lookup below still runs, and any
            ' exception from it gives False.
            If COMUtility.IsValidId(sId, False) = False Then
                mCPE.SetError(-7, "[sId]", True, "")
            End If

            Exists = Albezo.BusinessServices.Opportunity.OpportunityCommand.IsProductExists(New Guid(sId)).bReturn
            mCPE.SetLogs(CPLogLevelType.Debug, Exists, "")
        Catch ex As Exception
            Exists = False
            mCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPE, False)
            mCPE.WriteLogs(False)
            mCPE = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the action element's text to CPObjectAction. When nothing matches, error -987 is
    ''' recorded in a local clone and the function returns the default value of the enum.
    ''' </summary>
    Private Function ConvertAction(oSwitchSetting As Object, bisInputNumeric As Boolean) As CPObjectAction
        Dim oStackFrame As New StackFrame()
        Dim mCPE As ApiException = mCPEx.Clone()
        mCPE.SetSource(oStackFrame)
        oStackFrame = Nothing
        ' Numeric input accepts only the codes 1, 2, 3 and 9, for Add, Update, Delete and
        ' Retrieve.
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    ConvertAction = CPObjectAction.Add
                Case "2"
                    ConvertAction = CPObjectAction.Update
                Case "3"
                    ConvertAction = CPObjectAction.Delete
                Case "9"
                    ConvertAction = CPObjectAction.Retrieve
                Case Else
                    mCPE.SetError(-987, "", True, "")
            End Select
        Else
            ' Text input is matched case-insensitively against the enum member names.
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.Add.ToString.ToLower
                    ConvertAction = CPObjectAction.Add
                Case CPObjectAction.Update.ToString.ToLower
                    ConvertAction = CPObjectAction.Update
                Case CPObjectAction.Delete.ToString.ToLower
                    ConvertAction = CPObjectAction.Delete
                Case CPObjectAction.Retrieve.ToString.ToLower
                    'This is because the OPP Products do not support retrieve, they do retrieve when listing Opportunity Details
                    ConvertAction = CPObjectAction.Retrieve
                ' Any other text is rejected the same way as an unknown numeric code.
                Case Else
                    mCPE.SetError(-987, "", True, "")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Lists the product lines of one opportunity as a DataSet, with at most iRetRows rows passed
    ''' to the list. It returns Nothing on error.
    ''' </summary>
    Public Function GetList(ByVal sOpportunityId As String, Optional ByVal iRetRows As Short = -1) As DataSet
        Dim mCPE As ApiException = mCPEx.Clone()
        mCPE.SetSource(New StackFrame)
        mCPE.SetLogs(CPLogLevelType.Trace, iRetRows, "iRetRows:")
        Dim ds As New DataSet
        Dim objAdapter As New Csla.Data.ObjectAdapter
        Dim objList As Object = Nothing
        GetList = Nothing
        Try
            Dim nvList As NameValueLists.OpportunityProductsNameValueList =
            NameValueLists.OpportunityProductsNameValueList.GetList(COMUtility.String2Guid(sOpportunityId, False), iRetRows)

            ' Each projected field becomes a column of the DataTable that ObjectAdapter builds.
            objList = (From item In nvList
                       Select item.Value.DetailId,
                           item.Value.OpportunityId,
                           item.Value.OpportunityName,
                           item.Value.CustomerId,
                           item.Value.CustomerName,
                           item.Value.ProductId,
                           item.Value.ProductName,
                           item.Value.DetailDate,
                           item.Value.Price,
                           item.Value.Cost,
                           item.Value.Discount,
                           item.Value.Qty,
                           item.Value.Capital,
                           item.Value.Comments).ToList()

            ' The adapter builds the table from the properties of the anonymous rows.
            objAdapter.Fill(ds, objList)
            GetList = ds
        Catch ex As Exception
            GetList = Nothing
            mCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPE, False)
            mCPE.WriteLogs(False)
            mCPE = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns matching products as a DataSet with ProductId and ProductName columns, taken from
    ''' each key and value of the list.
    ''' </summary>
    Public Function GetProducts(Optional ByVal sSearchString As String = "") As DataSet
        Dim mCPE As ApiException = mCPEx.Clone()
        mCPE.SetSource(New StackFrame)
        Dim ds As New DataSet
        Dim objAdapter As New Csla.Data.ObjectAdapter
        Dim objList As Object = Nothing
        GetProducts = Nothing
        Try
            Dim nvList As NameValueLists.OpportunityProductsNameValueList = NameValueLists.OpportunityProductsNameValueList.GetProducts(sSearchString)

            ' Naming the fields fixes the column names in the resulting table.
            objList = (From item In nvList
                       Select ProductId = item.Key, ProductName = item.Value).ToList()
            objAdapter.Fill(ds, objList)
            GetProducts = ds
        Catch ex As Exception
            GetProducts = Nothing
            mCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPE, False)
            mCPE.WriteLogs(False)
            mCPE = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies an opportunityproduct XML fragment to this object. It returns 0 on success, -10 when
    ''' an update or delete names a missing record, and -9 for an invalid id or any exception. The
    ''' action is read before the id because id handling depends on it.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim mCPE As ApiException = mCPEx.Clone()
        Dim oStackFrame As New StackFrame()
        Dim objXMLDoc1 As New Xml.XmlDocument()
        Dim objXMLDoc2 As New Xml.XmlDocument()
        Dim ID As String = String.Empty
        SetPropertiesByXML = -9
        Try
            ' attach current stackframe to the local exception object
            mCPE.SetSource(oStackFrame)
            ' release the resource of stackframe
            oStackFrame = Nothing

            ' A wrapping root element is stripped, so the XPath queries below work on the product
            ' element itself.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", [String].Empty)
                sXML = sXML.Replace("</root>", [String].Empty)
            End If

            ' With no resolver, loading does not fetch any external resource that the XML refers
            ' to.
            objXMLDoc2.XmlResolver = Nothing
            objXMLDoc2.LoadXml(COMUtility.CleanXMLString(sXML))

            ' By default the current values are kept and the XML is layered on top; passing False
            ' resets the object first.
            If Not bNotInitialize Then
                initial()
            End If

            ' A missing action records error -941 but parsing goes on, and Action keeps its
            ' previous value.
            If Not objXMLDoc2.SelectSingleNode("//opportunityproduct/action") Is Nothing Then
                Dim sValue As String = String.Empty
                Dim IsInputNumeric As Boolean = True
                sValue = objXMLDoc2.SelectSingleNode("//opportunityproduct/action").InnerText
                ' Anything IsNumeric accepts is matched as a code, and everything else is matched
                ' as a name.
                If Not IsNumeric(sValue) Then IsInputNumeric = False
                Action = ConvertAction(sValue, IsInputNumeric)
            Else
                mCPE.SetError(-941, "", True, "")
            End If

            ' The id element is optional; when it is absent, OpportunityDetailId stays as it was.
            If Not objXMLDoc2.SelectSingleNode("//opportunitydetailid") Is Nothing Then
                ID = objXMLDoc2.SelectSingleNode("//opportunitydetailid").InnerText
                ' A blank id on an update or delete falls back to the id already set on the
                ' object.
                If Trim(ID).Length = 0 Then
                    'If available use the value set by the developer
                    If Action = CPObjectAction.Update OrElse Action = CPObjectAction.Delete Then
                        ID = OpportunityDetailId
                    End If
                End If
                If ID.Length > 0 Then
                    If COMUtility.IsValidId(ID, True) Then
                        If Action = CPObjectAction.Update OrElse Action = CPObjectAction.Delete Then
                            ' An update or delete must target an existing record. Returning here
                            ' still runs Finally, so the error reaches mCPEx.
                            If Not Exists(ID) Then
                                mCPE.SetError(-10, "Invalid sOpportunityDetailId.", False, "")
                                Return -10
                            End If
                        End If
                        Me.OpportunityDetailId = ID
                    Else
                        ' An id that is present but malformed stops processing before any other
                        ' field is applied.
                        mCPE.SetError(-9, "Invalid OpportunityDetailId.", True, "")
                        Return -9
                    End If
                End If
            End If

            ' The remaining child elements are applied to the properties by the base class.
            xmlNodeToEntity(objXMLDoc2.SelectSingleNode("//opportunityproduct"), False)

            ' A missing calculationbase element resets the base to AdjustedPrice rather than
            ' keeping the current one.
            If objXMLDoc2.SelectSingleNode("//opportunityproduct/calculationbase") Is Nothing Then
                CalculationBase = ProductCalculationBaseEnum.AdjustedPrice
            Else
                If objXMLDoc2.SelectSingleNode("//opportunityproduct/calculationbase").InnerText.Length > 0 Then
                    ' The name is parsed ignoring case. An unknown name throws, and the function
                    ' then returns -9.
                    CalculationBase = CType([Enum].Parse(GetType(ProductCalculationBaseEnum), objXMLDoc2.SelectSingleNode("//opportunityproduct/calculationbase").InnerText, True), ProductCalculationBaseEnum)
                Else
                    CalculationBase = ProductCalculationBaseEnum.AdjustedPrice
                End If
            End If
            ' The element only has to be present, even if empty, to count as caller input, which
            ' protects the value from defaulting in ValidateMe.
            If Not objXMLDoc2.SelectSingleNode("//opportunityproduct/adjustedprice") Is Nothing Then
                _bAdjustedPriceInput = True
            End If
            If Not objXMLDoc2.SelectSingleNode("//opportunityproduct/cost") Is Nothing Then
                _bCostInput = True
            End If
            ' Makes sure an update or delete carries an id when the property was left empty.
            If Action = CPObjectAction.Update OrElse Action = CPObjectAction.Delete Then
                If Len(OpportunityDetailId) = 0 Then
                    OpportunityDetailId = ID
                End If
            End If

            ' Reached only when no exception occurred; errors recorded without an exception still
            ' end in 0.
            SetPropertiesByXML = 0
        Catch ex As Exception
            mCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCPE, False)
            mCPEx.WriteLogs(False)
            mCPE.Dispose()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' After deserialization, replaces missing signatures, comments and detail id with empty
    ''' values, because later code uses them without checking for Nothing.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()>
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        If _CreatedBy Is Nothing Then
            _CreatedBy = New Signature()
        End If
        If _UpdatedBy Is Nothing Then
            _UpdatedBy = New Signature()
        End If
        If Me.Comments Is Nothing Then
            Me.Comments = String.Empty
        End If
        If Me.OpportunityDetailId Is Nothing Then
            Me.OpportunityDetailId = String.Empty
        End If
    End Sub
#End Region
End Class
