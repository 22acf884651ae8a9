' Loads, creates, updates and deletes roles and the feature links that grant them, and answers
' feature and access checks for resources. The loaders build Role objects with their Features from
' Role and RoleFeature rows, and reject any link whose stored Signature differs from a Crypto
' signature of role id and feature code; SaveRole and UpdateRole write those signatures in the
' same form. When the SecurityTracking server setting is on, writes also add RoleHistory,
' SecurityHistory and SecurityHistoryChanges rows under one history id per call. UpdateRole and
' DeleteRole adjust license usage through CPLicenses via UpgradeRoleUsers and RemoveRoleUsers, and
' writes that changed links clear entries from the MemCache ResourceFeature region. The feature
' checks pass straight through to SQLDependency.FeatureCache.
Imports Albezo.CommonServices.CPCache

''' <summary>
''' Every member is Shared and creates its own DBAccess, releasing it in Finally. Exceptions are
''' rethrown as a plain Exception that keeps only the message and the inner exception, so callers
''' cannot catch by the original type.
''' </summary>
Public Class CPFeatures

#Region "Public Interface"

    ''' <summary>
    ''' Within this class only ROLE_SUCCESS and ROLE_LICENSE_MAXED are ever produced, both through
    ''' UpgradeRoleUsers. ROLE_SUCCESS is 0, so an unassigned ROLE_STATUS variable already reads as
    ''' success.
    ''' </summary>
    Public Enum ROLE_STATUS
        ROLE_SUCCESS = 0
        ROLE_LICENSE_REQUIRED = 1
        ROLE_LICENSE_MAXED = 2
        ROLE_SIGNATURE_MISMATCH = 3
        ROLE_INTERNAL_ERROR = 4
    End Enum

