Public Class Verifier3Tests

    <Fact>
    Public Sub Verifier3_1_2()
        Dim answer As String = MakeDocument(P("袖"))
        Assert.True(Grade(New Verifier3_1_2(), MakeDocument(P("袖")), answer))
        Assert.False(Grade(New Verifier3_1_2(), MakeDocument(P("そで")), answer))
    End Sub

End Class
