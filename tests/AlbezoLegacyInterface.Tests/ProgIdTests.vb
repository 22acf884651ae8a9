Imports System.Runtime.InteropServices
Imports Xunit

Public Class ProgIdTests

    ''' <summary>
    ''' Classic ASP and the suite itself create the COM classes by ProgId; with no COM here,
    ''' CreateObject has to find the class that carries the ProgId, and its constructor must run
    ''' (DBConnectedObject reads the session's DSN through the cache).
    ''' </summary>
    <Fact>
    Public Sub EveryComClassIsCreatedByItsProgId()
        Dim classes = GetType(Albezo.LegacyInterface.Executor).Assembly.GetTypes().
            Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso t.GetCustomAttributes(GetType(ProgIdAttribute), False).Any()).
            ToList()
        Assert.True(classes.Count > 70)

        For Each comClass In classes
            Dim progId As String = CType(comClass.GetCustomAttributes(GetType(ProgIdAttribute), False)(0), ProgIdAttribute).Value
            Dim created As Object = CreateObject(progId)
            Assert.IsType(comClass, created)
        Next

        ' The ProgIds the code itself creates without a class of its own in the suite's COM set.
        Assert.Contains(classes, Function(t) t.Name = "Dictionary" AndAlso CType(t.GetCustomAttributes(GetType(ProgIdAttribute), False)(0), ProgIdAttribute).Value = "caprock.dictionary")
        Assert.Contains(classes, Function(t) CType(t.GetCustomAttributes(GetType(ProgIdAttribute), False)(0), ProgIdAttribute).Value = "MSXML.DOMDOCUMENT")
    End Sub

End Class
