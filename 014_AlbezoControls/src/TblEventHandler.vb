''' <summary>
''' Handler signature for table events, carrying the sender and a TblEventArgs.
''' </summary>
Public Delegate Sub TblEventHandler(ByVal sender As Object, ByVal e As TblEventArgs)
