' Keeps one knowledge item in memory and moves it between callers and the KMAttachment, KMVersion
' and related tables. The public properties read and write fields of the private KnowledgeItem
' structure. The load methods fill that structure from the live row or from a stored version. The
' save and update methods write it back and can add a CustomerHistory row in the same transaction.
' Version snapshots, check-out state and the edit, delete and view checks query the database using
' the structure's attachment id, category and creator together with sResourceId. Many public
' methods take an id but use it only when the matching structure field is still empty, so an item
' that is already loaded keeps its own id.
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports System.Text
Imports System.Web.HttpUtility
Imports Albezo.BusinessServices.KnowledgeManagement

Namespace BusinessServices.KnowledgeManagement
    Public Class KnowledgeManagement
        Private sEntity As String
        Private sEntityID As String
        ''' <summary>
        ''' The acting resource. It is written as CreatedBy on insert and as the author of history
        ''' rows, and it is the identity in the check-out and permission queries. GetCategory,
        ''' GetSubCategory, GetPreferredResources and GetResourceWorkgroup always overwrite it;
        ''' IsUserCheckedOut, CanEdit, CanDelete and CanViewAttachment set it only while it is
        ''' empty.
        ''' </summary>
        Private sResourceId As String
        ''' <summary>
        ''' Holds the item that the properties expose. It is a structure stored in a field, so
        ''' `KnowledgeItem.X = value` changes this instance's copy in place. Its strings start as
        ''' Nothing until a load method or setter fills them, which is why the public methods test
        ''' for both Nothing and length zero.
        ''' </summary>
        Private KnowledgeItem As KnowledgeItemType

        ''' <summary>
        ''' The string fields start empty rather than Nothing because IsUserCheckedOut, CanEdit,
        ''' CanDelete and CanViewAttachment read `sResourceId.Length` directly to decide whether to
        ''' take the resource id passed to them.
        ''' </summary>
        Public Sub New()
            sEntity = String.Empty
            sEntityID = String.Empty
            sResourceId = String.Empty
        End Sub
        ''' <summary>
        ''' A value set here is kept by the permission methods, because they fill sResourceId only
        ''' when its length is zero.
        ''' </summary>
        Public Property ResourceId() As String
            Get
                Return sResourceId
            End Get
            Set(ByVal value As String)
                sResourceId = value
            End Set
        End Property
        Public WriteOnly Property Entity() As String
            Set(ByVal value As String)
                sEntity = value
            End Set
        End Property
        Public WriteOnly Property EntityId() As String
            Set(ByVal value As String)
                sEntityID = value
            End Set
        End Property
        ''' <summary>
        ''' This is the key used by almost every query and command below. RemoveAttachment,
        ''' CheckInKMItem, ResetCheckedout and the permission checks copy their argument into it
        ''' only when it is still empty.
        ''' </summary>
        Public Property AttachmentId() As String
            Get
                Return KnowledgeItem.Attachmentid
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Attachmentid = value
            End Set
        End Property
        ''' <summary>
        ''' During UpdateKMArticle this value also decides UpdatedOn: when it converts to
        ''' Guid.Empty, both UpdatedBy and UpdatedOn are written as NULL.
        ''' </summary>
        Public Property UpdatedBy() As String
            Get
                Return KnowledgeItem.UpdatedBy
            End Get
            Set(ByVal value As String)
                KnowledgeItem.UpdatedBy = value
            End Set
        End Property

        Public Property ReferenceTable() As String
            Get
                Return KnowledgeItem.ReferenceTable
            End Get
            Set(ByVal value As String)
                KnowledgeItem.ReferenceTable = value
            End Set
        End Property

        Public Property ReferenceId() As String
            Get
                Return KnowledgeItem.ReferenceId
            End Get
            Set(ByVal value As String)
                KnowledgeItem.ReferenceId = value
            End Set
        End Property


        Public Property Title() As String
            Get
                Return KnowledgeItem.Title
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Title = value
            End Set
        End Property

        Public Property FileDescription() As String
            Get
                Return KnowledgeItem.FileDescription
            End Get
            Set(ByVal value As String)
                KnowledgeItem.FileDescription = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return KnowledgeItem.Description
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Description = value
            End Set
        End Property

        Public Property WebLink() As String
            Get
                Return KnowledgeItem.WebLink
            End Get
            Set(ByVal value As String)
                KnowledgeItem.WebLink = value
            End Set
        End Property

        Public Property ProjectId() As String
            Get
                Return KnowledgeItem.ProjectId
            End Get
            Set(ByVal value As String)
                KnowledgeItem.ProjectId = value
            End Set
        End Property

        Public Property Category() As String
            Get
                Return KnowledgeItem.Category
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Category = value
            End Set
        End Property

        Public Property SubCategory() As String
            Get
                Return KnowledgeItem.SubCategory
            End Get
            Set(ByVal value As String)
                KnowledgeItem.SubCategory = value
            End Set
        End Property

        Public Property Keywords() As String
            Get
                Return KnowledgeItem.Keywords
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Keywords = value
            End Set
        End Property

        ''' <summary>
        ''' Maps to the Shared column in KMAttachment and KMVersion.
        ''' </summary>
        Public Property ShareAttachment() As Boolean
            Get
                Return KnowledgeItem.SharedAttachment
            End Get
            Set(ByVal value As Boolean)
                KnowledgeItem.SharedAttachment = value
            End Set
        End Property

        ''' <summary>
        ''' The structure stores a DateTime, so VB converts implicitly in both directions. The
        ''' getter returns the date formatted as text. The setter parses the text and throws an
        ''' InvalidCastException when the text is not a date.
        ''' </summary>
        Public Property ExpiryDate() As String
            Get
                Return KnowledgeItem.ExpiryDate
            End Get
            Set(ByVal value As String)
                KnowledgeItem.ExpiryDate = value
            End Set
        End Property

        Public Property KMCode1() As String
            Get
                Return KnowledgeItem.KMCode1
            End Get
            Set(ByVal value As String)
                KnowledgeItem.KMCode1 = value
            End Set
        End Property

        Public Property KMCode2() As String
            Get
                Return KnowledgeItem.KMCode2
            End Get
            Set(ByVal value As String)
                KnowledgeItem.KMCode2 = value
            End Set
        End Property

        Public Property KMCode3() As String
            Get
                Return KnowledgeItem.KMCode3
            End Get
            Set(ByVal value As String)
                KnowledgeItem.KMCode3 = value
            End Set
        End Property

        Public Property KMText1() As String
            Get
                Return KnowledgeItem.KMText1
            End Get
            Set(ByVal value As String)
                KnowledgeItem.KMText1 = value
            End Set
        End Property

        Public Property KMText2() As String
            Get
                Return KnowledgeItem.KMText2
            End Get
            Set(ByVal value As String)
                KnowledgeItem.KMText2 = value
            End Set
        End Property

        Public Property KMText3() As String
            Get
                Return KnowledgeItem.KMText3
            End Get
            Set(ByVal value As String)
                KnowledgeItem.KMText3 = value
            End Set
        End Property

        Public Property Confidential() As Boolean
            Get
                Return KnowledgeItem.Confidential
            End Get
            Set(ByVal value As Boolean)
                KnowledgeItem.Confidential = value
            End Set
        End Property

        Public Property RestrictAttachment() As Boolean
            Get
                Return KnowledgeItem.RestrictAttachment
            End Get
            Set(ByVal value As Boolean)
                KnowledgeItem.RestrictAttachment = value
            End Set
        End Property

        Public Property Comment() As String
            Get
                Return KnowledgeItem.Comment
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Comment = value
            End Set
        End Property

        Public Property FileName() As String
            Get
                Return KnowledgeItem.FileName
            End Get
            Set(ByVal value As String)
                KnowledgeItem.FileName = value
            End Set
        End Property

        ''' <summary>
        ''' A version loaded through LoadKMArticle with a version id always reports False here,
        ''' because the history load sets it directly.
        ''' </summary>
        Public Property AvailableToGuest() As Boolean
            Get
                Return KnowledgeItem.AvailableToGuest
            End Get
            Set(ByVal value As Boolean)
                KnowledgeItem.AvailableToGuest = value
            End Set
        End Property

        Public Property WFStepID() As String
            Get
                Return KnowledgeItem.WFStepID
            End Get
            Set(ByVal value As String)
                KnowledgeItem.WFStepID = value
            End Set
        End Property

        ''' <summary>
        ''' Only the history load fills this. _LoadKMArticle does not select the Version column, so
        ''' after a normal load it keeps its earlier value.
        ''' </summary>
        Public Property Version() As String
            Get
                Return KnowledgeItem.Version
            End Get
            Set(ByVal value As String)
                KnowledgeItem.Version = value
            End Set
        End Property

        ''' <summary>
        ''' Loaded lazily: the first read with no author queries the creator's FullName. When no row
        ''' is found the field is set to an empty string, so the next read runs the query again.
        ''' </summary>
        Public ReadOnly Property Author() As String
            Get
                If (KnowledgeItem.Author Is Nothing OrElse KnowledgeItem.Author.Length = 0) Then
                    _GetKMAuthor()
                End If
                Return KnowledgeItem.Author
            End Get
        End Property


        ''' <summary>
        ''' sHistoryTrace must be a non-null string, because its Length decides whether a
        ''' CustomerHistory row is written. Pass an empty string to update without history.
        ''' </summary>
        Public Sub UpdateKMArticle(ByVal sHistoryTrace As String)
            _UpdateKMArticle(sHistoryTrace)
        End Sub

        Public Sub UpdateKMVersion(ByVal bToGuest As Boolean, ByVal Add_A_NewEntry_To_KMVersion_Table As Boolean)
            _UpdateKMVersion(bToGuest, Add_A_NewEntry_To_KMVersion_Table)
        End Sub

        ''' <summary>
        ''' The snapshot copies whatever KMAttachment holds at that moment. It therefore preserves
        ''' the state before an edit only when it runs before UpdateKMArticle.
        ''' </summary>
        Public Sub CheckKMVersions()
            _CheckKMVersions()
        End Sub

        ''' <summary>
        ''' A non-empty version id takes precedence: the item is loaded from KMVersion and
        ''' sKnowledgeItemID is ignored. Only the non-version path sets Attachmentid from the
        ''' argument.
        ''' </summary>
        Public Sub LoadKMArticle(ByVal sKnowledgeItemID As String, Optional ByVal sVersionId As String = "")
            If (sVersionId.Length > 0) Then
                _LoadKMArticleHistory(sVersionId)
            Else
                _LoadKMArticle(sKnowledgeItemID)
            End If
        End Sub

        ''' <summary>
        ''' The choice between the versioned delete procedure and the full delete comes from the
        ''' Category or Attachmentid already held in the structure, not from sKnowledgeId. Load the
        ''' item, or call IsVersionControlEnabled with its ids, before deleting.
        ''' </summary>
        Public Sub DeleteKMArticle(ByVal sKnowledgeId As String, Optional ByVal sVersionId As String = "")
            _DeleteKMArticle(sKnowledgeId, sVersionId)
        End Sub


        ''' <summary>
        ''' For example, after LoadKMArticle("A") a call to RemoveAttachment("B") still clears item
        ''' A, because the argument is used only when Attachmentid is empty.
        ''' </summary>
        Public Sub RemoveAttachment(ByVal sKnowledgeItemId As String)
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sKnowledgeItemId
            End If
            _RemoveAttachment()
        End Sub

        Public Sub CheckInKMItem(ByVal sKnowledgeItemId As String)
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sKnowledgeItemId
            End If
            _CheckInKMItem()
        End Sub

        Public Sub ResetCheckedout(ByVal sKnowledgeItemId As String)
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sKnowledgeItemId
            End If
            _ResetCheckedout()
        End Sub

        ''' <summary>
        ''' Unlike the permission checks, this overwrites sResourceId unconditionally, so the
        ''' instance acts as this resource in later calls.
        ''' </summary>
        Public Function GetCategory(ByVal sResourceId As String, ByVal sFirstElement As String) As DataSet
            Me.sResourceId = sResourceId
            Return _GetCategory(sFirstElement)
        End Function

        Public Function GetSubCategory(ByVal sResourceId As String, ByVal sCategoryID As String, ByVal sFirstElement As String) As DataSet
            Me.sResourceId = sResourceId
            Return _GetSubCategory(sCategoryID, sFirstElement)
        End Function

        ''' <summary>
        ''' Returns the Attachmentid that the caller put into the structure; no new id is generated.
        ''' ResourceId must be set beforehand because it becomes CreatedBy.
        ''' </summary>
        Public Function SaveKMArticle(ByVal sHistoryTrace As String) As String
            Return _SaveKMArticle(sHistoryTrace)
        End Function

        ''' <summary>
        ''' The id must be GUID text. This path builds the Guid with New Guid, which throws on any
        ''' other text or on Nothing.
        ''' </summary>
        Public Function GetPreferredResources(ByVal sResourceId As String) As DataSet
            Me.sResourceId = sResourceId
            Return _GetPreferredResources()
        End Function

        Public Function GetResourceWorkgroup(ByVal sResourceID As String) As DataSet
            Me.sResourceId = sResourceID
            Return _GetResourceWorkgroup()
        End Function

        Public Function GetLinkedEntityName(ByVal sAttachmentId As String) As String
            Return _GetLinkedEntityName(sAttachmentId)
        End Function

        ''' <summary>
        ''' Each argument fills its field only when that field is empty. A category that is already
        ''' set, or given here, is checked before the attachment id.
        ''' </summary>
        Public Function IsVersionControlEnabled(Optional ByVal sKnowledgeItemId As String = "", Optional ByVal sCategoryId As String = "") As Boolean
            If (KnowledgeItem.Category Is Nothing OrElse KnowledgeItem.Category.Length = 0) Then
                KnowledgeItem.Category = sCategoryId
            End If
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sKnowledgeItemId
            End If

            Return _IsVersionControlEnabled()
        End Function

        ''' <summary>
        ''' Returns an empty string when the item has no KMVersion row.
        ''' </summary>
        Public Function GetVersionId(ByVal sKnowledgeItemID As String) As String
            Return _GetVersionId(sKnowledgeItemID)
        End Function

        ''' <summary>
        ''' The result is True only when the item is checked out by this resource. If it is checked
        ''' out by someone else, no row matches and the result is False.
        ''' </summary>
        Public Function IsUserCheckedOut(ByVal sAttachmentId As String, ByVal sResourceId As String) As Boolean
            If (Me.sResourceId.Length = 0) Then
                Me.sResourceId = sResourceId
            End If
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sAttachmentId
            End If

            Return _IsUserCheckedOut()
        End Function

        ''' <summary>
        ''' Reads the category-level CheckedIn flag for the item's category. The result is False
        ''' when the item or category row is missing.
        ''' </summary>
        Public Function CheckinRequired(ByVal sAttachmentId As String) As Boolean
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sAttachmentId
            End If
            Return _CheckinRequired()
        End Function

        ''' <summary>
        ''' The argument fills Attachmentid and sResourceId only when each is empty, so a loaded
        ''' item and an earlier resource id take precedence.
        ''' </summary>
        Public Function CanEdit(ByVal sAttachmentId As String, ByVal sResourceId As String) As Boolean
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sAttachmentId
            End If
            If (Me.sResourceId.Length = 0) Then
                Me.sResourceId = sResourceId
            End If

            Return _CanEdit()
        End Function

        ''' <summary>
        ''' Requires the DKM feature as well as every condition of CanEdit.
        ''' </summary>
        Public Function CanDelete(ByVal sAttachmentId As String, ByVal sResourceId As String) As Boolean
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sAttachmentId
            End If
            If (Me.sResourceId.Length = 0) Then
                Me.sResourceId = sResourceId
            End If

            Return _CanDelete()
        End Function

        Public Function IsLegalDisclaimerEnabled() As Boolean
            Return _IsLegalDisclaimerEnabled()
        End Function

        ''' <summary>
        ''' The author shortcut compares against CreatedBy, which only the load methods fill.
        ''' Without a prior LoadKMArticle, the decision rests only on the KMAvailableTo and
        ''' KMAllowEditTo queries.
        ''' </summary>
        Public Function CanViewAttachment(ByVal sAttachmentId As String, ByVal sResourceId As String) As Boolean
            If (KnowledgeItem.Attachmentid Is Nothing OrElse KnowledgeItem.Attachmentid.Length = 0) Then
                KnowledgeItem.Attachmentid = sAttachmentId
            End If

            If (Me.sResourceId.Length = 0) Then
                Me.sResourceId = sResourceId
            End If

            Return _CanViewAttachment()
        End Function

        Public Function GetResourceName(ByVal sResourceId As String) As String
            Return _GetResourceName(sResourceId)
        End Function

        ''' <summary>
        ''' Supplies a default expiry date; it does not read the loaded item.
        ''' </summary>
        Public Function GetExpiryDate() As DateTime
            Return _GetExpiryDate()
        End Function

#Region "Private Methods"
        ''' <summary>
        ''' One row of item data. Property, parameter and column names differ in places:
        ''' SharedAttachment is the Shared column and AvailableToGuest is AvailToGuest. CreatedBy
        ''' has no public property and is filled only by the load methods.
        ''' </summary>
        Private Structure KnowledgeItemType
            Dim Attachmentid As String
            Dim UpdatedBy As String
            Dim CreatedBy As String
            Dim Author As String
            Dim ReferenceTable As String
            Dim ReferenceId As String
            Dim Title As String
            Dim FileDescription As String
            Dim Description As String
            Dim WebLink As String
            Dim ProjectId As String
            Dim Category As String
            Dim SubCategory As String
            Dim Keywords As String
            Dim SharedAttachment As Boolean
            ''' <summary>
            ''' Stored as DateTime although the public ExpiryDate property is a String. A value that
            ''' was never set is DateTime.MinValue, and that is what the save and update commands
            ''' send.
            ''' </summary>
            Dim ExpiryDate As DateTime
            Dim KMCode1 As String
            Dim KMCode2 As String
            Dim KMCode3 As String
            Dim KMText1 As String
            Dim KMText2 As String
            Dim KMText3 As String
            Dim Confidential As Boolean
            Dim RestrictAttachment As Boolean
            Dim Comment As String
            Dim FileName As String
            Dim AvailableToGuest As Boolean
            Dim WFStepID As String
            Dim Version As String
        End Structure

        ''' <summary>
        ''' Updates the live KMAttachment row from the structure. When history is requested and
        ''' enabled, it also inserts a CustomerHistory row. Both writes go through dbaccess and are
        ''' committed together, so a failed history insert also rolls back the update.
        ''' </summary>
        Private Sub _UpdateKMArticle(ByVal sHistoryTrace As String)
            Dim dbaccess As New DBAccess
            ' A second connection for the scalar lookups, so the settings and name reads run
            ' outside the open transaction on dbaccess.
            Dim dbaccess1 As New DBAccess
            Dim sb As New StringBuilder
            Dim paramlist As New ArrayList
            Dim sTrace As String = String.Empty

            Try
                ' The ? markers bind by position: 25 SET markers plus the WHERE marker, in the
                ' same order as the 26 parameters below. Add a column to both lists at the same
                ' place.
                sb.Append("UPDATE KMAttachment SET Shared=?, Title=?, Description=?, Keywords=?, Category=?, SubCategory=?, ")
                sb.Append("WebLink=?, ReferenceTable=?, ReferenceId=?,KMCode1=?, KMCode2=?, KMCode3=?, KMText1=?, KMText2=?, ")
                sb.Append("KMText3=?, ExpiryDate=?, RestrictAttachment=?, Confidential=?, ProjectId=?, WFStepId=?, AvailToGuest=?, FileDescription=?, FileName=?,UpdatedOn=?, UpdatedBy=? ")
                sb.Append("WHERE AttachmentId=?")
                With paramlist
                    .Add(New CPDBParameter("@Shared", DbType.Boolean, KnowledgeItem.SharedAttachment))
                    .Add(New CPDBParameter("@Title", DbType.String, KnowledgeItem.Title))
                    .Add(New CPDBParameter("@Description", DbType.String, KnowledgeItem.Description))
                    .Add(New CPDBParameter("@Keywords", DbType.String, KnowledgeItem.Keywords))
                    .Add(New CPDBParameter("@Category", DbType.Guid, Utility.GetGUID(KnowledgeItem.Category)))
                    .Add(New CPDBParameter("@SubCategory", DbType.Guid, Utility.GetGUID(KnowledgeItem.SubCategory)))
                    .Add(New CPDBParameter("@Weblink", DbType.String, KnowledgeItem.WebLink))
                    .Add(New CPDBParameter("@ReferenceTable", DbType.String, KnowledgeItem.ReferenceTable))
                    .Add(New CPDBParameter("@ReferenceID", DbType.Guid, Utility.GetGUID(KnowledgeItem.ReferenceId)))
                    .Add(New CPDBParameter("@KMCode1", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode1)))
                    .Add(New CPDBParameter("@KMCode2", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode2)))
                    .Add(New CPDBParameter("@KMCode3", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode3)))
                    .Add(New CPDBParameter("@KMText1", DbType.String, KnowledgeItem.KMText1))
                    .Add(New CPDBParameter("@KMText2", DbType.String, KnowledgeItem.KMText2))
                    .Add(New CPDBParameter("@KMText3", DbType.String, KnowledgeItem.KMText3))
                    .Add(New CPDBParameter("@ExpiryDate", DbType.DateTime, KnowledgeItem.ExpiryDate))
                    .Add(New CPDBParameter("@RestrictAttachment", DbType.Boolean, KnowledgeItem.RestrictAttachment))
                    .Add(New CPDBParameter("@Confidential", DbType.Boolean, KnowledgeItem.Confidential))
                    .Add(New CPDBParameter("@ProjectID", DbType.Guid, Utility.GetGUID(KnowledgeItem.ProjectId)))
                    .Add(New CPDBParameter("@WFStepId", DbType.Guid, Utility.GetGUID(KnowledgeItem.WFStepID)))
                    .Add(New CPDBParameter("@AvailToGuest", DbType.Boolean, KnowledgeItem.AvailableToGuest))
                    .Add(New CPDBParameter("@FileDescription", DbType.String, KnowledgeItem.FileDescription))
                    ' In VB, `= Nothing` on a String is also true for an empty string, so both
                    ' cases store an empty FileName instead of NULL.
                    If (KnowledgeItem.FileName = Nothing) Then
                        .Add(New CPDBParameter("@FileName", DbType.String, ""))
                    Else
                        .Add(New CPDBParameter("@FileName", DbType.String, KnowledgeItem.FileName))
                    End If
                    ' Both branches test the same condition, so UpdatedOn and UpdatedBy are either
                    ' both NULL or both set. When set, UpdatedOn is the full local time from Now.
                    If (Utility.GetGUID(KnowledgeItem.UpdatedBy) = GUID.Empty) Then
                        .Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, DBNull.Value))
                    Else
                        .Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
                    End If
                    If (Utility.GetGUID(KnowledgeItem.UpdatedBy) = GUID.Empty) Then
                        .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, DBNull.Value))
                    Else
                        .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(KnowledgeItem.UpdatedBy)))
                    End If
                    .Add(New CPDBParameter("@AttachmentID", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                End With
                ' This runs inside a transaction that stays open until CommitTran below. Nothing
                ' is visible to other readers until then.
                dbaccess.ExecuteWithTran(sb.ToString(), paramlist, CommandType.Text)

                ' History is considered only when a trace prefix is supplied and the
                ' CustomerHistoryTracking setting in ServerSettings is true.
                If (sHistoryTrace.Length > 0) Then

                    ' Replacing the whole current text with an empty string clears the builder so
                    ' it can be reused for the next statement.
                    sb.Replace(sb.ToString(), String.Empty)
                    sb.Append("Select CustomerHistoryTracking from ServerSettings")
                    Dim oResult = dbaccess1.ExecuteScalar(sb.ToString(), Nothing, CommandType.Text)

                    If oResult IsNot Nothing AndAlso CType(oResult, Boolean) Then      'If customer tracking is off, exit this method
                        'BL-6784: history failure, due to update from a user, which resource has been marked Deleted 
                        sb.Replace(sb.ToString(), String.Empty)
                        ' Only a resource that is not marked deleted yields a name. A deleted or
                        ' unknown resource gives Nothing, and the trace then becomes empty instead
                        ' of failing.
                        sb.Append("Select Name FROM Resources where ResourceId = ? AND Deleted = 0")
                        paramlist.Clear()
                        paramlist.Add(New CPDBParameter("@Name", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sResourceId)))
                        oResult = dbaccess1.ExecuteScalar(sb.ToString(), paramlist, CommandType.Text)

                        If (oResult IsNot Nothing) Then
                            ' The prefix and the name are joined with no separator, so any space
                            ' must already be at the end of sHistoryTrace.
                            sTrace = sHistoryTrace & oResult.ToString()
                        Else
                            sTrace = String.Empty
                        End If

                        paramlist.Clear()
                        sb.Replace(sb.ToString(), String.Empty)
                        ' Filter is fixed at 0 in the SQL, so six parameters fill the six markers.
                        sb.Append("Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,0,?,?,?)")
                        With paramlist
                            ' The item's ReferenceId is used as the customer the history row
                            ' belongs to.
                            .Add(New CPDBParameter("@CustomerID", DbType.Guid, Utility.GetGUID(KnowledgeItem.ReferenceId)))
                            .Add(New CPDBParameter("@HistoryID", DbType.Guid, System.Guid.NewGuid()))
                            .Add(New CPDBParameter("@Type", DbType.String, "Knowledge Item"))
                            .Add(New CPDBParameter("@Trace", DbType.String, sTrace))
                            .Add(New CPDBParameter("@Comments", DbType.String, String.Empty))
                            .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                        End With

                        ' Uses dbaccess, not dbaccess1, so the history row is part of the same
                        ' transaction as the KMAttachment update.
                        dbaccess.ExecuteWithTran(sb.ToString(), paramlist, CommandType.Text)
                    End If
                End If

                ' Commits both the update and any history insert. When no history is written, only
                ' the update is committed here.
                dbaccess.CommitTran()
            Catch ex As Exception
                ' Undoes everything written on dbaccess. The original exception is kept as
                ' InnerException while its message is repeated.
                dbaccess.RollbackTran()
                Throw New Exception(ex.Message, ex)

            Finally
                dbaccess.ReleaseObjects()
                dbaccess1.ReleaseObjects()
            End Try
        End Sub

        Private Sub _UpdateKMVersion(ByVal bToGuest As Boolean, ByVal Add_A_NewEntry_To_KMVersion_Table As Boolean)
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim bAttachUpdate As Boolean

            ' bAttachUpdate simply mirrors the flag that is passed in.
            If (Add_A_NewEntry_To_KMVersion_Table) Then
                bAttachUpdate = True
            Else
                bAttachUpdate = False
            End If

            Try
                With paramlist
                    .Add(New CPDBParameter("@AttachUpdate", DbType.Boolean, bAttachUpdate))
                    .Add(New CPDBParameter("@Attachmentid", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                    .Add(New CPDBParameter("@UpdatedBy", DbType.Guid, Utility.GetGUID(KnowledgeItem.UpdatedBy)))
                    .Add(New CPDBParameter("@ReferenceTable", DbType.String, KnowledgeItem.ReferenceTable))
                    .Add(New CPDBParameter("@ReferenceId", DbType.Guid, Utility.GetGUID(KnowledgeItem.ReferenceId)))
                    .Add(New CPDBParameter("@Title", DbType.String, KnowledgeItem.Title))
                    .Add(New CPDBParameter("@FileDescription", DbType.String, KnowledgeItem.FileDescription))
                    .Add(New CPDBParameter("@Description", DbType.String, KnowledgeItem.Description))
                    .Add(New CPDBParameter("@WebLink", DbType.String, KnowledgeItem.WebLink))
                    .Add(New CPDBParameter("@ProjectId", DbType.Guid, Utility.GetGUID(KnowledgeItem.ProjectId)))
                    .Add(New CPDBParameter("@Category", DbType.Guid, Utility.GetGUID(KnowledgeItem.Category)))
                    .Add(New CPDBParameter("@SubCategory", DbType.Guid, Utility.GetGUID(KnowledgeItem.SubCategory)))
                    .Add(New CPDBParameter("@Keywords", DbType.String, KnowledgeItem.Keywords))
                    .Add(New CPDBParameter("@Shared", DbType.Boolean, KnowledgeItem.SharedAttachment))
                    .Add(New CPDBParameter("@ExpiryDate", DbType.DateTime, KnowledgeItem.ExpiryDate))
                    .Add(New CPDBParameter("@KMCode1", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode1)))
                    .Add(New CPDBParameter("@KMCode2", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode2)))
                    .Add(New CPDBParameter("@KMCode3", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode3)))
                    .Add(New CPDBParameter("@KMText1", DbType.String, KnowledgeItem.KMText1))
                    .Add(New CPDBParameter("@KMText2", DbType.String, KnowledgeItem.KMText2))
                    .Add(New CPDBParameter("@KMText3", DbType.String, KnowledgeItem.KMText3))
                    .Add(New CPDBParameter("@Confidential", DbType.Boolean, KnowledgeItem.Confidential))
                    .Add(New CPDBParameter("@RestrictAttachment", DbType.Boolean, KnowledgeItem.RestrictAttachment))
                    .Add(New CPDBParameter("@Comment", DbType.String, KnowledgeItem.Comment))
                    .Add(New CPDBParameter("@FileName", DbType.String, KnowledgeItem.FileName))
                    .Add(New CPDBParameter("@toguest", DbType.Boolean, bToGuest))
                End With
                ' A single procedure call, so any multi-row work inside KMUpdateVersion is the
                ' procedure's own concern.
                dbaccess.ExecuteNonQuery("KMUpdateVersion", paramlist, CommandType.StoredProcedure)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.ReleaseObjects()
            End Try
        End Sub

        ''' <summary>
        ''' Snapshots the live row into KMVersion only when no KMVersion row yet carries its current
        ''' Version, so calling this twice in a row copies once.
        ''' </summary>
        Private Sub _CheckKMVersions()
            If (Not _DoesCurrentVersionCopyExist()) Then
                _CopyCurrentKM()
            End If
        End Sub

        ''' <summary>
        ''' True when KMVersion already holds a row for this attachment with the same Version as
        ''' KMAttachment.
        ''' </summary>
        Private Function _DoesCurrentVersionCopyExist() As Boolean
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder
            Try
                sb.Append("SELECT kma.AttachmentId FROM KMAttachment kma ")
                sb.Append("INNER JOIN KMVersion kmv ON kma.AttachmentId = kmv.AttachmentId ")
                ' SQL NULL never equals NULL, so the second test lets an unversioned item match a
                ' KMVersion row whose Version is also NULL.
                sb.Append("WHERE((kma.Version = kmv.Version) Or (kma.Version Is NULL And kmv.Version Is NULL)) ")
                sb.Append("AND kma.AttachmentId = ? ")
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                ' The reader is opened with CloseConnection, and the method returns on the first
                ' row; any row means a copy exists.
                Dim oReader As IDataReader = dbaccess.ExecuteReader(sb.ToString(), paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                If oReader.Read() Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Copies the current KMAttachment row into a new KMVersion row and then marks the live row
        ''' as version 1 if it had no version. Both statements share one transaction.
        ''' </summary>
        Private Sub _CopyCurrentKM()
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder

            Try
                sb.Append("Insert Into KMVersion (VersionId,Version,Attachmentid,ReferenceTable,ReferenceId,Title,FileDescription, ")
                sb.Append("Description,WebLink,ProjectId,Category,SubCategory,Keywords,Shared,FileName,Attachment, ")
                sb.Append("ExpiryDate,Deleted,FileExtension,KMCode1,KMCode2,KMCode3,KMText1,KMText2,KMText3,Confidential, ")
                sb.Append("RestrictAttachment,Comment,CreatedBy,CreatedOn) ")
                ' newid() gives each snapshot its own VersionId. A NULL Version is stored as 1,
                ' matching the update that follows.
                sb.Append("(Select newid(),isnull(Version,1),Attachmentid,ReferenceTable,ReferenceId,Title,FileDescription, ")
                sb.Append("Description,WebLink,ProjectId,Category,SubCategory,Keywords,Shared,FileName,Attachment, ")
                sb.Append("ExpiryDate, Deleted, FileExtension, KMCode1, KMCode2, KMCode3, KMText1, KMText2, KMText3, Confidential, ")
                ' The snapshot's author and time are taken from the last update when there is one,
                ' and otherwise from the creation.
                sb.Append("RestrictAttachment, Comment, isnull(UpdatedBy, CreatedBy), isnull(UpdatedOn, CreatedOn) ")
                sb.Append("From Kmattachment Where Attachmentid = ? ) ")
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                dbaccess.ExecuteWithTran(sb.ToString(), paramlist, CommandType.Text)
                sb.Replace(sb.ToString(), String.Empty)
                ' The same one-element paramlist is reused, because this statement also has a
                ' single AttachmentId marker. For example, an item with Version NULL gets a
                ' KMVersion row with Version 1 and then Version 1 itself, so the next existence
                ' check finds 1 = 1 and skips the copy.
                sb.Append("UPDATE KMAttachment SET Version = 1 WHERE Version Is NULL AND AttachmentId = ? ")
                dbaccess.ExecuteWithTran(sb.ToString(), paramlist, CommandType.Text)
                dbaccess.CommitTran()
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Sub
        Private Function _GetLinkedEntityName(ByVal sAttachmentId As String) As String
            Return String.Empty
        End Function
        ''' <summary>
        ''' Removes an item, or one version of it. Which path runs depends on
        ''' _IsVersionControlEnabled, which reads the structure's Category or Attachmentid, not
        ''' sKnowledgeItemId. With neither set it returns False and the full delete runs.
        ''' </summary>
        Private Sub _DeleteKMArticle(ByVal sKnowledgeItemId As String, ByVal sVersionId As String)
            Dim dbaccess As New DBAccess
            Dim sb As New StringBuilder
            Dim paramList As New ArrayList
            Try

                If (_IsVersionControlEnabled()) Then
                    sb.Append("KMDeleteVersionItem")
                    paramList.Add(New CPDBParameter("@Attachmentid", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sKnowledgeItemId)))
                    ' An empty version id is sent as NULL, leaving KMDeleteVersionItem to decide
                    ' what a missing version means.
                    If (sVersionId.Length = 0) Then
                        paramList.Add(New CPDBParameter("@versionid", DbType.Guid, DBNull.Value))
                    Else
                        paramList.Add(New CPDBParameter("@versionid", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sVersionId)))
                    End If
                    dbaccess.ExecuteNonQuery(sb.ToString(), paramList, CommandType.StoredProcedure)
                Else
                    ' One batch: the single ? sets a T-SQL variable that all four deletes reuse.
                    ' Rows in KMAvailableTo, KMAllowEditTo and KMVersion are removed before the
                    ' KMAttachment row itself.
                    sb.Append("DECLARE @KnowledgeId UNIQUEIDENTIFIER ")
                    sb.Append("SET @KnowledgeId=? ")
                    sb.Append("Delete from KMAvailableTo where AttachmentID=@KnowledgeId ")
                    sb.Append("Delete from KMAllowEditTo where AttachmentID=@KnowledgeId ")
                    sb.Append("Delete from KMVersion where AttachmentID=@KnowledgeId ")
                    sb.Append("Delete from KMAttachment where AttachmentID=@KnowledgeId ")
                    paramList.Add(New CPDBParameter("@KnowledgeItem", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sKnowledgeItemId)))
                    dbaccess.ExecuteNonQuery(sb.ToString(), paramList, CommandType.Text)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Fills the structure from the live KMAttachment row. The reader columns are read by
        ''' ordinal, so the SELECT list and the index numbers below must stay in the same order.
        ''' </summary>
        Private Sub _LoadKMArticle(ByVal sKnowledgeItemID As String)
            Dim dbaccess As New DBAccess
            Dim iReader As IDataReader = Nothing
            Dim sb As New System.Text.StringBuilder
            Dim paramlist As New ArrayList

            Try
                sb.Append("SELECT CreatedBy,Shared,Title,Description,KeyWords,Category,SubCategory,WebLink,ReferenceTable,ReferenceId, ")
                sb.Append("FileName, FileDescription, ExpiryDate, KMCode1, KMCode2, KMCode3, KMText1, KMText2, KMText3, RestrictAttachment, ")
                sb.Append("Confidential, ProjectId, AvailToGuest ")
                sb.Append("FROM KMAttachment WHERE AttachmentId = ?")

                paramlist.Add(New CPDBParameter("@KnowledgeItem", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sKnowledgeItemID)))
                iReader = dbaccess.ExecuteReader(sb.ToString, paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                ' When no row matches, the structure keeps its previous values, including
                ' Attachmentid.
                If iReader.Read Then
                    With KnowledgeItem
                        ' The id comes from the argument, not from the row, so it keeps the
                        ' caller's casing and formatting.
                        .Attachmentid = sKnowledgeItemID
                        .CreatedBy = GetGuidToString(iReader, 0)
                        .SharedAttachment = GetBoolean(iReader, 1)
                        .Title = GetString(iReader, 2)
                        .Description = GetString(iReader, 3)
                        .Keywords = GetString(iReader, 4)
                        .Category = GetGuidToString(iReader, 5)
                        .SubCategory = GetGuidToString(iReader, 6)
                        .WebLink = GetString(iReader, 7)
                        .ReferenceTable = GetString(iReader, 8)
                        .ReferenceId = GetGuidToString(iReader, 9)
                        .FileName = GetString(iReader, 10)
                        .FileDescription = GetString(iReader, 11)
                        ' A NULL ExpiryDate becomes DateTime.MinValue.
                        .ExpiryDate = GetDate(iReader, 12)
                        .KMCode1 = GetGuidToString(iReader, 13)
                        .KMCode2 = GetGuidToString(iReader, 14)
                        .KMCode3 = GetGuidToString(iReader, 15)
                        .KMText1 = GetString(iReader, 16)
                        .KMText2 = GetString(iReader, 17)
                        .KMText3 = GetString(iReader, 18)
                        .RestrictAttachment = GetBoolean(iReader, 19)
                        .Confidential = GetBoolean(iReader, 20)
                        .ProjectId = GetGuidToString(iReader, 21)
                        .AvailableToGuest = GetBoolean(iReader, 22)
                    End With
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                ' The reader is closed if it is still open; with CloseConnection this also closes
                ' its connection before DBAccess is disposed.
                If iReader IsNot Nothing AndAlso Not iReader.IsClosed Then
                    iReader.Close()
                End If
                dbaccess.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Fills the structure from one KMVersion row. CreatedBy comes from the live KMAttachment
        ''' row, so the original author is kept. Attachmentid is not changed here.
        ''' </summary>
        Private Sub _LoadKMArticleHistory(ByVal sVersionId As String)
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder

            Dim iReader As IDataReader = Nothing

            Try
                sb.Append("SELECT KM.CreatedBy as CreatedBy, KV.Shared as Shared, KV.Title as Title, ")
                sb.Append("KV.Description as Description,KV.KeyWords as KeyWords,KV.Category as Category,KV.SubCategory as SubCategory, ")
                sb.Append("KV.WebLink as WebLink,KV.ReferenceTable as ReferenceTable,KV.ReferenceId as ReferenceId,KV.FileName as FileName, ")
                sb.Append("KV.FileDescription as FileDescription,KV.ExpiryDate as ExpiryDate,KV.KMCode1 as KMCode1,KV.KMCode2 as KMCode2, ")
                sb.Append("KV.KMCode3 as KMCode3,KV.KMText1 as KMText1,KV.KMText2 as KMText2,KV.KMText3 as KMText3,KV.RestrictAttachment as KVRestrictAttachment, ")
                sb.Append("KV.ProjectId as ProjectId,KV.Confidential as KVConfidential,KV.Version  as KVVersion,0 as AvailToGuest ")
                ' An inner join written with a comma. A version whose KMAttachment row is missing
                ' returns nothing, and the structure keeps its previous values. NOLOCK reads may
                ' see uncommitted data.
                sb.Append(" FROM KMAttachment KM WITH (NOLOCK),KMVersion KV WITH (NOLOCK) WHERE KV.Attachmentid = KM.Attachmentid and KV.VersionId = ?")

                paramlist.Add(New CPDBParameter("@VersionId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sVersionId)))
                iReader = dbaccess.ExecuteReader(sb.ToString, paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                If iReader.Read Then
                    With KnowledgeItem
                        .CreatedBy = GetGuidToString(iReader, 0)
                        .SharedAttachment = GetBoolean(iReader, 1)
                        .Title = GetString(iReader, 2)
                        .Description = GetString(iReader, 3)
                        .Keywords = GetString(iReader, 4)
                        .Category = GetGuidToString(iReader, 5)
                        .SubCategory = GetGuidToString(iReader, 6)
                        .WebLink = GetString(iReader, 7)
                        .ReferenceTable = GetString(iReader, 8)
                        .ReferenceId = GetGuidToString(iReader, 9)
                        .FileName = GetString(iReader, 10)
                        .FileDescription = GetString(iReader, 11)
                        .ExpiryDate = GetDate(iReader, 12)
                        .KMCode1 = GetGuidToString(iReader, 13)
                        .KMCode2 = GetGuidToString(iReader, 14)
                        .KMCode3 = GetGuidToString(iReader, 15)
                        .KMText1 = GetString(iReader, 16)
                        .KMText2 = GetString(iReader, 17)
                        .KMText3 = GetString(iReader, 18)
                        ' In this SELECT ProjectId comes before Confidential, the reverse of the
                        ' live load, so ordinals 20 and 21 are swapped relative to _LoadKMArticle.
                        .RestrictAttachment = GetBoolean(iReader, 19)
                        .ProjectId = GetGuidToString(iReader, 20)
                        .Confidential = GetBoolean(iReader, 21)
                        ' The Version value is converted to String implicitly by VB.
                        .Version = iReader(22)
                        ' Set directly rather than read: the constant AvailToGuest column at
                        ' ordinal 23 is never read.
                        .AvailableToGuest = False
                    End With
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                If iReader IsNot Nothing AndAlso Not iReader.IsClosed Then
                    iReader.Close()
                End If
                dbaccess.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Clears the stored file: FileName and the Attachment data become NULL and FileDescription
        ''' becomes an empty string. The in-memory structure is not changed.
        ''' </summary>
        Private Sub _RemoveAttachment()
            Dim dbaccess As New DBAccess
            Dim sSQLCommand As String = String.Empty
            Dim paramlist As New ArrayList
            Try
                sSQLCommand = "Update KmAttachment set filename=null,filedescription='',attachment=null where AttachmentId=?"
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                dbaccess.ExecuteNonQuery(sSQLCommand, paramlist, CommandType.Text)
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try

        End Sub
        ''' <summary>
        ''' Sets the CheckedOut bit to 0 for the item. CheckedOutBy is not changed.
        ''' </summary>
        Private Sub _CheckInKMItem()
            Dim dbaccess As New DBAccess
            Dim sSQLCommand As String = String.Empty
            Dim paramlist As New ArrayList

            Try
                sSQLCommand = "Update KMAttachment set Checkedout = 0x0 where AttachmentID=?"
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                dbaccess.ExecuteNonQuery(sSQLCommand, paramlist, CommandType.Text)
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Delegates the reset to the KMResetCheckedout procedure, keyed only by the attachment id.
        ''' </summary>
        Private Sub _ResetCheckedout()
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Try
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                dbaccess.ExecuteNonQuery("KMResetCheckedout", paramlist, CommandType.StoredProcedure)
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Looks up the FullName of the resource in the item's CreatedBy column. An item with no
        ''' creator or an unknown creator leaves Author empty.
        ''' </summary>
        Private Sub _GetKMAuthor()
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder
            Try
                sb.Append("SELECT r.FullName FROM KMAttachment km WITH (NOLOCK) ")
                sb.Append("INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId=km.CreatedBy ")
                sb.Append("WHERE km.AttachmentID=? ")
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                Dim oReader As IDataReader = dbaccess.ExecuteReader(sb.ToString(), paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                If oReader.Read Then
                    KnowledgeItem.Author = oReader.GetString(0)
                Else
                    KnowledgeItem.Author = String.Empty
                End If
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Returns the categories visible to sResourceId with an extra first row whose id is
        ''' Guid.Empty and whose text is sFirstElement. For example, three categories from
        ''' LoadKMCategory give four rows, with the placeholder at index 0.
        ''' </summary>
        Private Function _GetCategory(ByVal sFirstElement As String) As DataSet
            Dim dbaccess As New DBAccess
            Dim dsAllCategory As DataSet = Nothing
            Dim dsKMCategory As DataSet = Nothing
            Dim drCategory As DataRow = Nothing
            Dim paramList As New ArrayList

            Try
                paramList.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))

                dsAllCategory = dbaccess.ExecuteDataSet("LoadKMCategory", paramList, CommandType.StoredProcedure, MissingSchemaAction.Add)
                ' Clone copies only the schema, so the placeholder can be added to an empty table
                ' before the fetched rows.
                dsKMCategory = dsAllCategory.Clone()

                With dsKMCategory.Tables(0)
                    ' The row is added first and then filled, so column 0 must accept a Guid and
                    ' column 1 a string.
                    drCategory = .NewRow
                    .Rows.Add(drCategory)
                    drCategory.Item(0) = GUID.Empty
                    drCategory.Item(1) = sFirstElement
                End With
                ' The fetched rows are merged after the placeholder, which therefore stays first.
                dsKMCategory.Merge(dsAllCategory)

                If (Not dsAllCategory Is Nothing) Then
                    Return dsKMCategory
                End If
                Return Nothing
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Same as _GetCategory but filtered by category through LoadKMSubCategory; the placeholder
        ''' row again sits at index 0.
        ''' </summary>
        Private Function _GetSubCategory(ByVal sCategoryID As String, ByVal sFirstElement As String) As DataSet
            Dim dbaccess As New DBAccess
            Dim dsAllSubCategory As DataSet = Nothing
            Dim dsKMSubCategory As DataSet = Nothing
            Dim drSubCategory As DataRow = Nothing
            Dim paramList As New ArrayList

            Try
                paramList.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))
                paramList.Add(New CPDBParameter("@CategoryID", DbType.Guid, Utility.GetGUID(sCategoryID)))

                dsAllSubCategory = dbaccess.ExecuteDataSet("LoadKMSubCategory", paramList, CommandType.StoredProcedure, MissingSchemaAction.Add)
                dsKMSubCategory = dsAllSubCategory.Clone()

                With dsKMSubCategory.Tables(0)
                    drSubCategory = .NewRow
                    .Rows.Add(drSubCategory)
                    drSubCategory.Item(0) = GUID.Empty
                    drSubCategory.Item(1) = sFirstElement
                End With

                dsKMSubCategory.Merge(dsAllSubCategory)

                If (Not dsAllSubCategory Is Nothing) Then
                    Return dsKMSubCategory
                End If
                Return Nothing
            Catch ex As Exception
                Throw ex
            Finally
                dbaccess.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Calls PreferredResourceByResId with all three licence flags set to True, so none of
        ''' those groups is left out.
        ''' </summary>
        Private Function _GetPreferredResources() As DataSet
            Dim dbaccess As New DBAccess
            Dim ds As DataSet = Nothing
            Dim paramlist As New ArrayList
            Try
                With paramlist
                    ' New Guid parses sResourceId strictly, unlike the Utility.GetGUID calls
                    ' elsewhere. Text that is not a GUID raises a FormatException, which the Catch
                    ' below wraps.
                    .Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                    .Add(New CPDBParameter("@EnterpriseLicense", DbType.Boolean, True))
                    .Add(New CPDBParameter("@NonLicense", DbType.Boolean, True))
                    .Add(New CPDBParameter("@MyAlbezo", DbType.Boolean, True))
                End With
                ds = dbaccess.ExecuteDataSet("PreferredResourceByResId", paramlist, CommandType.StoredProcedure, MissingSchemaAction.Add)
                If (Not ds Is Nothing) Then
                    Return ds
                End If
                Return Nothing
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Returns the GetResourceInformation result for sResourceId, which must be GUID text for
        ''' the same reason as above.
        ''' </summary>
        Private Function _GetResourceWorkgroup() As DataSet
            Dim dbaccess As New DBAccess
            Dim ds As DataSet = Nothing
            Dim paramlist As New ArrayList
            Try
                paramlist.Add(New CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))
                ds = dbaccess.ExecuteDataSet("GetResourceInformation", paramlist, CommandType.StoredProcedure, MissingSchemaAction.Add)
                If (Not ds Is Nothing) Then
                    Return ds
                End If
                Return Nothing
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Inserts a new KMAttachment row from the structure. When history is requested and
        ''' enabled, it also adds a CustomerHistory row in the same transaction and returns the
        ''' attachment id on success.
        ''' </summary>
        Private Function _SaveKMArticle(ByVal sHistoryTrace As String) As String
            Dim dbaccess As New DBAccess
            Dim dbaccess1 As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder
            Dim sbAttach As New StringBuilder
            Dim sNewId As String = System.Guid.NewGuid().ToString
            Dim sValue As String = String.Empty
            Dim sTraceValue As String = String.Empty

            Try
                ' The ? markers bind by position: 25 columns, 25 markers and 25 parameters in the
                ' same order. FileName and Version are not written here. Version stays NULL until
                ' _CheckKMVersions copies the item and sets it to 1.
                sb.Append("INSERT INTO KMAttachment(AttachmentId, Shared, Title, Description, Keywords, Category, SubCategory,WebLink, ")
                sb.Append("ReferenceTable, ReferenceId, KMCode1, KMCode2, KMCode3, KMText1, KMText2, KMText3, ")
                sb.Append("ExpiryDate, RestrictAttachment, Confidential, ProjectId, WFStepId, AvailToGuest, CreatedOn, CreatedBy, FileDescription ) ")
                sb.Append("VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)")

                With paramlist
                    ' The key is taken from the structure, so the caller must set AttachmentId
                    ' before saving.
                    .Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                    .Add(New CPDBParameter("@Shared", DbType.Boolean, KnowledgeItem.SharedAttachment))
                    .Add(New CPDBParameter("@Title", DbType.String, KnowledgeItem.Title))
                    .Add(New CPDBParameter("@Description", DbType.String, KnowledgeItem.Description))
                    .Add(New CPDBParameter("@Keywords", DbType.String, KnowledgeItem.Keywords))
                    .Add(New CPDBParameter("@Category", DbType.Guid, Utility.GetGUID(KnowledgeItem.Category)))
                    .Add(New CPDBParameter("@SubCategory", DbType.Guid, Utility.GetGUID(KnowledgeItem.SubCategory)))
                    .Add(New CPDBParameter("@WebLink", DbType.String, KnowledgeItem.WebLink))
                    .Add(New CPDBParameter("@ReferenceTable", DbType.String, KnowledgeItem.ReferenceTable))
                    .Add(New CPDBParameter("@ReferenceID", DbType.Guid, Utility.GetGUID(KnowledgeItem.ReferenceId)))
                    .Add(New CPDBParameter("@KMCode1", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode1)))
                    .Add(New CPDBParameter("@KMCode2", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode2)))
                    .Add(New CPDBParameter("@KMCode3", DbType.Guid, Utility.GetGUID(KnowledgeItem.KMCode3)))
                    .Add(New CPDBParameter("@KMText1", DbType.String, KnowledgeItem.KMText1))
                    .Add(New CPDBParameter("@KMText2", DbType.String, KnowledgeItem.KMText2))
                    .Add(New CPDBParameter("@KMText3", DbType.String, KnowledgeItem.KMText3))
                    .Add(New CPDBParameter("@ExpiryDate", DbType.DateTime, KnowledgeItem.ExpiryDate))
                    .Add(New CPDBParameter("@RestrictAttachment", DbType.Boolean, KnowledgeItem.RestrictAttachment))
                    .Add(New CPDBParameter("@Confidential", DbType.Boolean, KnowledgeItem.Confidential))
                    .Add(New CPDBParameter("@ProjectId", DbType.Guid, Utility.GetGUID(KnowledgeItem.ProjectId)))
                    .Add(New CPDBParameter("@WFStepID", DbType.Guid, Utility.GetGUID(KnowledgeItem.WFStepID)))
                    .Add(New CPDBParameter("@AvailableToGuest", DbType.Boolean, KnowledgeItem.AvailableToGuest))
                    ' Today has no time part, so CreatedOn is stored at midnight, while updates
                    ' record the full time with Now.
                    .Add(New CPDBParameter("@CreatedOn", DbType.DateTime, Today))
                    ' The author is the acting resource, not UpdatedBy, so ResourceId must be set
                    ' before saving.
                    .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                    .Add(New CPDBParameter("@FileDescription", DbType.String, KnowledgeItem.FileDescription))
                End With
                dbaccess.ExecuteWithTran(sb.ToString, paramlist, CommandType.Text)

                ' As in the update, history needs a non-empty sHistoryTrace and the
                ' CustomerHistoryTracking setting.
                If (sHistoryTrace.Length > 0) Then

                    ' BL-2192: Customer History for KM Item 
                    sb.Replace(sb.ToString(), String.Empty)
                    sb.Append("Select CustomerHistoryTracking from ServerSettings")
                    Dim oResult = dbaccess1.ExecuteScalar(sb.ToString(), Nothing, CommandType.Text)

                    If oResult IsNot Nothing AndAlso CType(oResult, Boolean) Then     'If customer tracking is off, exit this method & proceed to insert record in KMAttachment table
                        'BL-6784: history failure, due to update from a user, which resource has been marked Deleted 
                        sb.Replace(sb.ToString(), String.Empty)
                        sb.Append("Select Name FROM Resources where ResourceId = ? AND Deleted = 0x0")
                        paramlist.Clear()
                        paramlist.Add(New CPDBParameter("@ResourceId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sResourceId)))
                        oResult = dbaccess1.ExecuteScalar(sb.ToString(), paramlist, CommandType.Text)

                        ' Here the trace holds only the resource name; sHistoryTrace only decides
                        ' whether history is written. A deleted or unknown resource leaves the
                        ' trace empty.
                        If (oResult IsNot Nothing) Then
                            sTraceValue = oResult.ToString()
                        End If

                        sb.Replace(sb.ToString(), String.Empty)
                        sb.Append("Insert INTO CustomerHistory (CustomerId, HistoryId, CustomerHistoryType, Filter, Trace, Comments, CreatedBy) Values(?,?,?,0,?,?,?)")
                        paramlist.Clear()
                        With paramlist
                            .Add(New CPDBParameter("@CustomerId", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(KnowledgeItem.ReferenceId)))
                            .Add(New CPDBParameter("@HistoryId", DbType.Guid, System.Guid.NewGuid()))
                            .Add(New CPDBParameter("@Type", DbType.String, "Knowledge Item"))
                            .Add(New CPDBParameter("@Trace", DbType.String, sTraceValue))
                            .Add(New CPDBParameter("@Comments", DbType.String, String.Empty))
                            .Add(New CPDBParameter("@CreatedBy", DbType.Guid, Albezo.CommonServices.Utility.GetGUID(sResourceId)))
                        End With
                        dbaccess.ExecuteWithTran(sb.ToString, paramlist, CommandType.Text)
                    End If
                End If
                ' Commits the insert and any history row together. On failure the Catch rolls both
                ' back.
                dbaccess.CommitTran()
                Return KnowledgeItem.Attachmentid
            Catch ex As Exception
                dbaccess.RollbackTran()
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.ReleaseObjects()
                dbaccess1.ReleaseObjects()
            End Try
        End Function

        ''' <summary>
        ''' Reads the VersionControl flag of the category, taken from the structure's Category when
        ''' set and otherwise through the item's row. With neither set, no query runs and the result
        ''' is False.
        ''' </summary>
        Private Function _IsVersionControlEnabled() As Boolean
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder
            Dim oIsDirty As Object = Nothing
            Try
                ' A category given directly wins, so an item being moved to a new category is
                ' judged by the new one.
                If (Not String.IsNullOrEmpty(KnowledgeItem.Category)) Then
                    sb.Append("Select VersionControl from KMCategory where Code=?")
                    paramlist.Add(New CPDBParameter("@Code", DbType.Guid, Utility.GetGUID(KnowledgeItem.Category)))
                    oIsDirty = dbaccess.ExecuteScalar(sb.ToString(), paramlist, CommandType.Text)
                ElseIf (Not String.IsNullOrEmpty(KnowledgeItem.Attachmentid)) Then
                    sb.Append("Select VersionControl ")
                    sb.Append("FROM   KMAttachment km WITH (NOLOCK) ")
                    sb.Append("       INNER JOIN KMCategory kc WITH (NOLOCK) ")
                    sb.Append("         ON km.Category = kc.Code ")
                    sb.Append("WHERE  km.AttachmentId =?")

                    paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))

                    oIsDirty = dbaccess.ExecuteScalar(sb.ToString, paramlist, CommandType.Text)
                End If

                ' No row, for example an unknown category or an item without a category, counts as
                ' not version controlled.
                If (Not oIsDirty Is Nothing) Then
                    Return CType(oIsDirty, Boolean)
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' ExecuteScalar returns the first row only, and the query has no ORDER BY. With several
        ''' versions, which VersionId comes back is up to the server.
        ''' </summary>
        Private Function _GetVersionId(ByVal sKnowledgeItemId As String) As String
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sSql As String = String.Empty
            Try
                sSql = "SELECT VersionId FROM KMVersion WITH (NOLOCK) WHERE AttachmentID=?"
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(sKnowledgeItemId)))
                Dim sValue As Object = dbaccess.ExecuteScalar(sSql, paramlist, CommandType.Text)
                If sValue IsNot Nothing Then
                    Return sValue.ToString()
                Else
                    Return String.Empty
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' True only when the item's category has CheckedIn set. A missing item or category gives
        ''' False.
        ''' </summary>
        Private Function _CheckinRequired() As Boolean
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sb As New StringBuilder
            Dim oCheckOutRequired As Object = Nothing
            Try
                sb.Append("SELECT kmc.CheckedIn FROM KMCategory kmc WITH (NOLOCK) ")
                sb.Append("INNER JOIN KMAttachment kma WITH (NOLOCK) ON kma.Category=kmc.code ")
                sb.Append("WHERE kma.AttachmentID=?")
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                oCheckOutRequired = dbaccess.ExecuteScalar(sb.ToString, paramlist, CommandType.Text)
                If (Not oCheckOutRequired Is Nothing) Then
                    Return CType(oCheckOutRequired, Boolean)
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' The row matches only when CheckedOutBy is this resource, so the CheckedOut value
        ''' returned reflects this resource's own check-out.
        ''' </summary>
        Private Function _IsUserCheckedOut() As Boolean
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sSql As String = String.Empty
            Dim oCheckedOut As Object = Nothing
            Try
                sSql = "SELECT CheckedOut FROM KMAttachment WITH (NOLOCK) WHERE AttachmentID=? AND CheckedOutBy=?"
                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                paramlist.Add(New CPDBParameter("@CheckedOutBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                oCheckedOut = dbaccess.ExecuteScalar(sSql, paramlist, CommandType.Text)
                If (Not oCheckedOut Is Nothing) Then
                    Return CType(oCheckedOut, Boolean)
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Editing needs two things: the item is not checked out, or is checked out by this
        ''' resource; and the resource has the MKM feature or created the item.
        ''' </summary>
        Private Function _CanEdit() As Boolean
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sSql As String = String.Empty
            Dim oResult As Object = Nothing

            Try
                'Functional Design Specification Scenario
                'Author & Members of Allow Edit To list who are checked in will be allowed to edit when Check-Out Required is true.

                sSql = "SELECT 1 FROM KMAttachment WITH (NOLOCK) WHERE AttachmentID=? AND ((CheckedOut=0x1 and CheckedOutBy=?) OR (CheckedOut=0x0))"

                paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                paramlist.Add(New CPDBParameter("@CheckedOutBy", DbType.Guid, Utility.GetGUID(sResourceId)))

                oResult = dbaccess.ExecuteScalar(sSql, paramlist, CommandType.Text)

                If (Not oResult Is Nothing) Then
                    ' VB's And and Or do not short-circuit, so both CheckFeature and the _IsAuthor
                    ' query run whenever a row is found.
                    Return (CType(oResult, Boolean) And (CPFeatures.CheckFeature(sResourceId, "MKM") Or _IsAuthor()))
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' True when the item's CreatedBy equals the acting resource.
        ''' </summary>
        Private Function _IsAuthor() As Boolean
            Dim dbaccess As New DBAccess
            Dim sSql As String = String.Empty
            Dim paramlist As New ArrayList
            Dim oResult As Object = Nothing

            Try
                sSql = "SELECT 1 FROM KMAttachment WITH (NOLOCK) WHERE Createdby=? and AttachmentId=?"
                paramlist.Add(New CPDBParameter("@CreatedBy", DbType.Guid, Utility.GetGUID(sResourceId)))
                paramlist.Add(New CPDBParameter("@AttachmentID", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))

                oResult = dbaccess.ExecuteScalar(sSql, paramlist, CommandType.Text)
                Return (Not oResult Is Nothing)
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Needs the DKM feature and _CanEdit. Because And does not short-circuit, the _CanEdit
        ''' queries run even when the feature is missing.
        ''' </summary>
        Private Function _CanDelete() As Boolean
            Try
                Return (CPFeatures.CheckFeature(sResourceId, "DKM") And _CanEdit())
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)

            End Try
        End Function

        ''' <summary>
        ''' Reads the enabledisclaimer setting from ServerSettings; no row gives False.
        ''' </summary>
        Private Function _IsLegalDisclaimerEnabled() As Boolean
            Dim dbaccess As New DBAccess
            Dim sSql As String = String.Empty
            Dim oResult As Object = Nothing

            Try
                sSql = "Select enabledisclaimer from ServerSettings"

                oResult = dbaccess.ExecuteScalar(sSql, Nothing, CommandType.Text)
                If (Not oResult Is Nothing) Then
                    Return CType(oResult, Boolean)
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Decides whether sResourceId may open the item's file. The creator always may. Otherwise
        ''' the KMAvailableTo and KMAllowEditTo tables are consulted in turn.
        ''' </summary>
        Private Function _CanViewAttachment() As Boolean
            Dim dbaccess As New DBAccess
            Dim sb As New StringBuilder
            Dim paramlist As New ArrayList
            Dim bValue As Boolean = False
            Dim oCount As Object = Nothing
            Dim areader As IDataReader = Nothing

            Try
                ' Case-insensitive, because the two GUID strings may differ only in letter case.
                If String.Compare(KnowledgeItem.CreatedBy, sResourceId, True) = 0 Then
                    bValue = True
                Else
                    sb.Append("SELECT COUNT(1) FROM KMAvailableTo  WITH (NOLOCK) WHERE AttachmentId=?")
                    paramlist.Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                    oCount = dbaccess.ExecuteScalar(sb.ToString(), paramlist, CommandType.Text)

                    ' An item with no KMAvailableTo rows has no viewer list, so anyone may view
                    ' it.
                    If oCount IsNot Nothing AndAlso CType(oCount, Integer) = 0 Then
                        bValue = True
                    End If

                    ' When a viewer list exists, access comes from being in KMAllowEditTo directly
                    ' or through the resource's current workgroup.
                    If bValue = False Then
                        sb.Replace(sb.ToString, String.Empty)
                        paramlist.Clear()
                        sb.Append("Select 1 from KMAllowEditTo where AllowEditTo=? and AttachmentId=? ")
                        sb.Append("Union ")
                        sb.Append("Select 1 from KMAllowEditTo where AllowEditTo = ")
                        ' The inner SELECT compares with =, so it expects the resource to have one
                        ' non-historical workgroup membership.
                        sb.Append("(Select workgroupid from WorkgroupMember where resourceid=? and historical=0) and AttachmentId=? ")

                        With paramlist
                            .Add(New CPDBParameter("@Resource1", DbType.Guid, Utility.GetGUID(sResourceId)))
                            .Add(New CPDBParameter("@Attachment1", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                            .Add(New CPDBParameter("@Resource2", DbType.Guid, Utility.GetGUID(sResourceId)))
                            .Add(New CPDBParameter("@Attachment2", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                        End With
                        areader = dbaccess.ExecuteReader(sb.ToString, paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                        If (areader.Read) Then
                            bValue = True
                        End If
                        If areader.IsClosed = False Then areader.Close()
                    End If
                    If bValue Then
                        'during compilation Resource and Attachment object have changed from GUID to string, causing the the below code to throw a exception
                        sb.Replace(sb.ToString, String.Empty)
                        paramlist.Clear()
                        sb.Append("Select * from KMAvailableTo where AvailableTo=? and AttachmentId=? and KMAvailableToType=?")
                        With paramlist
                            .Add(New CPDBParameter("@AvailableTo", DbType.Guid, Utility.GetGUID(sResourceId)))
                            .Add(New CPDBParameter("@AttachmentId", DbType.Guid, Utility.GetGUID(KnowledgeItem.Attachmentid)))
                            .Add(New CPDBParameter("@KMType", DbType.String, "KMA"))
                        End With
                        areader = dbaccess.ExecuteReader(sb.ToString, paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                        If (areader.Read) Then
                            bValue = True
                        End If
                        If areader.IsClosed = False Then areader.Close()
                    End If

                End If

                ' False when the resource is not the creator, a viewer list exists, and no
                ' KMAllowEditTo row matches the resource or its workgroup.
                Return bValue
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' NULL becomes an empty string, so loaded text fields are never Nothing after a matching
        ''' row.
        ''' </summary>
        Private Function GetString(ByVal oReader As IDataReader, ByVal iCol As Integer) As String
            If (oReader.IsDBNull(iCol)) Then
                Return String.Empty
            Else
                Return oReader.GetString(iCol).ToString
            End If
        End Function

        ''' <summary>
        ''' NULL GUID columns become an empty string, the same form that the empty-checks in the
        ''' public methods test for.
        ''' </summary>
        Private Function GetGuidToString(ByVal oReader As IDataReader, ByVal iCol As Integer) As String
            If (oReader.IsDBNull(iCol)) Then
                Return String.Empty
            Else
                Return oReader.GetGuid(iCol).ToString
            End If
        End Function

        ''' <summary>
        ''' Nothing for a DateTime is DateTime.MinValue, which is what a NULL column produces.
        ''' </summary>
        Private Function GetDate(ByVal oReader As IDataReader, ByVal iCol As Integer) As DateTime
            If (oReader.IsDBNull(iCol)) Then
                Return Nothing
            Else
                Return oReader.GetDateTime(iCol)
            End If
        End Function

        ''' <summary>
        ''' NULL bit columns read as False.
        ''' </summary>
        Private Function GetBoolean(ByVal oReader As IDataReader, ByVal iCol As Integer) As Boolean
            If (oReader.IsDBNull(iCol)) Then
                Return False
            Else
                Return oReader.GetBoolean(iCol)
            End If
        End Function

        ''' <summary>
        ''' Reads the first AlternateNameSeparator from ServerSettings and falls back to a single
        ''' space when there is no row.
        ''' </summary>
        Private Function _GetAlternateNameSep() As String
            Dim dbaccess As New DBAccess
            Dim sSql As String = String.Empty

            Try
                sSql = "SELECT AlternateNameSeparator FROM ServerSettings  WITH (NOLOCK)"

                Dim oResult As String = dbaccess.ExecuteScalar(sSql, Nothing, CommandType.Text)
                If (Not oResult Is Nothing) Then
                    Return oResult.ToString()
                Else
                    Return " "
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function
        ''' <summary>
        ''' Current local time plus 14 days, including the time of day. A call made at 15:30 gives a
        ''' value 14 days later at 15:30.
        ''' </summary>
        Private Function _GetExpiryDate() As DateTime
            Return DateTime.Now.AddDays(14)

        End Function

        ''' <summary>
        ''' Returns the resource's FullName, or an empty string when no resource has that id.
        ''' </summary>
        Private Function _GetResourceName(ByVal sResourceId As String) As String
            Dim dbaccess As New DBAccess
            Dim paramlist As New ArrayList
            Dim sSql As String = String.Empty
            Dim iReader As IDataReader
            Dim sName As String = String.Empty

            Try
                sSql = "SELECT FullName FROM Resources WITH (NOLOCK) WHERE ResourceID=?"
                paramlist.Add(New CPDBParameter("@ResourceID", DbType.Guid, Utility.GetGUID(sResourceId)))

                iReader = dbaccess.ExecuteReader(sSql, paramlist, CommandType.Text, CommandBehavior.CloseConnection)
                If iReader.Read Then
                    sName = iReader.GetString(0)
                End If
                Return sName
            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally
                dbaccess.Dispose()
            End Try
        End Function
#End Region
    End Class
End Namespace
