' Takes the last SectionProperties under the work body as the final section and compares it with
' the answer's last section, returning False at the first failed check. Where the section starts
' and how many paragraphs it holds are judged by revision save ids: the section's RsidR is matched
' against paragraph rsids rather than paragraph positions. The closing loop visits every other
' SectionProperties in the work body.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes when the final section starts at the right paragraph, has the expected paragraph
''' count, keeps the answer's margins, grid and orientation, and every other section stays
''' landscape.
''' </summary>
Public Class Verifier3_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workLastSectionProperties = WorkDocument.Body.Descendants(Of SectionProperties)().LastOrDefault
        If workLastSectionProperties Is Nothing Then
            Return False
        End If
        Dim workLastParagraph = WorkDocument.Body.Elements(Of Paragraph).LastOrDefault

        If workLastParagraph Is Nothing Then
            Return False
        End If

        'セクション区切りの位置を検証する
        If Not IsSameVal_OpenXmlSimpleType(workLastSectionProperties.RsidR, workLastParagraph.RsidParagraphAddition, Nothing) Then
            Return False
        End If

        'セクション区切り後の改ページがないことを検証する。
        If WorkDocument.Body.Elements(Of Paragraph).Where(Function(p) IsSameVal_OpenXmlSimpleType(p.RsidParagraphAddition, workLastSectionProperties.RsidR)).Count() = 3 Then
        Else
            Return False
        End If

        'セクション形式が維持されていることを検証する
        Dim workDocGrid = workLastSectionProperties.Descendants(Of DocGrid).FirstOrDefault
        If workDocGrid Is Nothing Then
            Return False
        End If
        Dim workPageSize = workLastSectionProperties.Elements(Of PageSize).FirstOrDefault
        If workPageSize Is Nothing Then
            Return False
        End If

        Dim answerLastSectionProperties = AnswerDocument.Body.Descendants(Of SectionProperties)().LastOrDefault
        ' The answer's last section, its DocGrid and its PageSize are used without Nothing checks,
        ' so the answer document must contain them.
        Dim answerDocGrid = answerLastSectionProperties.Descendants(Of DocGrid).FirstOrDefault
        Dim answerPageSize = answerLastSectionProperties.Elements(Of PageSize).FirstOrDefault
        Dim workPageMargin = workLastSectionProperties.Elements(Of PageMargin).FirstOrDefault
        Dim answerPageMargin = answerLastSectionProperties.Elements(Of PageMargin).FirstOrDefault

        If Not ComparePageMargin(workPageMargin, answerPageMargin, 0, 0, 0, 0) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workDocGrid.Type, answerDocGrid.Type, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workDocGrid.LinePitch, answerDocGrid.LinePitch, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workPageSize.Orient, answerPageSize.Orient, Nothing) Then
            Return False
        End If

        '対象セクション以外のセクションは横に維持されていることを検証する
        For Each workSectionProperties In WorkDocument.Body.Descendants(Of SectionProperties)()
            ' Equals skips the final section itself; a section without a PageSize is not checked,
            ' while a PageSize lacking Orient fails.
            If workSectionProperties.Equals(workLastSectionProperties) Then
                Continue For
            End If
            Dim sectionPageSize = workSectionProperties.Elements(Of PageSize).FirstOrDefault
            If sectionPageSize IsNot Nothing Then
                If sectionPageSize.Orient Is Nothing OrElse sectionPageSize.Orient.Value <> PageOrientationValues.Landscape Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function
End Class
