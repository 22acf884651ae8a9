Imports System.Runtime.InteropServices
Imports Albezo.Base.UIBase

<ClassInterface(ClassInterfaceType.AutoDual),
 Guid("6D8C0F49-7D60-41cc-BD7B-0B617DBDB073")>
Public MustInherit Class APIEntityBase
    Inherits APIBase
    Implements IAPIEntityBase

#Region "Members"
    ''' <summary>
    ''' Friend, so any code in the assembly can read or set it; initial resets it.
    ''' </summary>
    Friend mAction As Albezo.Base.BusinessBase.CPObjectAction

#End Region

#Region "Constructor"
    Public Sub New()
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Because sId is ByRef, an implementation can write a value back into the caller's variable.
    ''' </summary>
    Public MustOverride Function Add(Optional ByRef sId As String = "") As Integer Implements IAPIEntityBase.Add

    Public MustOverride Function GetById(Optional ByVal sId As String = "") As Integer Implements IAPIEntityBase.GetById

    Public MustOverride Function Delete(Optional ByVal sId As String = "") As Integer Implements IAPIEntityBase.Delete

    Public MustOverride Function Update() As Integer Implements IAPIEntityBase.Update

    Public MustOverride Function Exists(Optional ByVal sId As String = "") As Boolean Implements IAPIEntityBase.Exists

    Public MustOverride Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet Implements IAPIEntityBase.GetList

#End Region

#Region "Methods"

#End Region

#Region "Properties"
    ''' <summary>
    ''' Auto-implemented; initial sets it to Check, so callers change it only after that runs.
    ''' </summary>
    Public Property BypassMetadataCheck As CPMetadataCheck

#End Region

#Region "Implement Interface methods"

#End Region

#Region "Override methods"
    Protected Overrides Sub initial()
        ' The base initial runs first. Then every instance starts with BypassMetadataCheck at
        ' Check and mAction at Unknown.
        MyBase.initial()
        BypassMetadataCheck = CPMetadataCheck.Check
        mAction = Base.BusinessBase.CPObjectAction.Unknown
    End Sub

#End Region

#Region "Private methods"

#End Region

End Class
