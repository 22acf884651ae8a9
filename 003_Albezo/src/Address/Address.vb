' Holds one address belonging to a database entity and formats address parts as display text.
' GetAddress fills the private fields in two steps. It first resolves the entity's table name from
' TableAbbrev. It then runs a SELECT whose column prefix depends on the entity type and requested
' address slot, and copies the first row into the fields or resets them through InitializeValues.
' PrintAddress is Shared and does not use the fields: it takes the parts as arguments, orders them
' by a country-specific layout, and calls LookupCountry and LookupProvince, each of which opens
' its own DBAccess, runs one parameterized query and releases it.
Imports System
Imports Albezo.CommonServices.DataTypes
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports System.Text
Imports System.Net

Namespace Address


    ''' <summary>
    ''' Properties map straight onto the fields below with no validation. Identity-typed members
    ''' pair an id string with a display name, in the order GetAddress passes them to the Identity
    ''' constructor.
    ''' </summary>
    Public Class Address

#Region "private Member Variables"
        Private m_EntityId As Guid
        Private m_Entity As String
        ''' <summary>
        ''' Receives the AddressType enum value passed to GetAddress, converted to String on
        ''' assignment.
        ''' </summary>
        Private m_AddressType As String
        Private m_AddressLine1 As String
        Private m_AddressLine2 As String
        Private m_AddressLine3 As String
        Private m_City As String
        ''' <summary>
        ''' Identity fields start as default-constructed instances and are replaced with
        ''' empty-string pairs when the constructor runs InitializeValues.
        ''' </summary>
        Private m_Province As New Identity()
        Private m_Country As New Identity()
        ''' <summary>
        ''' Set from the same CountryDesc column that becomes m_Country's name, so after GetAddress
        ''' the two hold the same text.
        ''' </summary>
        Private m_CountryName As String
        Private m_PostalCode As String
        Private m_WorkLocationGroup As New Identity()
        Private m_WorkLocation As New Identity()
#End Region

#Region "Map Properties to Related Attributes"

        ''' <summary>
        ''' Gets or sets the Entity Id
        ''' </summary>
        ''' <value>The entity id.</value>
        Public Property EntityId() As Guid
            Get
                Return Me.m_EntityId
            End Get
            Set(ByVal Value As Guid)
                Me.m_EntityId = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Entity Type
        ''' </summary>
        ''' <value>The entity.</value>
        Public Property Entity() As String
            Get
                Return Me.m_Entity
            End Get
            Set(ByVal Value As String)
                Me.m_Entity = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Address Type
        ''' </summary>
        ''' <value>The type of the address.</value>
        Public Property AddressType() As String
            Get
                Return Me.m_AddressType
            End Get
            Set(ByVal Value As String)
                Me.m_AddressType = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Address Line1
        ''' </summary>
        ''' <value>The address line1.</value>
        Public Property AddressLine1() As String
            Get
                Return Me.m_AddressLine1
            End Get
            Set(ByVal Value As String)
                Me.m_AddressLine1 = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Address Line2
        ''' </summary>
        ''' <value>The address line2.</value>
        Public Property AddressLine2() As String
            Get
                Return Me.m_AddressLine2
            End Get
            Set(ByVal Value As String)
                Me.m_AddressLine2 = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Address Line3
        ''' </summary>
        ''' <value>The address line3.</value>
        Public Property AddressLine3() As String
            Get
                Return Me.m_AddressLine3
            End Get
            Set(ByVal Value As String)
                Me.m_AddressLine3 = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the City
        ''' </summary>
        ''' <value>The city.</value>
        Public Property City() As String
            Get
                Return Me.m_City
            End Get
            Set(ByVal Value As String)
                Me.m_City = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Province
        ''' </summary>
        ''' <value></value>
        Public Property Province() As Identity
            Get
                Return Me.m_Province
            End Get
            Set(ByVal Value As Identity)
                Me.m_Province = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Country
        ''' </summary>
        ''' <value></value>
        Public Property Country() As Identity
            Get
                Return Me.m_Country
            End Get
            Set(ByVal Value As Identity)
                Me.m_Country = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Country Name
        ''' </summary>
        ''' <value>The name of the country.</value>
        Public Property CountryName() As String
            Get
                Return Me.m_CountryName
            End Get
            Set(ByVal Value As String)
                Me.m_CountryName = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Postal Code
        ''' </summary>
        ''' <value>The postal code.</value>
        Public Property PostalCode() As String
            Get
                Return Me.m_PostalCode
            End Get
            Set(ByVal Value As String)
                Me.m_PostalCode = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Worklocation Group Id
        ''' </summary>
        ''' <value></value>
        Public Property WorkLocationGroup() As Identity
            Get
                Return Me.m_WorkLocationGroup
            End Get
            Set(ByVal Value As Identity)
                Me.m_WorkLocationGroup = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Work Location
        ''' </summary>
        ''' <value></value>
        Public Property WorkLocation() As Identity
            Get
                Return Me.m_WorkLocation
            End Get
            Set(ByVal Value As Identity)
                Me.m_WorkLocation = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Construction resets every field to empty values, so a new instance reads the same as one
        ''' whose GetAddress found no row.
        ''' </summary>
        Public Sub New(iAddressAction As AddressAction)
            InitializeValues()
        End Sub

        ''' <summary>
        ''' Called by both the constructor and GetAddress's zero-row path. Strings become
        ''' String.Empty and each Identity gets an empty id and name, so right after this call no
        ''' field is Nothing.
        ''' </summary>
        Private Sub InitializeValues()
            m_EntityId = Guid.Empty
            m_Entity = String.Empty
            m_AddressType = String.Empty
            m_AddressLine1 = String.Empty
            m_AddressLine2 = String.Empty
            m_AddressLine3 = String.Empty
            m_City = String.Empty
            m_Province = New Identity(String.Empty, String.Empty)
            m_Country = New Identity(String.Empty, String.Empty)
            m_CountryName = String.Empty
            m_PostalCode = String.Empty
            m_WorkLocationGroup = New Identity(String.Empty, String.Empty)
            m_WorkLocation = New Identity(String.Empty, String.Empty)
        End Sub

