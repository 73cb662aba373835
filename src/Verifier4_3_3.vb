Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' MOSプロダクト名：Microsoft Word 2019
''' 試験範囲：脚注を挿入する
''' ファイル名：4_3_3.vb
''' </summary>
Public Class Verifier4_3_3
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean
        ' Only the sectPr that is a direct child of Body, the final section, is read. Section
        ' breaks held in paragraphs are ignored.
        Dim workSectionProperties = WorkDocument.Body.Elements(Of SectionProperties).FirstOrDefault()
        Dim answerSectionProperties = AnswerDocument.Body.Elements(Of SectionProperties).FirstOrDefault()

        If workSectionProperties Is Nothing Then Return False

        Dim workFootnoteProperties As FootnoteProperties = workSectionProperties.Elements(Of FootnoteProperties)().FirstOrDefault()
        Dim answerFootnoteProperties As FootnoteProperties = answerSectionProperties.Elements(Of FootnoteProperties)().FirstOrDefault()


        '脚注の番号書式が異なっていたらNG
        If workFootnoteProperties Is Nothing Then Return False

        ' The footnote number format must match the answer. A missing NumberingFormat element
        ' (the default format) matches only a missing one.
        If Not IsSameVal_OpenXmlSimpleType(workFootnoteProperties.NumberingFormat?.Val, answerFootnoteProperties.NumberingFormat?.Val, Nothing) Then Return False

        'work
        ' This counts footnote reference marks in the main document, not entries in the
        ' footnotes part. The work file needs the same number of references as the answer.
        Dim wFootnoteRefs As IEnumerable(Of FootnoteReference) = WorkDocument.Document.MainDocumentPart.RootElement.Descendants(Of FootnoteReference)

        'answer
        Dim aFootnoteRefs As IEnumerable(Of FootnoteReference) = AnswerDocument.Document.MainDocumentPart.RootElement.Descendants(Of FootnoteReference)

        '脚注の数が異なっていたらNG
        If wFootnoteRefs.Count <> aFootnoteRefs.Count Then Return False

        Return True

    End Function

End Class
