Namespace DataTypes
''' <summary>
''' A person or account identity. Id is rewritten to braced upper-case GUID form when it parses as a
''' GUID, and is otherwise kept as given.
''' </summary>
Public Class Identity

#Region "Private Class level variables"
    ''' <summary>
    ''' Friend, so code in the same assembly can write it directly and bypass formatId.
    ''' </summary>
    Friend _Id As String = String.Empty
    Private _Name As String = String.Empty
    Private _AlternateName As String = String.Empty

#End Region

#Region "Public Properties"

    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            ' Example: a1b2c3d4-0000-0000-0000-00000000000f is stored as
            ' {A1B2C3D4-0000-0000-0000-00000000000F}. A Nothing value throws in formatId when its
            ' Length is read.
            _Id = formatId(value)
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property AlternateName() As String
        Get
            Return _AlternateName
        End Get
        Set(ByVal Value As String)
            _AlternateName = Value
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal id As String)
        Me.New()
        Me._Id = formatId(id)
    End Sub

    Public Sub New(ByVal id As String, ByVal name As String)
        Me.New()
        Me._Id = formatId(id)
        Me._Name = name
    End Sub

    ''' <summary>
    ''' Calls MyBase.New rather than Me.New. The result is the same, because the parameterless
    ''' constructor only calls MyBase.New.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal name As String, ByVal alternateName As String)
        MyBase.New()
        Me._Id = formatId(id)
        Me._Name = name
        Me._AlternateName = alternateName
    End Sub


    ''' <summary>
    ''' Assigns the passed values to the identity object
    ''' i.e. - if passed in identity object is nothing only then new identity object is created
    ''' if there are values passed in other than empty string - the values will be assigned to identity object
    ''' </summary>
    ''' <param name="oIdentity">target instance of identity object</param>
    ''' <param name="id">id value</param>
    ''' <param name="name">name value</param>
    ''' <param name="altName">alternate name</param>
    Public Shared Sub AssignValues(ByRef oIdentity As Identity, Optional ByVal id As String = "", Optional ByVal name As String = "", Optional ByVal altName As String = "")

        ' The parameter is ByRef, so when Nothing is passed in, the caller gets back the new
        ' Identity.
        If oIdentity Is Nothing Then
            oIdentity = New Identity()
        End If


        With oIdentity
            ' An empty argument means "leave unchanged", so this cannot clear a field. In VB,
            ' Nothing compares equal to "", so Nothing also leaves it unchanged. Assigning through
            ' .Id runs formatId.
            If id <> "" Then
                .Id = id
            End If
            If name <> "" Then
                .Name = name
            End If
            If altName <> "" Then
                .AlternateName = altName
            End If
        End With

    End Sub
    ''' <summary>
    ''' Assigns the passed values to the identity object in the standard format (without formatting of ids)
    ''' i.e. - if passed in identity object is nothing only then new identity object is created
    ''' if there are values passed in other than empty string - the values will be assigned to identity object
    ''' </summary>
    ''' <param name="oIdentity">target instance of identity object</param>
    ''' <param name="id">id value</param>
    ''' <param name="name">name value</param>
    ''' <param name="altName">alternate name</param>
    Public Shared Sub SetValues(ByRef oIdentity As Identity, Optional ByVal id As String = "", Optional ByVal name As String = "", Optional ByVal altName As String = "")

        If oIdentity Is Nothing Then
            oIdentity = New Identity()
        End If


        With oIdentity
            If id <> "" Then
                ' Writes the field directly, so the id is kept exactly as passed, without GUID
                ' formatting.
                ._Id = id
            End If
            If name <> "" Then
                .Name = name
            End If
            If altName <> "" Then
                .AlternateName = altName
            End If
        End With

    End Sub

    ''' <summary>
    ''' Format the passed in id value to guid format
    ''' if length of the passed in id value is 36 characters and in valid guid format
    ''' </summary>
    ''' <param name="sId">id value to be formatted</param>
    ''' <returns>Formatted id value if in valid format else id value will be returned asis</returns>
    Private Function formatId(sId As String) As String
        ' Returns an empty id unchanged, before the Guid constructor is tried.
        If sId.Length = 0 Then
            Return sId
        End If
        'for guid id's transform standard guid representation
        Try
            Dim g As Guid
            ' Any layout the Guid constructor accepts (hyphens, braces or 32 bare hex digits) is
            ' rewritten. A string it rejects throws here and is returned unchanged below.
            g = New Guid(sId)
            ' ToString gives the hyphenated lower-case form, and ToUpper plus the braces give the
            ' stored form.
            Return "{" & g.ToString.ToUpper & "}"
        Catch ex As Exception
        End Try
        'else malformed guid - return passed in value
        Return sId
    End Function

End Class
End Namespace
