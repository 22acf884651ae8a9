Imports System

Namespace Security.ResourcePermission
	''' <summary>
	''' Base interface for checking hierarchal resource permission
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Interface IResourcePermissionBase
#Region " Properties "

#Region "ResourceId"

		''' <summary>
		''' Sets the value of ResourceId.
		''' </summary>
		WriteOnly Property ResourceId() As String

#End Region

#Region "Permission"

		''' <summary>
		''' Gets the value of Permission.
		''' </summary>
		ReadOnly Property Permission() As Boolean

#End Region

#Region "FeatureString"

		''' <summary>
		''' Gets the value of FeatureString.
		''' </summary>
		ReadOnly Property FeatureString() As String

#End Region

#End Region
	End Interface

End Namespace
