Imports Albezo.CommonServices.DB
Imports Albezo.CommonServices.Exceptions
Imports Albezo.CommonServices.Config
Imports System.Collections.Specialized

''' <summary>
''' Role collection keyed by RoleId, filled from CPFeatures.LoadRoles when constructed. Count and
''' enumeration include roles whose Deleted is True, and enumeration order is not guaranteed.
''' </summary>
Public Class Roles
    Implements System.Collections.IEnumerable

    Dim asRoles As HybridDictionary

    Public Sub New()

        Dim crltCPFeatures As New CPFeatures

        asRoles = crltCPFeatures.LoadRoles
    End Sub

#Region "Public Methods"


    ''' <summary>
    '''   Returns an enumerator that can iterate through a collection
    ''' </summary>
    ''' <returns>
    '''   IEnumerator
    ''' </returns>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New RoleEnum(asRoles)
    End Function

    ''' <summary>
    '''   Adds a role to the collection
    ''' </summary>
    ''' <param name="CPRole">
    '''   Role object to be added to the collection
    ''' </param>
    Public Sub AddRole(ByVal CPRole As Role)

        ' Keyed by RoleId as it is at this call; changing RoleId later does not rekey the entry. A
        ' role whose RoleId is already present makes Add throw ArgumentException, and a Nothing
        ' role throws before the add.
        asRoles.Add(CPRole.RoleId, CPRole)
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    '''   Returns the number of items in the collection
    ''' </summary>
    ''' <returns>
    '''   Integer
    ''' </returns>
    Public ReadOnly Property Count() As Integer
        Get
            Count = asRoles.Count
        End Get
    End Property

#End Region

#Region "Private Classes"

    ''' <summary>
    '''   An enumerator for the Role properties
    ''' </summary>
    ''' <remarks>
    '''   Not called from any code statically. Instantiated and used by Roles class
    ''' </remarks>
    Private Class RoleEnum
        Implements System.Collections.IEnumerator

        Private ienumRole As System.Collections.IEnumerator
        Private asRoles As HybridDictionary

        Public Sub New(ByVal Roles As HybridDictionary)

            asRoles = Roles

            ' Each enumerator walks the live dictionary, not a copy. Adding a role while one is in
            ' use makes its next MoveNext throw InvalidOperationException.
            ienumRole = asRoles.GetEnumerator
        End Sub

        ''' <summary>
        '''   Gets the current element in the collection
        ''' </summary>
        ''' <value>
        '''   Object
        ''' </value>
        ''' <returns>
        '''   Object
        ''' </returns>
        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                If ienumRole.Current Is Nothing Then
                    Return Nothing
                Else
                    ' Looks the value up again by the entry's key, so enumerating Roles yields
                    ' Role objects rather than the DictionaryEntry pairs the raw HybridDictionary
                    ' would yield. Reading this before MoveNext or after the end throws from the
                    ' inner enumerator.
                    Return asRoles(ienumRole.Current.key)
                End If
            End Get
        End Property

        ''' <summary>
        '''   Advances the enumerator to the next element of the collection
        ''' </summary>
        ''' <returns>Boolean</returns>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

            MoveNext = ienumRole.MoveNext
        End Function

        ''' <summary>
        '''   Sets the enumerator to its initial position, which is before the first element in the collection.
        ''' </summary>
        Public Sub Reset() Implements System.Collections.IEnumerator.Reset

            ienumRole.Reset()
        End Sub

    End Class

#End Region

End Class

''' <summary>
''' One security role with its granted features. Deleted is only a flag, and no collection here
''' filters on it.
''' </summary>
Public Class Role

    Dim _dicFeatures As Features
    Dim _uiRoleId As Guid
    Dim _sRoleName As String
    Dim _sDescription As String
    Dim _bDeleted As Boolean

    Public Sub New(ByVal RoleId As Guid)

        _uiRoleId = RoleId

    End Sub

#Region "Public Properties"

    Public Property Description() As String
        Get
            Return _sDescription
        End Get
        Set(ByVal value As String)
            _sDescription = Value
        End Set
    End Property

    Public Property RoleName() As String
        Get
            Return _sRoleName
        End Get
        Set(ByVal value As String)
            _sRoleName = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this after the role is added to Roles leaves the entry under its old key.
    ''' </summary>
    Public Property RoleId() As Guid
        Get
            Return _uiRoleId
        End Get
        Set(ByVal value As Guid)
            _uiRoleId = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until assigned, because the constructor sets only RoleId, so check it before calling
    ''' FeatureExists.
    ''' </summary>
    Public Property Features() As Features
        Get
            Return _dicFeatures
        End Get
        Set(ByVal value As Features)
            _dicFeatures = Value
        End Set
    End Property

    Public Property Deleted() As Boolean
        Get
            Return _bDeleted
        End Get
        Set(ByVal value As Boolean)
            _bDeleted = Value
        End Set
    End Property


#End Region

End Class

''' <summary>
''' Feature collection keyed by FeatureCode. Count and enumeration include features whose Deleted is
''' True.
''' </summary>
Public Class Features
    Implements System.Collections.IEnumerable

    Dim ienumFeature As System.Collections.IEnumerator
    Dim asFeatures As New System.Collections.Specialized.HybridDictionary()

    Public Sub New()
        ienumFeature = asFeatures.GetEnumerator
    End Sub

