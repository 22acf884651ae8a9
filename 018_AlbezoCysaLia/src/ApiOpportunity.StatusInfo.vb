' Works out an opportunity's values that depend on its status, and finds the fiscal period that
' contains a date. GetProbability and GetStatusDesc both read the one row that GetStatusInfo
' fetches from the OpportunityStatus lookup for the current Status.Id, so each call runs its own
' lookup. Every method clones the shared mCPEx into a local exception and records its source. In
' Finally it merges that local error back into mCPEx, writes the logs and disposes the clone, so
' failures are logged and not thrown to the caller.
Imports Albezo.CysaLia.CallbackClass
Imports Albezo.CysaLia.v78

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Base.BusinessBase.IOpportunityBase

#Region "Private Methods"


    ''' <summary>
    ''' Keeps the current Probability only when the status row allows override and the value is not
    ''' empty; otherwise the status default is used. Example: current "40", default "25" and
    ''' AllowOveride False gives "25"; with AllowOveride True it stays "40"; with current "" it
    ''' gives "25".
    ''' </summary>
    Private Function GetProbability() As String
        Dim sf As New Diagnostics.StackFrame()
        Dim mEx As ApiException = mCPEx.Clone()
        Dim Ds As New DataSet
        Dim Probability As String = String.Empty
        Dim Default_Probability As String = String.Empty
        Try
            mEx.SetSource(sf)
            sf = Nothing
            ' Set before the lookup, so a missing status, a result with zero or several rows, or
            ' an exception still returns the existing value.
            Probability = Me.Probability
            Ds = GetStatusInfo()
            If Not Ds Is Nothing Then
                If Ds.Tables.Count > 0 Then
                    If Ds.Tables(0).Rows.Count = 1 Then
                        Default_Probability = Ds.Tables(0).Rows(0).Item("Probability").ToString()
                        ' VB's And evaluates both operands, so CBool always runs, and a value it
                        ' cannot convert jumps to Catch with Probability unchanged.
                        If Not (CBool(Ds.Tables(0).Rows(0).Item("AllowOveride")) And Probability <> "") Then
                            Probability = Default_Probability
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            mEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mEx, False)
            mCPEx.WriteLogs(False)
            mEx.Dispose()
        End Try
        Return Probability
    End Function


    ''' <summary>
    ''' Returns an empty string when the status id is invalid, the lookup fails or the lookup does
    ''' not return exactly one row.
    ''' </summary>
    Private Function GetStatusDesc() As String
        Dim sf As New Diagnostics.StackFrame()
        Dim mEx As ApiException = mCPEx.Clone()
        Dim Ds As New DataSet
        Dim Description As String = String.Empty
        Try
            mEx.SetSource(sf)
            sf = Nothing
            Ds = GetStatusInfo()
            If Not Ds Is Nothing Then
                If Ds.Tables.Count > 0 Then
                    If Ds.Tables(0).Rows.Count = 1 Then
                        Description = Ds.Tables(0).Rows(0).Item("Description").ToString()
                    End If
                End If
            End If
        Catch ex As Exception
            mEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mEx, False)
            mCPEx.WriteLogs(False)
            mEx.Dispose()
        End Try
        Return Description
    End Function

    Private Function GetStatusInfo() As DataSet
        Dim sf As New Diagnostics.StackFrame()
        Dim mEx As ApiException = mCPEx.Clone()
        Dim oApiLookup As ApiLookup


        Try
            mEx.SetSource(sf)
            sf = Nothing

            ' This early Return still runs Finally, so the clone is merged into mCPEx and
            ' disposed.
            If Not COMUtility.IsValidId(Status.Id, False) Then
                Return Nothing
            End If

            oApiLookup = New ApiLookup
            oApiLookup.CPConnection = mCPCon
            ' The filter is built from Status.Id, and the returned table carries the three columns
            ' that both callers read.
            GetStatusInfo = oApiLookup.GetLookupFields("OpportunityStatus", "Probability", "AllowOveride", "Description", " Code = '" & Status.Id & "'")
            ' Check for errors
            If oApiLookup.CPException.HasError Then
                ' On a lookup error the partial result is dropped and the lookup's error moves
                ' into the local exception.
                GetStatusInfo = Nothing
                mEx.CopyError(oApiLookup.CPException, False)
            End If

        Catch ex As Exception
            GetStatusInfo = Nothing
            mEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mEx, False)
            mCPEx.WriteLogs(False)
            mEx.Dispose()
            oApiLookup = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first period in FPDistribution whose inclusive date range contains startDate, or
    ''' Nothing if none does. A startDate equal to a period's FPEndDate still matches that period,
    ''' and where periods overlap, the one earlier in the list wins.
    ''' </summary>
    Private Function FindServiceFiscalPeriod(ByVal mApiOppService As ApiOppService, ByVal startDate As DateTime) As ApiOppServiceFiscalPeriod
        Dim sf As New Diagnostics.StackFrame()
        Dim mEx As ApiException = mCPEx.Clone()

        Try
            mEx.SetSource(sf)
            sf = Nothing

            FindServiceFiscalPeriod = Nothing

            For Each oppFP As ApiOppServiceFiscalPeriod In mApiOppService.FPDistribution
                If oppFP.FPStartDate <= startDate And startDate <= oppFP.FPEndDate Then
                    FindServiceFiscalPeriod = oppFP
                    Exit For
                End If
            Next

        Catch ex As Exception
            FindServiceFiscalPeriod = Nothing
            mEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(mEx, False)
            mCPEx.WriteLogs(False)
            mEx.Dispose()
        End Try
    End Function

#End Region

End Class
