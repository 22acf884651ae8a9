' Exposes an engagement's work-code selection as a COM-visible API object. GetById loads the
' engagement's default category, default code, override flag and current work-code list, and
' returns the list as XML in sxmlWorkCodes. Save reloads the engagement, takes its lock and calls
' PopulateWorkCode, which turns the caller's XML into change records on the engagement's taxation
' entity. To do this, PopulateWorkCode loads a second instance, _objOriginal, whose stored list
' becomes the reference for validateMe and checkDefaultWorkCode. Each method reports errors
' through its own clone of mCPEx and copies them back, instead of throwing.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization
Imports Albezo.BusinessServices

''' <summary>
''' AutoDual makes COM generate a dual interface from the public members, and the Guid attribute
''' fixes the COM class identity that registered clients bind to.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid(ApiEngWorkCode.ClassId)> Public Class ApiEngWorkCode
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IEngWorkCodeBase
    Implements IApiEngWorkCode
    ''' <summary>
    ''' Feeds the Guid attribute above. Changing it gives the class a different COM identity.
    ''' </summary>
    Friend Const ClassId As String = "203E3A14-FBE2-4e95-893D-1FCEE1C11994"
    Private Const _Entity As CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngWorkCode
    ''' <summary>
    ''' Returned unchanged by the mVersion property.
    ''' </summary>
    Private Const _mVersion As String = "15.00"
    ''' <summary>
    ''' Copied onto the taxation entity's ExternalClient flag in PopulateWorkCode.
    ''' </summary>
    Private Const _ExternalClient As Boolean = True
    Private _CreatedBy As Signature
    Private _UpdatedBy As Signature
    Private _Deleted As Boolean
    ''' <summary>
    ''' Only GetXMLStructure assigns this. The action used by SetPropertiesByXML is held in _Action
    ''' instead.
    ''' </summary>
    Private _mAction As CPObjectAction
    ''' <summary>
    ''' When True, GetById stores the loaded rows in _arrEngWorkCode through datasetToArray instead
    ''' of rendering them to sxmlWorkCodes. PopulateWorkCode sets it only on the _objOriginal
    ''' instance it creates.
    ''' </summary>
    Private _InternalCallFromSave As Boolean = False
    ''' <summary>
    ''' On the instance being saved, this list comes from xmlToArray. On _objOriginal it comes from
    ''' datasetToArray and serves as the stored reference list, whose exist flags validateMe sets.
    ''' </summary>
    Private _arrEngWorkCode() As EngWorkCode = Nothing
    ''' <summary>
    ''' Created by PopulateWorkCode and loaded with the engagement's stored state. validateMe,
    ''' checkDefaultWorkCode and validateMetadata all read it, so they need PopulateWorkCode to have
    ''' run first.
    ''' </summary>
    Private _objOriginal As ApiEngWorkCode = Nothing
    Private _BypassMetadataCheck As Base.UIBase.CPMetadataCheck             'Validation
    ''' <summary>
    ''' Set from the request's action element by SetPropertiesByXML. The two lookup helpers reset it
    ''' to DoNothing.
    ''' </summary>
    Private _Action As Base.BusinessBase.CPObjectAction
    ''' <summary>
    ''' One engworkcode element with the seven child tags that datasetToXML fills per row.
    ''' GetXMLStructure also returns it as the shape callers should send.
    ''' </summary>
    Private _sxmlWorkCodesTemplate As String = "<root>" & _
        "<engworkcode>" & _
        "<workcodecategoryid/>" & _
        "<userdefinedworkcategoryid/>" & _
        "<workcodecategory/>" & _
        "<workcodeid/>" & _
        "<userdefinedworkcodeid/>" & _
        "<workcode/>" & _
        "<selected/>" & _
        "</engworkcode>" & _
        "</root>"
    ''' <summary>
    ''' The concatenation workcodecategoryid &amp; workcodeid is the match key in every duplicate,
    ''' existence and default check. changed marks a parsed entry whose selection differs from the
    ''' stored one. exist marks a stored entry that the input mentioned.
    ''' </summary>
    Friend Structure EngWorkCode
        Friend workcodecategoryid As String
        Friend workcodeid As String
        Friend selected As Boolean
        Friend changed As Boolean
        Friend exist As Boolean
    End Structure

    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngWorkCodeBase.CreatedBy
        Get
            CreatedBy = _CreatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = Value
        End Set
    End Property
    Public Property Deleted() As Boolean Implements Albezo.Base.BusinessBase.IEngWorkCodeBase.Deleted
        Get
            Deleted = _Deleted
        End Get
        Set(ByVal Value As Boolean)
            _Deleted = Value
        End Set
    End Property
    Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Albezo.Base.BusinessBase.IEngWorkCodeBase.Entity
        Get
            Return Albezo.CommonServices.Enumerations.CPEntity.EngWorkCode
        End Get
    End Property
    Public ReadOnly Property mVersion() As String Implements Albezo.Base.BusinessBase.IEngWorkCodeBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property
    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Albezo.Base.BusinessBase.IEngWorkCodeBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal Value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = Value
        End Set
    End Property
    Public Property BypassMetadataCheck() As Albezo.Base.UIBase.CPMetadataCheck Implements Albezo.Base.BusinessBase.IEngWorkCodeBase.BypassMetadataCheck
        Get
            Return _BypassMetadataCheck
        End Get
        Set(ByVal Value As Albezo.Base.UIBase.CPMetadataCheck)
            _BypassMetadataCheck = Value
        End Set
    End Property
    ''' <summary>
    ''' Held in mCPVars under the property name. initial always assigns a fresh Identity, so code
    ''' can read or set .Id without a null check.
    ''' </summary>
    Public Property Engagement() As Identity Implements Base.BusinessBase.IEngWorkCodeBase.Engagement
        Get
            Return mCPVars.GetProperty("Engagement")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("Engagement", value, "", "")
        End Set
    End Property
    ''' <summary>
    ''' Stored as a typed Boolean in mCPVars and converted back with CBool on read.
    ''' </summary>
    Public Property AllWorkCodes() As Boolean Implements Base.BusinessBase.IEngWorkCodeBase.AllWorkCodes
        Get
            AllWorkCodes = CBool(mCPVars.GetProperty("AllWorkCodes"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AllWorkCodes", DbType.Boolean, value, "", "", False)
        End Set
    End Property
    Public Property AllowRTCodeOverride() As Boolean Implements Base.BusinessBase.IEngWorkCodeBase.AllowRTCodeOverride
        Get
            AllowRTCodeOverride = CBool(mCPVars.GetProperty("AllowRTCodeOverride"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("AllowRTCodeOverride", DbType.Boolean, value, "", "", False)
        End Set
    End Property
    Public Property DefaultWorkCodeCategory() As Identity Implements Base.BusinessBase.IEngWorkCodeBase.DefaultWorkCodeCategory
        Get
            Return mCPVars.GetProperty("DefaultWorkCodeCategory")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("DefaultWorkCodeCategory", value, "", "")
        End Set
    End Property
    Public Property DefaultWorkCode() As Identity Implements Base.BusinessBase.IEngWorkCodeBase.DefaultWorkCode
        Get
            Return mCPVars.GetProperty("DefaultWorkCode")
        End Get
        Set(ByVal value As Identity)
            mCPVars.SetProperty("DefaultWorkCode", value, "", "")
        End Set
    End Property
    Public Property sxmlWorkCodes() As String Implements Base.BusinessBase.IEngWorkCodeBase.sxmlWorkCodes
        Get
            Return mCPVars.GetProperty("sxmlWorkCodes")
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("sxmlWorkCodes", DbType.String, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Runs from the constructor, and from SetPropertiesByXML when bNotInitialize is False. mCPEx
    ''' must already exist because SetSource is called on it.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()

        mCPEx.SetSource(New StackFrame())
        Call setMetadataFields()

        ' Resetting the three Identity properties means later code such as checkDefaultWorkCode
        ' and Save can trim or test their Id without null checks.
        Engagement = New Albezo.CommonServices.DataTypes.Identity
        DefaultWorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity
        DefaultWorkCode = New Albezo.CommonServices.DataTypes.Identity
    End Sub

    ''' <summary>
    ''' Registers metadata mappings in mCPVars for the default category, default code and override
    ''' flag. No other property of this class gets an entry here.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            'object, apifieldname, internalfieldname, datatype 
            .SetMetadata("DefaultWorkCodeCategory", "DefWorkCat", "defaultworkcodecategory", DbType.Object)
            .SetMetadata("DefaultWorkCode", "DefWorkCode", "defaultworkcode", DbType.Object)
            .SetMetadata("AllowRTCodeOverride", "AllowReqCodeOver", "allowrtcodeoverride", DbType.Boolean)
        End With
    End Sub

    ''' <summary>
    ''' Clones the template engworkcode element once per row of the first table, fills each child by
    ''' tag name from the matching column, and appends it. The template is removed at the end, so
    ''' two rows give a root with exactly two engworkcode elements. A null dataset or one with no
    ''' tables yields an empty string, and so does an exception, which is copied into mCPEx.
    ''' </summary>
    Friend Function datasetToXML(ByVal dsWorkCode As DataSet) As String
        Dim xW As XmlDocument = New XmlDocument

        ' The error-handling pattern used across this class: clone mCPEx, tag the clone with this
        ' frame, and copy the result back into mCPEx in Finally.
        Dim mException As ApiException = mCPEx.Clone
        Dim aStack As StackFrame = New StackFrame()
        mException.SetSource(aStack)
        aStack = Nothing

        Try
            Dim i As Integer
            If Not dsWorkCode Is Nothing AndAlso dsWorkCode.Tables.Count > 0 Then
                xW.LoadXml(_sxmlWorkCodesTemplate)

                Dim root As XmlElement = xW.DocumentElement

                ' node is the template element. Every row element is a clone of it, taken before
                ' it is removed.
                Dim node As XmlNode = xW.SelectSingleNode("//engworkcode")

                Dim itemNode As XmlNode
                Dim itemChildNodes As XmlNodeList
                Dim j As Integer
                For i = 0 To dsWorkCode.Tables(0).Rows.Count - 1
                    itemNode = node.Clone
                    itemChildNodes = itemNode.ChildNodes
                    For j = 0 To itemChildNodes.Count - 1
                        Select Case itemChildNodes(j).Name
                            Case "workcodecategoryid"
                                ' Both id columns go through Guid2String and the text columns
                                ' through DBNull2Nothing. Selected is cast straight to String, so
                                ' its text form follows the column's type.
                                itemChildNodes(j).InnerText = COMUtility.Guid2String(dsWorkCode.Tables(0).Rows(i)("WorkCodeCategoryId"))
                            Case "userdefinedworkcategoryid"
                                itemChildNodes(j).InnerText = COMUtility.DBNull2Nothing(dsWorkCode.Tables(0).Rows(i)("UserDefinedWorkCategoryID").ToString)
                            Case "workcodecategory"
                                itemChildNodes(j).InnerText = COMUtility.DBNull2Nothing(dsWorkCode.Tables(0).Rows(i)("WorkCodeCategory").ToString)
                            Case "workcodeid"
                                itemChildNodes(j).InnerText = COMUtility.Guid2String(dsWorkCode.Tables(0).Rows(i)("WorkCodeId"))
                            Case "userdefinedworkcodeid"
                                itemChildNodes(j).InnerText = COMUtility.DBNull2Nothing(dsWorkCode.Tables(0).Rows(i)("UserDefinedWorkCodeID").ToString)
                            Case "workcode"
                                itemChildNodes(j).InnerText = COMUtility.DBNull2Nothing(dsWorkCode.Tables(0).Rows(i)("WorkCode").ToString)
                            Case "selected"
                                itemChildNodes(j).InnerText = CType(dsWorkCode.Tables(0).Rows(i)("Selected"), String)
                        End Select
                    Next
                    root.AppendChild(itemNode)
                Next
                ' Removes the original template so only the filled clones remain. With zero rows
                ' the root ends up with no children.
                root.RemoveChild(node)
                datasetToXML = xW.InnerXml
            Else
                datasetToXML = ""
            End If

        Catch ex As Exception
            mException.CopyError(ex, True)
            datasetToXML = ""
        Finally
            dsWorkCode = Nothing
            Call mCPEx.CopyError(mException, False)
            Call mException.WriteLogs(False)
            mException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one entry per row of the first table, in row order, validating both ids through
    ''' ValidatedId. changed and exist start False; validateMe fills them in later. A null dataset,
    ''' a dataset with no tables, or an exception returns Nothing.
    ''' </summary>
    Private Function datasetToArray(ByVal dsWorkCode As DataSet) As EngWorkCode()
        Dim mException As ApiException = mCPEx.Clone
        Dim aStack As StackFrame = New StackFrame()
        mException.SetSource(aStack)
        aStack = Nothing

        Dim arrEngWorkCode() As EngWorkCode = Nothing
        Try
            Dim i As Integer
            Dim tmpEngWorkCode As EngWorkCode
            Dim drow As DataRow
            Dim sTemp As String
            If Not dsWorkCode Is Nothing AndAlso dsWorkCode.Tables.Count > 0 Then

                ' The array is sized to the row count up front. Zero rows gives a zero-length
                ' array rather than Nothing.
                ReDim arrEngWorkCode(dsWorkCode.Tables(0).Rows.Count - 1)

                For i = 0 To dsWorkCode.Tables(0).Rows.Count - 1
                    tmpEngWorkCode = New EngWorkCode
                    drow = dsWorkCode.Tables(0).Rows(i)
                    sTemp = drow("workcodecategoryid").ToString
                    tmpEngWorkCode.workcodecategoryid = COMUtility.ValidatedId(sTemp, False, False)
                    sTemp = drow("workcodeid").ToString
                    tmpEngWorkCode.workcodeid = COMUtility.ValidatedId(sTemp, False, False)
                    tmpEngWorkCode.selected = CBool(drow("selected"))
                    drow = Nothing
                    arrEngWorkCode(i) = tmpEngWorkCode
                Next
            Else
                arrEngWorkCode = Nothing
            End If
            datasetToArray = arrEngWorkCode
        Catch ex As Exception
            mException.CopyError(ex, True)
            arrEngWorkCode = Nothing
            datasetToArray = arrEngWorkCode
        Finally
            dsWorkCode = Nothing
            Call mCPEx.CopyError(mException, False)
            Call mException.WriteLogs(False)
            mException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves every engworkcode element to a category id and a work code id. An explicit id is
    ''' used when present; otherwise the id is looked up by user-defined id and name. Entries where
    ''' either id stays empty are dropped, and the array is compacted. If there are no engworkcode
    ''' elements, an E_NO_RECORD_FOUND error is recorded and Nothing is returned.
    ''' </summary>
    Private Function xmlToArray(ByVal sxmlWorkCodes As String) As EngWorkCode()
        Dim mException As ApiException = mCPEx.Clone
        Dim aStack As StackFrame = New StackFrame()
        mException.SetSource(aStack)
        aStack = Nothing

        Dim arrEngWorkCode() As EngWorkCode = Nothing
        Dim tmpEngWorkCode As EngWorkCode
        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim engworkcodelist As XmlNodeList
        Dim engworkcodeitem As XmlElement
        Dim i As Integer
        ' c counts the kept entries and is the next free slot, so the array stays dense while
        ' unresolved entries are skipped.
        Dim c As Integer = 0

        Dim UserDefinedWorkCategoryId As String = String.Empty
        Dim WorkCodeCategory As String = String.Empty
        Dim WorkCodeCategoryId As String = String.Empty
        Dim WorkCodeId As String = String.Empty
        Try
            ' Logs the raw input at trace level on mCPEx itself rather than on the local clone.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Trace, sxmlWorkCodes, "sxmlWorkCodes: ")
            xmlDoc.LoadXml(sxmlWorkCodes)
            If Not xmlDoc Is Nothing Then
                ' The // path finds engworkcode elements at any depth, so the wrapper element name
                ' around them does not matter.
                engworkcodelist = xmlDoc.SelectNodes("//engworkcode")
                If engworkcodelist.Count > 0 Then
                    ReDim arrEngWorkCode(engworkcodelist.Count - 1)

                    For i = 0 To engworkcodelist.Count - 1
                        tmpEngWorkCode = New EngWorkCode
                        engworkcodeitem = CType(engworkcodelist.Item(i), XmlElement)

                        ' A missing or empty category id falls back to a lookup by the
                        ' user-defined id and name.
                        If engworkcodeitem("workcodecategoryid") Is Nothing OrElse engworkcodeitem("workcodecategoryid").InnerText.Length = 0 Then
                            UserDefinedWorkCategoryId = String.Empty
                            WorkCodeCategory = String.Empty
                            WorkCodeCategoryId = String.Empty

                            If Not engworkcodeitem("userdefinedworkcategoryid") Is Nothing Then UserDefinedWorkCategoryId = Trim(engworkcodeitem("userdefinedworkcategoryid").InnerText)
                            If Not engworkcodeitem("workcodecategory") Is Nothing Then WorkCodeCategory = Trim(engworkcodeitem("workcodecategory").InnerText)

                            ' getWorkCodeCategoryId returns an empty string when nothing is found,
                            ' which later makes the entry be dropped.
                            WorkCodeCategoryId = getWorkCodeCategoryId(UserDefinedWorkCategoryId, WorkCodeCategory)
                            tmpEngWorkCode.workcodecategoryid = COMUtility.ValidatedId(WorkCodeCategoryId, False, False)
                        Else
                            ' The explicit id is still passed through ValidatedId, so the stored
                            ' form matches what datasetToArray produces for the stored list.
                            WorkCodeCategoryId = COMUtility.ValidatedId(engworkcodeitem("workcodecategoryid").InnerText, False, False)
                            tmpEngWorkCode.workcodecategoryid = WorkCodeCategoryId
                        End If

                        ' A missing or empty work code id likewise falls back to a lookup. This
                        ' lookup is done within the category resolved just above.
                        If engworkcodeitem("workcodeid") Is Nothing OrElse engworkcodeitem("workcodeid").InnerText.Length = 0 Then
                            UserDefinedWorkCategoryId = String.Empty
                            WorkCodeCategory = String.Empty
                            WorkCodeId = String.Empty

                            ' UserDefinedWorkCategoryId and WorkCodeCategory are reused here to
                            ' carry the work code's own user-defined id and name.
                            If Not engworkcodeitem("userdefinedworkcodeid") Is Nothing Then UserDefinedWorkCategoryId = Trim(engworkcodeitem("userdefinedworkcodeid").InnerText)
                            If Not engworkcodeitem("workcode") Is Nothing Then WorkCodeCategory = Trim(engworkcodeitem("workcode").InnerText)
                            ' The lookup runs only when a category id was resolved. Otherwise
                            ' WorkCodeId stays empty and the entry is dropped below.
                            If WorkCodeCategoryId.Length > 0 Then WorkCodeId = getWorkCodeId(UserDefinedWorkCategoryId, WorkCodeCategory, WorkCodeCategoryId)
                            tmpEngWorkCode.workcodeid = COMUtility.ValidatedId(WorkCodeId, False, False)
                        Else
                            WorkCodeId = COMUtility.ValidatedId(engworkcodeitem("workcodeid").InnerText, False, False)
                            tmpEngWorkCode.workcodeid = WorkCodeId
                        End If

                        ' Only text that compares equal to 0 or 1 is converted. Blank or other
                        ' text leaves selected False. A missing selected element throws, and the
                        ' Catch records the exception.
                        If Trim(engworkcodeitem("selected").InnerText).Length <> 0 AndAlso _
                            (engworkcodeitem("selected").InnerText = 0 Or _
                            engworkcodeitem("selected").InnerText = 1) Then
                            tmpEngWorkCode.selected = CBool(engworkcodeitem("selected").InnerText)
                        Else
                            tmpEngWorkCode.selected = False
                        End If

                        engworkcodeitem = Nothing
                        ' Keeps only fully resolved entries. For example, with three input entries
                        ' where the second fails to resolve, slots 0 and 1 are filled, c ends at
                        ' 2, and the array is trimmed to two elements.
                        If WorkCodeCategoryId.Length > 0 AndAlso WorkCodeId.Length > 0 Then
                            arrEngWorkCode(c) = tmpEngWorkCode
                            c = c + 1
                        End If
                    Next
                    ' When c is 0 this becomes ReDim (-1), which gives a zero-length array.
                    ReDim Preserve arrEngWorkCode(c - 1)
                Else
                    mException.SetError(CPERR.E_NO_RECORD_FOUND, "There is no engworkcode node.", True, "")
                End If
            End If
        Catch ex As Exception
            mException.CopyError(ex, True)
        Finally
            Call mCPEx.CopyError(mException, False)
            Call mException.WriteLogs(False)
            mException = Nothing

            tmpEngWorkCode = Nothing

            ' The result is assigned in Finally, so a caught exception returns whatever array
            ' existed at that moment.
            xmlToArray = arrEngWorkCode
        End Try
    End Function

    ''' <summary>
    ''' Builds the default key from the trimmed default category and code ids. If a parsed entry
    ''' carries that key, it must be selected. If the input omits the default, the stored entries
    ''' not mentioned in the input are searched instead, and a matching one must already be stored
    ''' as selected. This depends on validateMe having set the exist flags first.
    ''' </summary>
    Private Function checkDefaultWorkCode() As Boolean
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim i As Integer
        Dim defworkcode As String
        Dim exist As Boolean = False

        Try
            ' Trimming writes back into the Identity objects, so PopulateWorkCode later builds the
            ' entity's Guids from the trimmed ids.
            DefaultWorkCodeCategory.Id = Trim(DefaultWorkCodeCategory.Id)
            DefaultWorkCode.Id = Trim(DefaultWorkCode.Id)

            ' When both default ids are empty the key is an empty string. No parsed entry can
            ' match it, because xmlToArray keeps only entries with both ids set.
            defworkcode = (DefaultWorkCodeCategory.Id & DefaultWorkCode.Id)

            If Not _arrEngWorkCode Is Nothing Then

                For i = 0 To _arrEngWorkCode.Length - 1
                    With _arrEngWorkCode(i)
                        If defworkcode = .workcodecategoryid & .workcodeid Then
                            exist = True
                            If Not .selected Then
                                mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "The default work code must be selected in the sxmlWorkCodes.", True)
                            End If
                        End If
                    End With
                Next
            End If

            'Excel does not enforce for checking the existence and selection of the default work code in sxml if this Eng Work Code does not
            'appear in sxml.
            If Not exist Then
                ' Reads the stored list of _objOriginal, so this needs PopulateWorkCode to have
                ' loaded it.
                For i = 0 To _objOriginal._arrEngWorkCode.Length - 1
                    With _objOriginal._arrEngWorkCode(i)
                        ' The exist test skips stored entries already checked through the input
                        ' loop above.
                        If Not .exist And defworkcode = .workcodecategoryid & .workcodeid Then
                            If Not .selected Then
                                mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "The default work code must be included and selected in the sxmlWorkCodes.", True)
                            End If
                        End If
                    End With
                Next
            End If
            ' This returns False when a rule above failed. The rule failures themselves are
            ' recorded in mException.
            checkDefaultWorkCode = Not mException.HasError
        Catch ex As Exception
            checkDefaultWorkCode = False
            mException.CopyError(ex)
        Finally
            If mException.HasError Then mException.WriteLogs()
            mException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compares every pair of entries by their concatenated key. The result is True if any pair
    ''' matches. Each repeated later entry records its own error naming its workcodeid. For keys A,
    ''' B, A, only the pair (0, 2) matches and one error is raised.
    ''' </summary>
    Private Function checkDuplicate(ByVal arrEngWorkCode() As EngWorkCode) As Boolean
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim i As Integer
        Dim j As Integer
        Dim id1, id2 As String
        Try
            checkDuplicate = False
            If Not arrEngWorkCode Is Nothing AndAlso arrEngWorkCode.Length > 0 Then
                For i = 0 To arrEngWorkCode.Length - 1
                    With arrEngWorkCode(i)
                        id1 = (.workcodecategoryid & .workcodeid)
                        ' Starting j at i + 1 compares each pair exactly once and never compares
                        ' an entry with itself.
                        For j = i + 1 To arrEngWorkCode.Length - 1
                            With arrEngWorkCode(j)
                                id2 = (.workcodecategoryid & .workcodeid)
                                If id2 = id1 Then
                                    checkDuplicate = True
                                    mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "Duplicate work code in sxmlWorkCodes:" & .workcodeid, True, "")
                                End If
                            End With
                        Next
                    End With
                Next
            End If
        Catch ex As Exception
            checkDuplicate = False
            mException.CopyError(ex, True)
        Finally
            ' Errors are written from the local clone and are not copied into mCPEx.
            If mException.HasError Then mException.WriteLogs(False)
            mException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validates the parsed list against the stored one: no duplicates, metadata rules, every entry
    ''' must exist, and the default code must be selected. It also sets the changed and exist flags
    ''' used afterwards. Failures are recorded as errors and make the return False.
    ''' </summary>
    Private Function validateMe() As Boolean
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim c As Short
        Dim op As CPLogs
        Dim i As Integer
        Dim j As Integer
        Dim exist As Boolean
        Dim id As String
        Dim select_ As Boolean
        Try
            ' Runs first, so duplicate errors are logged before any existence or default checks.
            checkDuplicate(_arrEngWorkCode)
            'metadata check
            If BypassMetadataCheck <> CPMetadataCheck.BYPASS Then
                op = validateMetadata()
                ' Each failing field's log is copied into the clone, followed by one summary error
                ' carrying the count.
                If op.Count > 0 Then
                    For c = 0 To CShort(op.Count - 1)
                        mException.AddLog(op.Item(c))
                    Next
                    mException.SetError(CPERR.E_VALIDATION_FAILED, CStr(op.Count) & " items failed.", True)
                End If
            End If

            ' For each parsed entry, finds the stored entry with the same key. A different
            ' selected value marks the parsed entry changed, and the stored entry is marked exist.
            ' For example, input X selected True against stored X selected False sets changed, so
            ' PopulateWorkCode writes a tax element for X.
            If Not _arrEngWorkCode Is Nothing AndAlso _arrEngWorkCode.Length > 0 Then
                For i = 0 To _arrEngWorkCode.Length - 1
                    exist = False
                    With _arrEngWorkCode(i)
                        id = (.workcodecategoryid & .workcodeid)
                        select_ = .selected
                        For j = 0 To _objOriginal._arrEngWorkCode.Length - 1
                            With _objOriginal._arrEngWorkCode(j)
                                If (.workcodecategoryid & .workcodeid) = id Then
                                    If select_ <> .selected Then
                                        ' Writes through the explicit array index so the flag
                                        ' lands on the array element itself.
                                        _arrEngWorkCode(i).changed = True
                                    End If
                                    ' This sets exist on the stored entry of _objOriginal, not on
                                    ' the parsed one. checkDefaultWorkCode relies on these marks.
                                    .exist = True
                                    exist = True
                                    Exit For
                                End If
                            End With
                        Next
                    End With

                    If Not exist Then
                        ' Positions in the message are 1-based. Note that entries dropped by
                        ' xmlToArray shift the numbering.
                        mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "The work code group or/and work code of entry " & CStr(i + 1) & " in sxmlWorkCodes does not exist.", True)
                    End If
                Next
            End If

            ' Must come after the loop above, because checkDefaultWorkCode reads the exist flags
            ' the loop sets.
            If Not checkDefaultWorkCode() Then mException.SetError(CPERR.E_VALIDATION_FAILED, "Default work code check failed.", True)

            validateMe = True
        Catch ex As Exception
            validateMe = False
            mException.CopyError(ex)
        Finally
            ' Any error recorded on the clone overrides the True set in the Try, whichever check
            ' raised it.
            If mException.HasError Then validateMe = False
            If mException.HasError Then mException.WriteLogs()
            Call mCPEx.CopyError(mException)
            mException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls ApiMetadata.Validate for an Update of this entity. It compares the current mCPVars
    ''' with the values of _objOriginal and returns one log per invalid field, so an empty list
    ''' means success. If Validate throws, op keeps the empty list created here and the exception is
    ''' copied into mCPEx.
    ''' </summary>
    Private Function validateMetadata() As CPLogs
        Dim i As Integer
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim op As CPLogs = New CPLogs
        Dim mMetadata As ApiMetadata = New ApiMetadata
        mMetadata.CPConnection = mCPCon
        Try
            op = mMetadata.Validate(CPEntity.EngWorkCode, mCPVars, _BypassMetadataCheck, CPObjectAction.Update, Engagement.Id, _objOriginal.mCPVars, "")
            If i = 0 Then 'obsolete
                If op.Count = 0 Then
                    mException.SetLogs(CPLogLevelType.Info, "Validate Metadata successfully.", "")
                Else
                    mException.SetLogs(CPLogLevelType.Info, CStr(op.Count), "Total of invalid fields:")
                End If
            End If
        Catch ex As Exception
            mException.CopyError(ex, False)
        Finally
            mMetadata = Nothing
            If mException.HasError Then mCPEx.CopyError(mException, True)
            mException.WriteLogs(False)
            mException = Nothing
        End Try
        validateMetadata = op
    End Function

    ''' <summary>
    ''' Maps request text to an action. Numeric text is compared with each enum value's numeric
    ''' string; other text is compared case-insensitively with the enum names, so "UPDATE" becomes
    ''' "update" and matches Update. Anything else records E_INPUTXML_INVALID and returns Nothing,
    ''' which for an enum is its zero value.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction
        Dim aStack As StackFrame = New StackFrame()
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(aStack)
        aStack = Nothing

        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CStr(CPObjectAction.Add)
                    Return CPObjectAction.Add
                Case CStr(CPObjectAction.Update)
                    Return CPObjectAction.Update
                Case CStr(CPObjectAction.Delete)
                    Return CPObjectAction.Delete
                Case CStr(CPObjectAction.DoNothing)
                    Return CPObjectAction.DoNothing
                Case Else
                    mException.SetError(CPERR.E_INPUTXML_INVALID, "[Engagement Products].")
                    Call mCPEx.CopyError(mException)
                    Call mException.WriteLogs()
                    Return Nothing
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.Add.ToString.ToLower
                    Return CPObjectAction.Add
                Case CPObjectAction.Update.ToString.ToLower
                    Return CPObjectAction.Update
                Case CPObjectAction.Delete.ToString.ToLower
                    Return CPObjectAction.Delete
                Case CPObjectAction.DoNothing.ToString.ToLower
                    Return CPObjectAction.DoNothing
                Case Else
                    mException.SetError(CPERR.E_INPUTXML_INVALID, "[Engagement Products].")
                    Call mCPEx.CopyError(mException)
                    Call mException.WriteLogs()
                    Return Nothing
            End Select
        End If
    End Function
    ''' <summary>
    ''' Fills properties from one request element. It strips a root wrapper, parses the element, and
    ''' optionally reinitializes. It then reads, in order: action, engagement id, identity nodes
    ''' through xmlNodeToEntity, the bypass setting, and the raw work-code XML. The result is
    ''' SUCCESS, or E_INPUT_XML_SCHEMA_INVALID when the engagement id is invalid or parsing fails.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim mException As ApiException = mCPEx.Clone
        Dim aStack As StackFrame = New StackFrame()
        Dim nodeXML As Xml.Linq.XElement
        Dim sEngagementId As String = String.Empty
        Dim ret As Integer = CPERR.E_INPUT_XML_SCHEMA_INVALID
        Try
            mException.SetSource(aStack)
            aStack = Nothing
            ' A "/root" found past the first character means the text is wrapped in root. Both
            ' tags are removed, so the remaining text must be a single element for XElement.Parse.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            nodeXML = Xml.Linq.XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' bNotInitialize defaults to True, which keeps values already set. Passing False
            ' resets everything through initial before reading.
            If Not bNotInitialize Then Call initial()

            '*****************************************************************************************
            'Gather all simple propertiese
            'Note the first check:  These fields are called once on the Form in the scheduling module
            'These programs have no concept of the "action" field unless it comes from API
            If nodeXML.Element("action") Is Nothing Then
                mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "[Engagement Work Codes].")
            Else

                Dim Action As String = String.Empty
                Dim IsActionNumeric As Boolean = True
                Action = nodeXML.Element("action").Value
                ' IsNumeric decides which branch ConvertAction uses to match the text.
                If IsNumeric(Action) = False Then
                    IsActionNumeric = False
                End If
                _Action = ConvertAction(Action, IsActionNumeric)
            End If
            If Not nodeXML.Element("engagement") Is Nothing AndAlso _
        Not nodeXML.Element("engagement").Element("id") Is Nothing Then
                sEngagementId = nodeXML.Element("engagement").Element("id").Value
                If Trim(sEngagementId).Length = 0 Then   ' For a Blank Insert or Update inside a transaction engagement will save an actual ID that does not reside in TE Key Table
                    If _Action = Base.BusinessBase.CPObjectAction.Add Or _Action = Base.BusinessBase.CPObjectAction.Update Then
                        sEngagementId = Engagement.Id
                    End If
                End If
                If sEngagementId.Length > 0 Then
                    ' An invalid id leaves ret at E_INPUT_XML_SCHEMA_INVALID and skips the rest of
                    ' the parsing.
                    If COMUtility.IsValidId(sEngagementId) Then
                        Engagement.Id = sEngagementId
                    Else
                        mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "Invalid EngagementId.")
                        ret = CPERR.E_INPUT_XML_SCHEMA_INVALID
                        Exit Try
                    End If
                End If
            End If

            'Identity Nodes
            xmlNodeToEntity(New XmlDocument().ReadNode(nodeXML.CreateReader()), False)
            ' A missing bypassmetadatacheck element gives None, so validateMe runs the metadata
            ' check.
            If Not nodeXML.Element("bypassmetadatacheck") Is Nothing Then
                '*****************************************************************************************
                'BypassMetaData
                '*****************************************************************************************
                Dim BypassMetadataCheck As String = String.Empty
                Dim IsBypassMetadataCheckNumeric As Boolean = True
                BypassMetadataCheck = nodeXML.Element("bypassmetadatacheck").Value
                If IsNumeric(BypassMetadataCheck) = False Then
                    IsBypassMetadataCheckNumeric = False
                End If
                _BypassMetadataCheck = BypassMetadataCheckConvert(BypassMetadataCheck, IsBypassMetadataCheckNumeric)
            Else
                _BypassMetadataCheck = Base.UIBase.CPMetadataCheck.None
            End If

            '*****************************************************************************************
            'Work Code 
            '*****************************************************************************************
            If Not nodeXML.Element("sxmlworkcodes") Is Nothing Then
                ' Stores the whole element's XML, including its sxmlworkcodes wrapper. xmlToArray
                ' searches with //engworkcode, so the wrapper is harmless.
                sxmlWorkCodes = nodeXML.Element("sxmlworkcodes").ToString
            End If

            ' For Add or Update, fills Engagement.Id from the parsed id only when no id was
            ' already set.
            If _Action = Base.BusinessBase.CPObjectAction.Add Or _Action = Base.BusinessBase.CPObjectAction.Update Then
                If Len(Engagement.Id) = 0 Then
                    Engagement.Id = sEngagementId
                End If
            End If

            ret = CPERR.SUCCESS
        Catch ex As Exception
            mException.CopyError(ex)
        Finally
            Call mCPEx.CopyError(mException)
            Call mCPEx.WriteLogs()
            Call mException.Dispose()
            mException = Nothing
            nodeXML = Nothing
        End Try
        SetPropertiesByXML = ret
    End Function

    ''' <summary>
    ''' Resolves a category id through CheckCommand from a user-defined id and a name. The service's
    ''' not-exist codes come back as their numeric strings; both are turned into an empty string
    ''' plus an error on the clone. An exception also gives an empty string. The call resets _Action
    ''' to DoNothing as a side effect.
    ''' </summary>
    Private Function getWorkCodeCategoryId(ByVal sUserDefinedId As String, ByVal sName As String) As String
        Dim aStack As StackFrame = New StackFrame()
        Dim mException As ApiException = mCPEx.Clone
        getWorkCodeCategoryId = String.Empty
        Try
            mException.SetSource(aStack)
            aStack = Nothing
            _Action = CPObjectAction.DoNothing
            Call mException.SetLogs(CPLogLevelType.Trace, sUserDefinedId, "sUserDefinedId: ")
            Call mException.SetLogs(CPLogLevelType.Trace, sName, "sName: ")
            ' Both inputs empty only records an error; the lookup still runs afterwards.
            If (Len(sUserDefinedId) = 0) AndAlso (Len(sName) = 0) Then mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "", False, "")

            Call Me.validateConnection()

            ' ReturnString is either the found id or one of the not-exist codes as text, which the
            ' Select below tells apart.
            getWorkCodeCategoryId = Albezo.BusinessServices.Engagement.CheckCommand.GetWorkCodeCategoryId(sUserDefinedId, sName).ReturnString
            Select Case getWorkCodeCategoryId
                Case CStr(CPERR.W_NOT_EXIST)
                    getWorkCodeCategoryId = ""
                    mException.SetError(CPERR.W_NOT_EXIST, "", False, "")
                Case CStr(CPERR.E_NOT_EXIST)
                    getWorkCodeCategoryId = ""
                    mException.SetError(CPERR.E_NOT_EXIST, "The engagement work category cannot be found.", False, "")
            End Select
        Catch ex As Exception
            getWorkCodeCategoryId = ""
            mException.CopyError(ex, False)
        Finally
            Call mCPEx.CopyError(mException, False)
            Call mCPEx.WriteLogs(False)
            mException = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves a work code id the same way, within a given category. Not-exist results and
    ''' exceptions return an empty string. This call also resets _Action to DoNothing.
    ''' </summary>
    Private Function getWorkCodeId(ByVal sUserDefinedId As String, ByVal sName As String, ByVal sWorkCodeCategoryId As String) As String
        Dim aStack As StackFrame = New StackFrame()
        Dim mException As ApiException = mCPEx.Clone
        getWorkCodeId = String.Empty
        Try
            mException.SetSource(aStack)
            aStack = Nothing
            _Action = CPObjectAction.DoNothing
            Call mException.SetLogs(CPLogLevelType.Trace, sUserDefinedId, "sUserDefinedId: ")
            Call mException.SetLogs(CPLogLevelType.Trace, sName, "sName: ")
            Call mException.SetLogs(CPLogLevelType.Trace, sWorkCodeCategoryId, "sWorkCodeCategoryId: ")
            If (Len(sUserDefinedId) = 0) AndAlso (Len(sName) = 0) AndAlso (Len(sWorkCodeCategoryId) = 0) Then
                mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "", False, "")
            End If
            If Not COMUtility.IsValidId(sWorkCodeCategoryId, False) Then mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "[sWorkCodeCategoryId]", True, "")

            Call Me.validateConnection()
            ' An empty category id is replaced by the text of Guid.Empty so the Guid constructor
            ' below does not throw. xmlToArray only calls here with a resolved category.
            If Len(sWorkCodeCategoryId) = 0 Then sWorkCodeCategoryId = System.Guid.Empty.ToString

            getWorkCodeId = Albezo.BusinessServices.Engagement.CheckCommand.GetWorkCodeId(sUserDefinedId, sName, New System.Guid(sWorkCodeCategoryId)).ReturnString
            Select Case getWorkCodeId
                Case CStr(CPERR.W_NOT_EXIST)
                    getWorkCodeId = ""
                    mException.SetError(CPERR.W_NOT_EXIST, "", False, "")
                Case CStr(CPERR.E_NOT_EXIST)
                    getWorkCodeId = ""
                    mException.SetError(CPERR.E_NOT_EXIST, "The engagement work code cannot be found.", False, "")
            End Select
        Catch ex As Exception
            getWorkCodeId = ""
            mException.CopyError(ex, False)
        Finally
            Call mCPEx.CopyError(mException, False)
            Call mCPEx.WriteLogs(False)
            mException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Numeric text matches BYPASS or WARN by numeric value, and other text matches "bypass" or
    ''' WARN's lowercase name. Any other input falls back to None rather than raising an error, so
    ''' for example "Warn" gives WARN and "skip" gives None.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.UIBase.CPMetadataCheck
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case CStr(Base.UIBase.CPMetadataCheck.BYPASS)
                    Return Base.UIBase.CPMetadataCheck.BYPASS
                Case CStr(Base.UIBase.CPMetadataCheck.WARN)
                    Return Base.UIBase.CPMetadataCheck.WARN
                Case Else
                    Return CPMetadataCheck.None
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case "bypass"
                    Return CPMetadataCheck.BYPASS
                Case CPMetadataCheck.WARN.ToString.ToLower
                    Return CPMetadataCheck.WARN
                Case Else
                    Return CPMetadataCheck.None
            End Select
        End If

    End Function
    ''' <summary>
    ''' mCPEx must be created before initial, which calls SetSource on it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    Public Function GetXMLStructure() As String Implements IApiEngWorkCode.GetXMLStructure
        ' The template is returned as is, with empty child elements, as the shape callers fill in
        ' for sxmlWorkCodes.
        _mAction = CPObjectAction.DoNothing
        GetXMLStructure = _sxmlWorkCodesTemplate
    End Function
    ''' <summary>
    ''' Loads the engagement by id, copies its identity, flags, defaults and signatures into
    ''' properties, then loads the work-code rows. ret starts at -1 and becomes SUCCESS only when
    ''' rows are found. It becomes E_NO_RECORD_FOUND when there are none, or E_NOT_EXIST when the
    ''' engagement is missing.
    ''' </summary>
    Public Function GetById(Optional ByVal sEngagementId As String = "") As Integer Implements IApiEngWorkCode.GetById
        'Declarations Region
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim EngagementNew As Albezo.BusinessServices.Engagement.EngagementEntity = Nothing
        Dim tmpResults As DataSet
        Dim ret As Integer

        Try
            ret = -1
            mCPEx.SetLogs(CPLogLevelType.Trace, sEngagementId, "sEngagementId:")

            ' Only replaces Engagement.Id when an argument was given. An empty argument keeps the
            ' id already set, which is how PopulateWorkCode calls it.
            If CDbl(Trim(CStr(sEngagementId.Length))) > 0 Then Engagement.Id = sEngagementId
            If Not COMUtility.IsValidId(Engagement.Id) Then mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "[Engagement.Id]")

            InitializeGlobalContext()
            Call Me.validateConnection()

            'Start Business Logic Region

            Try
                ' Csla wraps the business exception in a DataPortalException. A not-found result
                ' becomes E_NOT_EXIST, and any other failure is rethrown to the outer Catch.
                EngagementNew = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagement(New Guid(Engagement.Id))
            Catch ex As Csla.DataPortalException
                If TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException Then
                    ret = CPERR.E_NOT_EXIST
                    mException.SetError(CPERR.E_NOT_EXIST, "The Engagement does not exist.")
                Else
                    Throw
                End If
            End Try

            ' Replaces Engagement with a full Identity built from the loaded record, including its
            ' name and alternate name.
            Engagement = New Albezo.CommonServices.DataTypes.Identity(EngagementNew.EngagementId.ToString, EngagementNew.Name, EngagementNew.AlternateName)
            AllWorkCodes = COMUtility.DBNull2Nothing(EngagementNew.AllWorkCodes)
            ' The defaults are overwritten only when the record has them. Otherwise the empty
            ' Identities from initial remain.
            If Not COMUtility.DBNull2Nothing(EngagementNew.EngagementTaxation.DefaultCodeCategory) Is Nothing Then
                DefaultWorkCodeCategory = New Albezo.CommonServices.DataTypes.Identity(EngagementNew.EngagementTaxation.DefaultCodeCategory.ToString, EngagementNew.EngagementTaxation.DefaultCodeCategory.Name)
            End If
            If Not COMUtility.DBNull2Nothing(EngagementNew.EngagementTaxation.DefaultCode) Is Nothing Then
                DefaultWorkCode = New Albezo.CommonServices.DataTypes.Identity(EngagementNew.EngagementTaxation.DefaultCode.ToString, EngagementNew.EngagementTaxation.DefaultCode.Name)
            End If

            AllowRTCodeOverride = COMUtility.DBNull2Nothing(EngagementNew.EngagementTaxation.AllCodeOver)
            If Not COMUtility.DBNull2Nothing(EngagementNew.CreatedBy) Is Nothing Then
                CreatedBy = New Albezo.CommonServices.DataTypes.Signature(EngagementNew.CreatedBy.ToString, EngagementNew.CreatedBy.Name, EngagementNew.CreatedBy.AlternateName, COMUtility.DBNull2Nothing(EngagementNew.CreatedOn.Date))
            End If
            If Not COMUtility.DBNull2Nothing(EngagementNew.UpdatedBy) Is Nothing Then
                UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(EngagementNew.UpdatedBy.ToString, EngagementNew.UpdatedBy.Name, EngagementNew.UpdatedBy.AlternateName, COMUtility.DBNull2Nothing(EngagementNew.UpdatedOn.Date))
            End If

            'End Business Logic Region

            'CW75387
            tmpResults = New DataSet()
            tmpResults = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagementTaxations(Engagement.Id, "c")
            ' The flag decides the output form: _objOriginal gets the array used for validation,
            ' and a plain caller gets XML in sxmlWorkCodes.
            If Not tmpResults Is Nothing AndAlso tmpResults.Tables.Count > 0 AndAlso tmpResults.Tables(0).Rows.Count > 0 Then
                If _InternalCallFromSave Then
                    _arrEngWorkCode = Me.datasetToArray(tmpResults)
                Else
                    sxmlWorkCodes = Me.datasetToXML(tmpResults)
                End If
                ret = CPERR.SUCCESS
            Else
                ret = CPERR.E_NO_RECORD_FOUND
            End If

        Catch ex As Exception
            mException.CopyError(ex)
        Finally
            Call mCPEx.CopyError(mException)
            Call mException.WriteLogs()
            mException = Nothing
        End Try
        GetById = ret
    End Function
    ''' <summary>
    ''' Checks the engagement id, reads the engagement, and refuses to continue if another user
    ''' holds the lock. It then fills the taxation entity through PopulateWorkCode and saves it if
    ''' savable. Otherwise it reports every broken rule. ret stays -1 unless a step sets a code.
    ''' </summary>
    Public Function Save() As Integer Implements IApiEngWorkCode.Save
        'Declarations Region
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim ret As Integer = -1
        Dim doc As XmlDocument = New XmlDocument
        Dim userId As String = String.Empty
        Dim mApiEngagement As ApiEngagement = Nothing
        Dim tmpEng As Albezo.BusinessServices.Engagement.EngagementEntity = Nothing
        Try

            'Start Business Logic Region
            mException.SetLogs(CPLogLevelType.Trace, Engagement.Id, "EngagementId:")
            mException.SetLogs(CPLogLevelType.Trace, sxmlWorkCodes, "sxmlWorkCodes:")

            'Obligatory Field Validation Region
            '---------------------------------------------------
            If Not COMUtility.IsValidId(Engagement.Id) Then ret = CPERR.E_INPUT_XML_SCHEMA_INVALID : mException.SetError(CPERR.E_INPUT_XML_SCHEMA_INVALID, "[EngagementId]")
            InitializeGlobalContext()
            Call Me.validateConnection()
            '-------------------------------------------------------------
            'End Obligatory Field Validation Region

            Try
                tmpEng = Albezo.BusinessServices.Engagement.EngagementEntity.GetEngagement(New Guid(Engagement.Id))
            Catch ex As Csla.DataPortalException
                If TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException Then
                    ret = CPERR.E_NOT_EXIST
                    mException.SetError(ret, "The Engagement does not exist.")
                Else
                    Throw
                End If
            End Try

            'CW-64771-Update Should Fail If Data Is Locked By Another User
            mApiEngagement = New ApiEngagement
            mApiEngagement.CPConnection = mCPCon
            userId = mApiEngagement.LockEngagement(Engagement.Id)
            ' LockEngagement returns the name of the user holding the lock. An empty name, or the
            ' current login, lets the save go ahead.
            If Trim(userId).Length > 0 AndAlso userId <> mCPCon.LoginUser.Name Then
                ret = CPERR.E_RECORD_USEDIT
                mException.SetError(CPERR.E_RECORD_USEDIT, "[" & userId & "]")
                Exit Try
            End If

            ' PopulateWorkCode returning anything but SUCCESS leaves ret at its earlier value and
            ' skips the save.
            If Not tmpEng Is Nothing Then
                'Start Business Logic Region
                If tmpEng.EngagementTaxation Is Nothing Then tmpEng.EngagementTaxation = tmpEng.NewEngagementTaxationItem
                'Group of the Properties
                If Me.PopulateWorkCode(tmpEng.EngagementTaxation) <> CPERR.SUCCESS Then Exit Try
                'End Business Logic Region
                If tmpEng.IsSavable Then
                    ' Save errors are copied into the clone, and ret keeps its prior value.
                    Try
                        tmpEng.Save()
                        ret = CPERR.SUCCESS
                        mException.SetLogs(CPLogLevelType.Info, "Engagement Work Codes are successfully updated.")
                    Catch ex As Exception
                        mException.CopyError(ex)
                    End Try
                Else
                    ' Lists each broken Csla rule by name and description in the error text, one
                    ' per line.
                    ret = CPERR.E_OBJECT_SAVE
                    Dim stb As New System.Text.StringBuilder
                    stb.AppendFormat("Save Engagement Work Codes failed:")
                    stb.AppendLine()
                    For Each rule As Csla.Rules.BrokenRule In tmpEng.GetAllBrokenRules()
                        stb.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                        stb.AppendLine()
                    Next
                    mException.SetError(ret, stb.ToString)
                End If
            End If

        Catch ex As Exception
            mException.CopyError(ex)
        Finally
            ' The lock is released with the False argument whenever the ApiEngagement object was
            ' created, including after an early Exit Try.
            If Not mApiEngagement Is Nothing Then
                userId = mApiEngagement.LockEngagement(Engagement.Id, False)
                mApiEngagement = Nothing
            End If
            Call mCPEx.CopyError(mException)
            Call mException.WriteLogs()
            mException = Nothing
        End Try
        Save = ret
    End Function
    ''' <summary>
    ''' Loads the stored state into _objOriginal and fills any defaults the caller left unset from
    ''' it. It then parses and validates sxmlWorkCodes, builds a taxs XML of changed entries only,
    ''' and writes defaults, flags and that XML onto the taxation entity. It returns SUCCESS only
    ''' after all of this, or -1 after validation failure or an exception.
    ''' </summary>
    Friend Function PopulateWorkCode(ByRef mEngagementTaxation As Albezo.BusinessServices.Engagement.EngagementTaxationEntity) As Integer
        Dim mException As ApiException = mCPEx.Clone
        mException.SetSource(New StackFrame())
        Dim ret As Integer = -1
        Dim i As Integer
        Dim xmlDoc As XmlDocument = New XmlDocument
        Try

            ' The snapshot shares this connection and engagement id. Setting _InternalCallFromSave
            ' makes its GetById fill _arrEngWorkCode instead of XML.
            _objOriginal = New ApiEngWorkCode
            _objOriginal.CPConnection = mCPCon
            _objOriginal.Engagement.Id = Engagement.Id
            _objOriginal._InternalCallFromSave = True
            ret = _objOriginal.GetById("")
            ' A failed load only records an error. The method continues, and validateMe then works
            ' against whatever the snapshot holds.
            If ret <> CPERR.SUCCESS Then mException.SetError(ret, "GetById call failed.")

            ' ValueAssigned tells apart properties set by the caller from those only initialized,
            ' so unset ones inherit the stored values before the metadata comparison.
            If Not Me.mCPVars.Item("DefaultWorkCodeCategory").ValueAssigned Then Me.DefaultWorkCodeCategory = _objOriginal.DefaultWorkCodeCategory
            If Not Me.mCPVars.Item("DefaultWorkCode").ValueAssigned Then Me.DefaultWorkCode = _objOriginal.DefaultWorkCode
            If Not Me.mCPVars.Item("AllowRTCodeOverride").ValueAssigned Then Me.AllowRTCodeOverride = _objOriginal.AllowRTCodeOverride

            ' A blank sxmlWorkCodes leaves _arrEngWorkCode unparsed, so no entries are checked and
            ' no tax elements are written.
            If Trim(sxmlWorkCodes).Length <> 0 Then
                _arrEngWorkCode = xmlToArray(sxmlWorkCodes)
            End If

            If Not validateMe() Then
                mException.SetError(CPERR.E_VALIDATION_FAILED, "Validation failed.")
                Exit Try
            End If

            xmlDoc.LoadXml("<taxs></taxs>")
            If Not _arrEngWorkCode Is Nothing AndAlso _arrEngWorkCode.Length > 0 Then

                Dim root As XmlElement
                Dim rootitem As XmlElement
                Dim tempitem As XmlElement

                xmlDoc.LoadXml("<taxs></taxs>")
                root = xmlDoc.DocumentElement
                rootitem = xmlDoc.CreateElement("tax")

                ' Only entries marked changed by validateMe become tax elements. The type is "l"
                ' when the stored AllWorkCodes is set, otherwise "li" for selected and "ld" for
                ' deselected. For example, with AllWorkCodes False, an entry newly selected yields
                ' a tax element with type="li" and its parentid and codeid.
                For i = 0 To _arrEngWorkCode.Length - 1
                    With _arrEngWorkCode(i)
                        If .changed Then
                            tempitem = CType(rootitem.Clone, XmlElement)
                            If _objOriginal.AllWorkCodes Then
                                tempitem.SetAttribute("type", "l")
                            ElseIf .selected Then
                                tempitem.SetAttribute("type", "li")
                            Else
                                tempitem.SetAttribute("type", "ld")
                            End If
                            tempitem.SetAttribute("parentid", .workcodecategoryid)
                            tempitem.SetAttribute("codeid", .workcodeid)
                            root.AppendChild(tempitem)
                        End If
                    End With
                Next
            End If

            Dim CodeChanged As Boolean
            ' CodeChanged is True when at least one tax element was written.
            If xmlDoc.SelectNodes("//tax").Count > 0 Then
                CodeChanged = True
            Else
                CodeChanged = False
            End If
            Dim AllCodes As Byte
            ' AllCodes comes from the stored AllWorkCodes on _objOriginal, not from this instance:
            ' 1 when set, 2 otherwise.
            If _objOriginal.AllWorkCodes Then
                AllCodes = 1
            Else
                AllCodes = 2
            End If

            With mEngagementTaxation
                .ExternalClient = ApiEngWorkCode._ExternalClient
                .SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.BypassAll)
                .AllCodeOver = AllowRTCodeOverride
                ' An empty id gives an IdentityField built from Nothing, which for a Guid is
                ' Guid.Empty. Any other id must parse as a Guid, or the Catch records the failure.
                If DefaultWorkCodeCategory.Id = String.Empty Then
                    .DefaultCodeCategory = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(Nothing)
                Else
                    .DefaultCodeCategory = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(DefaultWorkCodeCategory.Id))
                End If
                If DefaultWorkCode.Id = String.Empty Then
                    .DefaultCode = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(Nothing)
                Else
                    .DefaultCode = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(DefaultWorkCode.Id))
                End If
                .CodeChanged = CodeChanged
                .AllCodes = AllCodes
                ' Ends up as "<taxs />"-style empty content when nothing changed, matching
                ' CodeChanged False.
                .CodeXml = xmlDoc.InnerXml
            End With

            ret = CPERR.SUCCESS

        Catch ex As Exception
            mException.CopyError(ex)
        Finally
            Call mCPEx.CopyError(mException)
            Call mException.WriteLogs()
            mException = Nothing
        End Try

        PopulateWorkCode = ret

    End Function

#Region "Backwards Compatibility"
    ''' <summary>
    ''' Runs after deserialization and replaces missing signatures and a missing sxmlWorkCodes with
    ''' empty values, so readers never get Nothing from these properties.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        If Me.CreatedBy Is Nothing Then Me.CreatedBy = New Albezo.CommonServices.DataTypes.Signature
        If Me.UpdatedBy Is Nothing Then Me.UpdatedBy = New Albezo.CommonServices.DataTypes.Signature
        If Me.sxmlWorkCodes Is Nothing Then Me.sxmlWorkCodes = String.Empty
    End Sub
#End Region
End Class
