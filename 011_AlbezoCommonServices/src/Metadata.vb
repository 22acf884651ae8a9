' Loads per-field display and validation metadata for one or more entities from the database and
' applies it to ASP.NET controls and labels. LoadMetadaValidation must run first: it fills
' EntityValidation, keyed case-insensitively by "Entity|Field", with a pipe-delimited string. That
' string's nine positions are mandatory, not-editable, locked-after-entry, minimum, maximum,
' duplicate check, field format, hidden and caption. It also returns the same data as a JavaScript
' block for client-side use. Every other method looks a key up in that dictionary, splits the
' string into those nine positions and turns them into HTML attribute text, control state or a
' required-field marker. A key with no entry produces no metadata effects, and calling any of them
' before a load fails because EntityValidation is still Nothing.
Imports Albezo.CommonServices.Crypto.SharedEncryption
Imports Albezo.CommonServices.DataAccess
Imports System.Text
Imports System.Configuration

''' <summary>
''' Each instance holds the metadata of its last load only, so controls must be set through the same
''' instance that ran LoadMetadaValidation.
''' </summary>
Public Class Metadata

    ''' <summary>
    ''' Filled by LoadMetadaValidation and read by every other member; positions in each value are 0
    ''' mandatory, 1 not editable, 2 locked after entry, 3 minimum, 4 maximum, 5 duplicate check, 6
    ''' field format, 7 hidden, 8 caption.
    ''' </summary>
    Public EntityValidation As Dictionary(Of String, String)


    Dim oUtility As New Utility

    ''' <summary>
    ''' sEntity is a comma-separated list of entity names and sLangId selects the caption language.
    ''' Builds one parameterised query over all entities, stores each row in EntityValidation and
    ''' returns a script block declaring jvmslangid, jvmsitdflag and the parallel arrays taglist and
    ''' vallist.
    ''' </summary>
    Public Function LoadMetadaValidation(ByVal sEntity As String, ByVal sLangId As String) As String


        Dim oDbAccess As DBAccess = Nothing
        Dim oArrayList As New ArrayList
        Dim oEntityList As New ArrayList
        Dim strSQL As String = String.Empty
        Dim oDataReader As IDataReader = Nothing
        Dim sEntField As String = String.Empty
        Dim sValue As String = String.Empty
        Dim oStringBuilderTagList As New System.Text.StringBuilder(1024)
        Dim oStringBuilderValList As New System.Text.StringBuilder(1024)
        Dim oStringBuilder As New System.Text.StringBuilder(2048)
        Dim bfl As Boolean = True


        ' The script tag is opened here and closed only after both arrays are written, so every
        ' later append lands inside the same block.
        oStringBuilder.AppendFormat("<script type=""text/javascript"" language=""javascript"">var jvmslangid = '{0}';", sLangId)

        Try

            Dim strEntity As New System.Text.StringBuilder(512)
            ' Each comma-separated name adds one "?" marker and one trimmed name; an empty sEntity
            ' still splits into one empty name, giving one marker bound to an empty string.
            Dim arrEntity As String() = sEntity.Split(",".ToCharArray())
            For Each seRecord As String In arrEntity
                strEntity.Append("?,")
                oEntityList.Add(seRecord.Trim())
            Next
            ' Drops the trailing comma, e.g. "Customer, Project" becomes "?,?" with the list
            ' holding "Customer" and "Project".
            If strEntity.Length > 0 Then
                strEntity.Remove(strEntity.Length - 1, 1)
            End If
            ' The CompanyProfile app setting picks the query variant and the jvmsitdflag value
            ' written to the script; the two queries differ only in the third argument to
            ' F_GetStringLookup and in the caption fallback.
            If ConfigurationManager.AppSettings("CompanyProfile") = "ITD" Then
                oStringBuilder.Append("var jvmsitdflag = 1;")
                ' Column 0 is "Entity|Field", the dictionary key. Column 1 joins the nine values
                ' with "|". Mandatory comes from SystemMandatory unless that is '0', then from
                ' Mandatory. Minimum and FieldFormat default to 0, and Maximum falls back to
                ' SystemMaximum when it is null or 0. The caption is the language lookup or
                ' ContentShort, with one trailing colon removed.
                strSQL = "SELECT Entity || '|' || Field AS Tag, " &
                         "CASE SystemMandatory WHEN '0' THEN Mandatory ELSE SystemMandatory END	" &
                         "|| '|' || NotEditable || '|' || LockedAfterEntry  || '|' || cast(ISNULL(Minimum,0) as VARCHAR(30)) || '|' || " &
                         "cast(CASE ISNULL(Maximum,0) WHEN 0 THEN SystemMaximum ELSE Maximum END as VARCHAR(30))	" &
                         "|| '|' ||  DuplicateCheck || '|' || cast(ISNULL(FieldFormat,0) as VARCHAR(5)) || '|' || Hidden || '|' ||  " &
                         "ISNULL(CASE RIGHT(CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 1), pc.ContentShort) AS NVARCHAR(4000)),1)   " &
                         "WHEN ':' THEN LEFT(CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 1), pc.ContentShort) AS NVARCHAR(4000)),LEN(CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 1), pc.ContentShort) AS NVARCHAR(4000))) -1) " &
                         " ELSE CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 1), pc.ContentShort) AS NVARCHAR(4000)) end, " &
                         "ISNULL( " &
                         "CASE WHEN (tdd1.bCustomCaption = 0 AND tdd1.PageContentId IS NOT NULL) THEN ISNULL(p1.ContentITD, p1.ContentShort) ELSE tdd1.caption END, " &
                         " ISNULL(CASE WHEN (tdd2.bCustomCaption = 0 AND tdd2.PageContentId IS NOT NULL) THEN ISNULL(p2.ContentITD, p2.ContentShort) ELSE tdd2.caption END, " &
                         " ISNULL( " &
                         "CASE WHEN (tdd3.bCustomCaption = 0 AND tdd3.PageContentId IS NOT NULL) THEN ISNULL(p3.ContentITD, p3.ContentShort) ELSE tdd3.caption END, " &
                         " ISNULL( " &
                         "CASE WHEN (tdd4.bCustomCaption = 0 AND tdd4.PageContentId IS NOT NULL) THEN ISNULL(p4.ContentITD, p4.ContentShort) ELSE tdd4.caption END, Field)))) ) AS Validation " &
                         " FROM CPMetadata MD LEFT OUTER JOIN PageContent PC ON MD.PageContentId = PC.PageContentId AND PC.Language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd4 ON (UPPER(tdd4.TitleDefinitionType) = 'CUSTOMER' or UPPER(tdd4.TitleDefinitionType) = 'CPPROJECTTYPE') " &
                         " AND UPPER(MD.Field) = UPPER(tdd4.Item) LEFT OUTER JOIN PageContent p4 ON tdd4.PageContentId = p4.PageContentId and p4.language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd2 ON MD.Field is not null and upper(MD.Field) LIKE '%'||upper(tdd2.Item) " &
                         " AND UPPER(tdd2.TitleDefinitionType) = 'SINGULARTITLE' LEFT OUTER JOIN PageContent p2 ON tdd2.PageContentId = p2.PageContentId and p2.language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd1 ON UPPER(MD.Entity||MD.Field) = UPPER(tdd1.Item) LEFT OUTER JOIN PageContent p1 " &
                         " ON tdd1.PageContentId = p1.PageContentId and p1.language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd3 ON UPPER(SUBSTRING(MD.Field,5,4)) = UPPER(LEFT(tdd3.Item,4)) AND " &
                         " UPPER(tdd3.TitleDefinitionType) = 'ADDRESS' and UPPER(SUBSTRING(MD.Field,4,1)) = UPPER(RIGHT(tdd3.Item,1)) " &
                         "LEFT OUTER JOIN PageContent p3 " &
                         " ON tdd3.PageContentId = p3.PageContentId and p3.language = ? " &
                         "WHERE Entity IN (" & strEntity.ToString() & ")"
            Else
                oStringBuilder.Append("var jvmsitdflag = 0;")
                ' When no page content caption exists, the caption falls back in order to a title
                ' whose item equals Entity+Field, then a SINGULARTITLE whose item ends the field
                ' name, then an ADDRESS title matched on characters 4 to 8 of the field, then a
                ' CUSTOMER or CPPROJECTTYPE title equal to the field, and finally to the field
                ' name itself.
                strSQL = "SELECT Entity || '|' || Field AS Tag, " &
                         "CASE SystemMandatory WHEN '0' THEN Mandatory ELSE SystemMandatory END	" &
                         "|| '|' || NotEditable || '|' || LockedAfterEntry  || '|' || cast(ISNULL(Minimum,0) as VARCHAR(30)) || '|' || " &
                         "cast(CASE ISNULL(Maximum,0) WHEN 0 THEN SystemMaximum ELSE Maximum END as VARCHAR(30))	" &
                         "|| '|' ||  DuplicateCheck  || '|' || cast(ISNULL(FieldFormat,0) as VARCHAR(5)) || '|' || Hidden || '|' ||  " &
                         "ISNULL(CASE RIGHT(CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 0), pc.ContentShort) AS NVARCHAR(4000)),1)  " &
                         " WHEN ':' THEN LEFT(CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 0), pc.ContentShort) AS NVARCHAR(4000)),LEN(CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 0), pc.ContentShort) AS NVARCHAR(4000))) -1) " &
                         " ELSE CAST(ISNULL(dbo.F_GetStringLookup(?, pc.PageContentId, 0), pc.ContentShort) AS NVARCHAR(4000)) end, " &
                         " ISNULL( " &
                         "CASE WHEN (tdd1.bCustomCaption = 0 AND tdd1.PageContentId IS NOT NULL) THEN p1.ContentShort ELSE tdd1.caption END, " &
                         "ISNULL(" &
                         "CASE WHEN (tdd2.bCustomCaption = 0 AND tdd2.PageContentId IS NOT NULL) THEN p2.ContentShort ELSE tdd2.caption END, " &
                         " ISNULL( " &
                         "CASE WHEN (tdd3.bCustomCaption = 0 AND tdd3.PageContentId IS NOT NULL) THEN p3.ContentShort ELSE tdd3.caption END, " &
                         " ISNULL( " &
                         "CASE WHEN (tdd4.bCustomCaption = 0 AND tdd4.PageContentId IS NOT NULL) THEN p4.ContentShort ELSE tdd4.caption END, Field)))) ) AS Validation " &
                         " FROM CPMetadata MD LEFT OUTER JOIN PageContent PC ON MD.PageContentId = PC.PageContentId AND PC.Language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd4 ON (UPPER(tdd4.TitleDefinitionType) = 'CUSTOMER' or UPPER(tdd4.TitleDefinitionType) = 'CPPROJECTTYPE') " &
                         " AND UPPER(MD.Field) = UPPER(tdd4.Item) LEFT OUTER JOIN PageContent p4 ON tdd4.PageContentId = p4.PageContentId and p4.language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd2 ON MD.Field is not null and upper(MD.Field) LIKE '%'||upper(tdd2.Item) AND " &
                         " UPPER(tdd2.TitleDefinitionType) = 'SINGULARTITLE' LEFT OUTER JOIN PageContent p2 ON tdd2.PageContentId = p2.PageContentId and p2.language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd1 ON UPPER(MD.Entity||MD.Field) = UPPER(tdd1.Item) LEFT OUTER JOIN PageContent p1 ON " &
                         " tdd1.PageContentId = p1.PageContentId and p1.language = ? " &
                         " LEFT OUTER JOIN TitleDefinitionDescription tdd3 ON UPPER(SUBSTRING(MD.Field,5,4)) = UPPER(LEFT(tdd3.Item,4)) AND " &
                         "UPPER(tdd3.TitleDefinitionType) = 'ADDRESS' " &
                         " AND UPPER(SUBSTRING(MD.Field,4,1)) = UPPER(RIGHT(tdd3.Item,1)) LEFT OUTER JOIN PageContent p3 ON tdd3.PageContentId = p3.PageContentId and p3.language = ? " &
                         " WHERE Entity IN (" & strEntity.ToString() & ")"
            End If

            oDbAccess = New DBAccess()

            ' A fresh case-insensitive dictionary replaces any earlier one on each load, so keys
            ' differing only in case share one entry.
            EntityValidation = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' The markers are positional. Nine language markers come before the IN list: four in
            ' the caption expression and five in the joins. All nine carry the same value, so what
            ' matters is their count and that they precede the entity parameters added next.
            With oArrayList
                .Add(New CPDBParameter("@Lang1", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang2", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang3", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang4", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang5", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang6", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang7", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang8", DbType.String, sLangId))
                .Add(New CPDBParameter("@Lang9", DbType.String, sLangId))
            End With

            ' One entity parameter per name, in split order, matching the markers built in
            ' strEntity.
            For iEntity As Integer = 0 To oEntityList.Count - 1
                oArrayList.Add(New CPDBParameter("@Entity" & (iEntity + 1).ToString(), DbType.String, oEntityList(iEntity)))
            Next

            ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
            ' in Finally also closes the connection.
            oDataReader = oDbAccess.ExecuteReader(strSQL, oArrayList, CommandType.Text, CommandBehavior.CloseConnection, 0)


            oStringBuilderTagList.Append("var taglist = new Array(")
            oStringBuilderValList.Append("var vallist = new Array(")
            ' Both columns are read with GetString, so a row whose concatenated column 1 comes
            ' back null fails here and surfaces through the Catch below.
            While oDataReader.Read


                'I need the EntField variable to insert the CP_METADATA Value.
                sEntField = oDataReader.GetString(0)
                'I need to put the information into a dictioinary so that it can be checked.
                sValue = oDataReader.GetString(1)
                ' Outer joins can return several rows for one tag, for example when more than one
                ' SINGULARTITLE item ends the field name. Only the first row's value is kept in
                ' the dictionary and in the script arrays, which keeps taglist and vallist the
                ' same length and aligned.
                If Not EntityValidation.ContainsKey(sEntField) Then
                    EntityValidation.Add(sEntField, sValue)
                    ' bfl is true only before the first kept row, so the first element gets no
                    ' leading comma.
                    If bfl Then
                        oStringBuilderTagList.AppendFormat("'{0}'", sEntField)
                        ' Only the value goes through Utility.ConvToJs before being quoted; the
                        ' tag is written as read.
                        oStringBuilderValList.AppendFormat("'{0}'", Utility.ConvToJs(sValue, True, False))
                        bfl = False
                    Else
                        oStringBuilderTagList.AppendFormat(",'{0}'", sEntField)
                        oStringBuilderValList.AppendFormat(",'{0}'", Utility.ConvToJs(sValue, True, False))
                    End If

                End If
            End While
            ' With no rows both arrays close empty, e.g. "var taglist = new Array();".
            oStringBuilderTagList.Append(");")
            oStringBuilderValList.Append(");")
            oStringBuilder.Append(oStringBuilderTagList)
            oStringBuilder.Append(oStringBuilderValList)
            oStringBuilder.Append("</script>")
        Catch ex As Exception
            ' Rethrows with the original exception as inner exception, so callers never get a
            ' partial script; the Finally block still runs first.
            Throw New Exception(ex.Message, ex)
        Finally
            ' Cleanup runs on success and failure alike; either object may still be Nothing if the
            ' failure came before it was created.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
                oDataReader.Dispose()
                oDataReader = Nothing
            End If
            If Not oDbAccess Is Nothing Then
                oDbAccess.ReleaseObjects()
                oDbAccess = Nothing
            End If
            oArrayList = Nothing
        End Try

        ' Example result: <script ...>var jvmslangid = 'EN';var jvmsitdflag = 0;var taglist = new
        ' Array('Customer|Name');var vallist = new Array('1|0|1|0|50|0|0|0|Name');</script>.
        Return oStringBuilder.ToString()

    End Function


    ''' <summary>
    ''' Returns attribute text for an input tag; iLength greater than 0 stands for a field that
    ''' already holds a value. An unknown key returns an empty string with no ID.
    ''' </summary>
    Public Function SetFieldAttributes(ByVal sKey As String, ByVal iLength As Integer) As String

        Dim arrValues As Array
        Dim sReturn As String
        Dim iMaxLength As Decimal
        Dim strDelimiter As Char()
        sReturn = String.Empty
        strDelimiter = "|".ToCharArray

        If EntityValidation.ContainsKey(sKey) Then
            ' Limiting the split to nine parts keeps any "|" inside the caption within the last
            ' element.
            arrValues = EntityValidation.Item(sKey).Split(strDelimiter, 9)

            sReturn = "ID=""" & sKey & """"
            ' The stored flags are strings compared late-bound, so "1" counts as 1 and true, "0"
            ' as 0 and false.
            If Not arrValues(7) = 1 Then
                ' Disabled when the field is not editable, or locked after entry and already
                ' filled. With "1|0|1|0|50|0|0|0|Name" and iLength 5 the result is
                ' ID="Customer|Name" DISABLED=TRUE  MAXLENGTH=50.
                If arrValues(1) Or (arrValues(2) And iLength > 0) Then
                    sReturn += " DISABLED=TRUE "
                End If

                ' A field format of 3 or more gets the IME style instead of a length limit, so
                ' MAXLENGTH is written only for lower formats.
                If arrValues(6) >= 3 Then
                    sReturn += " STYLE=""ime-mode:disabled"""
                Else
                    If IsNumeric(arrValues(4)) Then
                        iMaxLength = CType(arrValues(4), Decimal)
                        If iMaxLength > 0 Then
                            sReturn += " MAXLENGTH=" & (iMaxLength + CType(0, Decimal)).ToString()
                        End If
                    End If
                End If
            Else
                ' A hidden field gets only the ID and the hidden style; disabled state and length
                ' limits are not written.
                sReturn += " STYLE='VISIBILITY:HIDDEN'"
            End If
        End If
        Return sReturn
    End Function

    Public Function SetFieldAttributes(ByVal sKey As String, ByVal iLength As Integer, ByVal bTypeAhead As Boolean) As String

        'Patch 11235, enahnce setFieldAttributes function to deal with numeric fields 'ime control'
        Dim arrValues As Array
        Dim sReturn As String
        Dim iMaxLength As Decimal
        Dim strDelimiter As Char()
        sReturn = String.Empty
        strDelimiter = "|".ToCharArray

        If EntityValidation.ContainsKey(sKey) Then
            arrValues = EntityValidation(sKey).Split(strDelimiter, 9)

            ' The ID gets a "TA" suffix, e.g. ID="Customer|NameTA"; the rest of the string is
            ' built as in the two-argument overload.
            sReturn = "ID=""" & sKey & "TA" & """"

            If Not arrValues(7) = 1 Then
                If arrValues(1) Or (arrValues(2) And iLength > 0) Then
                    sReturn += " DISABLED=TRUE "
                End If
                If arrValues(6) >= 3 Then
                    sReturn += " STYLE=""ime-mode:disabled"""
                Else
                    If IsNumeric(arrValues(4)) Then
                        iMaxLength = CType(arrValues(4), Decimal)

                        If iMaxLength > 0 Then
                            sReturn += " MAXLENGTH=" & (iMaxLength + CType(0, Decimal)).ToString()
                        End If
                    End If
                End If
            Else
                sReturn += " STYLE='VISIBILITY:HIDDEN'"
            End If

        End If

        Return sReturn
    End Function
    ''' <summary>
    ''' SetLabelAttributes
    ''' </summary>
    ''' <param name="HtmlObject"></param>
    ''' <param name="sKey"></param>
    ''' <param name="sLabel"></param>
    ''' <param name="bBusinessRules"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetLabelAttributes(ByVal HtmlObject As Object, ByVal sKey As String, ByVal sLabel As String, ByVal bBusinessRules As Boolean) As String

        Dim arrValues As Array
        Dim sReturn As String
        Dim strDelimiter As Char()
        sReturn = String.Empty
        strDelimiter = "|".ToCharArray

        ' The label comes back unchanged when the key has no entry.
        sReturn = sLabel

        If EntityValidation.ContainsKey(sKey) Then
            arrValues = EntityValidation(sKey).Split(strDelimiter, 9)

            ' The red asterisk span is prefixed only for mandatory fields when business rules are
            ' not in charge of the check.
            If (arrValues(0) AndAlso Not bBusinessRules) = True Then
                sReturn = "<span class='asprequired'>*</span>" & sReturn
            End If

            ' HtmlObject is late-bound, so any object passed must expose a settable Visible
            ' property; a hidden field hides that object as a side effect of building the label
            ' text.
            If arrValues(7) = 1 Then
                HtmlObject.Visible = False
            End If
        End If

        Return sReturn

    End Function
    ''' <summary>
    ''' IsHidden
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsHidden(ByVal sKey As String) As Boolean

        Dim strDelimiter As Char()
        strDelimiter = "|".ToCharArray

        If EntityValidation.ContainsKey(sKey) Then
            ' True only when the hidden flag at position 7 equals 1; unknown keys count as
            ' visible.
            If EntityValidation(sKey).Split(strDelimiter, 9)(7) = 1 Then
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' IsDisabled
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <param name="iLength"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsDisabled(ByVal sKey As String, ByVal iLength As Integer) As Boolean

        Dim arrValues As Array
        Dim strDelimiter As Char()
        strDelimiter = "|".ToCharArray

        If EntityValidation.ContainsKey(sKey) Then
            arrValues = EntityValidation(sKey).Split(strDelimiter, 9)
            ' Uses the same rule as SetFieldAttributes, with iLength greater than 0 meaning a
            ' value exists. The hidden flag is not considered here.
            If arrValues(1) Or (arrValues(2) And iLength > 0) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' IsMandatory
    ''' </summary>
    ''' <param name="sKey">value</param>
    ''' <returns>value</returns>
    ''' <remarks></remarks>
    Public Function IsMandatory(ByVal sKey As String) As String

        Dim arrValues As Array
        Dim strDelimiter As Char()
        strDelimiter = "|".ToCharArray

        If EntityValidation.ContainsKey(sKey) Then
            arrValues = EntityValidation(sKey).Split(strDelimiter, 9)
            ' Returns the text marker "* " only for mandatory fields that are not hidden, and an
            ' empty string otherwise, including for unknown keys.
            If arrValues(0) And (arrValues(7) <> 1) Then
                Return "* "
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' IsFieldMandatory
    ''' </summary>
    ''' <param name="sKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsFieldMandatory(ByVal sKey As String) As Boolean

        Dim arrValues As Array
        Dim strDelimiter As Char()
        strDelimiter = "|".ToCharArray

        If EntityValidation.ContainsKey(sKey) Then
            arrValues = EntityValidation(sKey).Split(strDelimiter, 9)
            ' Unlike IsMandatory, this ignores the hidden flag, so a hidden mandatory field still
            ' returns True.
            If arrValues(0) Then
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' SetAttributes
    ''' </summary>
    ''' <param name="oObject"></param>
    ''' <param name="sValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="bExist"></param>
    ''' <param name="bReadOnly"></param>
    ''' <remarks></remarks>
    Public Sub SetAttributes(ByVal oObject As Object, ByVal sValue As String, ByVal sIdName As String, ByVal bExist As Boolean, Optional ByVal bReadOnly As Boolean = False)

        Dim bValueExists As Boolean
        Dim strObjectName As String
        Dim arrValues As Array
        Dim strDelimiter As Char()
        Dim iMaxLength As Integer
        strDelimiter = "|".ToCharArray

        ' A value counts as existing only when bExist is set and sValue is non-null and non-empty;
        ' a non-zero Length converts to True. Only an existing value lets the locked-after-entry
        ' flag disable the control.
        If bExist AndAlso Not IsNothing(sValue) AndAlso sValue.Length Then
            bValueExists = True
        End If

        With oObject
            If EntityValidation.ContainsKey(sIdName) Then
                arrValues = EntityValidation(sIdName).Split(strDelimiter, 9)
                ' Hiding is chosen by type name, not namespace. Calendar and MultiColumnDropdown
                ' use their own properties, and every other control gets a STYLE attribute.
                If arrValues(7) = 1 Then ' If Hidden then invisible.
                    strObjectName = oObject.GetType.Name

                    Select Case strObjectName
                        Case "Calendar"
                            .Display = False

                        Case "MultiColumnDropdown"
                            .ControlVisible = False

                        Case Else
                            .Attributes.Add("STYLE", "Visibility:hidden")
                    End Select

                Else
                    ' Not editable, the bReadOnly argument, or locked after entry with an existing
                    ' value each disable the control.
                    If arrValues(1) Or bReadOnly Or (arrValues(2) And bValueExists) Then
                        strObjectName = oObject.GetType.Namespace

                        ' Disabling goes by exact namespace. HTML and Albezo.Controls types use
                        ' Disabled, web and user controls use Enabled, and types in any other
                        ' namespace stay enabled.
                        Select Case strObjectName
                            Case "System.Web.UI.HtmlControls", "Albezo.Controls"
                                .Disabled = True
                            Case "System.Web.UI.WebControls", "Albezo.UserControl.UserControls"
                                .Enabled = False
                        End Select
                    End If

                    ' Only HtmlInputText controls get the IME style or a MaxLength. The IME style
                    ' is appended to any STYLE already present, and MaxLength is set only for
                    ' formats below 3 with a positive numeric maximum.
                    If arrValues(6) >= 3 AndAlso .GetType.Name = "HtmlInputText" Then
                        .Attributes.Add("STYLE", .Attributes.Item("STYLE") & ";ime-mode:disabled")
                    ElseIf .GetType.Name = "HtmlInputText" AndAlso IsNumeric(arrValues(4)) Then
                        iMaxLength = CInt(arrValues(4))
                        If iMaxLength > 0 Then
                            .MaxLength = iMaxLength
                        End If
                    End If
                End If

            End If

            ' The value is assigned whether or not the key has metadata and even when the field is
            ' hidden. Controls from other namespaces get no value.
            Select Case oObject.GetType.Namespace
                Case "System.Web.UI.HtmlControls"
                    .Value = sValue
                Case "System.Web.UI.WebControls"
                    .Text = sValue
                Case "Albezo.UserControl.UserControls"
                    .Text = sValue
                Case "Albezo.Controls"
                    Dim sObjectType As String = oObject.GetType().Name
                    Select Case sObjectType
                        Case "Calendar"
                            ' A Calendar receives the value only when it parses as a date, so a
                            ' non-date string leaves its current date in place.
                            If IsDate(sValue) Then
                                .DateValue = sValue
                            End If
                        Case "MultiColumnDropdown"
                            ' A null value is written to a MultiColumnDropdown as an empty string.
                            .Value = If(sValue, String.Empty)
                    End Select
            End Select
        End With


    End Sub
    ''' <summary>
    ''' SetAttributes
    ''' </summary>
    ''' <param name="oObject"></param>
    ''' <param name="bValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="bReadOnly"></param>
    ''' <param name="bChanged"></param>
    ''' <param name="bBusinessRules"></param>
    ''' <remarks></remarks>
    Public Sub SetAttributes(ByVal oObject As Object, ByVal bValue As Boolean, ByVal sIdName As String, Optional ByVal bReadOnly As Boolean = False,
                                 Optional ByVal bBusinessRules As Boolean = False, Optional ByRef bChanged As Boolean = False)

        ' Starts as Nothing so the mandatory check below can tell an unknown key apart from one
        ' with metadata.
        Dim arrValues As Array = Nothing
        Dim strDelimiter As Char()
        Dim bDisable As Boolean = False
        Dim strObjectName As String
        strDelimiter = "|".ToCharArray

        With oObject
            If EntityValidation.ContainsKey(sIdName) Then
                arrValues = EntityValidation(sIdName).Split(strDelimiter, 9)
                ' A hidden checkbox still goes through the mandatory and enabled logic below, so
                ' it may end up checked and disabled while invisible.
                If arrValues(7) = 1 Then ' If Hidden then invisible.
                    .Style.Add("Visibility", "hidden")
                ElseIf (arrValues(1) Or bReadOnly Or (arrValues(2) AndAlso bValue AndAlso Not bBusinessRules)) Then
                    bDisable = True
                End If
            End If

            ' A mandatory checkbox outside business-rule mode is forced on and locked. For
            ' example, mandatory metadata with bValue False sets bChanged to True, checks the box
            ' and disables it, telling the caller the stored value now differs.
            If Not bBusinessRules AndAlso arrValues IsNot Nothing AndAlso arrValues(0) = 1 Then ' Check if mandatory
                ' bValue is Boolean, so comparing it with 0 is true only when it is False.
                If bValue = 0 Then
                    bChanged = True
                End If

                .Checked = True

                bDisable = True
            Else
                ' Every other checkbox, including those with no metadata, keeps its passed value
                ' and is tagged with IgnoreMsg="1".
                .Attributes.Add("IgnoreMsg", "1")
                .Checked = bValue
            End If

            strObjectName = oObject.GetType.Namespace

            ' Web controls take Enabled and every other namespace takes Disabled, so the object
            ' must expose the matching property.
            If strObjectName = "System.Web.UI.WebControls" Then
                .Enabled = Not bDisable
            Else
                .Disabled = bDisable
            End If

        End With

    End Sub

    ''' <summary>
    ''' SetAttributes
    ''' </summary>
    ''' <param name="oObject"></param>
    ''' <param name="dValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="bExist"></param>
    ''' <param name="bReadOnly"></param>
    ''' <remarks></remarks>
    Public Sub SetAttributes(ByVal oObject As Object, ByVal dValue As Double, ByVal sIdName As String, ByVal bExist As Boolean, Optional ByVal bReadOnly As Boolean = False)

        Dim bValueExists As Boolean
        Dim arrValues As Array
        Dim strDelimiter As Char()
        strDelimiter = "|".ToCharArray

        ' A Double is always numeric, so bValueExists equals bExist.
        If bExist AndAlso IsNumeric(dValue) Then
            bValueExists = True
        End If

        With oObject
            If EntityValidation.ContainsKey(sIdName) Then
                arrValues = EntityValidation(sIdName).Split(strDelimiter, 9)
                If arrValues(7) = 1 Then 'Hidden
                    .Attributes.Add("STYLE", "Visibility:hidden")
                Else
                    ' The disable rule matches the string overload, but it always sets Disabled
                    ' whatever the control's namespace, and no MaxLength is applied.
                    If arrValues(1) Or bReadOnly Or (arrValues(2) And bValueExists) Then
                        .Disabled = True
                    End If

                    If arrValues(6) >= 3 AndAlso .GetType.Name = "HtmlInputText" Then
                        .Attributes.Add("STYLE", .Attributes.Item("STYLE") & ";ime-mode:disabled")
                    End If
                End If
            End If

            ' The number is always written through ToString, so its text follows the current
            ' culture, even for hidden fields and unknown keys.
            .Value = dValue.ToString()
        End With

    End Sub
    ''' <summary>
    ''' SetCPDateAttributes
    ''' </summary>
    ''' <param name="oObject"></param>
    ''' <param name="oValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="bExist"></param>
    ''' <param name="bReadOnly"></param>
    ''' <remarks></remarks>
    Public Sub SetCPDateAttributes(ByVal oObject As Object, ByVal oValue As Object, ByVal sIdName As String, ByVal bExist As Boolean, Optional ByVal bReadOnly As Boolean = False)

        Dim bValueExists As Boolean
        Dim arrValues As Array
        Dim strDelimiter As Char()

        strDelimiter = "|".ToCharArray

        ' Any non-null oValue counts as existing, including an empty string, for the
        ' locked-after-entry rule.
        If bExist AndAlso Not IsNothing(oValue) Then
            bValueExists = True
        End If

        With oObject
            If EntityValidation.ContainsKey(sIdName) Then
                arrValues = EntityValidation(sIdName).Split(strDelimiter, 9)
                ' Hidden date controls are hidden through Visible; the disable rule is the same as
                ' in the other setters.
                If arrValues(7) = 1 Then ' If Hidden then invisible.
                    .Visible = False
                ElseIf (arrValues(1) Or bReadOnly Or (arrValues(2) And bValueExists)) Then
                    .Disabled = True
                End If
            End If


            ' The date is assigned only when oValue converts to a date, so a null or unparsable
            ' value keeps the control's current date.
            If Not IsNothing(oValue) AndAlso IsDate(oValue) Then
                .DateValue = CType(oValue, Date)
            End If
        End With

    End Sub
    ''' <summary>
    ''' SetCPAttributes
    ''' </summary>
    ''' <param name="oObject"></param>
    ''' <param name="sValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="bExist"></param>
    ''' <param name="bReadOnly"></param>
    ''' <remarks></remarks>
    Public Sub SetCPAttributes(ByVal oObject As Object, ByVal sValue As String, ByVal sIdName As String, ByVal bExist As Boolean, Optional ByVal bReadOnly As Boolean = False)
        Dim bValueExists As Boolean
        Dim arrValues As Array
        Dim strDelimiter As Char()

        strDelimiter = "|".ToCharArray

        ' sValue decides only whether a value exists for the locked-after-entry rule; this method
        ' does not write it to the control.
        If bExist AndAlso Not IsNothing(sValue) AndAlso sValue.Length Then
            bValueExists = True
        End If

        With oObject
            If EntityValidation.ContainsKey(sIdName) Then
                arrValues = EntityValidation(sIdName).Split(strDelimiter, 9)
                ' The control must expose ControlVisible and Disable members, as used here.
                If arrValues(7) = 1 Then ' If Hidden then invisible.
                    .ControlVisible = False
                ElseIf (arrValues(1) Or bReadOnly Or (arrValues(2) And bValueExists)) Then
                    .Disable = True
                End If
            End If

        End With

    End Sub
    ''' <summary>
    ''' SetLabels
    ''' </summary>
    ''' <param name="HtmlObject"></param>
    ''' <param name="sValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="iLength"></param>
    ''' <param name="bBusinessRules"></param>
    ''' <remarks></remarks>
    Public Sub SetLabels(ByVal HtmlObject As Object, ByVal sValue As String, ByVal sIdName As String, ByVal iLength As Integer, Optional ByVal bBusinessRules As Boolean = False)
        Dim ooUtility As New Utility   'BUG 79655: Add memory usage for CPS, SDMC, SRW, and other assemblies


        Dim oLabel As Object
        oLabel = HtmlObject

        ' A hidden field's label is blanked to a non-breaking space, keeping its cell in place
        ' while showing no text.
        If IsHidden(sIdName) Then
            oLabel.InnerHtml = "&nbsp;"
        Else
            ' The tooltip holds the full text passed through Utility.StripCharacter with ":",
            ' while the visible text is truncated to iLength.
            oLabel.Attributes.Add("title", Utility.StripCharacter(sValue, ":", True))
            ' IsHidden already ruled out the hidden case, so SetLabelAttributes here only adds the
            ' required marker and never hides the object.
            oLabel.InnerHtml = SetLabelAttributes(HtmlObject, sIdName, Utility.TruncateString(sValue, iLength), bBusinessRules)
        End If
        oLabel = Nothing


    End Sub
    ''' <summary>
    ''' SetLabels
    ''' </summary>
    ''' <param name="HtmlObject"></param>
    ''' <param name="sValue"></param>
    ''' <param name="sIdName"></param>
    ''' <param name="bBusinessRules"></param>
    ''' <remarks></remarks>
    Public Sub SetLabels(ByVal HtmlObject As Object, ByVal sValue As String, ByVal sIdName As String, Optional ByVal bBusinessRules As Boolean = False)
        Dim ooUtility As New Utility   'BUG 79655: Add memory usage for CPS, SDMC, SRW, and other assemblies
        Dim oLabel As Object
        oLabel = HtmlObject

        ' Same as the overload above but without a tooltip or truncation; sValue is shown as
        ' given.
        If IsHidden(sIdName) Then
            oLabel.InnerHtml = "&nbsp;"
        Else
            oLabel.InnerHtml = SetLabelAttributes(HtmlObject, sIdName, sValue, bBusinessRules)
        End If
        oLabel = Nothing
    End Sub

    ''' <summary>
    ''' Chosen at compile time when the argument is typed as Label; it writes Text instead of
    ''' InnerHtml, and the text still carries the asterisk span for mandatory fields.
    ''' </summary>
    Public Sub SetLabels(ByVal HtmlObject As System.Web.UI.WebControls.Label, ByVal sValue As String, ByVal sIdName As String, Optional bBusinessRules As Boolean = False)


        Dim ooUtility As New Utility   'BUG 79655: Add memory usage for CPS, SDMC, SRW, and other assemblies
        Dim oLabel As System.Web.UI.WebControls.Label
        oLabel = HtmlObject

        ' Hidden fields get a non-breaking space as Text.
        If IsHidden(sIdName) Then
            oLabel.Text = "&nbsp;"
        Else
            oLabel.Text = SetLabelAttributes(HtmlObject, sIdName, sValue, bBusinessRules)
        End If
        oLabel = Nothing

    End Sub
End Class
