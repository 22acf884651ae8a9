' Publishes knowledge-base version operations over WCF by forwarding each call to one
' Albezo.BrareLia.KMVersion field. There is one read of the version list for an attachment and
' three writes: delete one version, delete a batch, or reset the checked-out state. All four take
' the attachment id first and return WS* wrappers filled by the inner object.
Imports System.ServiceModel
Imports Albezo.CysaLia

Namespace WCF
''' <summary>
''' WCF endpoint for knowledge-base version history. Operations forward unchanged to one
''' Albezo.BrareLia.KMVersion.
''' </summary>
Public Class KMVersion
    Implements IKMVersion
    Private ReadOnly _kmVersion As New Albezo.BrareLia.KMVersion

    Public Function GetVersionControl(sAttachmentId As String) As Albezo.BrareLia.WSDataSet Implements Albezo.BrareLia.WCF.IKMVersion.GetVersionControl
        Return _kmVersion.GetVersionControl(sAttachmentId)
    End Function
    Public Function KMDeleteBatchVersionItems(sAttachmentId As String, sCategory As String, bDeleteAllFlag As Boolean) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IKMVersion.KMDeleteBatchVersionItems
        Return _kmVersion.KMDeleteBatchVersionItems(sAttachmentId, sCategory, bDeleteAllFlag)
    End Function
    Public Function KMDeleteVersionItem(sAttachmentId As String, sVersionid As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IKMVersion.KMDeleteVersionItem
        Return _kmVersion.KMDeleteVersionItem(sAttachmentId, sVersionid)
    End Function
    Public Function KMResetCheckedout(sAttachmentId As String) As Albezo.BrareLia.WSInt32 Implements Albezo.BrareLia.WCF.IKMVersion.KMResetCheckedout
        Return _kmVersion.KMResetCheckedout(sAttachmentId)
    End Function
End Class
End Namespace
