Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

''' <summary>
''' One instance owns a connection and at most one transaction. Wrapping it in another
''' TransactionHelper shares that connection but leaves commit and rollback to the owner.
''' </summary>
<ComVisible(False)> _
Class TransactionHelper
    Protected mDBConnection As ADODB.Connection = Nothing
    Protected mDecryptedConnectionString As String = String.Empty
    Protected bTransactionStarted As Boolean = False
    Protected bTransactionAborted As Boolean = False
    Protected bTransactionCommitted As Boolean = False
    Protected bConnectionCreatedHere As Boolean = True
    Protected msDBType As String = String.Empty
    Protected mOwner As TransactionHelper = Nothing

    Public ReadOnly Property Connection() As ADODB.Connection
        Get
            Return Me.mDBConnection
        End Get
    End Property 

    Public ReadOnly Property DatabaseType() As String
        Get
            Return Me.msDBType
        End Get
    End Property


    Public Sub New(ByVal oDBConnection As Object, ByVal sEncryptedConnectionString As Object)
        '******************************************************************************************
        'Purpose: Create the object
        '	oDBConnection: Allow AEAppServerASP.dll to pass a "Connection thingy" to be used 
        '		within a transaction;  null or String.Empty->this function creates it's own 
        '		connection
        '******************************************************************************************
        If TypeOf oDBConnection Is TransactionHelper Then
            Dim oTH As TransactionHelper = DirectCast(oDBConnection, TransactionHelper)
            ' With this false, CompleteTransactionIfActive and AbortTransactionIfActive do nothing
            ' here, so only the owning helper ends the shared transaction.
            Me.bConnectionCreatedHere = False
            Me.msDBType = oTH.msDBType
            Me.mDecryptedConnectionString = oTH.mDecryptedConnectionString
            ' The flags are copied once as values; later commits or rollbacks by the owner are not
            ' seen by this wrapper.
            Me.bTransactionStarted = oTH.bTransactionStarted
            Me.bTransactionAborted = oTH.bTransactionAborted
            Me.bTransactionCommitted = oTH.bTransactionCommitted
            ' The connection object itself is shared, so work through it joins the owner's
            ' transaction.
            Me.mDBConnection = oTH.Connection
            Me.mOwner = oTH
        Else
            '(should be TransactionHelper) Assign DatabaseType Here so AEAppServerASP.dll
            'knows what type of connection we are messing with
            If oDBConnection Is Nothing OrElse oDBConnection = String.Empty Then
                Me.msDBType = COMUtils.GetDatabaseType(sEncryptedConnectionString)
                Me.mDecryptedConnectionString = COMUtils.DecryptString(sEncryptedConnectionString)
            Else
                ' A non-empty value that is not a TransactionHelper is treated as an encrypted
                ' connection string and used in place of the second argument.
                Me.msDBType = COMUtils.GetDatabaseType(oDBConnection)
                Me.mDecryptedConnectionString = COMUtils.DecryptString(oDBConnection)
            End If
        End If
    End Sub

    Public Function StartTransactionIfNotStarted() As TransactionHelper
        '******************************************************************************************
        'Purpose:  When adding a call to a particular sproc, call this to start a T-SQL 
        '   transaction if one isn't already going
        '******************************************************************************************
        If bTransactionStarted = False Then
            ' Only a helper that owns its connection opens one. A wrapper made before its owner
            ' started starts the owner's transaction and joins it on the owner's connection.
            If bConnectionCreatedHere Then
                'UE application doesn't have a T-SQL connection yet, so we create one

                Me.mDBConnection = New ADODB.Connection()
                Me.mDBConnection.Open(mDecryptedConnectionString)
                ' Later calls skip this, so repeated calls open one transaction only.
                Me.mDBConnection.BeginTrans()
            Else
                Me.mDBConnection = mOwner.StartTransactionIfNotStarted().Connection
            End If
            bTransactionStarted = True
        End If
        Return Me
    End Function

    Public Sub CompleteTransactionIfActive()
        '******************************************************************************************
        'Purpose:  This should be called at the absolute end of the function, after the ADO object
        '     has been closed (as per usual)
        '******************************************************************************************
        If bConnectionCreatedHere And bTransactionStarted And bTransactionCommitted = False And bTransactionAborted = False Then
            ' Runs only for an owning helper with a transaction that has not yet been committed or
            ' rolled back, so a second call does nothing.
            Me.mDBConnection.CommitTrans()
            If bConnectionCreatedHere Then
                Me.mDBConnection.Close()
            End If
            ' Set only after commit and close succeed, so if CommitTrans throws,
            ' AbortTransactionIfActive can still roll back.
            bTransactionCommitted = True
        End If
    End Sub

    Public Sub AbortTransactionIfActive()
        '******************************************************************************************
        'Purpose:  Call this to rollback a transaction on a fatal T-SQL failure, after any
        '     ADO has been closed as per usual
        '******************************************************************************************
        If bConnectionCreatedHere And bTransactionStarted And bTransactionCommitted = False And bTransactionAborted = False Then
            Me.mDBConnection.RollbackTrans()
            If bConnectionCreatedHere Then
                Me.mDBConnection.Close()
            End If
            ' Set only after rollback and close succeed, so a failed rollback can be retried.
            bTransactionAborted = True
        End If
    End Sub
End Class
