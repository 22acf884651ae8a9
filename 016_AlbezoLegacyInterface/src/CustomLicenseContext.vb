Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' This is a class to support licensing via the System.ComponentModel.Licensing namespace.  See the C# convention here: https://msdn.microsoft.com/en-us/library/system.componentmodel.license.aspx
''' </summary>
Public Class CustomLicenseContext
    Inherits LicenseContext

    ' Fields
    Private savedLicenseKeys As Hashtable

    ' Constructors
    Public Sub New()
        savedLicenseKeys = New Hashtable()
    End Sub

    ' Properties
    Public Overrides ReadOnly Property UsageMode() As LicenseUsageMode
        Get
            ' Always reports run time, so license providers that consult this context never
            ' take the design-time path.
            Return LicenseUsageMode.Runtime
        End Get
    End Property

    ' Methods
    Public Overrides Function GetSavedLicenseKey(type As Type, resourceAssembly As Assembly) As String
        ' Keys are assembly-qualified names, so the same type from another assembly version is
        ' separate; an unsaved type returns Nothing.
        Return savedLicenseKeys(type.AssemblyQualifiedName)
    End Function


    Public Overrides Sub SetSavedLicenseKey(type As Type, key As String)
        ' Hashtable.Add throws if this type already has a saved key, so each type can be saved
        ' only once.
        savedLicenseKeys.Add(type.AssemblyQualifiedName, key)
    End Sub
End Class
