' Builds and maintains an engagement's product and taxation entities from API input, and deletes
' or checks for an engagement. PopulateProducts fills each product entity from EngProducts, then
' drops stale products through RemoveProducts, or in XML mode removes the products listed in
' delPElementList. Both removal paths call ValidateProductForDelete before removing anything. The
' methods share mAction, EngagementId, mCPCon and _bUpdateFromXML, and each one works on a clone
' of mCPEx, so its warnings are collected and written separately. Delete returns numeric codes: 0
' for success and negative values for each failure.
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.XPath
Imports Albezo.CysaLia.Util
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.BusinessServices
Imports albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessServices
Imports CPCommonServices = Albezo.CommonServices.CommonServices
Imports System.Xml.Linq


Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Base.BusinessBase.IEngagementBase

#Region "Extended method - others"

#Region "Tokened Entity"

    ''' <summary>
    ''' Maps each API product onto an entity, creating it when EngProductId is empty or finding it
    ''' by id otherwise. The ids that should survive are gathered in ProductList. Each product runs
    ''' in its own Try, so one bad product is logged as warning -14 and the loop goes on to the
    ''' next.
    ''' </summary>
    Private Sub PopulateProducts(ByRef mProductList As Engagement.ProductEntityList)
        Dim mProductEntity As Engagement.ProductEntity = Nothing
        Dim strGuid As String = String.Empty
        Dim ProductList As Csla.Core.MobileList(Of Guid) = New Csla.Core.MobileList(Of Guid)
        Dim oStack As New System.Diagnostics.StackFrame
        Dim mCommonEx As ApiException = mCPEx.Clone
        mCommonEx.SetSource(oStack)

        oStack = Nothing

        If EngProducts IsNot Nothing AndAlso EngProducts.Count > 0 Then

            For Each mEngProduct As ApiEngProduct In EngProducts
                Try
                    mProductEntity = Nothing
                    ' On update, a product that names a different engagement is skipped with
                    ' warning -848. The check only applies when EngagementId is non-empty, but
                    ' CompareGuid is still called because And does not short-circuit.
                    If mAction = CPObjectAction.Update AndAlso (Not EngagementId = "" And Not COMUtility.CompareGuid(mEngProduct.Engagement.Id, EngagementId)) Then
                        mCommonEx.SetWarnings(-848, "")
                        Continue For
                    End If

                    If mAction = CPObjectAction.Create Then
                        ' only populate engagementid for createng
                        mEngProduct.Engagement.Id = EngagementId
                    End If


                    ' The product's own action is set from whether it carries an id, and this
                    ' happens before validateMe is called.
                    If mEngProduct.EngProductId.Length = 0 Then
                        mEngProduct.mAction = CPObjectAction.Create
                    Else
                        mEngProduct.mAction = CPObjectAction.Update
                    End If
                    mEngProduct.CPConnection = mCPCon

                    If mEngProduct.validateMe() Then

                        ' A new product gets a fresh Guid, which is used both as the entity key
                        ' and in ProductList. Without it in ProductList, RemoveProducts would
                        ' remove the item that NewItem just added.
                        If mEngProduct.EngProductId.Length = 0 Then
                            strGuid = Guid.NewGuid.ToString
                            If Not _bUpdateFromXML Then
                                ProductList.Add(New Guid(COMUtility.ValidatedId(strGuid, False, False)))
                            End If
                            mProductEntity = mProductList.NewItem(New Guid(Customer.Id), New Guid(EngagementId), New Guid(strGuid))
                        Else
                            If Not _bUpdateFromXML Then
                                ProductList.Add(New Guid(COMUtility.ValidatedId(mEngProduct.EngProductId, False, False)))
                            End If

                            ' If an update id is not in the list, mProductEntity stays Nothing and
                            ' none of this product's fields are applied, with no warning.
                            If Not mProductList Is Nothing AndAlso mProductList.Count > 0 Then
                                mProductEntity = mProductList.FindProductItem(New Guid(COMUtility.ValidatedId(mEngProduct.EngProductId, False, False)))
                            End If
                        End If

                        If Not mProductEntity Is Nothing Then
                            mProductEntity.ExternalClient = True
                            mProductEntity.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
                            mProductEntity.Comments = mEngProduct.Description
                            mProductEntity.FixedCost = mEngProduct.FixedCost
                            mProductEntity.EngagementFixed = mEngProduct.FixedCostOverride
                            mProductEntity.Billed = mEngProduct.Billed
                            ' Optional inputs are copied only when supplied. DateTime.MinValue and
                            ' Decimal.MinValue mean "not given", so for example a Quantity of
                            ' Decimal.MinValue leaves the entity's existing quantity unchanged.
                            If Not String.IsNullOrEmpty(mEngProduct.Product.Id) Then
                                mProductEntity.ProductId = New IdentityField(Of Guid)(New Guid(mEngProduct.Product.Id))
                            End If
                            If mEngProduct.ProductDate <> DateTime.MinValue Then
                                mProductEntity.ProductDate = mEngProduct.ProductDate
                            End If

                            If mEngProduct.NegotiatedPrice <> Decimal.MinValue Then
                                mProductEntity.NegotiatedPrice = mEngProduct.NegotiatedPrice
                            End If
                            If mEngProduct.StandardCost <> Decimal.MinValue Then
                                mProductEntity.StandardPrice = mEngProduct.StandardCost
                            End If
                            If mEngProduct.Quantity <> Decimal.MinValue Then
                                mProductEntity.Quantity = mEngProduct.Quantity
                            End If
                            If mEngProduct.ProductNegotiatedCost <> Decimal.MinValue Then
                                mProductEntity.ProductNegotiatedCost = mEngProduct.ProductNegotiatedCost
                            End If
                            If Not String.IsNullOrEmpty(mEngProduct.Project.Id) Then
                                mProductEntity.ProjectId = New IdentityField(Of Guid?)(New Guid(mEngProduct.Project.Id))
                            End If
                            If Not String.IsNullOrEmpty(mEngProduct.Resource.Id) Then
                                mProductEntity.ResourceId = New IdentityField(Of Guid)(New Guid(mEngProduct.Resource.Id))
                            End If

                            If Not String.IsNullOrEmpty(mEngProduct.WorkLocationGroup.Id) Then
                                mProductEntity.ShipToWorkLocationGroupId = New IdentityField(Of Guid)(New Guid(mEngProduct.WorkLocationGroup.Id))
                            End If
                            If Not String.IsNullOrEmpty(mEngProduct.WorkLocation.Id) Then
                                mProductEntity.ShipToWorkLocationId = New IdentityField(Of Guid)(New Guid(mEngProduct.WorkLocation.Id))
                            End If

                            ' Unlike the fields above, BillableStatus and InvoiceGLAId are always
                            ' overwritten. An empty id becomes an empty string or a null Guid? and
                            ' does not keep the old value.
                            mProductEntity.AllowTaskLink = COMUtility.DBNull2Nothing(mEngProduct.AllowTaskLink)
                            If String.IsNullOrEmpty(mEngProduct.BillableStatus.Id) Then
                                mProductEntity.BillableStatus = New IdentityField(Of String)(String.Empty)
                            Else
                                mProductEntity.BillableStatus = New IdentityField(Of String)(mEngProduct.BillableStatus.Id)
                            End If

                            If String.IsNullOrEmpty(mEngProduct.InvoiceGLAId.Id) Then
                                Dim nolGuid As Guid?
                                mProductEntity.InvoiceGLAId = New IdentityField(Of Guid?)(nolGuid)
                            Else
                                mProductEntity.InvoiceGLAId = New IdentityField(Of Guid?)(New Guid(mEngProduct.InvoiceGLAId.Id))
                            End If

                        End If
                    Else
                        ' An existing product that fails validation still has its id kept in
                        ' ProductList. This stops RemoveProducts from deleting it just because
                        ' this update was rejected.
                        If Not _bUpdateFromXML Then
                            If mEngProduct.EngProductId.Length <> 0 Then
                                ProductList.Add(New Guid(COMUtility.ValidatedId(mEngProduct.EngProductId, False, False)))
                            End If
                        End If
                        mCommonEx.SetWarnings(-14, "Validation failed for engagement product.")
                        mCommonEx.WriteLogs(False)
                        mCommonEx.Logs.Clear()
                    End If
                Catch ex As Exception

                    ' Covers failures such as New Guid throwing on a malformed id string. The
                    ' product is left as it was and processing continues.
                    mCommonEx.SetWarnings(-14, "Create/Update engagement product failed.")
                    mCommonEx.WriteLogs(False)
                    mCommonEx.Logs.Clear()

                End Try
            Next

            ' Removal runs only after every product has been processed, and only for non-XML
            ' updates, because ProductList is only complete at that point.
            If mAction = CPObjectAction.Update AndAlso Not _bUpdateFromXML Then
                RemoveProducts(ProductList, mProductList)
            End If

        End If
        ' In XML mode, deletions are explicit. Each delete element that has children is looked up
        ' by its engagementproductid and removed only if it is found and passes
        ' ValidateProductForDelete.
        If mAction = CPObjectAction.Update AndAlso _bUpdateFromXML AndAlso Not delPElementList Is Nothing Then

            For Each pElement As XElement In delPElementList
                If pElement.HasElements Then
                    GetSubItemId(pElement, "PRO", "")

                    If Not pElement.Element("engagementproductid") Is Nothing Then
                        mProductEntity = mProductList.FindProductItem(New Guid(COMUtility.ValidatedId(pElement.Element("engagementproductid").Value, False, False)))
                        If mProductEntity IsNot Nothing AndAlso ValidateProductForDelete(mProductEntity) Then
                            mProductList.Remove(mProductEntity)
                        End If
                    End If
                End If
            Next

        End If
        ' Clearing the list means a later call cannot apply the same deletions a second time.
        delPElementList = Nothing
        mCommonEx.WriteLogs(False)
        mCommonEx = Nothing
    End Sub

    ''' <summary>
    ''' Returns False when the product has a RevRec value or is Billed. Both checks always run, so a
    ''' product with both can log errors -289 and -290 together.
    ''' </summary>
    Private Function ValidateProductForDelete(ByRef product As Engagement.ProductEntity) As Boolean
        Dim oStack As New System.Diagnostics.StackFrame
        Dim mCommonEx As ApiException = mCPEx.Clone
        Dim boolRet = True
        mCommonEx.SetSource(oStack)

        oStack = Nothing
        If product.RevRec.HasValue Then
            mCommonEx.SetError(-289, "[RevRec]", False, "")
            boolRet = False
        End If
        If product.Billed Then
            mCommonEx.SetError(-290, "[Billed]", False, "")
            boolRet = False
        End If
        mCommonEx.WriteLogs(False)
        mCommonEx = Nothing
        Return boolRet
    End Function

    ''' <summary>
    ''' Removes every entity whose EngagementProductId is missing from EntityList, but only if it
    ''' passes ValidateProductForDelete. When EntityList is empty, every entity that passes
    ''' validation is removed.
    ''' </summary>
    Private Sub RemoveProducts(ByVal EntityList As Csla.Core.MobileList(Of Guid), ByRef mList As Engagement.ProductEntityList)
        Dim i As Short = 0

        ' The count must fit in a Short (at most 32767), because CType throws on larger values.
        i = CType(mList.Count, Short)

        ' The loop walks from the last index down, so RemoveAt never shifts items that have not
        ' been visited yet. Example: with 3 items and only the ids of items 0 and 2 kept, i=3
        ' keeps index 2, i=2 removes index 1 if it validates, and i=1 keeps index 0.
        Do While i >= 1

            If EntityList.Count > 0 Then

                If Not EntityList.Contains(mList.Item(i - 1).EngagementProductId) Then
                    If ValidateProductForDelete(mList.Item(i - 1)) Then
                        mList.RemoveAt(i - 1)
                    End If
                End If

            Else
                If ValidateProductForDelete(mList.Item(i - 1)) Then
                    mList.RemoveAt(i - 1)
                End If

            End If
            i -= CType(1, Int16)
        Loop

    End Sub

#Region "Taxation"
    ''' <summary>
    ''' Runs only when a work code or work location was supplied, and then flags the engagement for
    ''' update through bUpdateEng. It creates the taxation item if the engagement has none, and the
    ''' work code and work location each then fill that shared item.
    ''' </summary>
    Private Sub PopulateTaxations(ByRef mEngagement As Engagement.EngagementEntity)

        Dim oStack As New System.Diagnostics.StackFrame
        Dim mCommonEx As ApiException = mCPEx.Clone
        mCommonEx.SetSource(oStack)

        oStack = Nothing


        If EngWorkCode IsNot Nothing OrElse EngWorkLocation IsNot Nothing Then

            bUpdateEng = True
            Dim mTaxation = mEngagement.EngagementTaxation
            If mEngagement.EngagementTaxation Is Nothing Then
                mEngagement.EngagementTaxation = mEngagement.NewEngagementTaxationItem()
            End If
            ' The taxation item's metadata check is the inverse of BypassMetadataCheck.
            mEngagement.EngagementTaxation.MetaDataCheck = Not BypassMetadataCheck

            If Not EngWorkCode Is Nothing Then
                If mAction = CPObjectAction.Update Then
                    ' This applies the same engagement-match rule as products: on update, a work
                    ' code for another engagement is skipped with warning -848. On create, it is
                    ' stamped with this engagement's id.
                    If Not EngagementId = "" And Not COMUtility.CompareGuid(EngWorkCode.Engagement.Id, EngagementId) Then
                        mCommonEx.SetWarnings(-848, "")
                    Else
                        EngWorkCode.CPConnection = Me.mCPCon
                        EngWorkCode.PopulateWorkCode(mEngagement.EngagementTaxation)
                    End If
                ElseIf mAction = CPObjectAction.Create Then
                    EngWorkCode.Engagement.Id = Me.EngagementId
                    EngWorkCode.CPConnection = Me.mCPCon
                    EngWorkCode.PopulateWorkCode(mEngagement.EngagementTaxation)
                End If
            End If

            If Not EngWorkLocation Is Nothing Then
                If mAction = CPObjectAction.Update Then
                    ' The work location follows the same update and create rules as the work code
                    ' above.
                    If Not EngagementId = "" And Not COMUtility.CompareGuid(EngWorkLocation.Engagement.Id, EngagementId) Then
                        mCommonEx.SetWarnings(-848, "")
                    Else
                        EngWorkLocation.CPConnection = Me.mCPCon
                        EngWorkLocation.PopulateWorkLocation(mEngagement.EngagementTaxation)
                    End If
                ElseIf mAction = CPObjectAction.Create Then
                    EngWorkLocation.Engagement.Id = Me.EngagementId
                    EngWorkLocation.CPConnection = Me.mCPCon
                    EngWorkLocation.PopulateWorkLocation(mEngagement.EngagementTaxation)
                End If

            End If
        End If
        mCommonEx.WriteLogs(False)
        mCommonEx = Nothing
    End Sub


