' Private helpers of the engagement API object that look up engagements by a user-defined id, save
' user-defined field XML, bring the view and edit access lists of an engagement entity into line
' with the resource arrays set on this object, and validate metadata. Every helper clones the
' shared mCPEx into a local xreturn and logs onto it. They differ in what reaches mCPEx: the
' lookup always copies back, the UDF save and metadata check copy only on error, and the
' access-list update only writes its own logs. Failures are reported through return values:
' Nothing for the DataSet, and -1 for the integer helpers.
Imports Albezo.Base.UIBase
Imports System.Data.SqlClient
Imports Albezo.Base.BusinessBase
Imports Albezo.CysaLia.COMUtility
Imports CPlog2 = Albezo.CommonServices.DataTypes.CPLogs
Imports CPField = Albezo.Base.UIBase.Field
Imports CPRule = Albezo.Base.UIBase.Rule
Imports Entity = Albezo.CommonServices.Enumerations.CPEntity
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.BusinessServices.Engagement
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes
Imports Albezo.BusinessServices.ResourceAvailabilityByMonth
Imports Albezo.CysaLia.EngagementParser

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Declarations"

#End Region

#Region "IO Variables"

#End Region

#Region "COM Exposed Functions"

#Region "Do Not Expose in ComVisible(False)"

    ''' <summary>
    ''' Returns a DataSet with one row per engagement that matches sUserDefinedId in the name-value
    ''' list. Each row holds only EngagementId and Name, because the LINQ projection builds
    ''' anonymous objects with those two properties. Any exception gives Nothing.
    ''' </summary>
    Private Function getEngIdsByUserDefinedID(ByVal sUserDefinedId As String) As DataSet
        Dim xreturn As ApiException = mCPEx.Clone
        xreturn.SetSource(New StackFrame())

        xreturn.SetLogs(CPLogLevelType.Debug, sUserDefinedId, "sUserDefinedId:")
        Dim ds As New DataSet
        Dim da As New Csla.Data.ObjectAdapter

        Dim result As Object = Nothing
        getEngIdsByUserDefinedID = Nothing
        Try
            ' The context and connection must be set up before the list fetch; a failure here goes
            ' straight to the Catch and yields Nothing.
            InitializeGlobalContext()
            validateConnection()

            Dim engagementList As EngagementNameValueList = EngagementNameValueList.GetEngagementByName(sUserDefinedId, "eu")
            result = (From engagement In engagementList Select engagement.Value.EngagementId, engagement.Value.Name).ToList()

            ' Csla's ObjectAdapter builds the table columns from the properties of the anonymous
            ' type, so the columns are EngagementId and Name.
            da.Fill(ds, result)
            getEngIdsByUserDefinedID = ds

        Catch ex As Exception
            getEngIdsByUserDefinedID = Nothing
            xreturn.CopyError(ex, True)
        Finally
            ' Unlike the other helpers, this copies to mCPEx and writes logs on success as well as
            ' on failure.
            mCPEx.CopyError(xreturn)
            xreturn.WriteLogs()
            xreturn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns -1 unless a save call completes; otherwise it returns whatever Save or SaveUDF
    ''' returns. With bInternalCall True, the save is tied to this engagement and its billing
    ''' office; with False, the raw string goes through ApiLookup.
    ''' </summary>
    Private Function interSaveUDF(Optional ByVal sUDF As String = "", Optional ByVal bInternalCall As Boolean = True) As Integer
        Dim xreturn As ApiException = mCPEx.Clone
        xreturn.SetSource(New StackFrame())

        interSaveUDF = -1
        Try
            xreturn.SetLogs(CPLogLevelType.Debug, sUDF, "sUDF:")
            xreturn.SetLogs(CPLogLevelType.Debug, bInternalCall, "bInternalCall:")
            ' Leaving sUDF out, or passing "", saves the XML buffered in _sxmlUDF instead.
            If sUDF = "" Then
                sUDF = _sxmlUDF
            End If
            xreturn.SetLogs(CPLogLevelType.Info, sUDF, "UDF string for Save:")
            If (bInternalCall = True) Then
                Dim api As New ApiUDF
                api.Entity = CPEntity.Engagement
                api.EntityId = EngagementId
                ' BillingOffice must be set; if it is Nothing, this line throws and the function
                ' returns -1.
                api.AdditionalId = BillingOffice.Id
                api.MetadataCheck = BypassMetadataCheck
                api.CPConnection = mCPCon
                api.sxmlUDFFields = sUDF
                interSaveUDF = api.Save()
            Else
                Dim api As New ApiLookup
                api.CPConnection = mCPCon
                interSaveUDF = api.SaveUDF(sUDF, True, BypassMetadataCheck)
            End If
        Catch ex As Exception
            xreturn.CopyError(ex, True)
        Finally
            ' Only errors reach mCPEx; the debug and info entries set above are not written here.
            If xreturn.HasError() Then
                mCPEx.CopyError(xreturn, True)
            End If
            xreturn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Changes the passed entity in place and returns 0 on success or -1 on any exception. Entries
    ''' present on the entity but missing from the requested arrays are removed, and requested ids
    ''' not yet present get new items.
    ''' </summary>
    Private Function updateAccessList(ByRef mEngagement As EngagementEntity) As Integer
        Dim xreturn As ApiException = mCPEx.Clone
        xreturn.SetSource(New StackFrame())

        Try
            Dim i As Integer
            Dim mdtAvail As New ArrayList
            Dim mdtAllow As New ArrayList
            Dim mdtEditAvail As New ArrayList
            Dim mdtEditAllow As New ArrayList
            ' Requested and existing ids both pass through COMUtility.ValidatedId, so the Contains
            ' checks compare strings produced the same way.
            If ResourcesAllowedView Is Nothing = False Then
                If ResourcesAllowedView.Length > 0 Then
                    For i = 0 To ResourcesAllowedView.Length - 1
                        mdtAvail.Add(COMUtility.ValidatedId(ResourcesAllowedView(i).Id.ToString))
                    Next
                End If
            End If

            If mEngagement.EngagementAvailableTo Is Nothing = False Then
                If mEngagement.EngagementAvailableTo.Count > 0 Then
                    For Each item As EngagementAvailableToEntity In mEngagement.EngagementAvailableTo
                        mdtAllow.Add(COMUtility.ValidatedId(item.Resource.DBValue.ToString))
                    Next
                End If
            End If
            ' Worked example: requested {A,B} and existing {B,C} removes C, adds A and leaves B
            ' untouched.
            For Each resId As String In mdtAllow
                If Not mdtAvail.Contains(resId) Then
                    ' New Guid throws on a string that is not a GUID. Removals made before that
                    ' point stay on the entity while the function returns -1.
                    Dim mItem As EngagementAvailableToEntity = mEngagement.EngagementAvailableTo.FindItemByResourceId(New Guid(resId))
                    If mItem Is Nothing = False Then
                        mEngagement.EngagementAvailableTo.Remove(mItem)
                    End If

                End If
            Next
            For Each resId In mdtAvail
                If mdtAllow.Contains(resId) = False Then
                    ' The new item gets the resource id, the engagement's customer id cast to
                    ' Guid, and the engagement id.
                    Dim mAllowView As EngagementAvailableToEntity = mEngagement.EngagementAvailableTo.NewItem
                    mAllowView.Resource = New IdentityField(Of Guid)(New Guid(resId.ToString))
                    mAllowView.CustomerId = CType(mEngagement.CustomerId.DBValue, Guid)
                    mAllowView.EngagementId = mEngagement.EngagementId

                End If
            Next
            ' The same reconciliation is repeated for edit rights against EngagementAllowEditTo.
            If ResourcesAllowedEdit Is Nothing = False Then
                If ResourcesAllowedEdit.Length > 0 Then
                    For i = 0 To ResourcesAllowedEdit.Length - 1
                        mdtEditAvail.Add(COMUtility.ValidatedId(ResourcesAllowedEdit(i).Id.ToString))
                    Next
                End If
            End If
            If mEngagement.EngagementAllowEditTo Is Nothing = False Then
                If mEngagement.EngagementAllowEditTo.Count > 0 Then
                    For Each mItem As EngagementAvailableToEntity In mEngagement.EngagementAllowEditTo
                        mdtEditAllow.Add(COMUtility.ValidatedId(mItem.Resource.DBValue.ToString))
                    Next
                End If
            End If
            For Each resId As String In mdtEditAllow
                If Not mdtEditAvail.Contains(resId) Then
                    Dim mItem As EngagementAvailableToEntity = mEngagement.EngagementAllowEditTo.FindItemByResourceId(New Guid(resId))
                    If mItem Is Nothing = False Then
                        mEngagement.EngagementAllowEditTo.Remove(mItem)
                    End If
                End If
            Next
            For Each resId In mdtEditAvail
                If mdtEditAllow.Contains(resId) = False Then
                    Dim mAllowEdit As EngagementAvailableToEntity = mEngagement.EngagementAllowEditTo.NewItem
                    mAllowEdit.Resource = New IdentityField(Of Guid)(New Guid(resId.ToString))
                    mAllowEdit.CustomerId = CType(mEngagement.CustomerId.DBValue, Guid)
                    mAllowEdit.EngagementId = mEngagement.EngagementId
                    ' Edit entries are told apart from view entries by BEdit set to True.
                    mAllowEdit.BEdit = True
                End If
            Next
            mdtAvail = Nothing
            mdtAllow = Nothing
            mdtEditAvail = Nothing
            mdtEditAllow = Nothing
            updateAccessList = 0
        Catch ex As Exception
            updateAccessList = -1
            xreturn.CopyError(ex, True)
        Finally
            ' Errors are only logged here and are not copied to mCPEx, so callers see just the -1.
            If xreturn.HasError() Then
                xreturn.WriteLogs()
            End If
            xreturn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The validation call depends on mAction. Add validates the current mCPVars. Edit also passes
    ''' EngagementId and the original object's mCPVars so changes can be compared. Any other action
    ''' returns an empty CPLogs, which counts as success.
    ''' </summary>
    Private Function validateMetadata() As CPLogs
        Dim xreturn As ApiException = mCPEx.Clone
        xreturn.SetSource(New StackFrame())
        validateMetadata = New CPLogs

        Dim api As New ApiMetadata
        api.CPConnection = mCPCon
        Try
            If mAction = CPObjectAction.Add Then ' add record
                validateMetadata = api.Validate(CPEntity.Engagement, mCPVars, Me.BypassMetadataCheck, mAction)
            ElseIf mAction = CPObjectAction.Edit Then 'Edit record
                validateMetadata = api.Validate(CPEntity.Engagement, mCPVars, BypassMetadataCheck, mAction, Me.EngagementId, objOriginal.mCPVars)

            End If

            ' The returned CPLogs holds one entry per invalid field, so a count of 0 means
            ' validation passed.
            If validateMetadata.Count = 0 Then
                xreturn.SetLogs(CPLogLevelType.Audit, "Validate Metadata successfully.")
            Else
                xreturn.SetLogs(CPLogLevelType.Audit, validateMetadata.Count, "Total of invalid fields:")
            End If
        Catch ex As Exception
            xreturn.CopyError(ex, True)
        Finally
            api = Nothing
            If xreturn.HasError() Then
                mCPEx.CopyError(xreturn)
                xreturn.WriteLogs()
            End If
            xreturn = Nothing
        End Try
    End Function

#End Region


#End Region


End Class
