' Exposes project settings on ApiProject as typed properties, most of them stored by name in the
' shared mCPVars property bag through GetProperty and SetProperty. Getters convert the stored
' object back with DirectCast, CBool or CStr, while setters pass the value with a Data.DbType tag.
' WorkLocation, WorkLocationGroup and the IProjectBase flags and ids meet the two implemented
' interfaces. BypassWorkflow and ProjectSplitBillOverrides keep their values in fields instead of
' the bag.
Imports System.EnterpriseServices
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessServices
Imports Albezo.Controls
Imports Albezo.CommonServices2
Imports Albezo.CommonServices2.CommonGlobal.Constants


Partial Public Class ApiProject
    Inherits APIEntityBase
    Implements Base.BusinessBase.IProjectBase, Base.BusinessBase.IProjectWorkCodeLocation

    ''' <summary>
    ''' Object of the associated Work Location
    ''' </summary>
    Property WorkLocation() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectWorkCodeLocation.WorkLocation
        Get
            ' DirectCast throws if the stored value is some other type; a missing value comes back
            ' as Nothing.
            Return DirectCast(mCPVars.GetProperty("WorkLocation"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            ' Uses the short SetProperty overload with no DbType, unlike the scalar properties
            ' below.
            mCPVars.SetProperty("WorkLocation", value)
        End Set
    End Property

    ''' <summary>
    ''' Object of the associated Work Location Group
    ''' </summary>
    Property WorkLocationGroup() As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IProjectWorkCodeLocation.WorkLocationGroup
        Get
            Return DirectCast(mCPVars.GetProperty("WorkLocationGroup"), Albezo.CommonServices.DataTypes.Identity)
        End Get
        Set(value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("WorkLocationGroup", value)
        End Set
    End Property

    ''' <summary>
    ''' Backed by the _BypassWorkflow field, so it cannot be read or written by name through mCPVars
    ''' like the other properties.
    ''' </summary>
    Property BypassWorkflow As Boolean
        Get
            Return _BypassWorkflow
        End Get
        Set(value As Boolean)
            _BypassWorkflow = value
        End Set
    End Property

    Property AllowCreateSubProject() As Boolean Implements Base.BusinessBase.IProjectBase.AllowCreateSubProject
        Get
            ' CBool turns a value that was never set (Nothing) into False, so an unset flag reads
            ' as False.
            Return CBool(mCPVars.GetProperty("AllowCreateSubProject"))
        End Get
        Set(ByVal value As Boolean)
            ' Stores the flag tagged as Data.DbType.Boolean; the same empty strings and False
            ' follow in every typed setter here.
            mCPVars.SetProperty("AllowCreateSubProject", Data.DbType.Boolean, value, "", "", False)
        End Set
    End Property

    Property DisplaySubProject() As Boolean Implements Base.BusinessBase.IProjectBase.DisplaySubProject
        Get
            Return CBool(mCPVars.GetProperty("DisplaySubProject"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("DisplaySubProject", Data.DbType.Boolean, value, "", "", False)
        End Set
    End Property

    Property IncludePlannedInRollup() As Boolean Implements Base.BusinessBase.IProjectBase.IncludePlannedInRollup
        Get
            Return CBool(mCPVars.GetProperty("IncludePlannedInRollup"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("IncludePlannedInRollup", Data.DbType.Boolean, value, "", "", False)
        End Set
    End Property

    Property InheritProjectManager() As Boolean Implements Base.BusinessBase.IProjectBase.InheritProjectManager
        Get
            Return CBool(mCPVars.GetProperty("InheritProjectManager"))
        End Get
        Set(ByVal value As Boolean)
            mCPVars.SetProperty("InheritProjectManager", Data.DbType.Boolean, value, "", "", False)
        End Set
    End Property

    Property ProjectBillingOfficeId() As String Implements Base.BusinessBase.IProjectBase.ProjectBillingOfficeId
        Get
            ' CStr passes Nothing through, so an unset id reads as Nothing rather than an empty
            ' string.
            Return CStr(mCPVars.GetProperty("ProjectBillingOfficeId"))
        End Get
        Set(ByVal value As String)
            ' Tagged as Data.DbType.Guid even though the property is a String, unlike the
            ' workspace properties, which use Data.DbType.String.
            mCPVars.SetProperty("ProjectBillingOfficeId", Data.DbType.Guid, value, "", "", False)
        End Set
    End Property

    Property PPWorkspaceId() As String Implements Base.BusinessBase.IProjectBase.PPWorkspaceId
        Get
            Return CStr(mCPVars.GetProperty("PPWorkspaceId"))
        End Get
        Set(value As String)
            mCPVars.SetProperty("PPWorkspaceId", Data.DbType.String, value, "", "", False)
        End Set
    End Property

    Property PPWorkspaceLink() As String Implements Base.BusinessBase.IProjectBase.PPWorkspaceLink
        Get
            Return CStr(mCPVars.GetProperty("PPWorkspaceLink"))
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("PPWorkspaceLink", Data.DbType.String, value, "", "", False)
        End Set
    End Property

    ''' <summary>
    ''' Returns the held list itself, so callers that add or remove items change this project's
    ''' overrides directly.
    ''' </summary>
    Property ProjectSplitBillOverrides() As Generic.List(Of ApiProjectSplitBillOverride)
        Get
            Return _ProjectSplitBillOverrides
        End Get
        Set
            ' Uses the implicit Value parameter; assigning Nothing clears the list reference.
            _ProjectSplitBillOverrides = Value
        End Set
    End Property

End Class