#End Region

#End Region


#End Region


#Region "life cycle methods"

    ''' <summary>
    ''' The result comes from a chain of steps. -7 means an invalid id, -10 means not found, -329
    ''' means the status id is not "F", -9 means the engagement is not savable, and -1 means a save
    ''' exception or an unexpected error. After a successful save, deleteUDF's return value becomes
    ''' the result.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        Dim mCommonEx As ApiException = mCPEx.Clone
        mCommonEx.SetSource(New System.Diagnostics.StackFrame)

        ' An empty sId keeps the EngagementId already set on the instance.
        If sId.Length > 0 Then
            EngagementId = sId
        End If
        mCommonEx.SetLogs(CPLogLevelType.VERBOSE, EngagementId, "EngagementId:")

        Me.mAction = CPObjectAction.Delete

        Dim mEngagement As Engagement.EngagementEntity = Nothing

        Dim intRet As Integer = -1
        Try
            If Not COMUtility.IsValidId(EngagementId, False) Then
                intRet = -7
                mCommonEx.SetError(-7, "EngagementId", True, "")
            End If
            validateConnection()
            InitializeGlobalContext()

            Try

                ' Only a missing-record data portal exception is handled here. Any other failure
                ' goes to the outer Catch, and intRet keeps its earlier value.
                mEngagement = Engagement.EngagementEntity.GetEngagement(New Guid(EngagementId), True)

            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is RecordNotFoundException

                intRet = -10
                mCommonEx.SetError(intRet, "The Engagement does not exist.", False, "")
                ' Jumping with a non-zero intRet skips UDF deletion, because that block runs only
                ' when intRet is 0.
                GoTo ExitError
            End Try

            If mEngagement.EngagementStatus.Id <> "F" Then
                intRet = -329
                mCommonEx.SetError(-329, "[Delete Engagement]", False, "")
                GoTo ExitError
            End If

            ' The entity is marked deleted and flagged for deletion here, but nothing is persisted
            ' until Save runs.
            mEngagement.Deleted = True

            mEngagement.Delete()

            If mEngagement.IsSavable Then
                Try
                    mEngagement.Save()
                    intRet = 0
                    mCommonEx.SetLogs(CPLogLevelType.INFO, 0, "Delete Engagement successfully:")
                Catch ex As Exception
                    intRet = -1
                    mCommonEx.CopyError(ex, True)
                End Try
            Else
                ' When the entity is not savable, its broken rules are listed one per line in a
                ' second -9 error, so the cause is logged.
                intRet = -9
                mCommonEx.SetError(-9, "Delete Engagement failed.", False, "")
                Dim str As New StringBuilder
                For Each rule As Csla.Rules.BrokenRule In mEngagement.GetAllBrokenRules
                    str.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                    str.AppendLine()
                Next
                mCommonEx.SetError(-9, str.ToString(), False, "")
            End If
' This point is reached both by falling through after the save attempt and by the GoTo jumps.
' _Deleted is set only when both the save and deleteUDF return 0.
ExitError:
            If intRet = 0 Then
                '' delete UDF table
                intRet = deleteUDF()
                If intRet = 0 Then
                    _Deleted = True
                Else
                    mCommonEx.SetError(intRet, "Delete UDF failed.", False, "")
                End If
                mCommonEx.SetLogs(CPLogLevelType.INFO, intRet, "")
            End If
        Catch ex As Exception
            mCommonEx.CopyError(ex, True)
        Finally
            ' The local errors are copied into the shared mCPEx on every path, so callers can see
            ' why the result is non-zero.
            mCPEx.CopyError(mCommonEx, False)
            mCommonEx.WriteLogs(False)
            mCommonEx = Nothing
            mEngagement = Nothing
        End Try
        Return intRet
    End Function

    ''' <summary>
    ''' A blank or whitespace sId falls back to EngagementId. An exception makes the result False
    ''' and is recorded in mCPEx.
    ''' </summary>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean
        Dim mCommonEx As ApiException = mCPEx.Clone
        mCommonEx.SetSource(New System.Diagnostics.StackFrame)

        Dim strSQL As String

        Dim mLookup As ApiLookup
        Dim aryParams As ArrayList

        Try

            If Trim(sId).Length = 0 Then
                sId = EngagementId
            End If
            mCommonEx.SetLogs(CPLogLevelType.VERBOSE, sId, "sId:")
            If Not COMUtility.IsValidId(sId, False) Then
                mCommonEx.SetError(-7, "[sId]", True, "")
            End If

            validateConnection()

            ' The single parameter fills the ? placeholder. Only rows with Deleted=0 count, so an
            ' engagement marked deleted reports False.
            strSQL = "SELECT 1 FROM Engagement  WITH (NOLOCK) WHERE Deleted=0 AND EngagementId=?"
            aryParams = New ArrayList
            aryParams.Add(New CPDBParameter("@EngagementId", DbType.Guid, COMUtility.String2Guid(sId, False)))
            mLookup = New ApiLookup
            mLookup.CPConnection = mCPCon
            Exists = mLookup.exists(strSQL, aryParams)

            mCommonEx.SetLogs(CPLogLevelType.INFO, Exists, "")
            aryParams = Nothing
        Catch ex As Exception
            Exists = False
            mCommonEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mCommonEx, False)
            mCommonEx.WriteLogs(False)
            mCommonEx = Nothing
        End Try

    End Function

#End Region
End Class