#Region "Public Methods"


        ''' <summary>
        ''' Returns True when both queries complete, whether or not a row was found, and False when
        ''' anything throws. sEntityType selects both the TableAbbrev row and the column prefix, and
        ''' sAddressType selects which prefix is used for that entity.
        ''' </summary>
        Public Function GetAddress(sEntityId As Guid, sEntityType As String, sAddressType As AddressType, ByRef sErrorMsg As String) As Boolean
            Dim oDbAccessInstance As DBAccess = Nothing
            Dim sCmd As String
            Dim arParams As New ArrayList()
            Dim oReader As IDataReader = Nothing
            Dim sTableName As String = String.Empty
            Dim objSqlStrBuilder As New StringBuilder


            Try

                'need to map enums to fields
                Dim objFieldMap As New Hashtable
                ' For CUS, the prefix is the enum name with Address replaced by Business; for
                ' example, Address2 becomes Business2. For CON, each slot maps to a fixed word.
                ' Any other entity type leaves the map empty, so the lookup made when the query
                ' text is built yields Nothing, its ToString throws, and the Catch returns False.
                If String.Compare(sEntityType, "CUS", True) = 0 Then
                    objFieldMap.Add(sAddressType, sAddressType.ToString.Replace("Address", "Business"))
                ElseIf String.Compare(sEntityType, "CON", True) = 0 Then
                    ' Only Address1 to Address3 are mapped for contacts; any other slot leaves the
                    ' map empty, with the same False outcome.
                    Select Case sAddressType
                        Case sAddressType.Address1
                            objFieldMap.Add(sAddressType, "Business")
                        Case sAddressType.Address2
                            objFieldMap.Add(sAddressType, "Home")
                        Case sAddressType.Address3
                            objFieldMap.Add(sAddressType, "Other")
                    End Select
                End If

                'get table name for the entity
                objSqlStrBuilder.Append("SELECT TableName FROM TableAbbrev WHERE Abbreviation = @Abbrev")

                ' This first DBAccess serves only the table-name lookup and is released before the
                ' second query creates its own.
                oDbAccessInstance = New DBAccess
                arParams.Add(New CPDBParameter("@Abbrev", DbType.String, sEntityType))
                ' CommandBehavior.CloseConnection ties the connection to the reader, so closing
                ' the reader in ReleaseDbResources also closes the connection.
                oReader = oDbAccessInstance.ExecuteReader(objSqlStrBuilder.ToString, arParams, CommandType.Text, CommandBehavior.CloseConnection, 0)

                With oReader
                    ' Only the first row is read. If TableAbbrev has no row for the abbreviation,
                    ' sTableName stays empty and the second statement names no table, so it fails
                    ' at the database and the method returns False.
                    If .Read Then
                        sTableName = .Item("TableName").ToString
                    End If

                    'release db resources
                    ReleaseDbResources(oReader, oDbAccessInstance)
                End With

                ' Resetting Length reuses the builder for the second statement instead of
                ' appending to the first.
                objSqlStrBuilder.Length = 0

                ' Every PlaceHolder token is replaced with the mapped prefix just before
                ' execution. With prefix Home, PlaceHolderCity becomes HomeCity and
                ' t.PlaceHolderProvince becomes t.HomeProvince. The alias after each column stays
                ' fixed, so the row is read by the same names for every entity type.
                objSqlStrBuilder.Append("SELECT PlaceHolderAddress Address")
                ' Only CUS tables supply second and third lines. Other entities get empty-string
                ' literals under the same aliases, so the field copy below works unchanged.
                If String.Compare(sEntityType, "CUS", True) = 0 Then
                    objSqlStrBuilder.Append(", PlaceHolderAddressLine2 AddressLine2, PlaceHolderAddressLine3 AddressLine3")
                Else
                    objSqlStrBuilder.Append(", '' AddressLine2, '' AddressLine3")
                End If
                objSqlStrBuilder.Append(", PlaceHolderCity City, PlaceHolderProvince Province, Province.Name ProvinceName, PlaceHolderCountry Country")
                objSqlStrBuilder.Append(", Country.Code CountryCode, Country.Description CountryDesc, PlaceHolderPostal Postal, PlaceHolderWorkLocationGroupId WorkLocationGroupId")
                objSqlStrBuilder.Append(", WorkLocationGroups.Name WorkLocationGroupName, PlaceHolderWorkLocationId WorkLocationId")
                objSqlStrBuilder.Append(", WorkLocations.Name WorkLocationName")

                objSqlStrBuilder.Append(" FROM ")
                objSqlStrBuilder.Append(sTableName)
                ' LEFT JOINs keep the entity row even when its province, country or work location
                ' references have no match. The joined names then come back as DBNull and become
                ' empty strings when copied.
                objSqlStrBuilder.Append(" t WITH (NOLOCK) LEFT JOIN Province WITH (NOLOCK) ON ")
                objSqlStrBuilder.Append("t.PlaceHolderProvince = Province.ProvinceId")
                objSqlStrBuilder.Append(" LEFT JOIN Country WITH (NOLOCK) ON ")
                objSqlStrBuilder.Append("t.PlaceHolderCountry = Country.Code")
                objSqlStrBuilder.Append(" LEFT JOIN WorkLocationGroups WITH (NOLOCK) ON ")
                objSqlStrBuilder.Append("t.PlaceHolderWorkLocationGroupId = WorkLocationGroups.WorkLocationGroupId")
                objSqlStrBuilder.Append(" LEFT JOIN WorkLocations WITH (NOLOCK) ON ")
                objSqlStrBuilder.Append("t.PlaceHolderWorkLocationId = WorkLocations.WorkLocationId")

                ' The key column is the table name followed by ID; for example, a table named
                ' Customer is filtered on CustomerID.
                objSqlStrBuilder.Append(" WHERE ")
                objSqlStrBuilder.Append(sTableName)
                objSqlStrBuilder.Append("ID = ?")

                oDbAccessInstance = New DBAccess
                ' Clearing drops the @Abbrev parameter so that only the id parameter goes to the
                ' second query.
                arParams.Clear()

                arParams.Add(New CPDBParameter("@ID", DbType.Guid, sEntityId))
                ' MissingSchemaAction.Add lets the DataSet create the result table's columns from
                ' the query itself. The Using block disposes the DataSet when the copy is done.
                Using oDs As DataSet = oDbAccessInstance.ExecuteDataSet(objSqlStrBuilder.ToString.Replace("PlaceHolder", objFieldMap(sAddressType).ToString), arParams, CommandType.Text, MissingSchemaAction.Add, 0)
                    Dim oDt As DataTable = oDs.Tables(0)

                    ' Zero rows resets the instance instead of keeping previous values, yet still
                    ' counts as success.
                    If oDt.Rows.Count = 0 Then
                        InitializeValues()
                    Else
                        ' Only the first row is used. DBNull columns become String.Empty through
                        ' ToString.
                        m_EntityId = sEntityId
                        m_Entity = sEntityType
                        m_AddressType = sAddressType
                        m_AddressLine1 = oDt.Rows(0).Item("Address").ToString
                        m_AddressLine2 = oDt.Rows(0).Item("AddressLine2").ToString
                        m_AddressLine3 = oDt.Rows(0).Item("AddressLine3").ToString
                        m_City = oDt.Rows(0).Item("City").ToString
                        ' Each Identity pairs the entity's stored id column with the joined
                        ' display name. Country uses its code as the id and its description as the
                        ' name.
                        m_Province = New Identity(oDt.Rows(0).Item("Province").ToString, oDt.Rows(0).Item("ProvinceName").ToString)
                        m_Country = New Identity(oDt.Rows(0).Item("Country").ToString, oDt.Rows(0).Item("CountryDesc").ToString)
                        m_CountryName = oDt.Rows(0).Item("CountryDesc").ToString
                        m_PostalCode = oDt.Rows(0).Item("Postal").ToString
                        m_WorkLocationGroup = New Identity(oDt.Rows(0).Item("WorkLocationGroupId").ToString, oDt.Rows(0).Item("WorkLocationGroupName").ToString)
                        m_WorkLocation = New Identity(oDt.Rows(0).Item("WorkLocationId").ToString, oDt.Rows(0).Item("WorkLocationName").ToString)
                    End If

                    oDt = Nothing
                End Using

                Return True
            Catch ex As Exception
                ' Any exception, including a failed table lookup or a missing map entry, yields
                ' False with the fields in whatever state they had reached.
                Return False
            Finally
                ' Releases whichever DBAccess oDbAccessInstance refers to at this point.
                ' ReleaseDbResources takes its arguments ByVal, so the earlier call inside the Try
                ' did not clear this variable.
                Me.ReleaseDbResources(Nothing, oDbAccessInstance)
            End Try
        End Function

#Region "Print Address"
        '-------------------------------------------------------------------
        ' Purpose:          I implemented this method because legacy VB6 contains the same function
        Public Shared Function PrintAddress(ByVal sAddLine1 As String, ByVal sAddLine2 As String, ByVal sAddLine3 As String, ByVal sCity As String, ByVal sProv As String, ByVal sCountry As String, ByVal sPostalCode As String, ByVal sCompanyName As String, ByVal sPrefix As String, ByVal sName As String, ByVal useHtmlSeparator As Boolean) As String
            ' vt gathers the street lines, vc the prefix-and-name line, vp the growing result,
            ' vp_t the country description and vs the province name in the default layout. All
            ' start empty so that the Len checks and concatenations start from a known value.
            Dim vp, vc, vs, vp_t, vt As String

            vp = String.Empty
            vc = String.Empty
            vs = String.Empty
            vp_t = String.Empty
            vt = String.Empty

            ' In HTML mode, breaks become <br /> and the one- and two-space gaps become
            ' non-breaking entities, so the spacing survives HTML whitespace collapsing.
            Dim stSeparator As String = If(useHtmlSeparator, "<br />", Environment.NewLine)
            Dim htmlSpace As String = If(useHtmlSeparator, "&nbsp;", " ")
            Dim htmlSpace_2 As String = If(useHtmlSeparator, "&nbsp;&nbsp;", "  ")
            ' Copy taken before HTML encoding. Only the PRT/BRA/ESP layout uses it, passing this
            ' unencoded text to Utility.ConvToHTML.
            Dim sCompanyNameText As String = sCompanyName

            ' Encoding happens before any layout is built, so every later concatenation already
            ' carries encoded text. sProv and sCountry are left as given; they reach the output
            ' only through lookup results.
            If useHtmlSeparator Then
                sAddLine1 = WebUtility.HtmlEncode(sAddLine1)
                sAddLine2 = WebUtility.HtmlEncode(sAddLine2)
                sAddLine3 = WebUtility.HtmlEncode(sAddLine3)
                sCity = WebUtility.HtmlEncode(sCity)
                sPostalCode = WebUtility.HtmlEncode(sPostalCode)
                sCompanyName = WebUtility.HtmlEncode(sCompanyName)
                sPrefix = WebUtility.HtmlEncode(sPrefix)
                sName = WebUtility.HtmlEncode(sName)
            End If

            ' For GRC the separator is doubled, so in plain mode every break is
            ' Environment.NewLine twice, leaving an empty line between all blocks of that layout.
            If String.Compare(sCountry, "GRC", True) = 0 Then
                stSeparator = stSeparator & If(useHtmlSeparator, "<br />", Environment.NewLine)
            End If

            ' Len treats Nothing as zero, so missing arguments count as empty. Prefix and name are
            ' not part of this test: if only those are supplied, the Else path returns an empty
            ' string.
            If Len(sAddLine1) > 0 Or Len(sAddLine2) > 0 Or Len(sAddLine3) > 0 Or Len(sCity) > 0 Or Len(sProv) > 0 Or Len(sCountry) > 0 Or Len(sPostalCode) > 0 Or Len(sCompanyName) > 0 Then ' @0

                '.
                ' compose the address lines
                '.
                If Len(sAddLine1) > 0 Then vt = Replace(sAddLine1, vbCrLf, "  ") & stSeparator
                ' vt joins the non-empty street lines, each ending in stSeparator, with embedded
                ' CRLFs flattened to two spaces so one input line never splits. For example, lines
                ' A and C with B empty give A, break, C, break.
                If Len(sAddLine2) > 0 Then vt = vt & Replace(sAddLine2, vbCrLf, "  ") & stSeparator
                If Len(sAddLine3) > 0 Then vt = vt & Replace(sAddLine3, vbCrLf, "  ") & stSeparator

                ' sCountry must be non-Nothing here because ToUpperInvariant is called on it; the
                ' upper-casing makes the match case-insensitive. Each Case fixes the order of the
                ' name, company, street, locality and country blocks.
                Select Case sCountry.ToUpperInvariant

                    ' Company comes first, rendered from the unencoded copy through
                    ' Utility.ConvToHTML in both modes. Then come prefix and name, the street
                    ' lines, and one line holding postal code, city and province separated by
                    ' two-space gaps.
                    Case "PRT", "BRA", "ESP" '@1

                        '.
                        '. compose the first part of the address lines for the BR for 000000dddBr lines
                        '.

                        If Len(sCompanyName) > 0 Then vp = Utility.ConvToHTML(sCompanyNameText, True, False) & stSeparator
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vp & vc

                        '.
                        'compose the address lines for the BR for:000000dddBr lines
                        '.
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the city/state/postal code line for 000000hhhBr
                        '.
                        If Len(sPostalCode) > 0 Or Len(sCity) > 0 Or Len(sProv) > 0 Then
                            ' Built whenever any of the three parts is present, so missing parts
                            ' leave their gaps. For example, city X alone gives two spaces, X, two
                            ' spaces and an empty province.
                            vp = vp & sPostalCode & htmlSpace_2 & sCity & htmlSpace_2 & LookupProvince(sCountry, sProv)
                        End If
                        '.
                        ' compose the country line for 000000www
                        '.
                        vp_t = LookupCountry(sCountry)
                        ' The country line is added only when the lookup returns non-blank text.
                        ' It is preceded by a separator because the line before it has none.
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000ddd

                    ' Reversed order: country, province, postal code and city, street lines, and
                    ' finally company and name.
                    Case "BGR" ' #2
                        '.
                        '. compose the Postal and Street portion of the address lines for the Name line For 000000kkk
                        '.

                        vp = LookupCountry(sCountry) & stSeparator
                        If Len(sProv) > 0 Then vp = vp & LookupProvince(sCountry, sProv) & stSeparator
                        ' Entered when city or province is present; a postal code alone does not
                        ' produce this line.
                        If Len(sCity) > 0 Or Len(sProv) > 0 Then vp = vp & sPostalCode & htmlSpace_2 & sCity & stSeparator

                        '.
                        '. compose the post office box for the first BR for 000000bbbBr lines
                        '.

                        If Len(vt) > 0 Then vp = vp & vt
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName
                        ' Company has no trailing separator, so the name line is joined with a
                        ' leading one. With no company but with street lines, vt's trailing
                        ' separator plus this one leave an empty line.
                        If Len(vc) > 0 Then vp = vp & stSeparator & vc

                        PrintAddress = vp '000000kkk

                    ' Country and a space open the address. Then come the postal code ending its
                    ' line, province and city, street lines, company, and the name written before
                    ' the prefix.
                    Case "CHN", "JPN", "KOR" ' #3

                        '.
                        ' compose the country line for 000000j
                        '.
                        vp = LookupCountry(sCountry) & htmlSpace
                        '.
                        '. compose the postal, city, and state portion of the address lines for the Name line For 000000abc
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Or Len(sProv) > 0 Then
                            ' Entered if any of city, postal code or province is present. The
                            ' province lookup is called regardless and returns empty for an empty
                            ' sProv.
                            vp = vp & sPostalCode & stSeparator & LookupProvince(sCountry, sProv) & htmlSpace_2 & sCity & stSeparator
                        End If
                        '.
                        '. compose the post office box for the first BR for 000000Abc & 000000Gff
                        '.

                        If Len(vt) > 0 Then vp = vp & vt
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName
                        ' Name precedes prefix here, the reverse of the other layouts; name N and
                        ' prefix P give N, a space, P.
                        If Len(sName) > 0 Then vc = sName & htmlSpace
                        If Len(sPrefix) > 0 Then vc = vc & sPrefix
                        If Len(vc) > 0 Then vp = vp & stSeparator & vc '000000Gff

                        PrintAddress = vp '000000Abc & 000000Gff

                    ' Name, company and street lines come first. Then postal code and city end
                    ' with a break, the province follows on its own, and the country comes last.
                    Case "CZE", _
                         "HRV", "SVN", "YUG", _
                         "ARG", "BOL", "CHL", _
                         "COL", "CRI", "CUB", _
                         "DOM", "ECU", "SLV", _
                         "GNQ", "GTM", "HND", _
                         "MEX", "NIC", "PAN", _
                         "PRY", "PER", "URY", _
                         "VEN"

                        '.
                        ' compose the first part of the address lines for the BR for 000000def
                        '.

                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vc
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the city/postal line for 000000def
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then vp = vp & sPostalCode & htmlSpace_2 & sCity & stSeparator
                        ' Province is appended without a trailing separator, so the country line's
                        ' leading separator closes it. Without a province, the postal line's break
                        ' plus that separator leave an empty line.
                        If Len(sProv) > 0 Then vp = vp & LookupProvince(sCountry, sProv)
                        '.
                        ' compose the country line for 000000def
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp 'e000000fde

                    ' Like the previous group, but the street block gets an extra separator and
                    ' the postal code is prefixed by the country's two-letter code column and a
                    ' hyphen.
                    Case "DNK" '#7

                        '.
                        ' compose the first part of the address lines for the BR for 000000ghi
                        '.
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vc
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        ' vt already ends with a separator, so this leaves an empty line before
                        ' the postal line.
                        If Len(vt) > 0 Then vp = vp & vt & stSeparator
                        '.
                        ' compose the city/postal line for 000000def
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then vp = vp & LookupCountry(sCountry, 1) & "-" & sPostalCode & htmlSpace_2 & sCity
                        '.
                        ' compose the country line for 000000hi
                        '.
                        vp_t = LookupCountry(sCountry)
                        ' This is the second Country query in this layout. The first, with intType
                        ' 1, read the TwoDigitCode column; for example, postal code 1234 and city
                        ' X give that code, -1234, two spaces, X.
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000ghi

                    ' Company first, then prefix and name, street lines, postal code and city, and
                    ' the country; no province is printed.
                    Case "FIN" '#8

                        '.
                        ' compose the first part of the address lines for the BR for 000000jkI
                        '.
                        If Len(sCompanyName) > 0 Then vp = sCompanyName & stSeparator
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vp & vc
                        '.
                        'compose the address lines for the BR for 000000JkI
                        '.
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the city/postal line for 000000jkI
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then vp = vp & sPostalCode & htmlSpace_2 & sCity
                        '.
                        ' compose the country line for 000000jklkI
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000jkI

                    ' Same blocks as the FIN layout except that the name precedes the company; the
                    ' province is not printed.
                    Case "FRA"

                        '.
                        ' compose the first part of the address lines for the BR for 000000ghi
                        '.
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vc
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the city/postal line for 000000ghi
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then vp = vp & sPostalCode & htmlSpace_2 & sCity
                        '.
                        ' compose the country line for 000000hi
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000ghi

                    ' Company comes before the name, an empty line follows the street block, and
                    ' the postal code carries the two-letter country code and hyphen, as in the
                    ' DNK layout.
                    Case "DEU"

                        '.
                        ' compose the first part of the address lines for the BR for 000000kmn
                        '.
                        If Len(sCompanyName) > 0 Then vp = sCompanyName & stSeparator
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vp & vc
                        '.
                        'compose the address lines for the BR for 000000kmn
                        '.
                        If Len(vt) > 0 Then vp = vp & vt & stSeparator
                        '.
                        ' compose the city/postal line for 000000knm
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then vp = vp & LookupCountry(sCountry, 1) & "-" & sPostalCode & htmlSpace_2 & sCity
                        '.
                        ' compose the country line for 000000hi
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '00000knm

                    ' Same block order as DEU but without the code prefix. With the separator
                    ' doubled earlier, each break here is two line breaks, and the break after the
                    ' street block adds two more.
                    Case "GRC" '#10

                        '.
                        ' compose the first part of the address lines for the BR for 000000jkl
                        '.
                        If Len(sCompanyName) > 0 Then vp = sCompanyName & stSeparator
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vp & vc
                        '.
                        'compose the address lines for the BR for 000000jkl
                        '.
                        If Len(vt) > 0 Then vp = vp & vt & stSeparator
                        '.
                        ' compose the city/postal line for 000000jkl
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then vp = vp & sPostalCode & htmlSpace_2 & sCity
                        '.
                        ' compose the country line for 000000hi
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000pqr

                    ' City, a comma and the province share one line, and the postal code gets its
                    ' own line before the country.
                    Case "GBR" '#11


                        '.
                        ' compose the first part of the address lines for the BR for 000000fg
                        '.

                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vc
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        '.
                        'compose the address lines for the BR for 000000fgBr lines
                        '.
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the city/state line for 000000fg
                        '.
                        If Len(sCity) > 0 Or Len(sProv) > 0 Then vp = vp & sCity & "," & htmlSpace_2 & LookupProvince(sCountry, sProv) & stSeparator
                        '.
                        ' compose the postal line for 000000fg
                        '.
                        If Len(sPostalCode) > 0 Then vp = vp & sPostalCode & stSeparator
                        '.
                        ' compose the country line for 000000fg
                        '.
                        vp_t = LookupCountry(sCountry)
                        ' When a postal line was written it already ends in a separator, so adding
                        ' another here leaves an empty line before the country.
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000fgBr

                    ' The postal code and city come before the street lines, and the province
                    ' follows the street block as its own text.
                    Case "HUN"
                        '.
                        ' compose the first part of the address lines for the BR for 000000ghij
                        '.
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName
                        ' The name line is written only when a prefix or name exists, so an absent
                        ' name adds no break at the top.
                        If Len(vc) > 0 Then vp = vc & stSeparator
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        '.
                        ' compose the postal/city line for 000000ghij
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Then
                            vp = vp & sPostalCode & htmlSpace_2 & sCity & stSeparator
                        End If
                        '.
                        'compose the address lines for the BR for 000000ghij
                        '.
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the province for 000000ghij
                        '.
                        If Len(sProv) > 0 Then vp = vp & LookupProvince(sCountry, sProv)
                        '.
                        ' compose the country line for 000000hi
                        '.
                        vp_t = LookupCountry(sCountry)

                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000ghij

                    ' After the empty line left by the extra separator following the street block,
                    ' the two-letter code, hyphen, postal code, city and province all share one
                    ' line.
                    Case "ITA"

                        '.
                        ' compose the first part of the address lines for the BR for 000000lmno
                        '.
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vc
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        '.
                        'compose the address lines for the BR for 000000lmno
                        '.
                        If Len(vt) > 0 Then vp = vp & vt & stSeparator
                        '.
                        ' compose the city/postal line for 000000lmno
                        '.
                        If Len(sCity) > 0 Or Len(sPostalCode) > 0 Or Len(sProv) > 0 Then
                            vp = vp & LookupCountry(sCountry, 1) & "-" & sPostalCode & htmlSpace_2 & sCity & htmlSpace_2 & LookupProvince(sCountry, sProv)
                        End If
                        '.
                        ' compose the country line for 000000lmno
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp '000000lmno

                    ' Default layout for every other code, including an empty one: name, company,
                    ' street lines, then city, comma and province, two spaces and postal code on
                    ' one line, then the country.
                    Case Else


                        '.
                        ' compose the first part of the address lines for the BR for 000000Label
                        '.
                        If Len(sPrefix) > 0 Then vc = sPrefix & htmlSpace
                        If Len(sName) > 0 Then vc = vc & sName & stSeparator
                        vp = vc
                        If Len(sCompanyName) > 0 Then vp = vp & sCompanyName & stSeparator
                        '.
                        'compose the address lines for the BR for 000000Label
                        '.
                        If Len(vt) > 0 Then vp = vp & vt
                        '.
                        ' compose the city/postal line for 000000Label
                        '.
                        If Len(sCity) > 0 Then vp = vp & sCity

                        ' Plain-mode example: city Town, province lookup Region and postal code
                        ' 12345 give Town, Region  12345. With no city and no province, the line
                        ' is two spaces followed by the code.
                        vs = LookupProvince(sCountry, sProv)
                        If Len(vs) > 0 Then vp = vp & "," & htmlSpace & vs

                        If Len(sPostalCode) > 0 Then vp = vp & htmlSpace_2 & sPostalCode

                        '.
                        ' compose the country line for 000000
                        '.
                        vp_t = LookupCountry(sCountry)
                        If Len(vp_t.Trim()) > 0 Then vp = vp & stSeparator & vp_t

                        PrintAddress = vp

                End Select

            Else
                ' Reached when every tested part is empty. vp is still empty here, so the result
                ' is an empty string.
                PrintAddress = vp.Trim
            End If

        End Function

#End Region

#Region "Helper Functions"
        '-------------------------------------------------------------------
        ' Purpose: releases all db resources
        '
        Private Sub ReleaseDbResources(ByVal oDbReaderInstance As IDataReader, ByVal oDbAccessInstance As DBAccess)
            ' Closes the reader only if it is still open, then disposes it; with
            ' CommandBehavior.CloseConnection the close also ends the connection. Passing Nothing
            ' for either argument skips that part, which GetAddress's Finally relies on.
            If Not (oDbReaderInstance Is Nothing) Then
                If Not (oDbReaderInstance.IsClosed) Then
                    oDbReaderInstance.Close()
                End If
                oDbReaderInstance.Dispose()

                ' The parameters are ByVal, so these assignments clear only the local copies; the
                ' caller's variables still refer to the objects.
                oDbReaderInstance = Nothing
            End If
            If Not (oDbAccessInstance Is Nothing) Then
                oDbAccessInstance.ReleaseObjects()
                oDbAccessInstance = Nothing
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------
        ' Function:                 LookupCountry
        ' Purpose:                Lookup countrt description based on country code
        ' Note:                   returns multi-languages
        '
        Private Shared Function LookupCountry(ByVal sCountry As String, Optional ByVal intType As Int16 = Nothing) As String
            ' Shared so that PrintAddress can call it without an instance. An empty or Nothing
            ' code skips the query and returns an empty string. Otherwise it returns the selected
            ' column of the first non-deleted Country row with a matching code, or an empty string
            ' if there is none. intType 1 selects TwoDigitCode; any other value, including the
            ' default 0 from Nothing, selects Description.
            Dim oReader As IDataReader = Nothing
            Dim oDbAccessInstance As DBAccess = New DBAccess
            Dim arParams As New ArrayList
            Dim vc As String = String.Empty
            Dim sCol As String = "Description"

            If Len(sCountry) > 0 Then
                If intType = 1 Then sCol = "TwoDigitCode"
                ' Only the column name is concatenated, and it is one of two fixed literals; the
                ' code itself is passed as a parameter.
                vc = "select " & sCol & " from Country  WITH (NOLOCK) where Deleted=0 and code= ?"
                arParams.Add(New CPDBParameter("@Code", DbType.String, sCountry))
                oReader = oDbAccessInstance.ExecuteReader(vc, arParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If (oReader.Read()) Then
                    LookupCountry = oReader.GetString(0)
                Else
                    LookupCountry = ""
                End If
                If Not (oReader Is Nothing) Then
                    If Not (oReader.IsClosed) Then
                        oReader.Close()
                    End If
                    oReader.Dispose()
                    oReader = Nothing
                End If
            Else
                LookupCountry = ""
            End If

            ' A DBAccess is created even when no query runs, and it is released on every path that
            ' returns normally.
            If Not (oDbAccessInstance Is Nothing) Then
                oDbAccessInstance.ReleaseObjects()
                oDbAccessInstance = Nothing
            End If
            arParams = Nothing

        End Function

        '----------------------------------------------------------------------------------------------------------
        ' Function:                 LookupProvince
        ' Purpose:                Return the province based on the province id
        ' Note:                   returns multi-languages
        '
        Private Shared Function LookupProvince(ByVal sCountry As String, ByVal sProv As String, Optional ByVal intType As Int16 = Nothing) As String
            ' Returns the province Name, or ProvinceAbbr when intType is 1, for the given country
            ' and province id; PrintAddress always uses the default. The query runs only when
            ' sProv and sCountry are non-empty and sProv differs from the literal GUID string
            ' tested below; otherwise the result is empty with no database call.
            Dim oReader As IDataReader = Nothing
            Dim oDbAccessInstance As DBAccess = New DBAccess
            Dim arParams As New ArrayList
            Dim vc, sCol As String

            sCol = "Name"
            If Len(sProv) > 0 And sProv <> "{00000000-0000-0000-0000-000000000000}" And Len(sCountry) > 0 Then
                If intType = 1 Then sCol = "ProvinceAbbr"
                vc = "select " & sCol & " from Province where CountryCode=? and ProvinceId=?"
                arParams.Add(New CPDBParameter("@CountryCode", DbType.String, sCountry))
                ' sProv must parse as a GUID at this point. New Guid throws FormatException on
                ' other text, and nothing in PrintAddress catches it, so it reaches PrintAddress's
                ' caller.
                arParams.Add(New CPDBParameter("@ProvinceId", DbType.Guid, New Guid(sProv)))
                oReader = oDbAccessInstance.ExecuteReader(vc, arParams, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If (oReader.Read()) Then
                    LookupProvince = oReader.GetString(0)
                Else
                    LookupProvince = ""
                End If
                If Not (oReader Is Nothing) Then
                    If Not (oReader.IsClosed) Then
                        oReader.Close()
                    End If
                    oReader.Dispose()
                    oReader = Nothing
                End If
            Else
                LookupProvince = ""
            End If

            ' The DBAccess is released on both paths, including the one that ran no query.
            If Not (oDbAccessInstance Is Nothing) Then
                oDbAccessInstance.ReleaseObjects()
                oDbAccessInstance = Nothing
            End If
            arParams = Nothing

        End Function

#End Region
#End Region
    End Class

End Namespace
