' Checks that the work paragraph holding the target text starts a section that begins on a new
' page. The paragraph just before the target holds the section properties that end the previous
' section. The break type is read from the properties that close the following section.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier4_1_2
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const TargetText As String = "＊＊＊ 参加確認書 ＊＊＊"

  Protected Overrides Function VerifyInner() As Boolean

    Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
    If workParagraph Is Nothing Then Return False

    Dim workTargetParagraphIndex As Integer = WorkDocument.Body.Elements(Of Paragraph).IndexOf(workParagraph)
    Dim workPreviousParagraph As Paragraph = WorkDocument.Body.Elements(Of Paragraph)()(workTargetParagraphIndex - 1)
    Dim workSectionProperties As SectionProperties = workPreviousParagraph.Descendants(Of SectionProperties).FirstOrDefault()
    If workSectionProperties Is Nothing Then Return False

    ' A match shares the found properties' RsidR or RsidSect value but is a different element. The
    ' last match wins, and when there is none the body's last section properties are used.
    Dim workClosingSectionProperties As SectionProperties = WorkDocument.Body.Descendants(Of SectionProperties).Where(Function(s) (s.RsidSect.Value = workSectionProperties.RsidR.Value OrElse s.RsidSect.Value = workSectionProperties.RsidSect.Value) AndAlso Not s.Equals(workSectionProperties)).LastOrDefault()
    If workClosingSectionProperties Is Nothing Then
      workClosingSectionProperties = WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault()
    End If

    Dim workSectionType As SectionType = workClosingSectionProperties.Elements(Of SectionType).FirstOrDefault()
    ' A missing section type passes, and only an explicit value other than next page fails.
    If Not workSectionType Is Nothing AndAlso Not workSectionType.Val.Value = SectionMarkValues.NextPage Then Return False

    Return True
  End Function

End Class
