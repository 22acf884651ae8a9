' Exposes engagement fixed fees to COM callers as an API entity whose properties read and write
' named slots in the inherited mCPVars store, with field metadata registered by initial through
' setMetadataFields. Add, Update and Delete lock the parent engagement through ApiEngagement, load
' that engagement's whole fixed-fee list from the business layer, change one item
' (PopulateFixedFees copies this object's values onto it), save the list and unlock in Finally.
' GetById fills the properties from a name-value list lookup, and SetPropertiesByXML fills them
' from an XML fragment, also setting _Action and the metadata-check mode that validateMe reads.
' Each method works on a clone of mCPEx and copies its errors back into mCPEx, so callers read the
' outcome from both the integer result and CPException.
Option Explicit On
Option Strict On

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

''' <summary>
''' AutoDual exposes the public members to COM through a dual interface. The GUID here is repeated
''' as text in ClassId below, so the two must be changed together.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
<System.Runtime.InteropServices.Guid("4BC3D76B-0A9F-460a-8B83-508D24FDE7A7")> _
Public Class ApiEngFixedFee
    Inherits APIEntityBase
    Implements IEngFixedFeeBase
    ''' <summary>
    ''' Same GUID as the Guid attribute on the class, held as a string for use inside the assembly.
    ''' </summary>
    Friend Const ClassId As String = "4BC3D76B-0A9F-460a-8B83-508D24FDE7A7"

