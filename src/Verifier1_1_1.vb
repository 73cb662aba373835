' Checks that the work document holds exactly one SmartArt diagram whose text and fill colours
' match the answer document. VerifyInner reads the single persisted-layout part of each document,
' pairs the shapes in their shape trees by position, and compares each pair's paragraph texts in
' order. Only after every text matches does it call IsSameSmartArtColor. That method requires
' exactly one colours part in the work document and compares the colour-transform category type.
' It then passes the "node0" and "node1" style labels to IsSameSchemeColors, which reduces each
' fill colour list to its distinct scheme colour values through PickSchemeColorValues.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

' I-1-1　図(SmartArt)の挿入
Public Class Verifier1_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const smartArtTitle As String = "簿記の五大要素"

    ''' <summary>
    ''' Returns True only when the layout part count, the shape count, every per-shape paragraph
    ''' count and every paragraph text agree, and the colour check passes. The answer document must
    ''' contain these parts, because its lookups are used without a null check.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '------------------------------------------------------------------------------------------------------------------
        ' SmartArtを1つだけ取得する
        '------------------------------------------------------------------------------------------------------------------
        If WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count() <> 1 Then
            Return False
        End If
        Dim workDocumentSmartArtPart As DiagramPersistLayoutPart = WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim answerDocumentSmartArtPart As DiagramPersistLayoutPart = AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        '------------------------------------------------------------------------------------------------------------------
        ' SmartArtの中に含まれるParagraphの内容が全て同じであることを保証する
        '------------------------------------------------------------------------------------------------------------------
        If workDocumentSmartArtPart Is Nothing Then
            Return False
        End If
        ' Only the first shape tree directly under the root element is compared.
        Dim workShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = workDocumentSmartArtPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerShapeTree As DocumentFormat.OpenXml.Office.Drawing.ShapeTree = answerDocumentSmartArtPart.RootElement.Elements(Of DocumentFormat.OpenXml.Office.Drawing.ShapeTree)().FirstOrDefault()

        Dim workShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = workShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()
        Dim answerShapes As IEnumerable(Of DocumentFormat.OpenXml.Office.Drawing.Shape) = answerShapeTree.Elements(Of DocumentFormat.OpenXml.Office.Drawing.Shape)()

        Dim workShapeCount As Integer = workShapes.Count()
        Dim answerShapeCount As Integer = answerShapes.Count()
        ' Shapes are paired by position, so the same shapes placed in a different order fail the
        ' text comparison below.
        If workShapeCount <> answerShapeCount Then
            Return False
        End If

        For index As Integer = 0 To answerShapeCount - 1
            ' Descendants collects text paragraphs at any depth inside the shape, in document
            ' order, so nested text bodies are counted and compared too.
            Dim workParagraphs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = workShapes(index).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
            Dim answerParagraphs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = answerShapes(index).Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()

            Dim workParagraphCount As Integer = workParagraphs.Count()
            Dim answerParagraphCount As Integer = answerParagraphs.Count()
            If workParagraphCount <> answerParagraphCount Then
                Return False
            End If

            For j As Integer = 0 To workParagraphCount - 1
                Dim workInnerText As String = workParagraphs(j).InnerText
                Dim answerInnerText As String = answerParagraphs(j).InnerText
                ' String.Equals is ordinal and case-sensitive, so a trailing space or a full-width
                ' versus half-width character in the work text makes it fail.
                If Not workInnerText.Equals(answerInnerText) Then
                    Return False
                End If
            Next
        Next

        ' Colour is checked only after all the text has matched.
        If Not Me.IsSameSmartArtColor() Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameSmartArtColor() As Boolean
        '------------------------------------------------------------------------------------------------------------------
        ' SmartArtの色が「作成者」の「カラー パレット 1」であることを保証する
        '------------------------------------------------------------------------------------------------------------------
        If WorkDocument.Document.MainDocumentPart.DiagramColorsParts.Count() <> 1 Then
            Return False
        End If
        Dim workColorPart As DiagramColorsPart = WorkDocument.Document.MainDocumentPart.DiagramColorsParts.FirstOrDefault()
        Dim answerColorPart As DiagramColorsPart = AnswerDocument.Document.MainDocumentPart.DiagramColorsParts.FirstOrDefault()
        If workColorPart Is Nothing Then
            Return False
        End If
        ' The first category found at any depth in the colours definition is the one compared.
        Dim workColorTransform As ColorTransformCategory = workColorPart.RootElement.Descendants(Of ColorTransformCategory)().FirstOrDefault()
        If workColorTransform Is Nothing Then
            Return False
        End If
        Dim answerColorTransform As ColorTransformCategory = answerColorPart.RootElement.Descendants(Of ColorTransformCategory)().FirstOrDefault()

        If Not Me.IsSameVal_OpenXmlSimpleType(workColorTransform.Type, answerColorTransform.Type, Nothing) Then
            Return False
        End If

        ' Only the style labels named node0 and node1 are compared, so any other labels in the
        ' colours definition may differ without failing.
        If Not IsSameSchemeColors(workColorPart, answerColorPart, "node0") Then
            Return False
        End If

        If Not IsSameSchemeColors(workColorPart, answerColorPart, "node1") Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Takes the first style label with the given name in each part and compares the scheme colours
    ''' of its fill colour list as sets. Both parts must contain a label with this name, because the
    ''' lookup result is used directly.
    ''' </summary>
    Private Function IsSameSchemeColors(ByVal workPart As DiagramColorsPart, ByVal answerPart As DiagramColorsPart, ByVal name As String) As Boolean
        Dim workStyleLabel As ColorTransformStyleLabel = workPart.RootElement.Descendants(Of ColorTransformStyleLabel).Where(Function(sl) name.Equals(sl.Name)).FirstOrDefault()
        Dim answerStyleLabel As ColorTransformStyleLabel = answerPart.RootElement.Descendants(Of ColorTransformStyleLabel).Where(Function(sl) name.Equals(sl.Name)).FirstOrDefault()
        Dim workFillColorList As FillColorList = workStyleLabel.Elements(Of FillColorList)().FirstOrDefault()
        Dim answerFillColorList As FillColorList = answerStyleLabel.Elements(Of FillColorList)().FirstOrDefault()

        If workFillColorList Is Nothing OrElse answerFillColorList Is Nothing Then
            Return False
        End If


        ' Count here counts the child elements of the fill list, so the raw number of colour
        ' entries must match even though duplicates are collapsed afterwards.
        If workFillColorList.Count() <> answerFillColorList.Count() Then
            Return False
        End If

        Dim workSchClrValues As List(Of SchemeColorValues) = Me.PickSchemeColorValues(workFillColorList)
        Dim answerSchClrValues As List(Of SchemeColorValues) = Me.PickSchemeColorValues(answerFillColorList)

        ' The distinct counts must match, and each work value must appear in the answer list, so
        ' order is ignored. For example, work [accent1, accent2] against answer [accent2, accent1]
        ' passes.
        If workSchClrValues.Count() <> answerSchClrValues.Count() Then
            Return False
        End If
        For Each value As SchemeColorValues In workSchClrValues
            If Not answerSchClrValues.Contains(value) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds an ordered, duplicate-free list from the Val of each direct SchemeColor child. For
    ''' example, accent1, accent1, accent2 yields [accent1, accent2].
    ''' </summary>
    Private Function PickSchemeColorValues(ByVal fillColorList As FillColorList) As List(Of SchemeColorValues)
        Dim schemeColorValuesList As New List(Of SchemeColorValues)()
        Dim schemeColorList As List(Of SchemeColor) = fillColorList.Elements(Of SchemeColor).ToList()

        Dim action As Action(Of SchemeColor) = Sub(sc)
                                                   If Not schemeColorValuesList.Contains(CType(sc.Val, SchemeColorValues)) Then
                                                       schemeColorValuesList.Add(CType(sc.Val, SchemeColorValues))
                                                   End If
                                               End Sub
        schemeColorList.ForEach(action)
        Return schemeColorValuesList
    End Function

End Class
