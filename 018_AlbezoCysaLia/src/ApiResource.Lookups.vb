' Holds the resource lookups and a role and feature update for the API resource object. Every
' public method clones the shared error object mCPEx into a local copy, stamps the call site, does
' its work, and in Finally copies the local error back into mCPEx and writes logs, so callers read
' failures from mCPEx rather than from exceptions. The lookup methods need mCPCon to be connected
' and hand it to a temporary ApiLookup. When not connected, or when a step throws, they return an
' empty DataSet or string. UpdateRolesAndFeatures loads a resource by id, reconciles its roles and
' features against pipe-delimited lists, and saves it. GetUDFCodeOptions relies on the resource
' already being loaded, so that ResourceId, Name and mCPVars are filled.
Imports Albezo.GlobalSettings
Imports Albezo.CysaLia.Base
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices
Imports Albezo.CommonServices.DataAccess
Imports System.Xml

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IResourceBase

#Region "Public Methods"

    ''' <summary>
    ''' The role and feature collections are replaced, not merged. For example, existing roles {A,B}
    ''' and sRoles "B|C" remove A, keep B and add C. Returns 0 after a successful save, -7 for a bad
    ''' id, CPERR_CONNECTION_NOT_VALID when validation fails, and -1 when the save fails or rules
    ''' are broken. If an exception escapes before any of these codes is set, it keeps the initial
    ''' -9.
    ''' </summary>
    Public Function UpdateRolesAndFeatures(sResourceId As String, sRoles As String, sFeatures As String) As Integer Implements Albezo.Base.BusinessBase.IResourceBase.UpdateRolesAndFeatures
        Dim ex As ApiException = mCPEx.Clone
        Dim r As Integer = -9
        Try
            ex.SetSource(New StackFrame)
            _Action = CPObjectAction.Edit
            InitializeGlobalContext()
            Dim valid As Boolean = False
            valid = validateConnection()
            If (Not valid) Then
                r = CPERR_CONNECTION_NOT_VALID
                mCPEx.SetError(r, "")
                ' Exit Try still runs the Finally block, so the error is logged and r is returned.
                Exit Try
            End If
            If (Not COMUtility.IsValidId(sResourceId, False)) Then
                r = -7
                ex.SetError(r, "sResourceId")
                Exit Try
            End If
            _oResource = Albezo.BusinessServices.Resource.ResourceEntity.GetResource(New Guid(sResourceId), False)
            ' RemoveEmptyEntries drops blanks from inputs such as "A||B|", so no empty id is
            ' parsed. An empty sRoles gives an empty array, which removes every existing role.
            Dim roles As String() = sRoles.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
            ' The HashSet is a snapshot of the current ids, so removing items from
            ' _oResource.Roles inside the loop below does not disturb the enumeration.
            Dim existingRoleIds As Object = New HashSet(Of String)(_oResource.Roles.Select(Function(x) x.RoleId.ToString()))
            ' Comparison ignores case, so an upper-case GUID string in sRoles matches the
            ' lower-case form produced by Guid.ToString. Except also drops duplicate ids in the
            ' input.
            Dim newRoleIds As Object = roles.Except(existingRoleIds, StringComparer.OrdinalIgnoreCase)
            For Each existingRoleId As Object In existingRoleIds
                If (Not roles.Contains(existingRoleId, StringComparer.OrdinalIgnoreCase)) Then
                    ' existingRoleId was produced by the same ToString call, so an exact
                    ' comparison finds the entity.
                    Dim RolesToBeRemove As BusinessServices.Resource.RoleEntity = _oResource.Roles.FirstOrDefault(Function(x) x.RoleId.ToString() = existingRoleId.ToString())
                    _oResource.Roles.Remove(RolesToBeRemove)
                End If
            Next
            For Each newRoleId As String In newRoleIds
                Dim newRoleEntity As BusinessServices.Resource.RoleEntity = _oResource.Roles.NewItem()
                ' A non-GUID entry makes New Guid throw. The outer Catch takes it before any save,
                ' and r stays -9.
                newRoleEntity.RoleId = New Guid(newRoleId)
            Next
            Dim features As String() = sFeatures.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
            Dim existingFeatureCodes As Object = New HashSet(Of String)(_oResource.Features.Select(Function(x) x.FeatureCode))
            Dim newFeatureCodes As Object = features.Except(existingFeatureCodes, StringComparer.OrdinalIgnoreCase)
            For Each existingFeatureCode As Object In existingFeatureCodes
                ' The feature code "BUL" is left out of reconciliation. It is kept even when
                ' missing from sFeatures, and it is never added from the input.
                If (String.Compare(existingFeatureCode.ToString(), "BUL", True) <> 0) Then
                    If (Not features.Contains(existingFeatureCode, StringComparer.OrdinalIgnoreCase)) Then
                        Dim FeaturesToBeRemoved As BusinessServices.Resource.FeatureEntity = _oResource.Features.FirstOrDefault(Function(x) x.FeatureCode = existingFeatureCode)
                        _oResource.Features.Remove(FeaturesToBeRemoved)
                    End If
                End If
            Next
            For Each newFeatureCode As String In newFeatureCodes
                If (String.Compare(newFeatureCode, "BUL", True) <> 0) Then
                    Dim NewFeature As BusinessServices.Resource.FeatureEntity = _oResource.Features.NewItem()
                    ' New codes are stored upper-case. Because matching above ignores case, "abc"
                    ' and "ABC" count as the same feature.
                    NewFeature.FeatureCode = newFeatureCode.ToUpper()
                End If
            Next
            ' The web password and ExternalClient flag are set on each call before the save is
            ' attempted.
            _oResource.WebPassword = GetWebPassword(sResourceId)
            _oResource.ExternalClient = True
            ' In CSLA, IsSavable needs the object to be both changed and valid. Otherwise the
            ' broken rules are collected into the error message instead of saving.
            If _oResource.IsSavable Then
                Try
                    ' A CSLA Save returns a new object instance, so the field is reassigned to the
                    ' saved copy.
                    _oResource = _oResource.Save()
                    r = 0
                Catch ire As Csla.DataPortalException
                    r = -1
                    mCPEx.SetError(-1, GetReturnMessage(ire.BusinessException.Message))
                Catch ex0 As Exception
                    r = -1
                    mCPEx.CopyError(ex0)
                End Try
            Else
                r = -1
                Dim sbError = New System.Text.StringBuilder()
                For Each oRule In _oResource.GetAllBrokenRules()
                    ' Each broken rule adds one line with its name and description.
                    sbError.AppendFormat("RuleName: {0} Description: {1}", oRule.RuleName, oRule.Description)
                    sbError.AppendLine()
                Next
                ex.SetError(-1, sbError.ToString())
            End If
        Catch ex0 As Exception
            ex.CopyError(ex0)
        Finally
            ' Runs on every path, including Exit Try. Clearing _oResource leaves the object with
            ' no loaded resource once the call ends.
            mCPEx.CopyError(ex)
            mCPEx.WriteLogs()
            ex.Dispose()
            _oResource = Nothing
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Delegates to ApiLookup.GetUDF for the Resource entity. Note that the arguments are passed in
    ''' a different order: retOption, sResourceId, sWorkgroupId, sActionResourceId. Returns an empty
    ''' string when there is no connection or when the lookup throws.
    ''' </summary>
    Public Function GetUDF(ByVal sWorkgroupId As String, Optional ByVal sActionResourceId As String = "", Optional ByVal sResourceId As String = "", _
                    Optional ByVal retOption As CPUDFReturnType = CPUDFReturnType.ALL) As String Implements Albezo.Base.BusinessBase.IResourceBase.GetUDF
        Dim s As String = String.Empty
        Dim cpex As ApiException = mCPEx.Clone
        Dim oLookup As ApiLookup = New ApiLookup
        Try
            cpex.SetSource(New StackFrame)
            _Action = CPObjectAction.Search
            If mCPCon.Connected Then
                oLookup.CPConnection = mCPCon
                _Action = CPObjectAction.Search
                s = oLookup.GetUDF(CPEntity.Resource, retOption, sResourceId, sWorkgroupId, sActionResourceId)
            Else
                cpex.SetError(-25, "No database connection", True)
            End If
        Catch ex As Exception
            cpex.CopyError(ex)
            s = String.Empty
        Finally
            mCPEx.CopyError(cpex)
            mCPEx.WriteLogs()
            cpex.Dispose()
            oLookup.Dispose()
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Returns the options for a user-defined code. If the code has filter fields, they are first
    ''' filled from the loaded resource and then sent along as filter XML.
    ''' </summary>
    Public Function GetUDFCodeOptions(ByVal sCodeName As String, Optional ByVal sSearchString As String = "") As String Implements Albezo.Base.BusinessBase.IResourceBase.GetUDFCodeOptions
        Dim cpex As ApiException = mCPEx.Clone
        cpex.SetSource(New StackFrame)
        Dim s As String = String.Empty
        Try
            cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Detail, sCodeName, "codeName:")
            cpex.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Detail, sSearchString, "searchString:")
            If Len(ResourceId) = 0 Then
                cpex.SetError(-12, "You must load Resource before this function can been called.", True)
            End If
            Dim oUDF As ApiUDF = New ApiUDF
            oUDF.Entity = _Entity
            oUDF.EntityId = ResourceId
            oUDF.CPConnection = mCPCon
            oUDF.AdditionalId = mCPCon.LoginUser.WorkgroupId
            ' Reuses the cached UDF XML when present, so ApiUDF can work from it.
            If Len(sxmlUDF) > 0 Then
                oUDF.sxmlUDF = sxmlUDF
            End If
            s = oUDF.GetFilterFields(sCodeName)
            ' "<root/>" means the code has no filter fields, so options are fetched with an empty
            ' filter.
            If s = "<root/>" Then
                s = oUDF.GetCodeOptions(sCodeName, String.Empty, sSearchString)
            Else
                Dim xmlDoc As XmlDocument = New XmlDocument
                xmlDoc.LoadXml(s)
                Dim anode As XmlNode = Nothing

                ' The entity id and name nodes are filled from the loaded resource, when the
                ' template contains them.
                anode = xmlDoc.SelectSingleNode("root/entity/id")
                If Not anode Is Nothing Then anode.InnerText = ResourceId
                anode = xmlDoc.SelectSingleNode("root/entity/name")
                If Not anode Is Nothing Then anode.InnerText = Name

                Dim nodes As XmlNodeList = xmlDoc.SelectNodes("root/entity/field")
                If Not nodes Is Nothing AndAlso nodes.Count > 0 Then
                    Dim i As Integer
                    Dim s1 As String
                    Dim sValue As String = String.Empty
                    Dim sValueText As String = String.Empty
                    Dim ide As IDictionaryEnumerator = Nothing
                    Dim oEntry As DictionaryEntry
                    Dim oStruct As CPStructure
                    Dim oLookup As ApiLookup = New ApiLookup
                    oLookup.CPConnection = mCPCon
                    For i = 0 To nodes.Count - 1
                        sValue = String.Empty
                        sValueText = String.Empty
                        ' Only field nodes with exactly six children are filled. The first child
                        ' holds the field name, child 1 receives the value and child 2 the display
                        ' text.
                        If nodes.Item(i).HasChildNodes AndAlso nodes.Item(i).ChildNodes.Count = 6 Then
                            s1 = nodes.Item(i).FirstChild.InnerText
                            If Len(s1) > 0 Then
                                ' The "Roles" field is filled with the XML of the resource's roles
                                ' rather than a single column value.
                                If s1 = "Roles" Then
                                    sValue = GetRoles(True).GetXml
                                Else
                                    ' Scans mCPVars for the entry whose metadata column matches
                                    ' the field name. An invalid GUID value exits the scan with
                                    ' sValue still empty, so that node is left unchanged.
                                    ide = mCPVars.GetEnumerator
                                    While ide.MoveNext
                                        oEntry = ide.Current
                                        oStruct = oEntry.Value
                                        If oStruct.cpMetadataColumn = s1 Then
                                            If oStruct.cpDataType = DbType.Guid Then
                                                If Not COMUtility.IsValidId(oStruct.cpValue, False) Then Exit While
                                                ' GUID values are normalised through String2Guid so
                                                ' the filter carries a uniform GUID string.
                                                sValue = (COMUtility.String2Guid(oStruct.cpValue, False)).ToString
                                            Else
                                                sValue = oStruct.cpValue.ToString
                                            End If
                                            Exit While
                                        End If
                                    End While
                                End If

                                If Len(sValue) > 0 Then
                                    nodes.Item(i).ChildNodes(1).InnerText = sValue
                                    ' The display text is looked up only when a value was found.
                                    ' An empty lookup result leaves child 2 as it was.
                                    sValueText = oLookup.LookupFilterFieldsValue(_Entity, s1, sValue)
                                    If Len(sValueText) > 0 Then
                                        nodes.Item(i).ChildNodes(2).InnerText = sValueText
                                    End If
                                End If
                            End If
                        End If
                    Next
                    oLookup = Nothing
                End If
                ' The edited document becomes the filter passed to GetCodeOptions.
                s = xmlDoc.InnerXml
                If Len(s) > 0 Then
                    s = oUDF.GetCodeOptions(sCodeName, s, sSearchString)
                End If
            End If
            oUDF = Nothing
        Catch ex As Exception
            s = String.Empty
            cpex.CopyError(ex)
        Finally
            mCPEx.CopyError(cpex)
            mCPEx.WriteLogs()
            cpex.Dispose()
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Returns ResourceId and Name for non-deleted resources with the given user-defined id. Single
    ''' quotes are doubled so the value stays inside the SQL string literal. An empty id returns an
    ''' empty DataSet and records no warning.
    ''' </summary>
    Public Function GetResourcesByUserDefinedId(ByVal sUserDefinedId As String) As DataSet Implements Albezo.Base.BusinessBase.IResourceBase.GetResourcesByUserDefinedId
        Dim ds As DataSet = New DataSet
        Dim cpex As ApiException = mCPEx.Clone
        Dim oLookup As ApiLookup = New ApiLookup

        Try
            cpex.SetSource(New StackFrame)
            _Action = CPObjectAction.Search
            If mCPCon.Connected Then
                If sUserDefinedId.Length <> 0 Then
                    oLookup.CPConnection = mCPCon
                    ' The empty argument leaves that optional parameter of GetLookupFields at its
                    ' default.
                    ds = oLookup.GetLookupFields("Resources", "ResourceId", "Name", , " UserDefinedResourceId = '" & sUserDefinedId.Replace("'", "''") & "' And Deleted = 0")
                End If
            Else
                cpex.SetError(-25, "No database connection", True)
            End If
        Catch ex As Exception
            cpex.CopyError(ex)
        Finally
            mCPEx.CopyError(cpex)
            mCPEx.WriteLogs()
            cpex.Dispose()
            oLookup.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns ResourceId and Name for every resource not flagged as deleted.
    ''' </summary>
    Public Function GetAllNames() As DataSet Implements Albezo.Base.BusinessBase.IResourceBase.GetAllNames
        Dim ds As DataSet = New DataSet
        Dim cpex As ApiException = mCPEx.Clone
        Dim oLookup As ApiLookup = New ApiLookup

        Try
            cpex.SetSource(New StackFrame)
            _Action = CPObjectAction.Search
            If mCPCon.Connected Then
                oLookup.CPConnection = mCPCon
                ds = oLookup.GetLookupFields("Resources", "ResourceId", "Name", , " Deleted = 0")
            Else
                cpex.SetError(-25, "No database connection", True)
            End If
        Catch ex As Exception
            cpex.CopyError(ex)
        Finally
            mCPEx.CopyError(cpex)
            mCPEx.WriteLogs()
            cpex.Dispose()
            oLookup.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the code and description pairs of resource types not flagged as deleted.
    ''' </summary>
    Public Function GetResTypes() As DataSet Implements Albezo.Base.BusinessBase.IResourceBase.GetResTypes
        Dim cpex As ApiException = mCPEx.Clone
        Dim ds As DataSet = New DataSet
        Dim oLookup As ApiLookup = New ApiLookup

        Try
            cpex.SetSource(New StackFrame)
            _Action = CPObjectAction.Search
            If mCPCon.Connected Then
                oLookup.CPConnection = mCPCon
                ds = oLookup.GetLookupFields("ResourceType", "Code", "Description", , " Deleted = 0")
            Else
                cpex.SetError(-25, "No database connection", True)
            End If
        Catch ex As Exception
            cpex.CopyError(ex)
        Finally
            mCPEx.CopyError(cpex)
            mCPEx.WriteLogs()
            cpex.Dispose()
            oLookup.Dispose()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Each digit of sNameFormat switches on the first, middle and last name columns, in that
    ''' order. Every format also matches the whole string against Name. The ? placeholders are
    ''' positional, so parameters must be added in the same order as they appear in whereClause.
    ''' </summary>
    Public Function GetResourceIdsByName(ByVal sResourceName As String, Optional ByVal sNameFormat As String = "111") As DataSet Implements Albezo.Base.BusinessBase.IResourceBase.GetResourceIdsByName
        Dim ds As DataSet = New DataSet
        Dim whereClause As String = String.Empty
        Dim parameterList As ArrayList = New ArrayList
        Dim sFirstName As String = String.Empty
        Dim sMiddleName As String = String.Empty
        Dim sLastName As String = String.Empty
        ' The NOLOCK table hint makes SQL Server read without taking shared locks.
        Dim baseSQL As String = "SELECT ResourceId FROM Resources WITH (NOLOCK) "
        Dim cpex As ApiException = mCPEx.Clone
        Dim oLookup As ApiLookup = New ApiLookup

        Try
            cpex.SetSource(New StackFrame)
            _Action = CPObjectAction.Search
            ' Trimming both ends keeps leading spaces from shifting the split positions below.
            sResourceName = RTrim(LTrim(sResourceName))
            If mCPCon.Connected Then
                If sResourceName.Length > 0 Then
                    parameterList = New ArrayList
                    Select Case sNameFormat
                        Case "100"
                            whereClause = " Where (FirstName = ? OR Name = ?) And Deleted = 0"
                            parameterList.Add(New CPDBParameter("@FirstName", DbType.String, sResourceName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))
                        Case "101"
                            whereClause = " WHERE ((FirstName = ? And LastName = ?) OR Name = ?) And Deleted = 0"
                            ' The first name is the text before the first space, and the last name
                            ' is the rest. For "Ann Lee Smith", InStr gives 4, so FirstName is
                            ' "Ann" and LastName is Mid from 3+0+2=5, which gives "Lee Smith".
                            sFirstName = RTrim(Mid(sResourceName, 1, InStr(sResourceName, " ", CompareMethod.Text)))
                            sLastName = Mid(sResourceName, sFirstName.Length + sMiddleName.Length + 2)
                            parameterList.Add(New CPDBParameter("@FirstName", DbType.String, sFirstName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@LastName", DbType.String, sLastName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))

                        Case "110"
                            whereClause = " WHERE ((FirstName = ? And MiddleName = ?) OR Name = ?) And Deleted = 0"
                            sFirstName = RTrim(Mid(sResourceName, 1, InStr(sResourceName, " ", CompareMethod.Text)))
                            ' The middle name is everything after the first space. For "Ann Lee",
                            ' the result is "Lee".
                            sMiddleName = Mid(sResourceName, sFirstName.Length + 2)
                            parameterList.Add(New CPDBParameter("@FirstName", DbType.String, sFirstName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@MiddleName", DbType.String, sMiddleName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))
                        Case "111"
                            Dim nSubStringLen As Integer = 0
                            nSubStringLen = InStr(sResourceName, " ", CompareMethod.Text)
                            ' This format needs at least two spaces. For "Ann Lee Smith",
                            ' nSubStringLen is 4 and the next space is at 8. FirstName is "Ann",
                            ' MiddleName is Mid(5, 8-4-1=3), which gives "Lee", and LastName is
                            ' Mid from 3+3+3=9, which gives "Smith". With fewer spaces, no
                            ' parameters are added and no query runs.
                            If (InStr(Mid(sResourceName, nSubStringLen + 1), " ", CompareMethod.Text) > 0) Then
                                sFirstName = RTrim(Mid(sResourceName, 1, InStr(sResourceName, " ", CompareMethod.Text)))
                                sMiddleName = Mid(sResourceName, nSubStringLen + 1, InStr(nSubStringLen + 1, sResourceName, " ", CompareMethod.Text) - nSubStringLen - 1)
                                sLastName = Mid(sResourceName, sFirstName.Length + sMiddleName.Length + 3)
                                whereClause = " WHERE ((FirstName = ? And MiddleName = ? And LastName = ?) OR Name = ?) And Deleted = 0"
                                parameterList.Add(New CPDBParameter("@FirstName", DbType.String, sFirstName, ParameterDirection.Input))
                                parameterList.Add(New CPDBParameter("@MiddleName", DbType.String, sMiddleName, ParameterDirection.Input))
                                parameterList.Add(New CPDBParameter("@LastName", DbType.String, sLastName, ParameterDirection.Input))
                                parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))
                            End If
                        Case "011"
                            ' sFirstName is still empty here, so the slice starts at 1. For "Lee
                            ' Smith", InStr gives 4, so MiddleName is "Lee" and LastName is Mid
                            ' from 5, which gives "Smith".
                            sMiddleName = RTrim(Mid(sResourceName, sFirstName.Length + 1, InStr(sResourceName, " ", CompareMethod.Text)))
                            sLastName = Mid(sResourceName, sMiddleName.Length + 2)
                            whereClause = " WHERE ((MiddleName = ? And LastName = ?) OR Name = ?) And Deleted = 0"
                            parameterList.Add(New CPDBParameter("@MiddleName", DbType.String, sMiddleName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@LastName", DbType.String, sLastName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))
                        Case "010"
                            whereClause = " WHERE (MiddleName = ? OR Name = ?) and Deleted = 0"
                            parameterList.Add(New CPDBParameter("@MiddleName", DbType.String, sResourceName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))
                        Case "001"
                            whereClause = " WHERE (LastName = ? OR Name = ?) and Deleted = 0"
                            parameterList.Add(New CPDBParameter("@LastName", DbType.String, sResourceName, ParameterDirection.Input))
                            parameterList.Add(New CPDBParameter("@Name", DbType.String, sResourceName, ParameterDirection.Input))
                        Case Else
                            ' An unknown format records only a warning. The parameter list stays
                            ' empty, so the query below is skipped.
                            cpex.SetWarnings("Non valid sNameFormat string passed to GetResourceIdsByName(sResourceName,sNameFormat), no data found")
                    End Select
                    ' The query runs only when a case added parameters, so unknown formats and
                    ' short "111" names return the empty DataSet.
                    If parameterList.Count > 0 Then
                        oLookup.CPConnection = mCPCon
                        ds = oLookup.executeDataSet(baseSQL & whereClause, parameterList)
                    End If
                Else
                    ' A blank name is a warning, not an error, and the method returns an empty
                    ' DataSet.
                    cpex.SetWarnings(-62, "A Resource name is required")
                End If
            Else
                cpex.SetError(-25, "No database connection", True)
            End If
        Catch ex As Exception
            cpex.CopyError(ex)
        Finally
            mCPEx.CopyError(cpex)
            mCPEx.WriteLogs()
            cpex.Dispose()
            oLookup.Dispose()
        End Try
        Return ds
    End Function

#End Region

End Class
