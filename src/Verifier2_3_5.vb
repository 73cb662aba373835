' Checks a text box that holds a picture, comparing the work document with the answer document.
' VerifyInner tries pattern B first and falls back to pattern A, so either one passing is success.
' Both patterns find the box in each document through GetDrawingByParagraphText. They then require
' the same number of paragraphs in the box, with the picture paragraph at the same position.
' Pattern B also compares the byte length of the embedded image parts, which it reaches through
' GetMainDocumentImagePart.
Imports System.Text
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_3_5
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' Searched for as a substring of each drawing's joined paragraph text, so it can span several
    ''' paragraphs of the box.
    ''' </summary>
    Private Const TargetText As String = "美味しいワインを手ごろな値段で楽しんでいただけるレストランです"
    ''' <summary>
    ''' Matched exactly against the Name of a picture's non-visual properties; pattern A uses it on
    ''' both sides, pattern B only on the answer side.
    ''' </summary>
    Private Const PictureName As String = "フィットチーネ_bp.jpg"

    ''' <summary>
    ''' 分析処理
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' Pattern B adds an image length check on top of the layout checks; when it fails, pattern
        ' A reruns the layout checks alone, so the result is True if either pattern accepts the
        ' work document.
        If IsVerifyInnerPattern_B(TargetText) = False Then
            If IsVerifyInnerPattern_A(TargetText) = False Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' 分析処理
    ''' </summary>
    ''' <returns></returns>
    Private Function IsVerifyInnerPattern_A(sTargetText As String) As Boolean

        '対象のドローヰングオブジェクトを取得する。
        Dim drawing As Drawing = GetDrawingByParagraphText(WorkDocument, sTargetText)
        ' Each lookup returns the first drawing whose paragraph text contains the string, or
        ' Nothing; the answer drawing is used below without a null check, so the answer document
        ' is expected to contain the box.
        Dim drawingAnswer As Drawing = GetDrawingByParagraphText(AnswerDocument, TargetText)
        'ボックス内の段落を比較する。
        Dim textBoxContent As TextBoxContent = drawing?.Descendants(Of TextBoxContent)().FirstOrDefault
        ' A missing drawing and a drawing without a text box both leave this Nothing through the
        ' null-conditional, and either case fails the pattern.
        If textBoxContent Is Nothing Then
            Return False
        End If
        Dim textBoxContentAnswer As TextBoxContent = drawingAnswer.Descendants(Of TextBoxContent)().FirstOrDefault
        ' Descendants finds the first paragraph at any depth inside the box that holds a picture
        ' named PictureName.
        Dim paraPicture = textBoxContent.Descendants(Of Paragraph)().FirstOrDefault(Function(p)
                                                                                        Dim pic = p.Descendants(Of NonVisualDrawingProperties).FirstOrDefault(Function(n) n.Name.Value.Equals(PictureName))
                                                                                        Return pic IsNot Nothing
                                                                                    End Function)
        If paraPicture Is Nothing Then Return False
        Dim paraPictureAnswer = textBoxContentAnswer.Descendants(Of Paragraph)().FirstOrDefault(Function(p)
                                                                                                    Dim pic = p.Descendants(Of NonVisualDrawingProperties).FirstOrDefault(Function(n) n.Name.Value.Equals(PictureName))
                                                                                                    Return pic IsNot Nothing
                                                                                                End Function)
        ' The two boxes must hold the same number of direct child paragraphs; for example, an
        ' extra empty paragraph above the picture makes it 4 against 3 and fails here.
        If textBoxContent.Elements(Of Paragraph)().Count() <> textBoxContentAnswer.Elements(Of Paragraph)().Count Then Return False
        ' Positions are counted among direct child paragraphs, e.g. 2 when the picture sits in the
        ' third paragraph; both sides must give the same index.
        If textBoxContent.Elements(Of Paragraph).IndexOf(paraPicture) <> textBoxContentAnswer.Elements(Of Paragraph)().IndexOf(paraPictureAnswer) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' 分析処理
    ''' </summary>
    ''' <returns></returns>
    Private Function IsVerifyInnerPattern_B(sTargetText As String) As Boolean

        '対象のドローヰングオブジェクトを取得する。
        Dim drawing As Drawing = GetDrawingByParagraphText(WorkDocument, TargetText)
        Dim drawingAnswer As Drawing = GetDrawingByParagraphText(AnswerDocument, TargetText)

        'ボックス内の段落を比較する。
        Dim textBoxContent As TextBoxContent = drawing?.Descendants(Of TextBoxContent)().FirstOrDefault
        If textBoxContent Is Nothing Then
            Return False
        End If
        Dim textBoxContentAnswer As TextBoxContent = drawingAnswer.Descendants(Of TextBoxContent)().FirstOrDefault
        Dim paraPicture = textBoxContent.Descendants(Of Paragraph)().FirstOrDefault(Function(p)
                                                                                        ' In the work document the picture is matched by the
                                                                                        ' name "図 1", while the answer side below is still
                                                                                        ' matched by PictureName.
                                                                                        Dim pic = p.Descendants(Of NonVisualDrawingProperties).FirstOrDefault(Function(n) n.Name.Value.Equals("図 1"))
                                                                                        Return pic IsNot Nothing
                                                                                    End Function)
        If paraPicture Is Nothing Then Return False
        Dim paraPictureAnswer = textBoxContentAnswer.Descendants(Of Paragraph)().FirstOrDefault(Function(p)
                                                                                                    Dim pic = p.Descendants(Of NonVisualDrawingProperties).FirstOrDefault(Function(n) n.Name.Value.Equals(PictureName))
                                                                                                    Return pic IsNot Nothing
                                                                                                End Function)
        If textBoxContent.Elements(Of Paragraph)().Count() <> textBoxContentAnswer.Elements(Of Paragraph)().Count Then Return False
        If textBoxContent.Elements(Of Paragraph).IndexOf(paraPicture) <> textBoxContentAnswer.Elements(Of Paragraph)().IndexOf(paraPictureAnswer) Then Return False

        '図参照
        Dim blip As DocumentFormat.OpenXml.Drawing.Pictures.BlipFill = drawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.BlipFill).LastOrDefault
        Dim blipAnswer As DocumentFormat.OpenXml.Drawing.Pictures.BlipFill = drawingAnswer.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.BlipFill).LastOrDefault

        '図情報
        Dim imagePart As System.IO.Packaging.ZipPackagePart = GetMainDocumentImagePart(WorkDocument.Document.MainDocumentPart, blip.Blip.Embed)
        Dim imagePartAnswer As System.IO.Packaging.ZipPackagePart = GetMainDocumentImagePart(AnswerDocument.Document.MainDocumentPart, blipAnswer.Blip.Embed)
        ' Only stream lengths are compared, so the image bytes themselves are not checked and
        ' equal sizes are enough to pass.
        If imagePart.GetStream().Length <> imagePartAnswer.GetStream().Length Then Return False

        Return True
    End Function

    ''' <summary>
    ''' 段落文字で段落情報を取得する
    ''' </summary>
    ''' <param name="document"></param>
    ''' <param name="text"></param>
    ''' <returns></returns>
    Public Function GetDrawingByParagraphText(document As Zalrovan.Mos.Mos2019.Core.WordprocessingDocument, text As String) As Drawing
        ' A Nothing search text yields Nothing, which callers treat as failure through their null
        ' checks.
        If (text Is Nothing) Then
            Return Nothing
        End If

        ' Drawings come in document order, so when several contain the text the first one wins.
        Dim drawingList = document.Document.MainDocumentPart.Document.Descendants(Of Drawing)()
        Dim target As Drawing = Nothing

        '図形
        For Each drawing As Drawing In drawingList
            ' Paragraph texts are appended with no separator, so text split over two paragraphs,
            ' such as "美味しいワイン" followed by "を手ごろな値段で…", still matches as one string.
            Dim sb As StringBuilder = New StringBuilder

            '段落
            For Each para In drawing.Descendants(Of Paragraph)
                sb.Append(para.InnerText)
            Next

            '一致した段落を返却対象
            If (sb.ToString().Contains(text)) Then
                Return drawing
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' ドキュメントパートを取得する。
    ''' </summary>
    ''' <param name="pMainDocumentPart"></param>
    ''' <param name="TargetRelationshipId"></param>
    ''' <returns></returns>
    Private Function GetMainDocumentImagePart(pMainDocumentPart As MainDocumentPart, TargetRelationshipId As String) As System.IO.Packaging.ZipPackagePart
        '関連付けられたドキュメントパートから作成している。
        For Each ipp In pMainDocumentPart.Parts
            ' Ordinal, case-sensitive comparison of the relationship id against each related part
            ' of the main document part.
            If String.Equals(TargetRelationshipId, ipp.RelationshipId) Then
                ' Assigning OpenXmlPart to ImagePart is an implicit narrowing conversion; it
                ' compiles only with Option Strict Off and throws if the related part is another
                ' type.
                Dim ip As ImagePart = ipp.OpenXmlPart
                ' The package part is read through a non-public instance property; if reflection
                ' finds no such property, the loop moves on.
                Dim pi As System.Reflection.PropertyInfo = ip.GetType().GetProperty("PackagePart", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
                If Not pi Is Nothing Then
                    ' Open XML SDK 3 wraps the package part; its Part is the ZipPackagePart.
                    Dim pc As Object = pi.GetValue(ip).Part
                    If Not pc Is Nothing AndAlso TypeOf pc Is System.IO.Packaging.ZipPackagePart Then
                        Return CType(pc, System.IO.Packaging.ZipPackagePart)
                    End If
                End If
            End If
        Next
        ' Reached when no relationship matches the id or the package part is not a ZipPackagePart.
        Return Nothing
    End Function
End Class