#Region " IEngFixedFeeBase article "
    ''' <summary>
    ''' Returned by Entity. The metadata validation further down passes CPEntity.EngFixedFee
    ''' directly rather than reading this constant.
    ''' </summary>
    Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = CPEntity.EngFixedFee
    Private Const _mVersion As String = "15.00"
    Private Const _ExternalClient As Boolean = True
    ''' <summary>
    ''' Kept in a plain field rather than in mCPVars, so it is not part of the metadata store. Add
    ''' replaces it with a signature for the connected user when it is Nothing or its ActionPerson
    ''' id is not valid.
    ''' </summary>
    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements IEngFixedFeeBase.CreatedBy
        Get
            Return Me._CreatedBy
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Signature)
            Me._CreatedBy = value
        End Set
    End Property

    Private _Deleted As Boolean
    Public Property Deleted() As Boolean Implements IEngFixedFeeBase.Deleted
        Get
            Return Me._Deleted
        End Get
        Set(value As Boolean)
            Me._Deleted = value
        End Set
    End Property

    Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements IEngFixedFeeBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion() As String Implements IEngFixedFeeBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    ''' <summary>
    ''' Like _CreatedBy, a plain field outside mCPVars; Update replaces it with the connected user's
    ''' signature when it is Nothing or has no valid person id.
    ''' </summary>
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements IEngFixedFeeBase.UpdatedBy
        Get
            Return Me._UpdatedBy
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Signature)
            Me._UpdatedBy = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Set to True only by GetById, when the loaded row carries a revenue-recognized amount. Delete
    ''' reads it on a freshly loaded copy to refuse removing a fee with recognized revenue; it is
    ''' never reset to False by initial.
    ''' </summary>
    Friend _RevenueRecognized As Boolean
    ''' <summary>
    ''' Set by SetPropertiesByXML from the action element and cleared to Unknown by getFixedFeeId.
    ''' It decides how a blank or existing fixedfeeid is handled in SetPropertiesByXML and is
    ''' separate from the inherited mAction, which Add, Update and Delete set for themselves.
    ''' </summary>
    Friend _Action As Albezo.Base.BusinessBase.CPObjectAction

#Region " IEngFixedFee article "
    ''' <summary>
    ''' Identity-typed properties are stored in mCPVars without a DbType. initial puts a fresh
    ''' Identity in each one, and Add overwrites Customer.Id with the customer found for the
    ''' engagement, so a caller-supplied customer is not used on Add.
    ''' </summary>
    Public Property Customer() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.Customer
        Get
            Return (CType(mCPVars.GetProperty("Customer"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", value)
        End Set
    End Property

    ''' <summary>
    ''' Engagement.Id drives locking and list loading in Add and Update; it must hold GUID text,
    ''' since New Guid is called on it and a malformed value throws into the Catch block.
    ''' </summary>
    Public Property Engagement() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.Engagement
        Get
            Return (CType(mCPVars.GetProperty("Engagement"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Engagement", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the record's GUID as text. Add assigns it only after a successful save; Delete, Exists
    ''' and GetById fall back to it when called with a blank id, and Update and PopulateFixedFees
    ''' use it to find the item in the engagement's list.
    ''' </summary>
    Public Property FixedFeeId() As String Implements IEngFixedFee.FixedFeeId
        Get
            Return CStr(mCPVars.GetProperty("FixedFeeId"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("FixedFeeId", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(FixedFeeId)
        End Get
    End Property

    ''' <summary>
    ''' Copied onto the business entity on save. Delete checks it on a freshly loaded copy, and
    ''' PopulateFixedFees checks the stored entity's own flag on Update.
    ''' </summary>
    Public Property Billed() As Boolean Implements IEngFixedFee.Billed
        Get
            Return CBool(mCPVars.GetProperty("Billed"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Billed", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' validateMe requires a value strictly between -1E14 and 1E14. PopulateFixedFees skips copying
    ''' when it equals Decimal.MinValue, and Update may replace it with the scheduled items total
    ''' through isAmountBalanced before validation runs.
    ''' </summary>
    Public Property BillingAmount() As Decimal Implements IEngFixedFee.BillingAmount
        Get
            Return CDec(mCPVars.GetProperty("BillingAmount"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("BillingAmount", DbType.Decimal, value)
        End Set
    End Property

    ''' <summary>
    ''' Date.MinValue is treated as not supplied: PopulateFixedFees leaves the entity's date
    ''' unchanged, and GetById does not assign it when the stored date equals that value.
    ''' </summary>
    Public Property BillingDate() As DateTime Implements IEngFixedFee.BillingDate
        Get
            Return CDate((mCPVars.GetProperty("BillingDate")))
        End Get
        Set(value As DateTime)
            mCPVars.SetProperty("BillingDate", DbType.DateTime, value)
        End Set
    End Property

    ''' <summary>
    ''' Required: validateMe records a required-field error when this is blank after trimming,
    ''' including when it was never set.
    ''' </summary>
    Public Property Deliverable() As String Implements IEngFixedFee.Deliverable
        Get
            Return CStr(mCPVars.GetProperty("Deliverable"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("Deliverable", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' GUID text of a parent fixed fee. PopulateFixedFees leaves the entity's parent untouched when
    ''' this is empty, and gates non-empty values on Update by whether the item has schedule items.
    ''' </summary>
    Public Property ParentFixedFeeId() As String Implements IEngFixedFee.ParentFixedFeeId
        Get
            Return CStr(mCPVars.GetProperty("ParentFixedFeeId"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("ParentFixedFeeId", DbType.String, value)
        End Set
    End Property

    Public Property Prepaid() As Boolean Implements IEngFixedFee.Prepaid
        Get
            Return CBool(mCPVars.GetProperty("Prepaid"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("Prepaid", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered in setMetadataFields under the name FixedFeeId, though it is a separate mCPVars
    ''' key from the FixedFeeId property.
    ''' </summary>
    Public Property UserDefinedFixedFeeId() As String Implements IEngFixedFee.UserDefinedFixedFeeId
        Get
            Return CStr(mCPVars.GetProperty("UserDefinedFixedFeeId"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("UserDefinedFixedFeeId", DbType.String, value)
        End Set
    End Property

    Public Property WorkCode() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.WorkCode
        Get
            Return (CType(mCPVars.GetProperty("WorkCode"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkCode", value)
        End Set
    End Property

    Public Property WorkCodeCategory() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.WorkCodeCategory
        Get
            Return (CType(mCPVars.GetProperty("WorkCodeCategory"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkCodeCategory", value)
        End Set
    End Property

    Public Property WorkLocation() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.WorkLocation
        Get
            Return (CType(mCPVars.GetProperty("WorkLocation"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkLocation", value)
        End Set
    End Property

    Public Property WorkLocationGroup() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.WorkLocationGroup
        Get
            Return (CType(mCPVars.GetProperty("WorkLocationGroup"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkLocationGroup", value)
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetById. PopulateFixedFees does not copy this or the other GL and revenue fields
    ''' below (descriptions, PPC, RevAdj, RevMethod, RevRec, RevTent, RRUpdate), so Add and Update
    ''' do not send them to the business entity.
    ''' </summary>
    Public Property CRGL() As String Implements IEngFixedFee.CRGL
        Get
            Return CStr(mCPVars.GetProperty("CRGL"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("CRGL", DbType.String, value)
        End Set
    End Property

    Public Property CRGLDescription() As String Implements IEngFixedFee.CRGLDescription
        Get
            Return CStr(mCPVars.GetProperty("CRGLDescription"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("CRGLDescription", DbType.String, value)
        End Set
    End Property

    Public Property DRGL() As String Implements IEngFixedFee.DRGL
        Get
            Return CStr(mCPVars.GetProperty("DRGL"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("DRGL", DbType.String, value)
        End Set
    End Property

    Public Property DRGLDescription() As String Implements IEngFixedFee.DRGLDescription
        Get
            Return CStr(mCPVars.GetProperty("DRGLDescription"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("DRGLDescription", DbType.String, value)
        End Set
    End Property

    Public Property PPC() As Decimal Implements IEngFixedFee.PPC
        Get
            Return CDec(mCPVars.GetProperty("PPC"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("PPC", DbType.Decimal, value)
        End Set
    End Property

    Public Property RevAdj() As Decimal Implements IEngFixedFee.RevAdj
        Get
            Return CDec(mCPVars.GetProperty("RevAdj"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("RevAdj", DbType.Decimal, value)
        End Set
    End Property

    ''' <summary>
    ''' Integer code for the revenue method; GetById copies it only when the stored value is
    ''' present, otherwise the previous value stays.
    ''' </summary>
    Public Property RevMethod() As Integer Implements IEngFixedFee.RevMethod
        Get
            Return CInt(mCPVars.GetProperty("RevMethod"))
        End Get
        Set(value As Integer)
            mCPVars.SetProperty("RevMethod", DbType.Int32, value)
        End Set
    End Property

    Public Property RevMethDescription() As String Implements IEngFixedFee.RevMethDescription
        Get
            Return CStr(mCPVars.GetProperty("RevMethDescription"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("RevMethDescription", DbType.String, value)
        End Set
    End Property

    ''' <summary>
    ''' GetById copies this only when the stored value is present, and in that case also sets
    ''' _RevenueRecognized, even for an amount of zero.
    ''' </summary>
    Public Property RevRec() As Decimal Implements IEngFixedFee.RevRec
        Get
            Return CDec(mCPVars.GetProperty("RevRec"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("RevRec", DbType.Decimal, value)
        End Set
    End Property

    Public Property RevTent() As Decimal Implements IEngFixedFee.RevTent
        Get
            Return CDec(mCPVars.GetProperty("RevTent"))
        End Get
        Set(value As Decimal)
            mCPVars.SetProperty("RevTent", DbType.Decimal, value)
        End Set
    End Property

    Public Property RRUpdate() As Boolean Implements IEngFixedFee.RRUpdate
        Get
            Return CBool(mCPVars.GetProperty("RRUpdate"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("RRUpdate", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Applied to the entity only when the entity's DoNotInvoice is False; otherwise
    ''' PopulateFixedFees drops it with a warning.
    ''' </summary>
    Public Property InvoiceWhenTaskCompleted() As Boolean Implements IEngFixedFee.InvoiceWhenTaskCompleted
        Get
            Return CBool(mCPVars.GetProperty("InvoiceWhenTaskCompleted"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("InvoiceWhenTaskCompleted", DbType.Boolean, value)
        End Set
    End Property

    ''' <summary>
    ''' Sent as a nullable GUID field, and only when its Id is non-empty and the entity's
    ''' DoNotInvoice is False. GetById builds it with the GLA code as its name.
    ''' </summary>
    Public Property InvoiceGLAId() As Albezo.CommonServices.DataTypes.Identity Implements IEngFixedFee.InvoiceGLAId
        Get
            Return (CType(mCPVars.GetProperty("InvoiceGLAId"), Albezo.CommonServices.DataTypes.Identity))
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("InvoiceGLAId", value)
        End Set
    End Property

    ''' <summary>
    ''' Copied to the entity only on Add. On Update the stored value is kept and decides whether
    ''' InvoiceWhenTaskCompleted and InvoiceGLAId are applied.
    ''' </summary>
    Public Property DoNotInvoice() As Boolean Implements IEngFixedFee.DoNotInvoice
        Get
            Return CBool(mCPVars.GetProperty("DoNotInvoice"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("DoNotInvoice", DbType.Boolean, value)
        End Set
    End Property

    Public Property AllowTaskLink() As Boolean Implements IEngFixedFee.AllowTaskLink
        Get
            Return CBool(mCPVars.GetProperty("AllowTaskLink"))
        End Get
        Set(value As Boolean)
            mCPVars.SetProperty("AllowTaskLink", DbType.Boolean, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Resets the object: the base reset runs first, then field metadata is registered before any
    ''' property is written, and each Identity property gets an empty Identity.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        ' Tags mCPEx with this method's stack frame; every method here does the same on its own
        ' clone so logged errors name their source.
        Me.mCPEx.SetSource(New StackFrame())

        Me.setMetadataFields()

        ' GetById assigns .Id and .Name on the existing work-location and work-code objects, and
        ' PopulateFixedFees reads .Id on all of them, so none may be Nothing after a reset.
        Me.Customer = New Identity()
        Me.Engagement = New Identity()
        Me.WorkCode = New Identity()
        Me.WorkCodeCategory = New Identity()
        Me.WorkLocation = New Identity()
        Me.WorkLocationGroup = New Identity()
        Me.InvoiceGLAId = New Identity()
    End Sub

    ''' <summary>
    ''' Registers each property key in mCPVars with the name passed as the second argument and, for
    ''' some keys, a lower-case alias and a DbType in the third and fourth arguments. The
    ''' Identity-typed keys use DbType.Object.
    ''' </summary>
    Private Sub setMetadataFields()

        With Me.mCPVars
            'Set nullable column to its full name if any not nullable on DB
            .SetMetadata("BillingAmount", "FFBillingAmount", "billingamount", DbType.Decimal)
            .SetMetadata("BillingDate", "FFBillingDate", "billingdate", DbType.DateTime)
            .SetMetadata("Deliverable", "FFDeliverable")
            .SetMetadata("WorkCodeCategory", "FFWorkCat", "workcodecategory", DbType.Object)
            .SetMetadata("WorkCode", "FFWorkCode", "workcode", DbType.Object)
            .SetMetadata("WorkLocation", "FFWorkLoc", "worklocation", DbType.Object)
            .SetMetadata("WorkLocationGroup", "FFWorkGrp", "worklocationgroup", DbType.Object)
            ' UserDefinedFixedFeeId and FixedFeeId are both registered under the name FixedFeeId,
            ' while staying distinct keys for GetProperty and SetProperty.
            .SetMetadata("UserDefinedFixedFeeId", "FixedFeeId")
            ' ParentFixedFeeId, CRGL, DRGL, PPC, Prepaid, RevAdj and RevMethod are registered with
            ' an empty second argument.
            .SetMetadata("ParentFixedFeeId", String.Empty)
            .SetMetadata("CRGL", String.Empty)
            .SetMetadata("DRGL", String.Empty)
            .SetMetadata("PPC", String.Empty, "ppc", DbType.Decimal)
            .SetMetadata("Prepaid", String.Empty)
            .SetMetadata("RevAdj", String.Empty, "revadj", DbType.Decimal)
            .SetMetadata("RevMethod", String.Empty, "revmethod", DbType.Int32)
            .SetMetadata("Customer", "Customer")
            .SetMetadata("Engagement", "Engagement")
            .SetMetadata("FixedFeeId", "FixedFeeId")
            .SetMetadata("Billed", "Billed")
            .SetMetadata("CRGLDescription", "CRGLDescription")
            .SetMetadata("DRGLDescription", "DRGLDescription")
            .SetMetadata("RevMethDescription", "RevMethDescription")
            .SetMetadata("RevRec", "RevRec", "revrec", DbType.Decimal)
            .SetMetadata("RevTent", "RevTent", "revtent", DbType.Decimal)
            .SetMetadata("RRUpdate", "RRUpdate")
            .SetMetadata("InvoiceGLAId", "FFInvoiceGLAId", "invoiceglaid", DbType.Object)
            .SetMetadata("InvoiceWhenTaskCompleted", "FFInvWhenTaskCompleted", "invoicewhentaskcompleted", DbType.Boolean)
            .SetMetadata("DoNotInvoice", "FFDoNotInvoice", "donotinvoice", DbType.Boolean)
            .SetMetadata("AllowTaskLink", "FFAllowTaskLink", "allowtasklink", DbType.Boolean)
        End With
    End Sub

    ''' <summary>
    ''' Runs the required-field and range checks, then metadata validation unless the mode is
    ''' ByPass. The result is False only when the Catch block runs; field failures are recorded as
    ''' errors on the local clone and written to the log in Finally. Add and Update turn a False
    ''' result into error -14.
    ''' </summary>
    Friend Function validateMe() As Boolean
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            ' FF_Deliverable
            If Trim(Me.Deliverable).Length = 0 Then 'Required field
                oEx.SetError(-802, String.Empty)
            End If

            ' FF_BillingAmount
            If (System.Convert.ToDouble(Me.BillingAmount) <= -1.0E+14 Or System.Convert.ToDouble(Me.BillingAmount) >= 1.0E+14) Then 'OOR required field
                oEx.SetError(-284, String.Empty)
            End If

            ' Metadata validation is skipped only for ByPass; SkipLookup and NoCheck both run
            ' validateMetadata, which passes the mode on to ApiMetadata.Validate.
            If (Me.BypassMetadataCheck <> CPMetadataCheck.ByPass) Then
                ' validateMetadata returns the empty list it creates when the action is neither
                ' Add nor Update, so Delete and other actions add no failures here.
                Dim oLogs As CPLogs = Me.validateMetadata()
                If oLogs.Count > 0 Then
                    Dim I As Short

                    ' Each failed-field log is copied onto the clone, then one summary error
                    ' carries the count; three failed logs give the message "3 items failed.".
                    For I = 0 To CShort(oLogs.Count - 1)
                        oEx.AddLog(oLogs.Item(I))
                    Next I

                    'x items failed.
                    oEx.SetError(-89, CStr(oLogs.Count()) & " items failed.")
                End If
            End If

            Return True
        Catch ex As Exception
            ' Assigning the function name and leaving still runs Finally, so the error copied from
            ' the exception is written to the log.
            validateMe = False
            oEx.CopyError(ex, True)
            Exit Function
        Finally
            'write the log if any error
            If oEx.HasError Then oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chooses what to validate against by mAction. On Add the current values are validated alone;
    ''' on Update a second ApiEngFixedFee loads the stored record so ApiMetadata.Validate can
    ''' compare the current mCPVars with the stored ones. Any other action returns the empty list.
    ''' </summary>
    Private Function validateMetadata() As CPLogs
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Dim returnLogs As CPLogs = New CPLogs()

        Dim mCPEngFixedFee As ApiEngFixedFee
        Dim oMD As ApiMetadata = New ApiMetadata()
        oMD.CPConnection = mCPCon

        Dim iRet As Integer

        Try
            If (mAction = CPObjectAction.Add) Then
                returnLogs = oMD.Validate(CPEntity.EngFixedFee, mCPVars, Me.BypassMetadataCheck, mAction)
            ElseIf (mAction = CPObjectAction.Update) Then
                ' A separate instance is used so loading the stored record does not overwrite this
                ' object's pending values.
                mCPEngFixedFee = New ApiEngFixedFee
                mCPEngFixedFee.CPConnection = mCPCon
                ' GetById returns 0 only when a row was found; any other code leaves returnLogs
                ' empty and records the load failure, which Finally copies into mCPEx.
                iRet = mCPEngFixedFee.GetById(Me.FixedFeeId)
                If iRet = 0 Then
                    returnLogs = oMD.Validate(CPEntity.EngFixedFee, mCPVars, Me.BypassMetadataCheck, mAction, Me.FixedFeeId, mCPEngFixedFee.mCPVars)
                Else
                    oEx.SetLogs(CPLogLevelType.Error, "Retrieve existing object failed.")
                    oEx.CopyError(mCPEngFixedFee.CPException)
                End If
            End If

            ' iRet defaults to 0, so the Add path passes this test; only a failed load on Update
            ' skips the summary logs.
            If iRet = 0 AndAlso returnLogs IsNot Nothing Then
                Dim iTotalFailed As Integer = returnLogs.Count
                If iTotalFailed = 0 Then
                    oEx.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.")
                Else
                    ' The failures are logged at Info level with their count, and the individual
                    ' logs appended after it; they become errors only in validateMe.
                    oEx.SetLogs(CPLogLevelType.Info, CStr(iTotalFailed), "Total not valid fields:")
                    oEx.Logs.Append(returnLogs)
                End If
            End If

        Catch ex As Exception
            oEx.CopyError(ex)
        Finally
            mCPEngFixedFee = Nothing

            oMD = Nothing

            'copy error from internal to external
            If oEx.HasError Then mCPEx.CopyError(oEx, True)
            oEx.WriteLogs()
            oEx = Nothing
        End Try

        Return returnLogs
    End Function

    ''' <summary>
    ''' Asks the business layer whether any task is linked to the given fixed fee. New Guid throws
    ''' for text that is not a GUID, which sends control to the Catch block and an answer of True,
    ''' so Delete then refuses.
    ''' </summary>
    Private Function checkTask(ByVal sFixedFeeId As String) As Boolean
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            ' Every business-layer call in this class is preceded by InitializeGlobalContext and
            ' validateConnection.
            Me.InitializeGlobalContext()
            Me.validateConnection()

            Return Albezo.BusinessServices.Engagement.CheckCommand.CheckTaskByFixedFeeId(New Guid(sFixedFeeId)).Found
        Catch ex As Exception
            'assumed task exist if error.
            checkTask = True
            oEx.CopyError(ex)
        Finally
            If oEx.HasError Then mCPEx.CopyError(oEx, True)
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares a proposed billing amount with the items total the business layer reports for the
    ''' fee. Equal amounts, or a fee without schedule items, return True. When schedule items exist
    ''' and the amounts differ, BillingAmount is overwritten with the items total and the function
    ''' falls out without a Return, giving False.
    ''' </summary>
    Private Function isAmountBalanced(ByVal sFixedFeeId As String, ByVal dNewBillingAmount As Decimal) As Boolean
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        Try
            Me.InitializeGlobalContext()
            Me.validateConnection()

            Dim dFixedFeeItemsAmount As Decimal
            Dim bFixedFeeHasScheduledItem As Boolean

            ' Both totals come from one business-layer call keyed by the fee's GUID; the nested
            ' With reads them from FixedFeeEntityTotals.
            With Albezo.BusinessServices.Engagement.CheckCommand.GetEngagementFixedFeeTotals(New Guid(sFixedFeeId))
                With .FixedFeeEntityTotals
                    dFixedFeeItemsAmount = .ItemsAmount
                    bFixedFeeHasScheduledItem = .HasScheduleItems
                End With
            End With

            ' Worked example: a proposed 500 against items totalling 450 with schedule items
            ' present sets BillingAmount to 450 and returns False, so Update records a warning;
            ' the same 500 with no schedule items returns True and keeps 500.
            If dNewBillingAmount = dFixedFeeItemsAmount Then 'the same
                Return True
            ElseIf bFixedFeeHasScheduledItem Then 'has scheduled item
                Me.BillingAmount = dFixedFeeItemsAmount
            Else
                Return True
            End If

        Catch ex As Exception
            'do not validate
            isAmountBalanced = False
            oEx.CopyError(ex)
        Finally
            If oEx.HasError Then mCPEx.CopyError(oEx, True)
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns an action given as text into CPObjectAction, accepting either the enum's numeric value
    ''' as text or its name in any letter case. Unmatched input records error -845 on a local clone.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.BusinessBase.CPObjectAction
        Dim oFrame As StackFrame = New StackFrame()
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(oFrame)
        oFrame = Nothing

        If bisInputNumeric Then
            ' Numeric input is compared as text against each enum value converted with CStr, so
            ' only exact numeric text matches, with no leading zeros or spaces.
            Select Case CStr(oSwitchSetting)
                Case CStr(CPObjectAction.Add) : Return CPObjectAction.Add
                Case CStr(CPObjectAction.Update) : Return CPObjectAction.Update
                Case CStr(CPObjectAction.Delete) : Return CPObjectAction.Delete
                Case CStr(CPObjectAction.Void) : Return CPObjectAction.Void
                Case Else : oEx.SetError(-845, "[Engagement Fixed Fees].")
            End Select
        Else
            ' Both sides are lowered, so "UPDATE", "Update" and "update" all give Update.
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.Add.ToString.ToLower : Return CPObjectAction.Add
                Case CPObjectAction.Update.ToString.ToLower : Return CPObjectAction.Update
                Case CPObjectAction.Delete.ToString.ToLower : Return CPObjectAction.Delete
                Case CPObjectAction.Void.ToString.ToLower : Return CPObjectAction.Void
                Case Else : oEx.SetError(-845, "[Engagement Fixed Fees].")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Fills this object from one XML fragment: an outer root wrapper is removed, action is parsed
    ''' first because it governs how fixedfeeid is treated, then every element goes through
    ''' xmlNodeToEntity, and finally the metadata-check mode is read. Returns 0 on success, -10 when
    ''' an Update or Delete id does not exist, and -9 for an invalid id or any exception.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim oEx As ApiException = mCPEx.Clone()
        Dim oFrame As StackFrame = New StackFrame()

        Dim oXML As XElement
        Dim sFixedFeeId As String = String.Empty
        ' -9 is the result for every path that does not reach the end of the Try block, including
        ' exceptions.
        SetPropertiesByXML = -9

        Try
            oEx.SetSource(oFrame)
            oFrame = Nothing

            ' Removes literal root tags only when "/root" appears after position 0; the remaining
            ' text must be a single element for XElement.Parse, and its child elements are what
            ' the lookups below read.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            oXML = XElement.Parse(COMUtility.CleanXMLString(sXML))
            ' bNotInitialize defaults to True, so existing values are kept; passing False resets
            ' the object through initial before the XML is applied.
            If Not bNotInitialize Then Me.initial()

            'Action
            If oXML.Element("action") IsNot Nothing Then
                Dim sAction As String = String.Empty
                Dim isNum As Boolean = True

                sAction = oXML.Element("action").Value
                ' IsNumeric chooses between numeric-text and name matching in ConvertAction.
                If Not IsNumeric(sAction) Then isNum = False
                Me._Action = Me.ConvertAction(sAction, isNum)
            End If

            'FixedFeeID
            If oXML.Element("fixedfeeid") IsNot Nothing Then
                sFixedFeeId = oXML.Element("fixedfeeid").Value

                ' A blank fixedfeeid on Update or Delete falls back to the id already on this
                ' object; on other actions a blank id is left blank and not applied.
                If Trim(sFixedFeeId).Length = 0 Then
                    If Me._Action = CPObjectAction.Update OrElse Me._Action = CPObjectAction.Delete Then 'Update/Delete: ok for blank to use
                        If Me.FixedFeeId IsNot Nothing Then sFixedFeeId = Me.FixedFeeId
                    End If
                End If

                If sFixedFeeId.Length > 0 Then
                    ' Format is checked before existence, so a malformed id gives -9 without any
                    ' database call.
                    If COMUtility.IsValidId(sFixedFeeId) Then
                        If Me._Action = CPObjectAction.Update OrElse Me._Action = CPObjectAction.Delete Then 'Update/Delete
                            ' Exists counts only non-deleted rows. An id that does not meet this
                            ' condition is rejected here with -10.
                            If Not Me.Exists(sFixedFeeId) Then
                                oEx.SetError(-10, "Invalid FixedFeeId.", False) 'Invalid FixedFeeId
                                SetPropertiesByXML = -10
                                Exit Function
                            End If
                        End If
                        ' The validated id is stored before xmlNodeToEntity runs, so a later
                        ' fixedfeeid element processed there sees the same value.
                        Me.FixedFeeId = sFixedFeeId
                    Else
                        oEx.SetError(-9, "Invalid FixedFeeId.", False) 'Invalid FixedFeeId
                        SetPropertiesByXML = -9
                        Exit Function
                    End If
                End If
            End If

            'convert to xmlnode for CPVar
            Dim oXMLDoc As New System.Xml.XmlDocument
            Dim oXMLNode As System.Xml.XmlNode

            ' xmlNodeToEntity takes a System.Xml node, so the LINQ element is read back through an
            ' XmlDocument into an XmlNode.
            oXMLNode = oXMLDoc.ReadNode(oXML.CreateReader)
            Me.xmlNodeToEntity(oXMLNode, False)

            'byPassMetadatacheck
            If oXML.Element("bypassmetadatacheck") IsNot Nothing Then
                Dim sBypassMetadataCheck As String = String.Empty
                Dim isNum As Boolean = True

                sBypassMetadataCheck = oXML.Element("bypassmetadatacheck").Value
                If Not IsNumeric(sBypassMetadataCheck) Then isNum = False
                ' The mode is set on every call; a missing element resets it to NoCheck, so a
                ' value from an earlier call does not carry over.
                Me.BypassMetadataCheck = Me.BypassMetadataCheckConvert(sBypassMetadataCheck, isNum)
            Else
                Me.BypassMetadataCheck = CPMetadataCheck.NoCheck
            End If

            If Me._Action = CPObjectAction.Update OrElse Me._Action = CPObjectAction.Delete Then 'Update/Delete
                ' If the element mapping left FixedFeeId empty, the id resolved earlier is
                ' restored for Update and Delete.
                If Len(Me.FixedFeeId) = 0 Then Me.FixedFeeId = sFixedFeeId
            End If

            SetPropertiesByXML = 0
        Catch ex As Exception
            oEx.CopyError(ex, True)
            Exit Function
        Finally
            ' Errors are copied to mCPEx on every path here, including success, and mCPEx writes
            ' its logs before returning.
            mCPEx.CopyError(oEx) 'Copy error
            mCPEx.WriteLogs()
            oEx.Dispose()

            oXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a fixed fee's id on an engagement from its user-defined id, deliverable, amount and
    ''' date through the business layer. Returns the GUID text, or an empty string with an error
    ''' when the lookup fails.
    ''' </summary>
    Friend Function getFixedFeeId(ByVal sEngagementId As String, ByVal sUserDefinedId As String, ByVal sDeliverable As String, ByVal dBillingAmount As Decimal, _
                                  ByVal dtBillngDate As Date) As String
        Dim oFrame As New StackFrame()
        Dim oEx As ApiException = mCPEx.Clone()
        Dim oDS As New DataSet
        Dim res As String = String.Empty

        Try
            oEx.SetSource(oFrame)
            oFrame = Nothing
            ' Clears any action left by SetPropertiesByXML, which decides how a blank fixedfeeid
            ' is treated there.
            Me._Action = CPObjectAction.Unknown
            'log parameter value
            oEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId: ")
            oEx.SetLogs(CPLogLevelType.Debug, sUserDefinedId, "sUserDefinedId: ")
            oEx.SetLogs(CPLogLevelType.Debug, sDeliverable, "sDeliverable: ")
            oEx.SetLogs(CPLogLevelType.Debug, CStr(dBillingAmount), "dBillingAmount: ")
            oEx.SetLogs(CPLogLevelType.Debug, CStr(dtBillngDate), "dtBillngDate: ")

            ' An empty engagement id returns an empty result with error -7 before any connection
            ' work.
            If Len(sEngagementId) = 0 OrElse (Len(sUserDefinedId) = 0 AndAlso Len(sDeliverable) = 0 AndAlso Len(dBillingAmount) = 0 AndAlso Len(dtBillngDate) = 0) Then
                oEx.SetError(-7, String.Empty, False) ' required parameter
                Return res
            Else
                Me.InitializeGlobalContext()
                Me.validateConnection()
                ' New Guid throws for engagement text that is not a GUID, which the Catch block
                ' turns into an empty result.
                res = Albezo.BusinessServices.Engagement.CheckCommand.GetFixedFeeId(New Guid(sEngagementId), sUserDefinedId, sDeliverable, dBillingAmount, dtBillngDate).ReturnString
                ' The business layer answers with either an id or a code string; "-10" and "-11"
                ' become errors of the same number, and any other non-id answer becomes -7, each
                ' with an empty result.
                If Not COMUtility.IsValidId(res) Then
                    If res = "-10" Then
                        res = ""
                        oEx.SetError(-10, "The engagement fixed fee cannot be found.", False)  'Object does not exist
                    ElseIf res = "-11" Then
                        res = ""
                        oEx.SetError(-11, String.Empty, False) 'Duplication
                    Else
                        res = ""
                        oEx.SetError(-7, String.Empty, False) ' required parameter
                    End If
                End If
            End If


        Catch ex As Exception
            res = ""
            oEx.CopyError(ex)
        Finally
            mCPEx.CopyError(oEx) 'Copy error

            mCPEx.WriteLogs()
            oEx = Nothing
            If oDS IsNot Nothing Then oDS = Nothing

        End Try
        Return res
    End Function

    ''' <summary>
    ''' Converts a metadata-check setting given as numeric text or as a name. ByPass is matched by
    ''' the literal "bypass" and SkipLookup by its lowered enum name; anything else, including
    ''' NoCheck itself, yields NoCheck, so an unrecognised value leaves validateMe running metadata
    ''' validation.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CStr(CPMetadataCheck.ByPass) : Return CPMetadataCheck.ByPass
                Case CStr(CPMetadataCheck.SkipLookup) : Return CPMetadataCheck.SkipLookup
                Case Else : Return CPMetadataCheck.NoCheck
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case "bypass" : Return CPMetadataCheck.ByPass
                Case CPMetadataCheck.SkipLookup.ToString.ToLower : Return CPMetadataCheck.SkipLookup
                Case Else : Return CPMetadataCheck.NoCheck
            End Select
        End If
    End Function

    ''' <summary>
    ''' Copies this object's values onto one item of an engagement's fixed-fee list that the caller
    ''' has loaded and will save. On Update the existing item is found by FixedFeeId; otherwise
    ''' NewItem creates one from the customer id, engagement id and the supplied new id. Errors are
    ''' copied into mCPEx in Finally.
    ''' </summary>
    Private Sub PopulateFixedFees(ByRef oFixedFeeList As Albezo.BusinessServices.Engagement.FixedFeeEntityList, _
                                  Optional ByVal sFixedFeeId As String = "")
        Dim oFixedFeeEntity As Albezo.BusinessServices.Engagement.FixedFeeEntity = Nothing

        Dim oFrame As StackFrame = New StackFrame()
        Dim oEx As ApiException = mCPEx.Clone()

        Try
            oEx.SetSource(oFrame)
            oFrame = Nothing

            If Me.mAction = CPObjectAction.Update Then 'for update
                ' A missing or empty list leaves the entity Nothing, which is reported as not
                ' found for the engagement.
                If oFixedFeeList IsNot Nothing AndAlso oFixedFeeList.Count > 0 Then
                    oFixedFeeEntity = oFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(Me.FixedFeeId)))
                End If

                If oFixedFeeEntity IsNot Nothing Then
                    ' A stored item that is already billed records error -351; FixedFeeID is then
                    ' set from this object's id.
                    If oFixedFeeEntity.Billed Then
                        oEx.SetError(-351, String.Empty)
                    End If
                    oFixedFeeEntity.FixedFeeID = New Guid(Me.FixedFeeId)
                Else
                    oEx.SetError(-10, "The fixed fee cannot be found for the engagement: [" & Me.Engagement.Id.ToString & "]")
                End If
            Else ' Add a new FixedFeeEntity with NewItem method: customer id, engagement id and the new fixed fee id
                ' Customer.Id must already hold GUID text; Add fills it from the engagement before
                ' calling here, and a malformed value throws into the Catch block.
                oFixedFeeEntity = oFixedFeeList.NewItem(New Guid(Me.Customer.Id.ToString), New Guid(Me.Engagement.Id.ToString), New Guid(sFixedFeeId))
            End If

            If oFixedFeeEntity IsNot Nothing Then
                With oFixedFeeEntity
                    .ExternalClient = True
                    ' The entity's own metadata check is bypassed; validateMe and validateMetadata
                    ' are the checks this class runs before the list is saved.
                    .SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.BypassAll)

                    .Billed = Me.Billed

                    ' Decimal.MinValue and Date.MinValue act as not-supplied markers, leaving the
                    ' entity's existing amount and date unchanged.
                    If Me.BillingAmount <> Decimal.MinValue Then .BillingAmount = Me.BillingAmount

                    If Me.BillingDate <> Date.MinValue Then .BillingDate = Me.BillingDate

                    .Deliverable = Me.Deliverable

                    .Prepaid = Me.Prepaid

                    .UserDefinedFixedFeeID = Me.UserDefinedFixedFeeId

                    ' An empty parent leaves the entity's parent untouched. The comparison is on
                    ' exact text, so a GUID written in another case or without braces takes the
                    ' inner branch; there, on Update, the parent is applied only when the item has
                    ' no schedule items, and on Add it is applied directly.
                    If Not String.IsNullOrEmpty(Me.ParentFixedFeeId) Then
                        If Me.ParentFixedFeeId <> "{00000000-0000-0000-0000-000000000000}" Then
                            If Me.mAction = CPObjectAction.Update Then
                                If Not .HasScheduleItems Then
                                    .ParentFixedFeeId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.ParentFixedFeeId))
                                Else
                                    oEx.SetError(-882, String.Empty) ' has schdule item
                                End If
                            Else
                                .ParentFixedFeeId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.ParentFixedFeeId))
                            End If
                        Else
                            .ParentFixedFeeId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.ParentFixedFeeId))
                        End If
                    End If

                    ' An empty Id leaves the entity's link unchanged; an Id that is not GUID text
                    ' throws into the Catch block.
                    If Not String.IsNullOrEmpty(Me.WorkCodeCategory.Id) Then .WorkCodeCategoryID = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.WorkCodeCategory.Id))
                    If Not String.IsNullOrEmpty(Me.WorkCode.Id) Then .WorkCodeID = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.WorkCode.Id))
                    If Not String.IsNullOrEmpty(Me.WorkLocationGroup.Id) Then .WorkLocationGroupId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.WorkLocationGroup.Id))
                    If Not String.IsNullOrEmpty(Me.WorkLocation.Id) Then .WorkLocationId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(Me.WorkLocation.Id))

                    ' On Update the entity keeps its stored DoNotInvoice, and that stored value
                    ' decides the branch below.
                    If (Me.mAction = CPObjectAction.Add) Then .DoNotInvoice = Me.DoNotInvoice

                    ' When DoNotInvoice is set, the supplied invoice fields are not copied and
                    ' only a warning is recorded.
                    If .DoNotInvoice Then
                        oEx.SetWarnings("InvoiceWhenTaskCompleted and InvoiceGLAId fields can not be set when DoNotInvoice is True")
                    Else
                        .InvoiceWhenTaskCompleted = Me.InvoiceWhenTaskCompleted

                        'Search GLA Id depends on Invoice When Task is completed
                        If Not String.IsNullOrEmpty(Me.InvoiceGLAId.Id) Then .InvoiceGLAId = New CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid(Me.InvoiceGLAId.Id))
                    End If

                    ' AllowTaskLink is copied in every case, independent of the invoicing branch.
                    .AllowTaskLink = Me.AllowTaskLink
                End With
            End If

        Catch ex As Exception
            ' Exit Sub still runs Finally, which copies the error into mCPEx.
            oEx.CopyError(ex, True)
            Exit Sub
        Finally
            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' mCPEx is created before initial because initial calls SetSource on it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException()
        Me.initial()
    End Sub

    ''' <summary>
    ''' Add an engagement fixed fee to the engagement.
    ''' </summary>
    ''' <param name="sId">Returns the unique Id of the new engagement fixed fee.</param>
    ''' <returns>The bottom line of Common API Functions is:<br/>0  = Successful<br/>non-zero = error number, match with SELECT * FROM ReturnV</returns>
    ''' <remarks></remarks>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer Implements IEngFixedFeeBase.Add
        ' Validates the engagement id, fills CreatedBy, runs validateMe, checks that the
        ' engagement exists, locks it, takes its customer, loads its fixed-fee list, adds an item
        ' under a fresh GUID and saves. FixedFeeId and sId are set only after Save succeeds; the
        ' lock is released in Finally whenever an ApiEngagement was created.
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        Dim oEngagement As ApiEngagement = Nothing
        Dim oDS As DataSet
        Dim sCustomerId As String = ""
        Dim sLock As String = String.Empty
        Dim oFixedFeeEntityList As Albezo.BusinessServices.Engagement.FixedFeeEntityList = Nothing
        Dim sNewFixedFeeId As String
        Dim oResult As System.Text.StringBuilder
        Dim iRet As Integer = -1

        Try
            ' sId is ByRef and carries the new id back to the caller on success; it is cleared on
            ' failure paths.
            oEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            mAction = CPObjectAction.Add

            'Required, accept empty string, not null
            If Not COMUtility.IsValidId(Me.Engagement.Id) Then
                iRet = -239
                oEx.SetError(iRet, String.Empty)
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            'Set createdBy
            If _CreatedBy IsNot Nothing Then
                If COMUtility.IsValidId(_CreatedBy.ActionPerson.Id) Then
                Else
                    _CreatedBy = New Signature(mCPCon.AlbezoUserId)
                End If
            Else
                _CreatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            ' Validation runs before the engagement lock is taken, so validation does not wait on
            ' another user's lock.
            If Not Me.validateMe() Then
                iRet = -14
                oEx.SetError(iRet, "Validation failed.")
            End If

            'Mark this engagement in used to prevent access from another object or other process
            oEngagement = New ApiEngagement
            oEngagement.CPConnection = mCPCon

            If Not oEngagement.Exists(Me.Engagement.Id) Then
                iRet = -296 'Engagement not found
                oEx.SetError(iRet, "[" & Me.Engagement.Id & "]")
            End If

            ' LockEngagement returns the name of the user holding the lock; a blank name or the
            ' current login means this call may proceed. Exit Try skips straight to Finally.
            sLock = oEngagement.LockEngagement(Me.Engagement.Id)
            If Trim(sLock).Length > 0 AndAlso sLock <> mCPCon.LoginUser.Name Then
                iRet = -832 'Other User is processing object, please try later
                oEx.SetError(iRet, "[" & sLock & "]")
                Exit Try
            End If

            ' The customer comes from the engagement's first row, formatted through FormatGuid; an
            ' empty result records -9 and leaves Customer.Id as it was.
            oDS = oEngagement.GetCustomerById(Me.Engagement.Id)
            If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
                sCustomerId = COMUtility.FormatGuid(oDS.Tables(0).Rows(0).Item("CustomerId").ToString, False)
                Me.Customer.Id = sCustomerId
            Else
                iRet = -9
                oEx.SetError(iRet, "GetCustomerById failed")
            End If

            oFixedFeeEntityList = Albezo.BusinessServices.Engagement.FixedFeeEntityList.GetFixedFees(New Guid(Me.Engagement.Id))

            ' New Fixed Fee Id
            sNewFixedFeeId = System.Guid.NewGuid.ToString()

            Me.PopulateFixedFees(oFixedFeeEntityList, sNewFixedFeeId)

            ' A list that is missing or not savable gives -1 and clears both FixedFeeId and sId.
            If oFixedFeeEntityList IsNot Nothing AndAlso oFixedFeeEntityList.IsSavable Then
                Try
                    oFixedFeeEntityList.Save()
                    Me.FixedFeeId = sNewFixedFeeId
                    sId = Me.FixedFeeId
                    iRet = 0
                    mCPEx.SetLogs(CPLogLevelType.Success, "Successfully saved new engagement fixed fee.")
                Catch ex As Exception
                    Add = iRet
                    oEx.CopyError(ex, True)
                End Try
            Else
                iRet = -1
                Add = iRet
                Me.FixedFeeId = String.Empty
                sId = String.Empty

                oResult = New System.Text.StringBuilder
                oResult.AppendFormat("Add Engagement Fixed Fee failed")

                oEx.SetError(iRet, oResult.ToString, False)
            End If


        Catch ex As Exception
            sId = String.Empty
            oEx.CopyError(ex, True)
        Finally
            ' Finally assigns the return value from iRet, so iRet decides the result: 0 only after
            ' a successful Save.
            Add = iRet
            If Not oEngagement Is Nothing Then
                'UnLock Engagement
                sLock = oEngagement.LockEngagement(Me.Engagement.Id, False)
                oEngagement = Nothing
            End If

            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delete a specify engagement fixed fee record from the database.
    ''' </summary>
    ''' <param name="sId">The unique Id of the engagement fixed fee</param>
    ''' <returns>The bottom line of Common API Functions is:<br/>0  = Successful<br/>non-zero = error number, match with SELECT * FROM ReturnV</returns>
    ''' <remarks></remarks>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer Implements IEngFixedFeeBase.Delete
        ' A non-blank sId replaces FixedFeeId. The stored fee is loaded through a second
        ' ApiEngFixedFee to find its engagement and its billed and revenue state; the engagement
        ' is then locked, linked tasks are checked, and the item is removed from the engagement's
        ' list, which is saved. The lock is released in Finally.
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        Dim oAPI As ApiEngFixedFee
        Dim oEngagement As ApiEngagement = Nothing
        Dim sEngagementId As String = ""
        Dim sLock As String = String.Empty
        Dim oFixedFeeList As Albezo.BusinessServices.Engagement.FixedFeeEntityList = Nothing
        Dim oFixedFeeEntity As Albezo.BusinessServices.Engagement.FixedFeeEntity = Nothing
        Dim iRet As Integer = -1

        Try
            oEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")
            mAction = CPObjectAction.Delete

            'Validate Id
            If Trim(sId).Length > 0 Then Me.FixedFeeId = sId
            If Not COMUtility.IsValidId(Me.FixedFeeId) Then
                iRet = -7
                oEx.SetError(iRet, "FixedFeeId")  'required field or wrong field
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            oAPI = New ApiEngFixedFee
            oAPI.CPConnection = mCPCon

            ' The loaded copy, not this object, supplies the engagement id and the status flags,
            ' so values changed on this object do not affect the checks.
            oAPI.GetById(Me.FixedFeeId)
            If oAPI.CPException.HasError() Then
                iRet = -9
                oEx.CopyError(oAPI.CPException)
                Exit Try
            End If

            sEngagementId = oAPI.Engagement.Id
            If Not COMUtility.IsValidId(sEngagementId) Then
                iRet = -7
                oEx.SetError(iRet, "FixedFeeId")  'required field or wrong field
            End If

            oEngagement = New ApiEngagement
            oEngagement.CPConnection = mCPCon

            ' The lock is taken on the engagement found from the stored fee, and Finally unlocks
            ' with the same id.
            sLock = oEngagement.LockEngagement(sEngagementId)
            If Trim(sLock).Length > 0 AndAlso sLock <> mCPCon.LoginUser.Name Then
                iRet = -832 'Other User is processing object, please try later
                oEx.SetError(iRet, "[" & sLock & "]")
                Exit Try
            End If

            If oAPI.Billed Then
                Delete = -286 'Has been billed.
                oEx.SetError(-286, "[Billed]")
            End If

            If oAPI._RevenueRecognized Then
                Delete = -287 'Has been revenue recognized.
                oEx.SetError(-287, "[RevRec]")
            End If

            'Check task assignment to release from database.
            If checkTask(Me.FixedFeeId) Then
                Delete = -288 'Contain Tasks caanot delete. 
                oEx.SetError(-288, "[checkTask]")
            End If

            'Get Engagement Id From Fixed Fee
            oFixedFeeList = Albezo.BusinessServices.Engagement.FixedFeeEntityList.GetFixedFees(New Guid(sEngagementId))
            If oFixedFeeList Is Nothing Or oFixedFeeList.Count < 1 Then 'if 0 then of corse not found
                iRet = -10
                oEx.SetError(iRet, "This Fixed Fee Id does not exist.")  'The fixed fee cannot be found
            End If

            ' The item is searched for by this object's FixedFeeId, which was set from sId earlier
            ' when one was given.
            oFixedFeeEntity = oFixedFeeList.FindFixedFeeItem(New Guid(COMUtility.ValidatedId(Me.FixedFeeId)))

            If oFixedFeeEntity IsNot Nothing Then
                oFixedFeeList.Remove(oFixedFeeEntity)
            Else
                iRet = -10
                oEx.SetError(iRet, "The fixed fee cannot be found for the engagement: [" & sEngagementId & "]")
            End If

            ' Save persists the whole list, including the removal; a list that is not savable
            ' gives -1 with a failure message.
            If oFixedFeeList.IsSavable Then
                Try
                    oFixedFeeList.Save()
                    iRet = 0
                    mCPEx.SetLogs(CPLogLevelType.Success, "Successfully delete engagement fixed fee.")
                Catch ex As Exception
                    Delete = iRet
                    oEx.CopyError(ex, True)
                End Try
            Else
                iRet = -1

                Dim oResult As System.Text.StringBuilder
                oResult = New System.Text.StringBuilder
                oResult.AppendFormat("Delte engagement Fixed Fee failed")

                oEx.SetError(iRet, oResult.ToString, False)
            End If

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' As in Add, Finally sets the return value from iRet, which becomes 0 only after Save
            ' succeeds.
            Delete = iRet

            If Not oEngagement Is Nothing Then
                'UnLock Engagement
                sLock = oEngagement.LockEngagement(sEngagementId, False)
                oEngagement = Nothing
            End If

            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing
            oAPI = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Use for checking of object is already existed in the system or not.<br/>It is use for Add record and Delete function.<br/>It should not use for update function due to Account Id still exist.
    ''' </summary>
    ''' <param name="sId">The unique Id of the engagement fixed fee</param>
    ''' <returns>Boolean value (True=Yes,False=No)</returns>
    ''' <remarks></remarks>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean Implements IEngFixedFeeBase.Exists
        ' Returns True only for a non-deleted row. Any exception returns False.
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        Dim sAPIReturn As String
        Dim oAPI As ApiLookup
        Dim oParams As ArrayList

        Try
            oEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")

            'Validate Id
            If Trim(sId).Length = 0 Then sId = Me.FixedFeeId
            If Not COMUtility.IsValidId(sId) Then
                oEx.SetError(-7, "[sId]")  'required field or wrong field
            End If

            ' Unlike the other lookups, only validateConnection runs here; InitializeGlobalContext
            ' is not called.
            Me.validateConnection()

            'Check duplicate
            sAPIReturn = "SELECT 1 FROM FixedFeeSchedule WITH (NOLOCK) WHERE FixedFeeId = ? AND Deleted = 0"

            oParams = New ArrayList
            oParams.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@FixedFeeId", DbType.Guid, COMUtility.String2Guid(sId)))

            oAPI = New ApiLookup
            oAPI.CPConnection = Me.mCPCon
            ' The Boolean answer from ApiLookup is both returned and logged at Info level.
            Exists = oAPI.exists(sAPIReturn, oParams)
            oEx.SetLogs(CPLogLevelType.Info, CStr(Exists))

            oParams = Nothing

        Catch ex As Exception
            Exists = False
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Select a specify fixed fee record from the database.
    ''' </summary>
    ''' <param name="sId">The unique Id of the fixed fee id</param>
    ''' <returns>The bottom line of Common API Functions is:<br/>0  = Successful<br/>non-zero = error number, match with SELECT * FROM ReturnV.<br/>All object properties will be replaced to default value and populated with retrieved result data</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetById(Optional ByVal sId As String = "") As Integer Implements IEngFixedFeeBase.GetById
        ' Loads the first row of a name-value list lookup into the properties. FixedFeeId,
        ' Customer and Engagement get new values, while the work-location and work-code Identity
        ' objects are updated in place. Returns 0 when a row is found, -10 when none is, and -9 on
        ' any exception.
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())

        'Return initial value
        GetById = -9

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sId, "sId:")

            'Validate Id
            If Trim(sId).Length = 0 Then sId = Me.FixedFeeId
            If Not COMUtility.IsValidId(sId) Then
                oEx.SetError(-7, "[sId]")  'required field or wrong field
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()
            Dim oFixedFees As Albezo.CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList = Albezo.CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.GetFixedFeeById(New Guid(sId), "ff")
            With oFixedFees
                ' Only Item(0) is read; any further rows are ignored.
                If oFixedFees IsNot Nothing And .Count > 0 Then
                    Me.FixedFeeId = COMUtility.ValidatedId(.Item(0).Value.FixedFeeId.ToString, True)
                    Me.Customer = New Identity(.Item(0).Value.CustomerId.ToString, .Item(0).Value.CustomerName, .Item(0).Value.CustomerAltName)
                    Me.Engagement = New Identity(.Item(0).Value.EngagementId.ToString, .Item(0).Value.EngagementName, .Item(0).Value.EngagementAltName)
                    Me.Billed = COMUtility.DBNull2Nothing(.Item(0).Value.Billed)

                    ' Nullable values are copied only when present, so a missing BillingAmount,
                    ' PPC, RevAdj, RevTent or RevenueMethod leaves the property's earlier value
                    ' rather than resetting it.
                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.BillingAmount)) IsNot Nothing Then Me.BillingAmount = .Item(0).Value.BillingAmount.Value

                    If .Item(0).Value.BillingDate.Date <> Date.MinValue Then Me.BillingDate = COMUtility.DBNull2Nothing(.Item(0).Value.BillingDate.Date)

                    Me.Deliverable = COMUtility.DBNull2Nothing(.Item(0).Value.Deliverable)
                    ' Id fields pass through ValidatedId with its second argument True before
                    ' being stored as text, the same treatment given to the GL fields below.
                    Me.ParentFixedFeeId = COMUtility.ValidatedId(.Item(0).Value.ParentFixedFeeId.ToString, True)
                    Me.Prepaid = COMUtility.DBNull2Nothing(.Item(0).Value.Prepaid)
                    Me.UserDefinedFixedFeeId = COMUtility.DBNull2Nothing(.Item(0).Value.UserDefinedfixedFeeID)
                    Me.WorkLocationGroup.Id = COMUtility.ValidatedId(.Item(0).Value.WorkLocationGroupID.ToString, True)
                    Me.WorkLocationGroup.Name = COMUtility.DBNull2Nothing(.Item(0).Value.WorkLocationGroup)
                    Me.WorkLocation.Id = COMUtility.ValidatedId(.Item(0).Value.WorkLocationID.ToString, True)
                    Me.WorkLocation.Name = COMUtility.DBNull2Nothing(.Item(0).Value.WorkLocation)
                    Me.WorkCodeCategory.Id = COMUtility.ValidatedId(.Item(0).Value.WorkCodeCategoryId.ToString, True)
                    Me.WorkCodeCategory.Name = COMUtility.DBNull2Nothing(.Item(0).Value.WorkCodeCategory)
                    Me.WorkCode.Id = COMUtility.ValidatedId(.Item(0).Value.WorkCodeId.ToString, True)
                    Me.WorkCode.Name = COMUtility.DBNull2Nothing(.Item(0).Value.WorkCode)
                    Me.CRGL = COMUtility.ValidatedId(.Item(0).Value.CrGL.ToString, True)
                    Me.CRGLDescription = COMUtility.DBNull2Nothing(.Item(0).Value.CrGLDescription)
                    Me.DRGL = COMUtility.ValidatedId(.Item(0).Value.DrGL.ToString, True)
                    Me.DRGLDescription = COMUtility.DBNull2Nothing(.Item(0).Value.DrGLDescription)

                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.PPC)) IsNot Nothing Then Me.PPC = .Item(0).Value.PPC.Value

                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.RevAdj)) IsNot Nothing Then Me.RevAdj = .Item(0).Value.RevAdj.Value

                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.RevRec)) IsNot Nothing Then
                        Me.RevRec = .Item(0).Value.RevRec.Value
                        Me._RevenueRecognized = True
                    End If

                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.RevTent)) IsNot Nothing Then Me.RevTent = .Item(0).Value.RevTent.Value

                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.RevenueMethod)) IsNot Nothing Then Me.RevMethod = .Item(0).Value.RevenueMethod.Value

                    Me.RevMethDescription = COMUtility.DBNull2Nothing(.Item(0).Value.RevenueMethodDescription)
                    Me.RRUpdate = COMUtility.DBNull2Nothing(.Item(0).Value.RRUpdate)

                    ' Signatures are built only when the stored person id is present; otherwise
                    ' CreatedBy and UpdatedBy keep what they held before the call.
                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.CreatedBy)) IsNot Nothing Then
                        Me.CreatedBy = New Signature(COMUtility.ValidatedId(.Item(0).Value.CreatedBy.ToString, True), .Item(0).Value.CreatedByName, _
                                                     .Item(0).Value.CreatedByAltName, COMUtility.DBNull2Nothing(.Item(0).Value.CreatedOn.Date))
                    End If

                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.UpdatedBy)) IsNot Nothing Then
                        Me.UpdatedBy = New Signature(COMUtility.ValidatedId(.Item(0).Value.UpdatedBy.ToString, True), .Item(0).Value.UpdatedByName, _
                                                     .Item(0).Value.UpdatedByAltName, COMUtility.DBNull2Nothing(.Item(0).Value.UpdatedOn.Date))
                    End If

                    ' InvoiceGLAId is replaced only when present, with the GLA code as its name;
                    ' otherwise the Identity from initial or an earlier call stays.
                    If COMUtility.DBNull2Nothing(CObj(.Item(0).Value.InvoiceGLAId)) IsNot Nothing Then Me.InvoiceGLAId = New Identity(.Item(0).Value.InvoiceGLAId.ToString, .Item(0).Value.GLACode)
                    Me.InvoiceWhenTaskCompleted = COMUtility.DBNull2Nothing(.Item(0).Value.InvoiceWhenTaskCompleted)
                    Me.DoNotInvoice = COMUtility.DBNull2Nothing(.Item(0).Value.DoNotInvoice)
                    Me.AllowTaskLink = COMUtility.DBNull2Nothing(.Item(0).Value.AllowTaskLink)

                    'Everything fine, returns 0
                    GetById = 0
                Else
                    GetById = -10
                    oEx.SetError(-10, "No data found.", False) 'Object does not exist
                End If
            End With

        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Update an existed fixed fee record.
    ''' </summary>
    ''' <returns>The bottom line of Common API Functions is:<br/>0  = Successful<br/>non-zero = error number, match with SELECT * FROM ReturnV</returns>
    ''' <remarks></remarks>
    Public Overrides Function Update() As Integer Implements IEngFixedFeeBase.Update
        ' Checks the id, reconciles the billing amount with the fee's scheduled items, runs
        ' validateMe, fills UpdatedBy, locks the engagement, loads its fixed-fee list, applies
        ' this object to the matching item and saves. Engagement.Id must already be set, normally
        ' by GetById, because the lock and the list load use it rather than looking it up from the
        ' fee.
        Dim oEx As ApiException = mCPEx.Clone()
        oEx.SetSource(New StackFrame())
        Dim oEngagement As ApiEngagement = Nothing
        Dim sLock As String = String.Empty
        Dim oFixedFeeList As Albezo.BusinessServices.Engagement.FixedFeeEntityList = Nothing
        Dim iRet As Integer = -1

        Try
            mAction = CPObjectAction.Update

            'Validate Id
            If Not COMUtility.IsValidId(Me.FixedFeeId) Then
                iRet = -819 'Invalid FixedFeeID
                oEx.SetError(iRet, "[FixedFeeId]")  'FixedFeeId
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            'Check whether Billing Amount is balanced with the scheduled items amount
            If Not isAmountBalanced(Me.FixedFeeId, Me.BillingAmount) Then
                oEx.SetWarnings(-999)
            End If

            If Not Me.validateMe() Then
                iRet = -14
                oEx.SetError(iRet, "Validation failed.")
            End If

            'Set UpdatedBy
            If _UpdatedBy IsNot Nothing Then
                If COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id) Then
                Else
                    _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
                End If
            Else
                _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
            End If

            'Mark this engagement in used to prevent access from another object or other process
            oEngagement = New ApiEngagement
            oEngagement.CPConnection = mCPCon
            'Lock Engagement
            sLock = oEngagement.LockEngagement(Me.Engagement.Id)
            If Trim(sLock).Length > 0 AndAlso sLock <> mCPCon.LoginUser.Name Then
                iRet = -832 'Other User is processing object, please try later
                oEx.SetError(iRet, "[" & sLock & "]")
                Exit Try
            End If

            oFixedFeeList = Albezo.BusinessServices.Engagement.FixedFeeEntityList.GetFixedFees(New Guid(Me.Engagement.Id))
            If oFixedFeeList Is Nothing Or oFixedFeeList.Count < 1 Then
                iRet = -10 'Object does not exist
                oEx.SetError(iRet, "This Fixed Fee Id does not exist.")
            End If

            ' No id is passed, so PopulateFixedFees finds the existing item by this object's
            ' FixedFeeId.
            Me.PopulateFixedFees(oFixedFeeList)

            If oFixedFeeList IsNot Nothing AndAlso oFixedFeeList.IsSavable Then 'Once edited is savable
                Try
                    oFixedFeeList.Save()
                    iRet = 0
                    mCPEx.SetLogs(CPLogLevelType.Success, "Successfully update engagement fixed fee.")
                Catch ex As Exception
                    Update = iRet
                    oEx.CopyError(ex, True)
                End Try
            Else
                iRet = -1
                Update = iRet
                Dim oResult As System.Text.StringBuilder
                oResult = New System.Text.StringBuilder
                oResult.AppendFormat("Update engagement Fixed Fee failed")
                oEx.SetError(iRet, oResult.ToString, False)
            End If


        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' The return value comes from iRet, which becomes 0 only after a successful Save.
            Update = iRet
            If Not oEngagement Is Nothing Then
                'UnLock Engagement
                sLock = oEngagement.LockEngagement(Me.Engagement.Id, False)
                oEngagement = Nothing
            End If

            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects all the Fixed Fees.
    ''' </summary>
    ''' <param name="iRetRows">The number of records to be returned by this function as an integer value. Default value is -1</param>
    ''' <returns>A DataSet containing a table with each row containing one record, or Nothing if the retrieval fails</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        ' Projects the business layer's fixed-fee list to nine columns and fills a DataSet through
        ' CSLA's ObjectAdapter. iRetRows is passed to the lookup unchanged, with -1 as its
        ' default.
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New StackFrame())
        Dim oDS As New DataSet
        Dim oOA As New Csla.Data.ObjectAdapter

        Dim oParams As Object = Nothing

        Try
            oEx.SetLogs(CPLogLevelType.Debug, CStr(CInt(iRetRows)), "iRetRows:")

            Me.InitializeGlobalContext()
            Me.validateConnection()

            ' The list is cast to an enumerable of name-value pairs so LINQ can select an
            ' anonymous type; ObjectAdapter builds the table columns from that type's properties.
            oParams = (From item In CType(Albezo.CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.GetFixedFeeList(iRetRows), Global.System.Collections.Generic.IEnumerable(Of Global.Csla.NameValueListBase(Of Global.System.Guid, Albezo.CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.Result).NameValuePair))
                       Select item.Value.FixedFeeId _
                              , item.Value.CustomerId _
                              , item.Value.EngagementId _
                              , item.Value.CustomerName _
                              , item.Value.EngagementName _
                              , item.Value.BillingDate _
                              , item.Value.BillingAmount _
                              , item.Value.Deliverable _
                              , item.Value.Billed).ToList()

            oOA.Fill(oDS, oParams)
            'Nothing dataset check
            If oDS Is Nothing Then
                oEx.SetError(-9, "[GetList]", False) 'Retrieve existing object failed
            ElseIf oDS.Tables.Count > 0 And oDS.Tables(0).Rows.Count < 1 Then
                oEx.SetError(-10, "[GetList]", False) 'No data found
            End If

            GetList = oDS

        Catch ex As Exception
            GetList = Nothing
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Selects all the Fixed Fees.
    ''' </summary>
    ''' <param name="sEngagementId">The unique id of an engagement</param>
    ''' <returns>A DataSet containing a table with each row containing one record, or Nothing if the retrieval fails</returns>
    ''' <remarks></remarks>
    Public Function GetByEngagementId(ByVal sEngagementId As String) As System.Data.DataSet
        ' Like GetList but filtered to one engagement and with the full column set, including
        ' parent, schedule-item and invoicing fields. A malformed engagement id records -7, and
        ' New Guid then throws into the Catch block, which returns Nothing.
        Dim oEx As ApiException = mCPEx.Clone
        oEx.SetSource(New StackFrame())
        Dim oDS As New DataSet
        Dim oOA As New Csla.Data.ObjectAdapter

        Dim oParams As Object = Nothing

        Try
            mCPEx.SetLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")

            If Not COMUtility.IsValidId(sEngagementId) Then
                oEx.SetError(-7, "[sEngagementId]")  'required field or wrong field
            End If

            Me.InitializeGlobalContext()
            Me.validateConnection()

            ' Column order in the resulting table follows the order of the Select list; readers of
            ' the DataSet that use column positions depend on it.
            oParams = (From item In CType(Albezo.CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.GetFixedFeeByEngagementId(New Guid(sEngagementId)), Global.System.Collections.Generic.IEnumerable(Of Global.Csla.NameValueListBase(Of Global.System.Guid, Albezo.CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.Result).NameValuePair))
                       Select item.Value.FixedFeeId _
                              , item.Value.CustomerId _
                              , item.Value.EngagementId _
                              , item.Value.BillingDate _
                              , item.Value.BillingAmount _
                              , item.Value.Deliverable _
                              , item.Value.Billed _
                              , item.Value.CreatedOn _
                              , item.Value.CreatedBy _
                              , item.Value.UpdatedOn _
                              , item.Value.UpdatedBy _
                              , item.Value.RevenueMethod _
                              , item.Value.PPC _
                              , item.Value.RevTent _
                              , item.Value.RevRec _
                              , item.Value.DrGL _
                              , item.Value.CrGL _
                              , item.Value.RevAdj _
                              , item.Value.RRUpdate _
                              , item.Value.UserDefinedfixedFeeID _
                              , item.Value.Prepaid _
                              , item.Value.ParentFixedFeeId _
                              , item.Value.DrGLDescription _
                              , item.Value.CrGLDescription _
                              , item.Value.RevenueMethodDescription _
                              , item.Value.WorkLocationGroupID _
                              , item.Value.WorkLocationGroup _
                              , item.Value.WorkLocationID _
                              , item.Value.WorkLocation _
                              , item.Value.WorkCodeCategoryId _
                              , item.Value.WorkCodeCategory _
                              , item.Value.WorkCodeId _
                              , item.Value.WorkCode _
                              , item.Value.ParentDeliverable _
                              , item.Value.ParentBillingDate _
                              , item.Value.HasScheduleItems _
                              , item.Value.InvoiceGLAId _
                              , item.Value.InvoiceWhenTaskCompleted _
                              , item.Value.DoNotInvoice _
                              , item.Value.AllowTaskLink).ToList()

            oOA.Fill(oDS, oParams)
            'Nothing dataset check
            If oDS Is Nothing Then
                oEx.SetError(-9, "[GetByEngagementId]", False) 'Retrieve existing object failed
            ElseIf oDS.Tables.Count > 0 And oDS.Tables(0).Rows.Count < 1 Then
                ' As in GetList, an empty table records -10 and the DataSet is still returned.
                oEx.SetError(-10, "[GetByEngagementId]", False) 'No data found
            End If

            GetByEngagementId = oDS

        Catch ex As Exception
            GetByEngagementId = Nothing
            oEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oEx) 'Copy error
            oEx.WriteLogs()
            oEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' After deserialization, null signatures and null string properties are replaced with empty
    ''' values, so later Length, Trim and comparison checks meet empty text instead of Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        If _CreatedBy Is Nothing Then _CreatedBy = New Signature
        If _UpdatedBy Is Nothing Then _UpdatedBy = New Signature
        If CRGL Is Nothing Then CRGL = String.Empty
        If CRGLDescription Is Nothing Then CRGLDescription = String.Empty
        If DRGL Is Nothing Then DRGL = String.Empty
        If DRGLDescription Is Nothing Then DRGLDescription = String.Empty
        If Deliverable Is Nothing Then Deliverable = String.Empty
        If FixedFeeId Is Nothing Then FixedFeeId = String.Empty
        If RevMethDescription Is Nothing Then RevMethDescription = String.Empty
        If ParentFixedFeeId Is Nothing Then ParentFixedFeeId = String.Empty
        If UserDefinedFixedFeeId Is Nothing Then UserDefinedFixedFeeId = String.Empty
    End Sub
End Class
