' Exposes one request record to COM clients as a set of properties, with no other logic of its
' own. Every property reads and writes a named entry in the shared mCPVars store rather than a
' field of its own, so an entry written by any caller is what later reads return. Getters fill in
' a default when the stored value is Nothing, and setters record the value together with a DbType.
' Some setters also pass a lowercase second name. The CreatedBy and UpdatedBy signatures are put
' together from four separate entries each, and are split back into those entries when set.
#Region " - System Imports -"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

#End Region

#Region " - Albezo Imports -"

Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CysaLia.BusinessLibrary
Imports Albezo.CommonServices
Imports Albezo.CommonServices.SSO
Imports Albezo.BaseServices.BusinessServices

#End Region

<ClassInterface(ClassInterfaceType.AutoDual), Guid("412362C7-C074-4b5a-B608-C3CB8583B3FD")>
Partial Public Class ApiRequest
	Inherits APIBase
	Implements Base.BusinessBase.IRequestBase

#Region "Constants/enums/etc..."
	''' <summary>
	''' Holds the same GUID text as the Guid attribute on the class, so the two must be changed
	''' together.
	''' </summary>
	Friend Const ClassId As String = "412362C7-C074-4b5a-B608-C3CB8583B3FD"
	''' <summary>
	''' Reported unchanged through the Entity property. Every instance of this class describes the
	''' Request entity.
	''' </summary>
	Private Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = CPEntity.Request
	''' <summary>
	''' Returned as is by mVersion and never compared or parsed within this class.
	''' </summary>
	Private Const _mVersion As String = "15.00"

#End Region

#Region "Variables"
	''' <summary>
	''' No member in this class reads or assigns this field or the other object fields below it.
	''' Their use lies in other parts of the partial class.
	''' </summary>
	Private _Action As CPObjectAction
	Private _oMetaData As ApiMetadata
	Private _oRequestDemand As ApiRequestDemand
	Private _oUDF As ApiUDF
	Private _oLookup As ApiLookup
	Private _bCurrDataLoaded As Boolean 'used for not creating the envelop multiple times
	Private _dsOrigWorkflow As DataSet
	''' <summary>
	''' CreatedBy and UpdatedBy compare the stored id text with this constant. A match is treated
	''' like a missing id, and the getter returns an empty Signature.
	''' </summary>
	Private Const _NULLGUID As String = "{00000000-0000-0000-0000-000000000000}"
	Private Const _DEFLANG As String = "E"
	Private Const _DEFLANGCODE As String = "USA"
	Private Const _ExternalClient As Boolean = True
	''' <summary>
	''' Not read or assigned by any property in this part of the class.
	''' </summary>
	Private _RequestXMLTemplate As String

	Private _resourceName As String

#End Region

