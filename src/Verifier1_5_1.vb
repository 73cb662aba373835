' Checks that a diagram has been placed between two marker paragraphs of the work document and
' that its layout matches the answer document's. VerifyInner first compares how many diagram
' persisted-layout parts each document holds. It then uses GetTargetParagraphList to take the
' paragraphs lying strictly between the before and after marker paragraphs, and picks the first
' one that contains a Drawing. Next it requires that drawing to be inline. Finally it compares the
' shape count and each shape's text, in order, in the first persisted-layout part of each
' document.
Imports System.Linq
Imports DocumentFormat.OpenXml.Office.Drawing
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>1.5.1.マルチレベルリストの作成</summary>
Public Class Verifier1_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Marker texts that bound the search range: the diagram is looked for only in paragraphs after
    ''' the first and before the second.
    ''' </summary>
    Private Const TargetBeforeText As String = "果物などで、食物繊維やビタミンを摂取します。"
    Private Const TargetAfterText As String = "3つの栄養素"

    Protected Overrides Function VerifyInner() As Boolean

        ' A document with no diagram, or with a different number of diagrams, fails here before
        ' any paragraph is searched.
        If Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count _
            <> Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count Then
            Return False
        End If

        ' 確認すべきパラグラフを取り出す
        Dim workTargetParagraph As Paragraph = Me.GetTargetParagraphList(
            Me.WorkDocument, TargetBeforeText, TargetAfterText).FirstOrDefault(
                Function(t)
                    ' Only a paragraph that holds a Drawing counts as the target, so ordinary text
                    ' paragraphs between the markers are skipped.
                    Return t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Any()
                End Function)
        Dim answerTargetParagraph As Paragraph = Me.GetTargetParagraphList(
            Me.AnswerDocument, TargetBeforeText, TargetAfterText).FirstOrDefault(
                Function(t)
                    Return t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Any()
                End Function)

        If workTargetParagraph Is Nothing Then
            Return False
        End If

        Dim workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = workTargetParagraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().FirstOrDefault()
        ' A floating (anchored) drawing has no Inline child, so only an in-line diagram passes.
        If workDrawing.Inline Is Nothing Then
            Return False
        End If

        ' The first persisted-layout part is taken; the earlier count check leaves these parts'
        ' ordering unchecked.
        Dim workDiagramPersistLayoutPart As DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerDiagramPersistLayoutPart As DocumentFormat.OpenXml.Packaging.DiagramPersistLayoutPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        If workDiagramPersistLayoutPart Is Nothing Then
            Return False
        End If

        Dim workShapeTree As ShapeTree = workDiagramPersistLayoutPart.RootElement.Elements(Of ShapeTree)().FirstOrDefault()
        If workShapeTree Is Nothing Then
            Return False
        End If

        Dim answerShapeTree As ShapeTree = answerDiagramPersistLayoutPart.RootElement.Elements(Of ShapeTree)().FirstOrDefault()

        ' Shapes are compared as direct children of the shape tree, by position.
        Dim workShapes = workShapeTree.Elements(Of Shape)()
        Dim answerShapes = answerShapeTree.Elements(Of Shape)()

        Dim workShapesCount As Integer = workShapes.Count()
        Dim answerShapesCount As Integer = answerShapes.Count()

        'スマートアートの中身が一致するかでチェックを行う。図形の数
        If workShapesCount <> answerShapesCount Then
            Return False
        End If

        ' Text is matched exactly and by index, e.g. shape 0 of the work must equal shape 0 of the
        ' answer, so reordered items fail.
        For i = 0 To answerShapesCount - 1
            Dim workText As String = workShapes(i).InnerText
            Dim answerText As String = answerShapes(i).InnerText

            'スマートアートの中身のテキストが異なっていたら不一致とする。
            If workText.Equals(answerText) = False Then Return False

        Next

        Return True

    End Function


    ''' <summary>
    ''' 1.5.1.マルチレベルリストの作成 の対象段落を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTargetParagraphList(ByVal document As WordprocessingDocument, ByVal beforeText As String, ByVal afterText As String) As IEnumerable(Of Paragraph)

        Dim beforeParagraph As Paragraph = document.GetParagraph(beforeText, True, False, True)
        If beforeParagraph Is Nothing Then Return Enumerable.Empty(Of Paragraph)()
        ' Positions come from the full paragraph sequence, so the same sequence is used for the
        ' range filter below.
        Dim beforeParagraphIndex As Integer = document.GetParagraphs().IndexOf(beforeParagraph)

        Dim afterParagraph As Paragraph = document.GetParagraph(afterText, True, False, True)
        If afterParagraph Is Nothing Then Return Enumerable.Empty(Of Paragraph)()
        Dim afterParagraphIndex As Integer = document.GetParagraphs().IndexOf(afterParagraph)

        Return document.GetParagraphs().Where(
            Function(t As Paragraph) As Boolean

                ' Both bounds are exclusive: with the before paragraph at index 4 and the after
                ' paragraph at 8, only indexes 5, 6 and 7 are returned; if after precedes before,
                ' nothing is returned.
                Return document.GetParagraphs().IndexOf(t) > beforeParagraphIndex _
                    AndAlso afterParagraphIndex > document.GetParagraphs().IndexOf(t)

            End Function)

    End Function

End Class
