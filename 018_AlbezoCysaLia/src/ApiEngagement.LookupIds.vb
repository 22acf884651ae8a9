' Fetches internal ids for an engagement XML element into a DataSet and writes them back into that
' element, returning 0 on success and -1 on failure. Errors go to a cloned exception object whose
' state is merged into the shared mCPEx.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Serialization
Imports Albezo.CommonServices
Imports Albezo.GLOBAL.CPLogic.Engagement
Imports Csla

#End Region


#Region "Engagement"

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase

#Region "Properties"

#End Region

#Region "Functions/Subs"

#End Region

#Region "Private Functions/Subs"

    Private Function GetSetLookupIdsInXml(ByRef oEngagementNode As System.Xml.Linq.XElement) As Int32

        Dim cex As ApiException = mCPEx.Clone()
        Dim callingFrame As New StackFrame()
        Dim sSource As String = String.Empty
        Dim iRetVal As Int32 = -9
        Dim ds As DataSet = Nothing

        Try
            cex.SetSource(callingFrame)
            callingFrame = Nothing

            ' The DataSet read here is the input SetInternalIds applies, so this call must come
            ' first.
            ds = Me.GetInternalIds(oEngagementNode)
            Me.SetInternalIds(ds, oEngagementNode)
            iRetVal = 0
            Exit Try

        Catch ex As Exception
            iRetVal = -1
            cex.CopyError(ex, True)
        Finally
            ' Merge before logging and disposing, so the clone's errors are not lost.
            mCPEx.CopyError(cex, False)
            mCPEx.WriteLogs(False)
            cex.Dispose()
        End Try

        Return iRetVal

    End Function

#End Region

End Class

#End Region