#Region "Role Management"
    ''' <summary>
    ''' Reads one role and its feature links in two queries, joins them in memory with a
    ''' DataRelation and checks every link's signature. Returns Nothing when no Role row matches.
    ''' sRoleId must parse as a Guid, or the Guid constructor throws before any query runs.
    ''' </summary>
    Public Shared Function LoadRole(ByVal sRoleId As String) As Role
        Dim xmlDoc As New Crypto
        Dim dsTemp As New DataSet
        Dim dsRoles As New DataSet
        Dim dtRoles As DataTable
        Dim dtTemp As DataTable
        Dim row As DataRow
        Dim row1 As DataRow
        Dim relation As DataRelation
        Dim mRole As Role = Nothing
        Dim mFeatures As Features
        Dim mRoleFeature As Feature
        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            strSQL = "SELECT * FROM Role WHERE RoleId=?"
            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
            ' Each "?" placeholder binds by position, so parameters must be added in the same
            ' order the placeholders appear.
            dsTemp = dbAccess.ExecuteDataSet(strSQL, alParam)

            dtRoles = New DataTable
            ' A DataTable can belong to only one DataSet, so the result table is copied before it
            ' is added to dsRoles.
            dtRoles = dsTemp.Tables(0).Copy
            dtRoles.TableName = "Roles"
            dsRoles.Tables.Add(dtRoles)
            alParam.Clear()

            ' The comma join with Feature keeps only links whose code exists in Feature. The
            ' Version join keeps only descriptions whose Language equals Version.dbLanguage, so a
            ' feature with no description in that language is dropped from the role.
            strSQL = "SELECT rf.RoleId as RFId,rf.FeatureCode, rf.Signature, fd.Name, fd.Description " &
                   "FROM Feature f, RoleFeature rf INNER JOIN FeatureDescription fd ON fd.FeatureCode = rf.FeatureCode INNER JOIN Version v ON fd.Language = v.dbLanguage " &
                    " WHERE f.Code = rf.FeatureCode AND rf.RoleId=? order by rf.RoleId"

            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
            dsTemp = dbAccess.ExecuteDataSet(strSQL, alParam)
            alParam.Clear()

            dtTemp = New DataTable
            dtTemp = dsTemp.Tables(0).Copy
            dtTemp.TableName = "Features"
            dsRoles.Tables.Add(dtTemp)

            ' RoleId and RFId both come from the RoleId column, so the relation's column types
            ' match. Passing False creates no constraints, so Roles.RoleId needs no unique
            ' constraint and feature rows without a parent role cause no error.
            relation = dsRoles.Relations.Add("RoleFeatures",
                    dsRoles.Tables("Roles").Columns("RoleId"),
                    dsRoles.Tables("Features").Columns("RFId"), False)

            For Each row In dsRoles.Tables("Roles").Rows
                ' One Role object is built per Role row. If the query returned several rows, mRole
                ' would hold only the last one.
                mRole = New Role(New System.Guid(DataAccess.DBAccess.GetCPGuid(row("RoleId"))))

                With mRole
                    If Not IsDBNull(row("Description")) Then .Description = CType(row("Description"), String)

                    ' Name is cast without a DBNull check, so every role row must have a Name;
                    ' Description may be null and is then left unset.
                    .RoleName = CType(row("Name"), String)
                    .Deleted = False
                End With

                mFeatures = New Features()

                For Each row1 In row.GetChildRows(relation)
                    mRoleFeature = New Feature(CType(row1("FeatureCode"), String))
                    ' The expected signature is built from the caller's sRoleId upper-cased, then
                    ' "|", then the feature code. It matches only if that text equals the role id
                    ' text GetCPGuid produced when SaveRole or UpdateRole signed the link. Any
                    ' difference, including a missing Signature value, ends the whole load with an
                    ' exception instead of silently skipping the link.
                    If (xmlDoc.GenerateSignature(sRoleId.ToUpper() + "|" + mRoleFeature.FeatureCode).CompareTo(row1("Signature")) = 0) Then
                        mRoleFeature.FeatureName = CType(row1("Name"), String)
                        If Not IsDBNull(row1("Description")) Then mRoleFeature.Description = CType(row1("Description"), String)
                        mFeatures.AddFeature(mRoleFeature)
                    Else
                        Throw New Exception("Signatures have been tampered with")
                    End If
                Next

                mRole.Features = mFeatures
            Next

        Catch ex As Exception
            ' Rewrapping drops the original exception type and stack trace; the message and inner
            ' exception are kept.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' The Finally block runs on both the normal and the exception path, so the connection
            ' is released either way.
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
            row = Nothing
            row1 = Nothing
        End Try

        Return mRole

    End Function
    ''' <summary>
    ''' Loads every role with its signed feature links into a HybridDictionary keyed by RoleId. It
    ''' follows the same two-query, in-memory relation approach as LoadRole, and it throws on the
    ''' first link whose signature does not match.
    ''' </summary>
    Public Shared Function LoadRoles() As System.Collections.Specialized.HybridDictionary
        Dim xmlDoc As New Crypto
        Dim dsTemp As New DataSet
        Dim dsRoles As New DataSet
        Dim dtRoles As DataTable
        Dim dtTemp As DataTable
        Dim row As DataRow
        Dim row1 As DataRow
        Dim relation As DataRelation
        Dim strSql As String = String.Empty
        Dim hdList As New System.Collections.Specialized.HybridDictionary()
        Dim mFeatures As Features
        Dim mRole As Role
        Dim mRoleFeature As Feature
        Dim strRoleId As String = String.Empty

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            strSql = "SELECT * FROM Role"
            dsTemp = dbAccess.ExecuteDataSet(strSql)

            dtRoles = New DataTable
            dtRoles = dsTemp.Tables(0).Copy
            dtRoles.TableName = "Roles"
            dsRoles.Tables.Add(dtRoles)

            ' Unlike LoadRole, no Version join narrows the descriptions by language. Each matching
            ' FeatureDescription row becomes its own child row of the role.
            strSql = "SELECT rf.RoleId as RFId,rf.FeatureCode, rf.Signature, fd.Name, fd.Description " &
                   "FROM Feature f, RoleFeature rf INNER JOIN FeatureDescription fd ON fd.FeatureCode = rf.FeatureCode WHERE f.Code = rf.FeatureCode order by rf.RoleId"

            dsTemp = dbAccess.ExecuteDataSet(strSql)
            dtTemp = New DataTable
            dtTemp = dsTemp.Tables(0).Copy
            dtTemp.TableName = "Features"
            dsRoles.Tables.Add(dtTemp)

            relation = dsRoles.Relations.Add("RoleFeatures",
                    dsRoles.Tables("Roles").Columns("RoleId"),
                    dsRoles.Tables("Features").Columns("RFId"), False)

            For Each row In dsRoles.Tables("Roles").Rows
                ' The signing text comes from the database value through GetCPGuid, the same
                ' conversion SaveRole and UpdateRole use when they write signatures, so stored
                ' signatures line up regardless of caller input.
                strRoleId = DataAccess.DBAccess.GetCPGuid(row("RoleId"))
                ' The raw column value is passed to the Role constructor here, while LoadRole
                ' passes a Guid it builds.
                mRole = New Role(row("RoleId"))

                With mRole
                    If Not IsDBNull(row("Description")) Then .Description = CType(row("Description"), String)

                    .RoleName = CType(row("Name"), String)
                    .Deleted = False
                End With

                mFeatures = New Features()

                For Each row1 In row.GetChildRows(relation)
                    mRoleFeature = New Feature(CType(row1("FeatureCode"), String))
                    If (xmlDoc.GenerateSignature(strRoleId + "|" + mRoleFeature.FeatureCode).CompareTo(row1("Signature")) = 0) Then

                        With mRoleFeature
                            .FeatureName = CType(row1("Name"), String)
                            If Not IsDBNull(row1("Description")) Then .Description = CType(row1("Description"), String)
                        End With
                        mFeatures.AddFeature(mRoleFeature)
                    Else
                        Throw New Exception("Signatures have been tampered with")
                    End If
                Next

                mRole.Features = mFeatures
                ' HybridDictionary.Add throws ArgumentException on a duplicate key, so two roles
                ' with the same RoleId would abort the load.
                hdList.Add(mRole.RoleId, mRole)
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            row = Nothing
            row1 = Nothing
        End Try

        Return hdList

    End Function

    ''' <summary>
    ''' Inserts a new role, its signed feature links and, when tracking is on, history rows. Returns
    ''' True on success and rethrows on any failure. Each statement executes separately through
    ''' DBAccess, and sResourceId must parse as a Guid because it is recorded as the creator and
    ''' updater.
    ''' </summary>
    Public Shared Function SaveRole(ByVal mRole As Role, ByVal sResourceId As String) As Boolean
        Dim xmlDoc As New Crypto
        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim strKey As String = String.Empty
        Dim bTrack As Boolean = False
        Dim IdHistory As String = String.Empty
        Dim dteOccurence As DateTime = DateTime.Now
        Dim rdr As IDataReader = Nothing
        Dim strFeatureName As String = String.Empty
        Dim mFeature As Feature
        Dim intNumRows As Integer = 0

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            ' Placeholders are positional: RoleId, Name, Description, CreatedOn, CreatedBy must
            ' stay in this order in alParam.
            strSQL = "INSERT INTO Role(RoleId, Name, Description, CreatedOn, CreatedBy)VALUES(?,?,?,?,?)"

            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
            alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, mRole.RoleName))
            alParam.Add(New DataAccess.CPDBParameter("@Description", DbType.String, mRole.Description))
            alParam.Add(New DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, DateTime.Now))
            alParam.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))
            dbAccess.ExecuteNonQuery(strSQL, alParam)
            alParam.Clear()

            ' SecurityTracking is read from the first SERVERSETTINGS row only. With no row, bTrack
            ' stays False and no history is written.
            strSQL = "SELECT SecurityTracking FROM SERVERSETTINGS  WITH (NOLOCK) "
            rdr = dbAccess.ExecuteReader(strSQL, alParam)

            If rdr.Read() Then
                bTrack = CType(rdr.GetValue(0), Boolean)
            End If
            If bTrack Then
                ' A single history id is generated per call and shared by the RoleHistory row and
                ' every SecurityHistory and SecurityHistoryChanges row this call writes, which
                ' ties them together. The braced upper-case text parses back with New Guid.
                IdHistory = "{" + Guid.NewGuid().ToString().ToUpper + "}"
            End If
            ' The reader is closed and DBAccess released before the next command. The same
            ' dbAccess is reused afterwards, so ReleaseObjects must leave it able to run further
            ' commands.
            rdr.Dispose()
            rdr.Close()
            dbAccess.ReleaseObjects()

            ' 'INI' marks the first history entry for a role; UpdateRole writes 'UPD' once a
            ' RoleHistory row exists.
            If (bTrack) Then
                alParam.Clear()

                strSQL = "INSERT INTO RoleHistory VALUES (?, ?, ?, ?, ?, 'INI')"
                alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, mRole.RoleName))
                alParam.Add(New DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, dteOccurence))
                alParam.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))
                dbAccess.ExecuteNonQuery(strSQL, alParam)

            End If

            ' A role with Features set to Nothing is saved with no links, so intNumRows stays 0
            ' and no cache entry is removed.
            If Not mRole.Features Is Nothing Then
                For Each mFeature In mRole.Features

                    ' Signature input is the GetCPGuid text of the role id, "|", then the feature
                    ' code; LoadRole and LoadRoles recompute exactly this to verify the link.
                    strKey = xmlDoc.GenerateSignature(DataAccess.DBAccess.GetCPGuid(mRole.RoleId) + "|" + mFeature.FeatureCode)

                    alParam.Clear()
                    strSQL = "INSERT INTO RoleFeature(RoleId, FeatureCode, Signature, " & _
                            "UpdatedBy, UpdatedOn) " & "VALUES(?,?,?,?,?)"

                    alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                    alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                    alParam.Add(New DataAccess.CPDBParameter("@Signature", DbType.String, strKey))
                    alParam.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, New Guid(sResourceId)))
                    alParam.Add(New DataAccess.CPDBParameter("@UpdatedOn", DbType.DateTime, DateTime.Now))
                    ' The affected-row counts are summed so the cache step below knows whether any
                    ' link was actually inserted.
                    intNumRows = intNumRows + dbAccess.ExecuteNonQuery(strSQL, alParam)

                    ' With tracking on, each feature costs three extra statements: a name lookup
                    ' and two history inserts.
                    If bTrack Then
                        alParam.Clear()

                        strSQL = "SELECT NAME FROM FEATUREDESCRIPTION  WITH (NOLOCK) WHERE FEATURECODE=?"
                        alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                        rdr = dbAccess.ExecuteReader(strSQL, alParam)

                        If (rdr.Read()) Then
                            ' The feature name only feeds the history rows. If no description row
                            ' is found, strFeatureName keeps its previous value.
                            strFeatureName = CType(rdr.GetValue(0), String)
                        End If
                        rdr.Dispose()
                        rdr.Close()
                        dbAccess.ReleaseObjects()

                        alParam.Clear()

                        ' SecurityHistoryChanges records the change itself ('NEW');
                        ' SecurityHistory, below, records the feature as part of the role's
                        ' resulting feature set.
                        strSQL = "INSERT INTO SecurityHistoryChanges VALUES (?, ?, ?, ?, 'NEW') "
                        alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                        alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                        alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                        alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, strFeatureName))
                        dbAccess.ExecuteNonQuery(strSQL, alParam)

                        alParam.Clear()

                        strSQL = "INSERT INTO SecurityHistory VALUES (?, ?, ?, ?)"
                        alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                        alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                        alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                        alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, strFeatureName))
                        dbAccess.ExecuteNonQuery(strSQL, alParam)

                    End If

                Next
            End If

            'Clear Permission Cache
            If intNumRows > 0 Then
                ' This removes only the saving resource's entry in the ResourceFeature region, keyed by its
                ' upper-case GUID. It runs only when at least one RoleFeature row was inserted, so
                ' a role saved with no features clears nothing.
                MemCache.CacheRemove(New Guid(sResourceId).ToString.ToUpper, CacheRegion.ResourceFeature, True)
            End If

            ' True is the only value returned; any failure surfaces as an exception instead of
            ' False.
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' The reader may still be open if an exception occurred between ExecuteReader and the
            ' explicit close above.
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                End If
                rdr.Dispose()
            End If

            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Applies a role edit: updates the Role row, inserts links for new features (after a license
    ''' check), deletes links for features marked Deleted, and records history when the feature set
    ''' changed and tracking is on. Returns ROLE_LICENSE_MAXED as soon as a new feature's users
    ''' exceed available licenses; otherwise ROLE_SUCCESS. When the role row does not exist or the
    ''' role is marked Deleted, nothing is written and ROLE_SUCCESS is returned.
    ''' </summary>
    Public Shared Function UpdateRole(ByVal mRole As Role, ByVal sResourceId As String) As ROLE_STATUS

        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim mFeature As Feature
        Dim xmlDoc As New Crypto
        ' Nothing converts to 0, which is ROLE_SUCCESS.
        Dim intStatus As ROLE_STATUS = Nothing
        Dim strKey As String = String.Empty
        Dim RecordInDB As Object = Nothing
        Dim RequestRecord As Boolean = False
        Dim bTrack As Boolean = False
        Dim IdHistory As String = String.Empty
        Dim dteOccurence As DateTime = DateTime.Now
        Dim rdr As IDataReader = Nothing
        Dim strFeatureName As String = String.Empty
        Dim strResult As String = String.Empty
        ' Nothing converts to False for a Boolean.
        Dim retrieve As Boolean = Nothing
        Dim lngRecords As Long = 0

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess
        Dim intNumRows As Integer = 0

        Try
            intStatus = ROLE_STATUS.ROLE_SUCCESS
            strSQL = "SELECT RoleId FROM Role WHERE RoleId = ?"
            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
            RecordInDB = dbAccess.ExecuteScalar(strSQL, alParam)

            ' Both conditions are evaluated (And does not short-circuit), which is harmless here
            ' because neither side can throw.
            If (Not RecordInDB Is Nothing And Not mRole.Deleted) Then
                alParam.Clear()
                strSQL = "SELECT FeatureCode FROM RoleFeature  WITH (NOLOCK) WHERE RoleId=? "
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                rdr = dbAccess.ExecuteReader(strSQL, alParam)

                ' Builds a "|"-terminated list of existing codes and counts them. For example,
                ' links A and B give strResult "A|B|" and lngRecords 2.
                While (rdr.Read())
                    strResult += rdr.GetString(0) + "|"
                    lngRecords += 1
                End While

                rdr.Dispose()
                rdr.Close()
                dbAccess.ReleaseObjects()

                ' This loop only decides whether the feature set differs from the database, to
                ' decide if history is worth recording. Each requested, non-deleted code found in
                ' strResult decrements the count, and a code not found marks a change at once.
                For Each mFeature In mRole.Features
                    If (Not mFeature.Deleted) Then
                        ' IndexOf is a plain substring search on strResult, so a code counts as
                        ' present whenever its text occurs anywhere in the list.
                        If strResult.IndexOf(mFeature.FeatureCode) = -1 Then
                            RequestRecord = True
                            Exit For
                        Else
                            lngRecords = lngRecords - 1
                        End If
                    End If
                Next
                ' A leftover count means the request no longer lists some stored links. Example:
                ' database A,B (count 2), request A only, gives 2 - 1 = 1, so a change is
                ' recorded; request A,B gives 0 and no change.
                If lngRecords <> 0 Then
                    RequestRecord = True
                End If

                alParam.Clear()
                strSQL = "SELECT SecurityTracking FROM SERVERSETTINGS  WITH (NOLOCK) "
                rdr = dbAccess.ExecuteReader(strSQL)

                If (rdr.Read()) Then
                    bTrack = CType(rdr.GetValue(0), Boolean)
                End If

                ' Tracking is switched off when the feature set is unchanged, so an edit that only
                ' alters Name or Description writes no history.
                If (Not RequestRecord) Then
                    bTrack = False
                End If

                If (bTrack) Then
                    IdHistory = "{" + Guid.NewGuid().ToString().ToUpper + "}"
                End If

                rdr.Dispose()
                rdr.Close()
                dbAccess.ReleaseObjects()

                ' The Role row is always updated once the role exists. Placeholder order is Name,
                ' Description, UpdatedBy, UpdatedOn, RoleId, and the parameters must be added in
                ' that order.
                strSQL = "UPDATE Role SET Name = ?, Description = ?, UpdatedBy = ?, UpdatedOn = ? WHERE RoleId = ?"
                alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, mRole.RoleName))
                alParam.Add(New DataAccess.CPDBParameter("@Description", DbType.String, mRole.Description))
                alParam.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, New Guid(sResourceId)))
                alParam.Add(New DataAccess.CPDBParameter("@UpdatedOn", DbType.DateTime, DateTime.Now))
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                dbAccess.ExecuteNonQuery(strSQL, alParam)

                If (bTrack) Then
                    alParam.Clear()
                    ' An existing RoleHistory row for this role decides whether this entry is
                    ' written as 'UPD' or as a first 'INI'.
                    strSQL = "SELECT 1 FROM RoleHistory  WITH (NOLOCK) WHERE RoleId = ?"
                    alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                    RecordInDB = dbAccess.ExecuteScalar(strSQL, alParam)

                    If Not (RecordInDB Is Nothing) Then
                        retrieve = True
                    End If

                    alParam.Clear()
                    If (retrieve) Then
                        strSQL = "INSERT INTO RoleHistory VALUES (?, ?, ?, ?, ?, 'UPD')"
                    Else
                        strSQL = "INSERT INTO RoleHistory VALUES (?, ?, ?, ?, ?, 'INI')"
                    End If
                    alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                    alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                    alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, mRole.RoleName))
                    alParam.Add(New DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, dteOccurence))
                    alParam.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))
                    dbAccess.ExecuteNonQuery(strSQL, alParam)
                End If

                ' Each requested feature falls into one of four cases by whether its link exists
                ' and whether it is marked Deleted: new and kept adds a link, existing and deleted
                ' removes it, existing and kept only writes history, and missing and deleted does
                ' nothing.
                For Each mFeature In mRole.Features
                    RecordInDB = Nothing
                    alParam.Clear()
                    strSQL = "SELECT rf.RoleId FROM RoleFeature rf WHERE rf.RoleId = ? AND rf.FeatureCode = ?"
                    alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                    alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                    ' ExecuteScalar yields Nothing when there is no row, which is how the link's
                    ' absence is detected below.
                    RecordInDB = dbAccess.ExecuteScalar(strSQL, alParam)

                    alParam.Clear()
                    ' The name is looked up for every feature, tracked or not, because the history
                    ' branches below may need it.
                    strSQL = "SELECT NAME FROM FEATUREDESCRIPTION  WITH (NOLOCK) WHERE FEATURECODE=?"
                    alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                    rdr = dbAccess.ExecuteReader(strSQL, alParam)

                    If (rdr.Read()) Then
                        strFeatureName = CType(rdr.GetValue(0), String)
                    End If
                    rdr.Dispose()
                    rdr.Close()
                    dbAccess.ReleaseObjects()

                    ' A new link for a feature that is not being removed.
                    If (RecordInDB Is Nothing And Not mFeature.Deleted) Then

                        ' Licenses are checked and usage is raised before the link is inserted. On
                        ' failure the method returns at once; the Role update and any features
                        ' handled earlier in this loop stay written.
                        intStatus = UpgradeRoleUsers(mRole.RoleId, mFeature.FeatureCode)
                        If (intStatus <> ROLE_STATUS.ROLE_SUCCESS) Then
                            Return intStatus
                        End If

                        ' Always true here, since the branch is only entered for features not
                        ' marked Deleted.
                        If (Not mFeature.Deleted) Then
                            ' Same signing text as SaveRole, so LoadRole and LoadRoles can verify
                            ' links written by either method.
                            strKey = xmlDoc.GenerateSignature(DataAccess.DBAccess.GetCPGuid(mRole.RoleId) + "|" + mFeature.FeatureCode)

                            alParam.Clear()
                            strSQL = "INSERT INTO RoleFeature(RoleId, FeatureCode, Signature, " & _
                                    "UpdatedBy, UpdatedOn) " & "VALUES(?,?,?,?,?)"

                            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                            alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                            alParam.Add(New DataAccess.CPDBParameter("@Signature", DbType.String, strKey))
                            alParam.Add(New DataAccess.CPDBParameter("@UpdatedBy", DbType.Guid, New Guid(sResourceId)))
                            alParam.Add(New DataAccess.CPDBParameter("@UpdatedOn", DbType.DateTime, DateTime.Now))
                            ' Inserted and deleted link counts both feed intNumRows, which gates
                            ' the cache clear after the loop.
                            intNumRows = intNumRows + dbAccess.ExecuteNonQuery(strSQL, alParam)

                            ' A new link gets both a 'NEW' change row and a SecurityHistory row,
                            ' so SecurityHistory under this history id lists the role's resulting
                            ' features.
                            If bTrack Then
                                alParam.Clear()

                                strSQL = "INSERT INTO SecurityHistoryChanges VALUES (?, ?, ?, ?, 'NEW') "
                                alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                                alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                                alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, strFeatureName))
                                dbAccess.ExecuteNonQuery(strSQL, alParam)

                                alParam.Clear()

                                strSQL = "INSERT INTO SecurityHistory VALUES (?, ?, ?, ?)"
                                alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                                alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                                alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, strFeatureName))
                                dbAccess.ExecuteNonQuery(strSQL, alParam)

                            End If

                        End If

                    ElseIf (Not RecordInDB Is Nothing And mFeature.Deleted) Then
                        ' Existing link for a feature marked Deleted: the link is removed, a 'DEL'
                        ' change is logged when tracking, and the licenses held through it are
                        ' released.
                        alParam.Clear()
                        strSQL = "DELETE FROM RoleFeature WHERE RoleId = ? AND FeatureCode = ?"
                        alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                        alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                        intNumRows = intNumRows + dbAccess.ExecuteNonQuery(strSQL, alParam)

                        If bTrack Then
                            alParam.Clear()

                            ' A removed feature gets only a change row and no SecurityHistory row,
                            ' so it drops out of the resulting feature set recorded for this
                            ' history id.
                            strSQL = "INSERT INTO SecurityHistoryChanges VALUES (?, ?, ?, ?, 'DEL') "
                            alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                            alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                            alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, strFeatureName))
                            dbAccess.ExecuteNonQuery(strSQL, alParam)

                        End If

                        ' The role id is passed as braced upper-case text because RemoveRoleUsers
                        ' parses a string with New Guid. bRemoveRole False limits the release to
                        ' this one feature.
                        If (Not RemoveRoleUsers("{" + mRole.RoleId.ToString().ToUpper + "}", False, mFeature.FeatureCode)) Then
                            Exit Function
                        End If

                    ElseIf Not (RecordInDB Is Nothing) Then

                        ' An unchanged link only gets a SecurityHistory row, so the recorded set
                        ' for this history id also includes features that were kept.
                        If (bTrack) Then
                            alParam.Clear()

                            strSQL = "INSERT INTO SecurityHistory VALUES (?, ?, ?, ?)"
                            alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, mRole.RoleId))
                            alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, mFeature.FeatureCode))
                            alParam.Add(New DataAccess.CPDBParameter("@Name", DbType.String, strFeatureName))
                            dbAccess.ExecuteNonQuery(strSQL, alParam)

                        End If

                    End If
                Next
            End If

            'Clear Permission Cache
            If intNumRows > 0 Then
                ' A changed role affects every resource that holds it, so the whole ResourceFeature region is
                ' cleared, not one resource's entry. This happens only when links were added or
                ' removed.
                MemCache.CacheClearRegion(CacheRegion.ResourceFeature, True)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                End If
                rdr.Dispose()
            End If
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
        End Try

        ' Reached with ROLE_SUCCESS unless UpgradeRoleUsers already returned a different status
        ' above.
        Return intStatus

    End Function

    ''' <summary>
    ''' Removes a role and everything attached to it: released licenses, resource assignments,
    ''' feature links, dashboard, multi-purpose and open-task entries, with history generated by
    ''' stored procedures. Returns True once the deletes ran, otherwise the Boolean default of
    ''' False. Both ids must parse as Guids.
    ''' </summary>
    Public Shared Function DeleteRole(ByVal sRoleId As String, ByVal sResourceId As String) As Boolean

        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim retrieve As Boolean = Nothing
        Dim IdHistory As String = String.Empty
        Dim dteOccurence As DateTime = DateTime.Now
        Dim rdr As IDataReader = Nothing

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess
        Dim intRowCount As Integer = 0

        Try

            ' The tracking flag is kept in retrieve and decides whether GenerateDelRoleHistory
            ' runs.
            strSQL = "SELECT SecurityTracking FROM SERVERSETTINGS  WITH (NOLOCK) "
            rdr = dbAccess.ExecuteReader(strSQL)

            If rdr.Read() Then
                retrieve = CType(rdr.GetValue(0), Boolean)
            End If

            If retrieve Then
                IdHistory = "{" + Guid.NewGuid().ToString().ToUpper + "}"
            End If

            rdr.Dispose()
            rdr.Close()
            dbAccess.ReleaseObjects()

            alParam.Clear()

            ' Licenses are released before any rows are deleted; the deletes run only when
            ' RemoveRoleUsers returns True.
            If (RemoveRoleUsers(sRoleId, True)) Then

                ' This procedure runs whether or not tracking is on, and before the ResourceRole
                ' rows for the role are deleted.
                strSQL = "GenerateDelRoleResHistory"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                alParam.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))
                dbAccess.ExecuteNonQuery(strSQL, alParam, CommandType.StoredProcedure)

                alParam.Clear()

                ' The ResourceRole and RoleFeature delete counts are summed, and only they decide
                ' whether the caches are cleared below.
                strSQL = "DELETE FROM ResourceRole WHERE RoleId = ?"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                intRowCount = intRowCount + dbAccess.ExecuteNonQuery(strSQL, alParam)

                If retrieve Then
                    alParam.Clear()

                    ' Runs only when tracking is on, and before the role's RoleFeature and Role
                    ' rows are deleted.
                    strSQL = "GenerateDelRoleHistory"
                    alParam.Add(New DataAccess.CPDBParameter("@HistoryId", DbType.Guid, New Guid(IdHistory)))
                    alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                    alParam.Add(New DataAccess.CPDBParameter("@CreatedOn", DbType.DateTime, dteOccurence))
                    alParam.Add(New DataAccess.CPDBParameter("@CreatedBy", DbType.Guid, New Guid(sResourceId)))
                    dbAccess.ExecuteNonQuery(strSQL, alParam, CommandType.StoredProcedure)
                End If

                alParam.Clear()
                strSQL = "DELETE FROM RoleFeature WHERE RoleId = ?"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                intRowCount = intRowCount + dbAccess.ExecuteNonQuery(strSQL, alParam)

                alParam.Clear()
                strSQL = "DELETE FROM DashboardAccessRoles WHERE RoleId = ?"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                dbAccess.ExecuteNonQuery(strSQL, alParam)

                alParam.Clear()
                strSQL = "DELETE FROM Role WHERE RoleId = ?"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                dbAccess.ExecuteNonQuery(strSQL, alParam)

                alParam.Clear()
                strSQL = "DELETE FROM MultiPurposeRoles WHERE RoleId = ?"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                dbAccess.ExecuteNonQuery(strSQL, alParam)

                ' alParam is not cleared, so the single RoleId parameter added for
                ' MultiPurposeRoles binds to this statement's placeholder too.
                strSQL = "DELETE FROM OpenTaskRoles WHERE RoleId = ?"
                dbAccess.ExecuteNonQuery(strSQL, alParam)

                ' Assigning the function name sets the return value without leaving the function,
                ' so the cache step below still runs.
                DeleteRole = True

            End If

            'Clear Permission Cache
            If intRowCount > 0 Then
                ' The saving resource's ResourceFeature entry is removed, and regions 3 and 5 are
                ' cleared entirely.
                MemCache.CacheRemove(New Guid(sResourceId).ToString().ToUpper, CacheRegion.ResourceFeature, True)
                MemCache.CacheClearRegion(CType(3, CacheRegion), True) 'View cache
                MemCache.CacheClearRegion(CType(5, CacheRegion), True) 'menu cache
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                End If
                rdr.Dispose()
            End If
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
        End Try

    End Function

    Public Shared Function GetUsersToUpgrade(ByVal RoleId As Guid, ByVal FeatureCode As String) As DataSet

        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim ds As New DataSet
        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            strSQL = "GetRoleUserByLicenseType"
            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, RoleId))
            alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, FeatureCode))
            ds = dbAccess.ExecuteDataSet(strSQL, alParam, CommandType.StoredProcedure)

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Checks whether the users who would gain sFeatureCode through this role fit within its
    ''' available licenses and, if so, raises usage by that many. Returns ROLE_LICENSE_MAXED when
    ''' they do not fit, otherwise ROLE_SUCCESS.
    ''' </summary>
    Private Shared Function UpgradeRoleUsers(ByVal sRoleId As Guid, ByVal sFeatureCode As String) As ROLE_STATUS

        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim oResults As Object = Nothing
        Dim cpLicenses As CPLicenses = Nothing
        Dim intCnt, intLicsAval As Integer
        Dim eStatus As ROLE_STATUS

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            strSQL = "GetRoleUserByLicenseType"
            alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, sRoleId))
            alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, sFeatureCode))
            alParam.Add(New DataAccess.CPDBParameter("@ReturnCountOnly", DbType.Boolean, True))
            ' With @ReturnCountOnly True, the procedure is expected to return a single count read
            ' through ExecuteScalar.
            oResults = dbAccess.ExecuteScalar(strSQL, alParam, CommandType.StoredProcedure)

            ' A Nothing result skips the license check entirely and the method reports success.
            If Not oResults Is Nothing Then

                cpLicenses = New CPLicenses
                ' Available licenses are only fetched when there is a count to compare against.
                intLicsAval = cpLicenses.GetLicensesAvailable(sFeatureCode)

                If Integer.TryParse(oResults.ToString, intCnt) Then
                    ' Example: 5 users with 3 licenses available gives MAXED and usage is left
                    ' unchanged; 3 users with 3 available passes and usage rises by 3. A result
                    ' that does not parse as an integer skips both steps.
                    If (intCnt > intLicsAval) Then
                        eStatus = ROLE_STATUS.ROLE_LICENSE_MAXED
                        Return eStatus
                    Else
                        cpLicenses.ModifyUsage(sFeatureCode, intCnt, True)
                    End If
                End If

            End If

            ' Success also covers the cases where no count was returned or it could not be parsed.
            eStatus = ROLE_STATUS.ROLE_SUCCESS

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
            oResults = Nothing
        End Try

        Return eStatus

    End Function

    ''' <summary>
    ''' Releases license usage for a role's users. With bRemoveRole True it releases for the whole
    ''' role; otherwise only for sFeatureCode. sRoleId must parse as a Guid. Returns True or throws;
    ''' callers branch on the result.
    ''' </summary>
    Private Shared Function RemoveRoleUsers(ByVal sRoleId As String, ByVal bRemoveRole As Boolean, Optional ByVal sFeatureCode As String = "") As Boolean

        Dim cpLicenses As CPLicenses = New CPLicenses
        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim rdr As IDataReader = Nothing
        Dim oAvailLicsReleasable As Object = Nothing
        Dim intAvailLicsReleasable As Integer

        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            ' Whole-role removal: each row returned by GetRoleAvailableForDeletion releases one
            ' license of the feature code in its second column.
            If (bRemoveRole) Then
                strSQL = "GetRoleAvailableForDeletion"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                rdr = dbAccess.ExecuteReader(strSQL, alParam, CommandType.StoredProcedure)

                While (rdr.Read())
                    ' GetString(1) is the zero-based second column, which must hold a non-null
                    ' string.
                    cpLicenses.ModifyUsage(rdr.GetString(1), 1, False)
                End While
            Else
                strSQL = "GetRFAvailableForDeletion"
                alParam.Add(New DataAccess.CPDBParameter("@RoleId", DbType.Guid, New Guid(sRoleId)))
                alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, sFeatureCode))
                ' Single-feature removal: the procedure returns how many licenses of that feature
                ' can be released, and they are released in one ModifyUsage call.
                oAvailLicsReleasable = dbAccess.ExecuteScalar(strSQL, alParam, CommandType.StoredProcedure)
                If Not oAvailLicsReleasable Is Nothing Then
                    If Integer.TryParse(oAvailLicsReleasable.ToString, intAvailLicsReleasable) Then
                        cpLicenses.ModifyUsage(sFeatureCode, intAvailLicsReleasable, False)
                    End If
                End If
            End If

            ' The return sits inside Try, so the Finally block below still closes the reader and
            ' releases the connection.
            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not rdr Is Nothing Then
                If Not rdr.IsClosed Then
                    rdr.Close()
                End If
                rdr.Dispose()
            End If
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
            oAvailLicsReleasable = Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Looks up a feature's name by its code. Returns an empty string when no FeatureDescription
    ''' row matches; with several matching rows, ExecuteScalar takes the first column of the first
    ''' row.
    ''' </summary>
    Public Shared Function GetFeatureName(ByVal FeatureCode As String) As String

        Dim alParam As ArrayList = New ArrayList
        Dim strSQL As String = String.Empty
        Dim Result As Object
        Dim FeatureName As String = String.Empty
        Dim dbAccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try
            strSQL = "SELECT Name FROM FeatureDescription WHERE FeatureCode = ?"
            alParam.Add(New DataAccess.CPDBParameter("@FeatureCode", DbType.String, FeatureCode))
            Result = dbAccess.ExecuteScalar(strSQL, alParam)
            If (Not Result Is Nothing) Then
                FeatureName = CType(Result, String)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dbAccess Is Nothing Then dbAccess.ReleaseObjects()
            alParam = Nothing
        End Try

        Return FeatureName

    End Function

    'Gets All the Features assigned to a  Resource
    Public Shared Function GetResourceFeatures(ByVal sResourceID As String, Optional ByVal bMobile As Boolean = False) As Hashtable
        ' Every feature check below delegates to SQLDependency.FeatureCache; this class adds no
        ' logic of its own to them.
        Return SQLDependency.FeatureCache.GetResourceFeatures(sResourceID, bMobile)
    End Function

    'Gets  specific Features Code assigned to a  Resource
    Public Shared Function GetResourceFeatures(ByVal sResourceId As String, ByVal sFeatureList As String, Optional ByVal bMobile As Boolean = False) As List(Of String)
        Return SQLDependency.FeatureCache.GetResourceFeatures(sResourceId, sFeatureList, bMobile)
    End Function

    ' Checks if the resource has the feature
    Public Shared Function CheckFeature(ByVal sResourceid As String, ByVal sFeature As String) As Boolean
        Return SQLDependency.FeatureCache.CheckFeature(sResourceid, sFeature)
    End Function

    Public Shared Function CheckFeature(ByVal resourceId As Guid, ByVal sFeature As String) As Boolean
        ' Guid.ToString() yields lowercase hyphenated text without braces, so the Guid overloads
        ' hand the cache that form of the id.
        Return SQLDependency.FeatureCache.CheckFeature(resourceId.ToString, sFeature)
    End Function

    Public Shared Function CheckFeature(ByVal sResourceid As String, ByVal sFeature As String, ByVal bMobile As Boolean, ByVal bByPassBrowser As Boolean) As Boolean
        Return SQLDependency.FeatureCache.CheckFeature(sResourceid, sFeature, bMobile, bByPassBrowser)
    End Function

    ' Checks if the resource has the feature and bypass the browser check for desktop.
    Public Shared Function CheckFeature(ByVal resourceId As Guid, ByVal sFeature As String, ByVal bMobile As Boolean, ByVal bByPassBrowser As Boolean) As Boolean
        Return SQLDependency.FeatureCache.CheckFeature(resourceId.ToString, sFeature, bMobile, bByPassBrowser)
    End Function

    Public Shared Function CheckFeature(ByVal sResourceid As String, ByVal sFeature As String, ByVal bMobile As Boolean) As Boolean
        Return SQLDependency.FeatureCache.CheckFeature(sResourceid, sFeature, bMobile)
    End Function

    Public Shared Function CheckFeature(ByVal resourceId As Guid, ByVal sFeature As String, ByVal bMobile As Boolean) As Boolean
        Return SQLDependency.FeatureCache.CheckFeature(resourceId.ToString, sFeature, bMobile)
    End Function

    ' Checks if the resource has any one of the given features
    Public Shared Function CheckFeatures(ByVal sResourceid As String, ByVal sFeatures As String) As Boolean
        Return SQLDependency.FeatureCache.CheckFeatures(sResourceid, sFeatures)
    End Function

    Public Shared Function CheckFeatures(ByVal resourceId As Guid, ByVal sFeatures As String) As Boolean
        Return SQLDependency.FeatureCache.CheckFeatures(resourceId.ToString, sFeatures)
    End Function

    ' Checks if the resource has any administrative privilege.
    Public Shared Function CheckUserHasAdminFeature(ByVal sResourceid As String) As Boolean
        ' Both CheckUserHasAdminFeature overloads pass through to FeatureCache.CheckAdminFeature,
        ' the Guid one after converting with ToString.
        Return SQLDependency.FeatureCache.CheckAdminFeature(sResourceid)
    End Function

    ' Checks if the resource has any administrative privilege.
    Public Shared Function CheckUserHasAdminFeature(ByVal resourceId As Guid) As Boolean
        Return SQLDependency.FeatureCache.CheckAdminFeature(resourceId.ToString)
    End Function

    ' Checks if the resource has feature(s) for a particular customer or engagement or invoice.
    Public Shared Function AccessCheckForResource(ByVal sResourceId As String, ByVal sCustomerId As String, Optional ByVal sEngagementId As String = "", Optional ByVal sInvoiceId As String = "") As Boolean

        ' Asks the database function F_AccessCheckForResource whether the resource may access the
        ' given customer, engagement or invoice, and returns its Boolean answer.
        Dim alParams As New ArrayList
        Dim strSQL As String = String.Empty
        Dim bResult As Boolean = False
        Dim dbaccess As DataAccess.DBAccess = New DataAccess.DBAccess

        Try

            ' The four placeholders bind in order: resource, customer, engagement, invoice.
            strSQL = "SELECT dbo.F_AccessCheckForResource(?, ?, ?,?)"

            alParams.Add(New DataAccess.CPDBParameter("@ResourceId", DbType.Guid, New Guid(sResourceId)))

            ' sCustomerId must not be Nothing, since Equals is called on it. An empty id is sent
            ' as DBNull; any other value must parse as a Guid.
            If sCustomerId.Equals(String.Empty) Then
                alParams.Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, DBNull.Value))
            Else
                alParams.Add(New DataAccess.CPDBParameter("@CustomerId", DbType.Guid, New Guid(sCustomerId)))
            End If

            If (Not sEngagementId.Equals(String.Empty)) Then
                alParams.Add(New DataAccess.CPDBParameter("@EngagementId", DbType.Guid, New Guid(sEngagementId)))
            Else
                alParams.Add(New DataAccess.CPDBParameter("@EngagementId", DbType.Guid, DBNull.Value))
            End If

            If (Not sInvoiceId.Equals(String.Empty)) Then
                alParams.Add(New DataAccess.CPDBParameter("@InvoiceId", DbType.Guid, New Guid(sInvoiceId)))
            Else
                alParams.Add(New DataAccess.CPDBParameter("@InvoiceId", DbType.Guid, DBNull.Value))
            End If

            ' If ExecuteScalar returns Nothing, the conversion yields False.
            bResult = CType(dbaccess.ExecuteScalar(strSQL, alParams), Boolean)

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            If Not dbaccess Is Nothing Then dbaccess.ReleaseObjects()
            alParams = Nothing
        End Try

        ' bResult stays False unless the query ran and returned a true value; failures are
        ' rethrown instead of returning False.
        Return bResult

    End Function

#End Region

End Class
