Imports Zalrovan.Mos.Mos2019

Public Class Verifier4_1_1And2_4_2Tests

    ''' <summary>The first comment marked done, the second not.</summary>
    Private Function Comments() As String
        Return MakeDocument(P("注釈"), Sub(main) WritePart(main.AddNewPart(Of WordprocessingCommentsExPart)(),
            "<w15:commentsEx xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml"">" &
            "<w15:commentEx w15:paraId=""00000001"" w15:done=""1""/>" &
            "<w15:commentEx w15:paraId=""00000002"" w15:done=""0""/></w15:commentsEx>"))
    End Function

    ''' <summary>The term between the phrases around it, the term's run formatted by rPr.</summary>
    Private Function IceCream(rPr As String) As String
        Return MakeDocument("<w:p><w:r><w:t>これを</w:t></w:r><w:r><w:rPr>" & rPr &
            "</w:rPr><w:t>アイスクリームミックス</w:t></w:r><w:r><w:t>といいます。</w:t></w:r></w:p>")
    End Function

    <Fact>
    Public Sub Verifier4_1_1()
        Dim answer As String = Comments()
        Assert.True(Grade(New Verifier4_1_1(), Comments(), answer))
        Try
            WorkOfficeManager.LastStatus.ShowComments = False
            Assert.False(Grade(New Verifier4_1_1(), Comments(), answer))
        Finally
            WorkOfficeManager.LastStatus.ShowComments = True
        End Try
    End Sub

    <Fact>
    Public Sub Verifier2_4_2()
        Dim answer As String = IceCream("<w:b/>")
        Assert.True(Grade(New Verifier2_4_2(), IceCream("<w:b/>"), answer))
        ' A tab's run, with no text, before the term's
        Assert.True(Grade(New Verifier2_4_2(), MakeDocument("<w:p><w:r><w:tab/></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>アイスクリームミックス</w:t></w:r></w:p>"), answer))
        ' Real data: the learner's .doc in the Documents folder, read through Word
        Dim doc As String = IO.Path.Combine(DocumentsFolder, "w2-4_アイスクリーム_bp.doc")
        IO.Directory.CreateDirectory(DocumentsFolder)
        Try
            IO.File.Copy(answer, doc)
            Assert.True(Grade(New Verifier2_4_2(), answer, answer, TestMode.Quality))
            IO.File.Copy(IceCream("<w:b/><w:i/>"), doc, True)
            Assert.False(Grade(New Verifier2_4_2(), answer, answer, TestMode.Quality))
        Finally
            IO.File.Delete(doc)
        End Try
    End Sub

End Class
