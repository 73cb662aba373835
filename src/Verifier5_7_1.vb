' Checks SmartArt text by comparing the diagram drawing parts of the two documents. The work
' document must have exactly one such part with a shape tree, and the first part of each document
' is used. Shapes in the two trees are paired by position and must match in number. Within each
' pair, text paragraphs are also paired by position, and their inner text must be identical.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml

Public Class Verifier5_7_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const smartArtTitle As String = "簿記の五大要素"
    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目： スマートアートの編集  ---

        If Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count <> 1 Then
            Return False
        End If

        Dim workSmartArtLayoutPart As DiagramPersistLayoutPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerSmartArtLayoutPart As DiagramPersistLayoutPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        If workSmartArtLayoutPart Is Nothing Then
            Return False
        End If

        Dim workShapeTree As ShapeTree = workSmartArtLayoutPart.RootElement.Elements(Of ShapeTree).FirstOrDefault()
        If workShapeTree Is Nothing Then
            Return False
        End If

        Dim answerShapeTree As ShapeTree = answerSmartArtLayoutPart.RootElement.Elements(Of ShapeTree).FirstOrDefault()

        ' Only shapes directly under the shape tree are compared, in document order.
        Dim workSp As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)
        Dim answerSp As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)

        Dim workSpCount = workSp.Count
        Dim answerSpCount = answerSp.Count

        If workSpCount <> answerSpCount Then
            Return False
        End If
        Dim spLastIndex As Integer = answerSpCount - 1

        Dim workPs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph)
        Dim answerPs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph)

        For c = 0 To spLastIndex
            workPs = workSp(c).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)
            answerPs = answerSp(c).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)
            Dim workPsCount = workPs.Count
            Dim answerPsCount = answerPs.Count

            ' A shape that gains or loses a text paragraph fails even if the combined text agrees.
            If workPsCount <> answerPsCount Then
                Return False
            End If
            Dim pLastIndex As Integer = workPsCount - 1

            For i = 0 To pLastIndex
                Dim workText = workPs(i).InnerText
                Dim answerText = answerPs(i).InnerText

                ' String.Equals is ordinal and case-sensitive, so any difference in spacing or in
                ' the width of a character fails the item.
                If Not workText.Equals(answerText) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
End Class
