' Declares add, fetch, delete, update, existence check and listing for an entity, mostly returning
' integer codes and taking optional ids.
Imports System.EnterpriseServices

Public Interface IAPIEntityBase

	''' <summary>
	''' sId is ByRef, so an implementation can hand an id back to the caller.
	''' </summary>
	Function Add(Optional ByRef sId As String = "") As Integer
	Function GetById(Optional ByVal sId As String = "") As Integer
	Function Delete(Optional ByVal sId As String = "") As Integer
	Function Update() As Integer
	Function Exists(Optional ByVal sId As String = "") As Boolean
	Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet

End Interface
