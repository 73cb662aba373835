' Checks that a bookmark with a fixed name exists in the work document and spans the expected
' text. The start is found by name and its end by the start's Id through the two private lookups.
' The paragraph holding the start must begin with one fixed string. The paragraph holding the end,
' or else the nearest paragraph before it, must end with another. Any missing piece returns False,
' and the answer document is not read.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core


Public Class Verifier3_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The bookmark name and both boundary strings are matched literally.
    ''' </summary>
    Private Const MeanBookMarkName As String = "軽食の内容"
    Private Const MeanTextStart As String = "ドリンク類"
    Private Const MeanTextEnd As String = "焼き菓子類"

    Protected Overrides Function VerifyInner() As Boolean

        ' MeanBookMarkの存在確認
        Dim workBookMarkStart As BookmarkStart = GetBookmarkStart(WorkDocument, MeanBookMarkName)

        If workBookMarkStart Is Nothing Then

            Return False
        End If

        ' MeanBookMarkの含まれるParagraphを取得
        Dim workBookMarkStartPara As Paragraph = workBookMarkStart.Ancestors(Of Paragraph)().FirstOrDefault()

        If workBookMarkStartPara Is Nothing Then

            Return False
        End If

        Dim workBookMarkStartParaTexts As IEnumerable(Of Text) = workBookMarkStartPara.Descendants(Of Text)()

        If workBookMarkStartParaTexts Is Nothing Then

            Return False
        End If

        If workBookMarkStartParaTexts.Count() = 0 Then

            Return False
        End If

        ' Only the first Text element is tested, so the start string fails if it is split across
        ' runs.
        Dim workBookMarkStartParaText As Text = workBookMarkStartParaTexts(0)

        If workBookMarkStartParaText Is Nothing Then

            Return False
        End If

        'Startの型であること
        If Not workBookMarkStartParaText.Text.StartsWith(MeanTextStart) Then

            Return False
        End If

        'workBookMarkStartと対になるMarkEndを取得
        Dim workBookMarkEnd As BookmarkEnd = GetBookmarkEnd(WorkDocument, workBookMarkStart.Id)

        If workBookMarkEnd Is Nothing Then

            Return False
        End If

        ' MeanBookMarkの含まれるParagraphを取得
        Dim workBookMarkEndPara As Paragraph = workBookMarkEnd.Ancestors(Of Paragraph)().FirstOrDefault()

        ' When the end marker sits between paragraphs, the closest preceding sibling paragraph
        ' under the same parent is used instead.
        If workBookMarkEndPara Is Nothing Then
            ' For siblings P0, P1, BookmarkEnd, P2, the filter keeps P0 and P1, and the descending
            ' order puts P1 first.
            workBookMarkEndPara = workBookMarkEnd.Parent.Elements(Of Paragraph)().Where(Function(p) workBookMarkEnd.Parent.Elements().IndexOf(p) < workBookMarkEnd.Parent.Elements().IndexOf(workBookMarkEnd)).OrderByDescending(Function(p) workBookMarkEnd.Parent.Elements().IndexOf(p)).FirstOrDefault()

            If workBookMarkEndPara Is Nothing Then
                Return False
            End If

        End If

        Dim workBookMarkEndParaTexts As IEnumerable(Of Text) = workBookMarkEndPara.Descendants(Of Text)()

        If workBookMarkEndParaTexts Is Nothing Then

            Return False
        End If

        If workBookMarkEndParaTexts.Count() = 0 Then

            Return False
        End If

        ' EndsWith is applied to the first Text element only, so the closing string must end that
        ' first piece of text.
        Dim workBookMarkEndParaText As Text = workBookMarkEndParaTexts(0)

        If workBookMarkEndParaText Is Nothing Then

            Return False
        End If

        'Endの型であること
        If Not workBookMarkEndParaText.Text.EndsWith(MeanTextEnd) Then

            Return False
        End If

        Return True
    End Function

    Private Function GetBookmarkStart(document As WordprocessingDocument, name As String) As BookmarkStart
        ' Bookmark starts without a name are skipped, and the first match in document order wins.
        Return document.Document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Where(Function(b) Not b.Name Is Nothing AndAlso b.Name.Value.Equals(name)).FirstOrDefault()
    End Function

    Private Function GetBookmarkEnd(document As WordprocessingDocument, id As StringValue) As BookmarkEnd
        ' Compares the Id string values and returns the first matching end, or Nothing.
        Return document.Document.MainDocumentPart.RootElement.Descendants(Of BookmarkEnd)().Where(Function(b) Not b.Id Is Nothing AndAlso b.Id.Value.Equals(id.Value)).FirstOrDefault()
    End Function

End Class