#Region "Properties"
	''' <summary>
	''' When the entry is absent the getter returns CheckAll. When it holds text other than the
	''' three matched words, the Select exits and control reaches the end of the Get. VB then
	''' returns the enum's default value, which need not be CheckAll.
	''' </summary>
	Public Property BypassMetadataCheck As CPMetadataCheck
		Get
			If mCPVars.HasValue("BypassMetadataCheck") Then
				' Compares the exact stored text, which the setter always writes in lowercase.
				' Text written in any other case through mCPVars falls to Case Else.
				Select Case mCPVars.GetProperty("BypassMetadataCheck").ToString()
					Case "bypassall"
						Return CPMetadataCheck.BypassAll

					Case "checkall"
						Return CPMetadataCheck.CheckAll

					Case "onlymandatory"
						Return CPMetadataCheck.OnlyMandatory

					Case Else
						' do nothing
						Exit Select
				End Select
			Else
				Return CPMetadataCheck.CheckAll
			End If
		End Get
		Set(value As CPMetadataCheck)
			' The lowercased enum name is what the getter matches against. Renaming an enum
			' member breaks the round trip for values already stored.
			' Stored under the common-services name of the value (checkall, bypassall, onlymandatory), which the getter reads.
			mCPVars.SetProperty("BypassMetadataCheck", DbType.String, CType(value, Albezo.CommonServices.BO.CPMetadataCheck).ToString().ToLower, , "bypassmetadatacheck")
		End Set
	End Property

	''' <summary>
	''' The Signature is rebuilt on every read from four entries: CreatedById, CreatedByName,
	''' CreatedByAlternateName and CreatedOn. Changing the returned object does not update the
	''' store; assign it back through the setter.
	''' </summary>
	Public Property CreatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IRequestBase.CreatedBy
		Get
			' AndAlso skips the comparison when no id is stored, so an absent id and the null-GUID
			' constant both give the parameterless Signature.
			If mCPVars.HasValue("CreatedById") AndAlso mCPVars.GetProperty("CreatedById") <> _NULLGUID Then
				' A missing name or alternate name becomes String.Empty, and a missing CreatedOn
				' becomes Date.MinValue. IIf evaluates both branches, so GetProperty runs twice
				' for each entry present.
				Return New Albezo.CommonServices.DataTypes.Signature(mCPVars.GetProperty("CreatedById"), IIf(mCPVars.GetProperty("CreatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("CreatedByName")), _
													   IIf(mCPVars.GetProperty("CreatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("CreatedByAlternateName")), IIf(mCPVars.GetProperty("CreatedOn") Is Nothing, Date.MinValue, mCPVars.GetProperty("CreatedOn")))
			Else
				Return New Albezo.CommonServices.DataTypes.Signature
			End If
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Signature)

			' Assigning Nothing leaves the four stored entries as they were; it does not clear the
			' creator.
			If value IsNot Nothing Then
				' Only the id and date are written with a lowercase second name. The name fields
				' are written without one.
				mCPVars.SetProperty("CreatedById", DbType.Guid, value.ActionPerson.Id, , "createdby")
				' Stores ActionDate as given, with no fallback. UpdatedBy, by contrast, replaces
				' an unrecognised date with today.
				mCPVars.SetProperty("CreatedOn", DbType.Date, value.ActionDate, , "createdon")
				mCPVars.SetProperty("CreatedByName", DbType.String, value.ActionPerson.Name)
				mCPVars.SetProperty("CreatedByAlternateName", DbType.String, value.ActionPerson.AlternateName)
			End If

		End Set
	End Property

	''' <summary>
	''' Returns False when nothing is stored.
	''' </summary>
	Public Property Deleted As Boolean Implements Base.BusinessBase.IRequestBase.Deleted
		Get
			Return IIf(mCPVars.GetProperty("Deleted") Is Nothing, False, mCPVars.GetProperty("Deleted"))
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("Deleted", DbType.Boolean, value, , "deleted")
		End Set
	End Property

	Public ReadOnly Property Entity As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IRequestBase.Entity
		Get
			Return _Entity
		End Get
	End Property

	Public ReadOnly Property mVersion As String Implements Base.BusinessBase.IRequestBase.mVersion
		Get
			Return _mVersion
		End Get
	End Property

	''' <summary>
	''' Works like CreatedBy, using the UpdatedById, UpdatedByName, UpdatedByAlternateName and
	''' UpdatedOn entries.
	''' </summary>
	Public Property UpdatedBy As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IRequestBase.UpdatedBy
		Get
			If mCPVars.HasValue("UpdatedById") AndAlso mCPVars.GetProperty("UpdatedById") <> _NULLGUID Then
				Return New Albezo.CommonServices.DataTypes.Signature(mCPVars.GetProperty("UpdatedById"), IIf(mCPVars.GetProperty("UpdatedByName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByName")), _
													   IIf(mCPVars.GetProperty("UpdatedByAlternateName") Is Nothing, String.Empty, mCPVars.GetProperty("UpdatedByAlternateName")), IIf(mCPVars.GetProperty("UpdatedOn") Is Nothing, Date.MinValue, mCPVars.GetProperty("UpdatedOn")))
			Else
				Return New Albezo.CommonServices.DataTypes.Signature
			End If
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Signature)
			' A Nothing value is ignored, so the previous updater stays in place.
			If value IsNot Nothing Then
				mCPVars.SetProperty("UpdatedById", DbType.Guid, value.ActionPerson.Id, , "updatedby")
				mCPVars.SetProperty("UpdatedByName", DbType.String, value.ActionPerson.Name)
				mCPVars.SetProperty("UpdatedByAlternateName", DbType.String, value.ActionPerson.AlternateName)
				' If IsDate rejects ActionDate, today's date (time stripped) is stored instead.
				' IIf evaluates Now.Date even when it is not chosen.
				mCPVars.SetProperty("UpdatedOn", DbType.Date, IIf(IsDate(value.ActionDate), value.ActionDate, Now.Date), , "updatedon")
			End If

		End Set
	End Property

	''' <summary>
	''' The Identity-typed properties pass no DbType and return the stored object as is. There is no
	''' default, so they read back Nothing until they are set.
	''' </summary>
	Public Property Assignment As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Assignment
		Get
			Return mCPVars.GetProperty("Assignment")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Assignment", value)
		End Set
	End Property

	Public Property Category As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Category
		Get
			Return mCPVars.GetProperty("Category")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Category", value)
		End Set
	End Property

	Public Property Cause As String Implements Base.BusinessBase.IRequestBase.Cause
		Get
			' Calls ToString on the stored value with no Nothing check. If the store returns
			' Nothing for an unset entry, this read throws instead of returning an empty string.
			' Description, Details, History and HistoryUpdate read the same way.
			Return mCPVars.GetProperty("Cause").ToString
		End Get
		Set(value As String)
			mCPVars.SetProperty("Cause", DbType.String, value, , "cause")
		End Set
	End Property

	Public Property Customer As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Customer
		Get
			Return mCPVars.GetProperty("Customer")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Customer", value)
		End Set
	End Property

	Public Property DateRequired As Date Implements Base.BusinessBase.IRequestBase.DateRequired
		Get
			' Defaults to today's date when unset, so two reads on different days can differ until
			' a value is stored.
			Return IIf(mCPVars.GetProperty("DateRequired") Is Nothing, Now.Date, mCPVars.GetProperty("DateRequired"))
		End Get
		Set(value As Date)
			' Only the date part is kept. Setting 2024-03-05 14:30 stores 2024-03-05 00:00.
			mCPVars.SetProperty("DateRequired", DbType.Date, value.Date)
		End Set
	End Property

	Public Property Description As String Implements Base.BusinessBase.IRequestBase.Description
		Get
			Return mCPVars.GetProperty("Description").ToString
		End Get
		Set(value As String)
			mCPVars.SetProperty("Description", DbType.String, value)

		End Set
	End Property

	Public Property Details As String Implements Base.BusinessBase.IRequestBase.Details
		Get
			Return mCPVars.GetProperty("Details").ToString
		End Get
		Set(value As String)
			mCPVars.SetProperty("Details", DbType.String, value)
		End Set
	End Property

	Public Property Engagement As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Engagement
		Get
			Return mCPVars.GetProperty("Engagement")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Engagement", value)
		End Set
	End Property

	''' <summary>
	''' Reads as 0.0 when unset. ExpenseCost, ProductCost and ServicesCost follow the same rule.
	''' </summary>
	Public Property EstimatedHours As Double Implements Base.BusinessBase.IRequestBase.EstimatedHours
		Get
			Return IIf(mCPVars.GetProperty("EstimatedHours") Is Nothing, 0.0, mCPVars.GetProperty("EstimatedHours"))
		End Get
		Set(value As Double)
			mCPVars.SetProperty("EstimatedHours", DbType.Double, value)
		End Set
	End Property

	Public Property ExpenseCost As Double Implements Base.BusinessBase.IRequestBase.ExpenseCost
		Get
			Return IIf(mCPVars.GetProperty("ExpenseCost") Is Nothing, 0.0, mCPVars.GetProperty("ExpenseCost"))
		End Get
		Set(value As Double)
			mCPVars.SetProperty("ExpenseCost", DbType.Double, value)
		End Set
	End Property

	Public Property HelpDesk As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.HelpDesk
		Get
			Return mCPVars.GetProperty("HelpDesk")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("HelpDesk", value)
		End Set
	End Property

	Public Property History As String Implements Base.BusinessBase.IRequestBase.History
		Get
			Return mCPVars.GetProperty("History").ToString
		End Get
		Set(value As String)
			mCPVars.SetProperty("History", DbType.String, value, , "history")
		End Set
	End Property

	Public Property HistoryUpdate As String Implements Base.BusinessBase.IRequestBase.HistoryUpdate
		Get
			Return mCPVars.GetProperty("HistoryUpdate").ToString
		End Get
		Set(value As String)
			mCPVars.SetProperty("HistoryUpdate", DbType.String, value, , "historyupdate")
		End Set
	End Property

	Public Property Initiator As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Initiator
		Get
			Return mCPVars.GetProperty("Initiator")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Initiator", value)
		End Set
	End Property

	Public Property ParentRequest As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.ParentRequest
		Get
			Return mCPVars.GetProperty("ParentRequest")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("ParentRequest", value)
		End Set
	End Property

	Public Property Priority As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Priority
		Get
			Return mCPVars.GetProperty("Priority")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Priority", value)
		End Set
	End Property

	Public Property Product As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Product
		Get
			Return mCPVars.GetProperty("Product")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Product", value)
		End Set
	End Property

	''' <summary>
	''' Of the four cost and hour properties, only this setter passes a lowercase second name.
	''' </summary>
	Public Property ProductCost As Double Implements Base.BusinessBase.IRequestBase.ProductCost
		Get
			Return IIf(mCPVars.GetProperty("ProductCost") Is Nothing, 0.0, mCPVars.GetProperty("ProductCost"))
		End Get
		Set(value As Double)
			mCPVars.SetProperty("ProductCost", DbType.Double, value, , "productcost")
		End Set
	End Property

	Public Property Project As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Project
		Get
			Return mCPVars.GetProperty("Project")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Project", value)
		End Set
	End Property

	''' <summary>
	''' Reads as False when unset.
	''' </summary>
	Public Property PublicComment As Boolean Implements Base.BusinessBase.IRequestBase.PublicComment
		Get
			Return IIf(mCPVars.GetProperty("PublicComment") Is Nothing, False, mCPVars.GetProperty("PublicComment"))
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("PublicComment", DbType.Boolean, value, , "publiccomment")
		End Set
	End Property

	''' <summary>
	''' Nullable with no default: an unset entry and an explicit Nothing both read back as Nothing.
	''' The setter stores a Nothing value under DbType.Int32.
	''' </summary>
	Public Property Quantity As Integer? Implements Base.BusinessBase.IRequestBase.Quantity
		Get
			Return mCPVars.GetProperty("Quantity")
		End Get
		Set(value As Integer?)
			mCPVars.SetProperty("Quantity", DbType.Int32, value, , "quantity")
		End Set
	End Property

	''' <summary>
	''' Reads as String.Empty when unset, unlike the getters that call ToString directly.
	''' </summary>
	Public Property ReferenceNumber As String Implements Base.BusinessBase.IRequestBase.ReferenceNumber
		Get
			Return IIf(mCPVars.GetProperty("ReferenceNumber") Is Nothing, String.Empty, mCPVars.GetProperty("ReferenceNumber"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("ReferenceNumber", DbType.String, value, , "referencenumber")
		End Set
	End Property

	Public Property RequestId As String Implements Base.BusinessBase.IRequestBase.RequestId
		Get
			Return IIf(mCPVars.GetProperty("RequestId") Is Nothing, String.Empty, mCPVars.GetProperty("RequestId"))
		End Get
		Set(value As String)
			' The result of IsValidId is not used. The value is stored on the next line whatever
			' that call returns, so it can block the assignment only by throwing.
			COMUtility.IsValidId(value)
			mCPVars.SetProperty("RequestId", DbType.String, value, , "requestid")
		End Set
	End Property

	''' <summary>
	''' Reads as String.Empty when unset. The setter does not call IsValidId.
	''' </summary>
	Public Property RequestNumber As String Implements Base.BusinessBase.IRequestBase.RequestNumber
		Get
			Return IIf(mCPVars.GetProperty("RequestNumber") Is Nothing, String.Empty, mCPVars.GetProperty("RequestNumber"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("RequestNumber", DbType.String, value, , "requestnumber")
		End Set
	End Property

	Public Property RequestType As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.RequestType
		Get
			Return mCPVars.GetProperty("RequestType")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("RequestType", value)
		End Set
	End Property

	''' <summary>
	''' Reads as False when unset. The setter passes no lowercase second name.
	''' </summary>
	Public Property ResourceOrQueue As Boolean Implements Base.BusinessBase.IRequestBase.ResourceOrQueue
		Get
			Return IIf(mCPVars.GetProperty("ResourceOrQueue") Is Nothing, False, mCPVars.GetProperty("ResourceOrQueue"))
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("ResourceOrQueue", DbType.Boolean, value)
		End Set
	End Property

	Public Property Responsible As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.Responsible
		Get
			Return mCPVars.GetProperty("Responsible")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("Responsible", value)
		End Set
	End Property

	Public Property ServicesCost As Double Implements Base.BusinessBase.IRequestBase.ServicesCost
		Get
			Return IIf(mCPVars.GetProperty("ServicesCost") Is Nothing, 0.0, mCPVars.GetProperty("ServicesCost"))
		End Get
		Set(value As Double)
			mCPVars.SetProperty("ServicesCost", DbType.Double, value)
		End Set
	End Property

	Public Property Solution As String Implements Base.BusinessBase.IRequestBase.Solution
		Get
			Return IIf(mCPVars.GetProperty("Solution") Is Nothing, String.Empty, mCPVars.GetProperty("Solution"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("Solution", DbType.String, value, , "solution")
		End Set
	End Property

	''' <summary>
	''' Reads as String.Empty when unset and is stored as plain text, not as an Identity.
	''' </summary>
	Public Property Status As String Implements Base.BusinessBase.IRequestBase.Status
		Get
			Return IIf(mCPVars.GetProperty("Status") Is Nothing, String.Empty, mCPVars.GetProperty("Status"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("Status", DbType.String, value)
		End Set
	End Property

	Public Property SubCategory As Albezo.CommonServices.DataTypes.Identity Implements Base.BusinessBase.IRequestBase.SubCategory
		Get
			Return mCPVars.GetProperty("SubCategory")
		End Get
		Set(value As Albezo.CommonServices.DataTypes.Identity)
			mCPVars.SetProperty("SubCategory", value)
		End Set
	End Property

	''' <summary>
	''' Unlike the other Boolean properties, this one defaults to True when nothing is stored. A new
	''' request therefore reads as suspended until Suspend is set to False.
	''' </summary>
	Public Property Suspend As Boolean Implements Base.BusinessBase.IRequestBase.Suspend
		Get
			Return IIf(mCPVars.GetProperty("Suspend") Is Nothing, True, mCPVars.GetProperty("Suspend"))
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("Suspend", DbType.Boolean, value)
		End Set
	End Property

	''' <summary>
	''' Reads the entry ReqDemandNecessary, whose key differs from the property name. There is no
	''' setter here, so the entry is written only through mCPVars directly, and it reads False until
	''' then.
	''' </summary>
	Public ReadOnly Property RequestDemandNecessary As Boolean
		Get
			Return IIf(mCPVars.GetProperty("ReqDemandNecessary") Is Nothing, False, mCPVars.GetProperty("ReqDemandNecessary"))
		End Get
	End Property

	''' <summary>
	''' Reads as String.Empty when unset, the same as sxmlUDF and CreatedTimeZone.
	''' </summary>
	Public Property RequestDemand As String Implements Base.BusinessBase.IRequestBase.RequestDemand
		Get
			''Change is made to resolve the issue in updating the request description and Extended Description
			''Date: 13th Mar 2017
			Return IIf(mCPVars.GetProperty("RequestDemand") Is Nothing, String.Empty, mCPVars.GetProperty("RequestDemand"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("RequestDemand", DbType.String, value)
		End Set
	End Property

	''' <summary>
	''' Holds the UDF content as one string. No parsing or validation takes place here.
	''' </summary>
	Public Property sxmlUDF As String Implements Base.BusinessBase.IRequestBase.sxmlUDF
		Get
			Return IIf(mCPVars.GetProperty("sxmlUDF") Is Nothing, String.Empty, mCPVars.GetProperty("sxmlUDF"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("sxmlUDF", DbType.String, value)
		End Set
	End Property

	''' <summary>
	''' Stored as text with a lowercase second name. It does not affect the CreatedOn value held in
	''' CreatedBy.
	''' </summary>
	Public Property CreatedTimeZone As String Implements Base.BusinessBase.IRequestBase.CreatedTimeZone
		Get
			Return IIf(mCPVars.GetProperty("CreatedTimeZone") Is Nothing, String.Empty, mCPVars.GetProperty("CreatedTimeZone"))
		End Get
		Set(value As String)
			mCPVars.SetProperty("CreatedTimeZone", DbType.String, value, , "createdtimezone")
		End Set
	End Property


	''' <summary>
	''' Reads as False when unset, so a request goes through workflow unless this is set to True.
	''' </summary>
	Public Property ByPassWorkflow As Boolean Implements Base.BusinessBase.IRequestBase.ByPassWorkflow
		Get
			Return IIf(mCPVars.GetProperty("ByPassWorkflow") Is Nothing, False, mCPVars.GetProperty("ByPassWorkflow"))
		End Get
		Set(value As Boolean)
			mCPVars.SetProperty("ByPassWorkflow", DbType.Boolean, value, , "bypassworkflow")
		End Set
	End Property
#End Region


End Class
