' Compares the page margins in the section properties of the work and answer documents. All seven
' margin values must match: top, bottom, left, right, header, footer and gutter.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSectionProperties = Me.WorkDocument.GetSectionProperties()
        Dim answerSectionProperties = Me.AnswerDocument.GetSectionProperties()

        If workSectionProperties Is Nothing Then Return False

        ' Only the first PageMargin element is examined.
        Dim workPageMargin = workSectionProperties.Elements(Of PageMargin)().FirstOrDefault()
        Dim answerPageMargin = answerSectionProperties.Elements(Of PageMargin)().FirstOrDefault()

        If workPageMargin Is Nothing Then Return False

        ' OOXML stores these values in twentieths of a point, so 1440 is one inch; each value must
        ' equal the answer's exactly.
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Top, answerPageMargin.Top, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Bottom, answerPageMargin.Bottom, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Left, answerPageMargin.Left, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Right, answerPageMargin.Right, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Header, answerPageMargin.Header, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Footer, answerPageMargin.Footer, Nothing) Then Return False
        ' The gutter is compared as well, so a correct page size with extra binding space still
        ' fails.
        If Not IsSameVal_OpenXmlSimpleType(workPageMargin.Gutter, answerPageMargin.Gutter, Nothing) Then Return False

        Return True
    End Function

End Class
