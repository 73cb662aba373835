' Checks that the first block-level content control in the work document sits at the same body
' position as the first one in the answer document, and that it has the expected nesting. The
' outer control must hold exactly one paragraph whose text equals TargetTitle and exactly one
' nested content control. The nested control must hold exactly three paragraphs, and its first
' paragraph's text must match the first paragraph of the answer's nested control. Each failed
' check returns False at once, so later steps can rely on the earlier ones having held.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DP = DocumentFormat.OpenXml.Drawing.Pictures

Public Class Verifier1_2_6
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetTitle As String = "参照文献"

    Protected Overrides Function VerifyInner() As Boolean

        Dim work_sdt As SdtBlock = WorkDocument.Body.Elements(Of SdtBlock)().FirstOrDefault

        If work_sdt Is Nothing Then
            Return False
        End If

        Dim answer_sdt As SdtBlock = AnswerDocument.Body.Elements(Of SdtBlock)().FirstOrDefault

        ' Only the two positions are compared here. The answer document must have the same
        ' nesting, since its controls are read below without null checks.
        If WorkDocument.Body.IndexOf(work_sdt) <> AnswerDocument.Body.IndexOf(answer_sdt) Then
            Return False
        End If

        Dim work_sdtContentBlock As SdtContentBlock = work_sdt.SdtContentBlock

        If work_sdtContentBlock Is Nothing Then
            Return False
        End If

        If work_sdtContentBlock.Elements(Of Paragraph)().Count <> 1 Then
            Return False
        End If

        Dim work_paragraph As Paragraph = work_sdtContentBlock.Elements(Of Paragraph)().FirstOrDefault

        If work_paragraph Is Nothing Then
            Return False
        End If

        ' The whole paragraph's InnerText must equal the title exactly, so any extra spaces or
        ' characters fail.
        If TargetTitle.Equals(work_paragraph.InnerText) = False Then
            Return False
        End If

        If work_sdtContentBlock.Elements(Of SdtBlock)().Count <> 1 Then
            Return False
        End If

        Dim work_innerSdtBlock As SdtBlock = work_sdtContentBlock.Elements(Of SdtBlock)().FirstOrDefault

        Dim work_innerSdtContentBlock As SdtContentBlock = work_innerSdtBlock.SdtContentBlock

        If work_innerSdtContentBlock Is Nothing Then
            Return False
        End If

        ' Only the count of three is enforced; of these paragraphs, just the first one's text is
        ' compared with the answer.
        If work_innerSdtContentBlock.Elements(Of Paragraph)().Count <> 3 Then
            Return False
        End If

        Dim work_innerParagraph As Paragraph = work_innerSdtContentBlock.Elements(Of Paragraph)().FirstOrDefault

        If work_innerParagraph Is Nothing Then
            Return False
        End If

        Dim answer_sdtContentBlock As SdtContentBlock = answer_sdt.SdtContentBlock

        Dim answer_innerSdtBlock As SdtBlock = answer_sdtContentBlock.Elements(Of SdtBlock)().FirstOrDefault

        Dim answer_innerSdtContentBlock As SdtContentBlock = answer_innerSdtBlock.SdtContentBlock

        Dim answer_innerParagraph As Paragraph = answer_innerSdtContentBlock.Elements(Of Paragraph)().FirstOrDefault

        If answer_innerParagraph.InnerText.Equals(work_innerParagraph.InnerText) = False Then
            Return False
        End If

        Return True
    End Function

End Class
