' Exposes an engagement id and a metadata-check bypass setting to implementers.
Imports Albezo.Base.BusinessBase, Albezo.Base.UIBase

Public Interface IApiEngRevRec
	Property BypassMetadataCheck() As CPMetadataCheck
	Property EngagementId() As String
End Interface