#Region "Public Methods"


    ''' <summary>
    '''   Returns an enumerator that can iterate through a collection
    ''' </summary>
    ''' <returns>
    '''   IEnumerator
    ''' </returns>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New FeatureEnum(asFeatures)
    End Function

    ''' <summary>
    '''   Adds a feature to the collection
    ''' </summary>
    ''' <param name="CPFeature">
    '''   Feature object to be added to the collection
    ''' </param>
    Public Sub AddFeature(ByVal CPFeature As Feature)

        ' Keyed by FeatureCode as it is at this call, and keys are case-sensitive. A Nothing code
        ' throws ArgumentNullException, and a duplicate code throws ArgumentException.
        asFeatures.Add(CPFeature.FeatureCode, CPFeature)
    End Sub


    ''' <summary>
    '''   Returns true if the Features collection contains Feature
    ''' </summary>
    ''' <param name="sFeature">Feature to look for</param>
    ''' <returns>Boolean</returns>
    Public Function FeatureExists(ByVal sFeature As String) As Boolean
        ' A Nothing sFeature throws ArgumentNullException rather than returning False. Matching is
        ' case-sensitive, and entries whose Deleted is True still count as present.
        FeatureExists = asFeatures.Contains(sFeature)
    End Function

    ''' <summary>
    '''   Returns Feature Object
    ''' </summary>
    ''' <param name="sFeature">Feature to look for</param>
    ''' <returns>Feature</returns>
    Public Function FeatureItem(ByVal sFeature As String) As Feature
        ' Returns Nothing when no feature has this code, so check FeatureExists or test the result
        ' first. A Nothing sFeature throws ArgumentNullException.
        FeatureItem = asFeatures.Item(sFeature)
    End Function


#End Region


#Region "Public Properties"

    ''' <summary>
    '''   Returns the number of items in the collection
    ''' </summary>
    ''' <returns>
    '''   Integer
    ''' </returns>
    Public ReadOnly Property Count() As Integer
        Get
            Count = asFeatures.Count
        End Get
    End Property

#End Region

#Region "Private Classes"


    ''' <summary>
    '''   An enumerator for the Feature properties
    ''' </summary>
    ''' <remarks>
    '''   Not called from any code statically. Instantiated and used by Features class
    ''' </remarks>
    Private Class FeatureEnum
        Implements System.Collections.IEnumerator

        Dim ienumFeature As System.Collections.IEnumerator
        Dim asFeatures As System.Collections.Specialized.HybridDictionary

        Public Sub New(ByVal Features As System.Collections.Specialized.HybridDictionary)
            asFeatures = Features
            ienumFeature = asFeatures.GetEnumerator
        End Sub

        ''' <summary>
        '''   Gets the current element in the collection
        ''' </summary>
        ''' <value>
        '''   Object
        ''' </value>
        ''' <returns>
        '''   Object
        ''' </returns>
        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                If ienumFeature.Current Is Nothing Then
                    Return Nothing
                Else
                    ' As in Roles, yields Feature objects through a second lookup by key, and
                    ' adding a feature during enumeration makes the next MoveNext throw.
                    Return asFeatures(ienumFeature.Current.key)
                End If
            End Get
        End Property

        ''' <summary>
        '''   Advances the enumerator to the next element of the collection
        ''' </summary>
        ''' <returns>Boolean</returns>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

            MoveNext = ienumFeature.MoveNext
        End Function

        ''' <summary>
        '''   Sets the enumerator to its initial position, which is before the first element in the collection.
        ''' </summary>
        Public Sub Reset() Implements System.Collections.IEnumerator.Reset

            ienumFeature.Reset()
        End Sub


    End Class

#End Region


End Class

Public Class Feature

    Dim _sRoleId As String
    Dim _sFeatureCode As String
    Dim _sFeatureName As String
    Dim _sDescription As String
    Dim _bDeleted As Boolean

#Region "Public Methods"


    ''' <summary>
    '''   Constructs the Class
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    '''   Constructs the Class Given knowns
    ''' </summary>
    ''' <param name="FeatureCode">
    '''   The Feature ID to be used to create the object
    ''' </param>
    Public Sub New(ByVal FeatureCode As String)

        _sFeatureCode = FeatureCode

    End Sub

    ''' <summary>
    '''   Constructs the Class Given properties
    ''' </summary>
    ''' <param name="FeatureCode">
    '''   The Feature ID to be used to create the object
    ''' </param>
    ''' <param name="FeatureName">
    '''   The Feature name to be used to create the object
    ''' </param>
    ''' <param name="Description">
    '''   The Feature description to be used to create the object
    ''' </param>
    Public Sub New(ByVal FeatureCode As String, ByVal FeatureName As String, ByVal Description As String)

        _sFeatureCode = FeatureCode
        _sFeatureName = FeatureName
        _sDescription = Description

    End Sub

#End Region

#Region "Public Properties"

    Public Property Description() As String
        Get
            Return _sDescription
        End Get
        Set(ByVal value As String)
            _sDescription = Value
        End Set
    End Property

    Public Property FeatureName() As String
        Get
            Return _sFeatureName
        End Get
        Set(ByVal value As String)
            _sFeatureName = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this after the feature is added to Features leaves the entry under its old code.
    ''' </summary>
    Public Property FeatureCode() As String
        Get
            Return _sFeatureCode
        End Get
        Set(ByVal value As String)
            _sFeatureCode = Value
        End Set
    End Property

    Public Property Deleted() As Boolean
        Get
            Return _bDeleted
        End Get
        Set(ByVal value As Boolean)
            _bDeleted = Value
        End Set
    End Property

#End Region

End Class
