' Compares the footers of a work Word document with those of an answer document. VerifyInner
' requires both to have the same number of footer parts, then pairs them by position and passes
' each pair to IsSamefooter. IsSamefooter takes the first block content control in each footer,
' and IsSameSdtBlock checks its alias, placeholder and data binding. It then finds the paragraph
' that holds TargetParagraphText, compares its style (looked up through GetStyleByParagraph) and
' hands its paragraph properties to IsSameParagraphProperties. Every step returns False at the
' first difference it finds, and VerifyInnerMistake is a separate check on header parts.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier3_1_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Matched against each whole Text node with Equals, so a paragraph whose text is split over
    ''' several runs, or has extra characters in the same node, is not found.
    ''' </summary>
    Private Const TargetParagraphText = "ハンドメイド教室「セーターの編み方」"

    ''' <summary>
    ''' Always True for this verifier; the base class decides what the flag changes.
    ''' </summary>
    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Example: with two work footers and one answer footer the counts differ and this returns
    ''' False at once; with no footers on either side the loop never runs and the result is True.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        '・ ファイル内のすべてのフッター内にあるコンテンツコントロールを削除する。
        '・ フッターは 1 つだけである。

        'ワークのフッター（複数）
        Dim workfooterParts = WorkDocument.Document.MainDocumentPart.FooterParts
        '答えのフッター（複数）
        Dim answerfooterParts = AnswerDocument.Document.MainDocumentPart.FooterParts
        '既存のフッター（複数）の数が一致するか
        If workfooterParts.Count <> answerfooterParts.Count Then
            Return False
        Else
            'すべてのフッターにおいて
            For index = 0 To workfooterParts.Count - 1
                'i番目のフッター
                Dim workfooterPart = workfooterParts(index)
                ' Footers are paired by index, so the result depends on both documents listing
                ' their footer parts in the same order.
                Dim answerfooterPart = answerfooterParts(index)
                'i番目の既存のフッターと答えのフッターが異なる場合
                If Not IsSamefooter(workfooterPart, answerfooterPart) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the work document's main part has no header parts; a single header
    ''' part gives False.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        'フッター上のコンテンツコントロールを削除
        If WorkDocument.Document.MainDocumentPart.HeaderParts.Count <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' A footer part loaded on one side only fails, and two unloaded parts pass. Otherwise the work
    ''' footer must have no paragraph as a direct child, so its text has to sit inside a block
    ''' content control.
    ''' </summary>
    Private Function IsSamefooter(workfooterPart As DocumentFormat.OpenXml.Packaging.FooterPart, answerfooterPart As DocumentFormat.OpenXml.Packaging.FooterPart) As Boolean
        'コントロールしたFooterオブジェクトとコントロールしていないFooterオブジェクトがある場合
        If (workfooterPart.Footer Is Nothing) Xor (answerfooterPart.Footer Is Nothing) Then
            'ラウンドトリップ不備
            Return False
        ElseIf answerfooterPart.Footer Is Nothing AndAlso answerfooterPart.Footer Is Nothing Then
            'フッターが両方ない場合
            Return True
        Else
            '段落が存在する
            Dim paragraph = workfooterPart.Footer.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().FirstOrDefault()
            If paragraph IsNot Nothing Then
                'ラウンドトリップ不備
                Return False
            Else
                'コンテンツコントロールが存在する
                Dim workSdtBlock = workfooterPart.Footer.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.SdtBlock)().FirstOrDefault()
                Dim answerSdtBlock = answerfooterPart.Footer.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.SdtBlock)().FirstOrDefault()
                ' Count() on an element counts its direct children, for example sdtPr plus
                ' sdtContent gives 2, so controls with different child counts fail before any
                ' deeper comparison.
                If workSdtBlock.Count() <> answerSdtBlock.Count() Then
                    'コンテンツコントロールの数が異なる
                    Return False
                ElseIf Not IsSameSdtBlock(workSdtBlock, answerSdtBlock) Then
                    'コンテンツコントロールが異なる
                    Return False
                Else
                    Return True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Missing properties on both sides pass without looking at the content. Otherwise the checks
    ''' run in a fixed order: no run properties on the work side, matching aliases, a work
    ''' placeholder, a work data binding with the same XPath, and then the style and properties of
    ''' the target paragraph.
    ''' </summary>
    Private Function IsSameSdtBlock(workSdtBlock As DocumentFormat.OpenXml.Wordprocessing.SdtBlock, answerSdtBlock As DocumentFormat.OpenXml.Wordprocessing.SdtBlock) As Boolean
        'コンテンツコントロール属性を変数に格納
        Dim workSdtProperties As DocumentFormat.OpenXml.Wordprocessing.SdtProperties = workSdtBlock.SdtProperties
        Dim answerSdtProperties As DocumentFormat.OpenXml.Wordprocessing.SdtProperties = answerSdtBlock.SdtProperties
        'コンテンツコントロールの属性の存在有無が両者異なる場合
        If (workSdtProperties Is Nothing) Xor (answerSdtProperties Is Nothing) Then
            'コンテンツコントロールの存在結果が異なる
            Return False
        ElseIf workSdtProperties Is Nothing AndAlso answerSdtProperties Is Nothing Then
            'both not created sdtblocks -> return True;
            Return True
        Else
            'ランプロパティが存在する
            Dim runpro = workSdtProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.RunProperties)().FirstOrDefault()
            If runpro IsNot Nothing Then
                ' Run properties in the work control fail the check whatever the answer control
                ' holds.
                Return False
            End If
            'プロパティのSdtAlias取得
            Dim workSdtAlias = workSdtProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SdtAlias)().FirstOrDefault()
            ' An alias that exists on only one side fails, both present are compared by Val, and
            ' both absent passes.
            Dim answerSdtAlias = answerSdtProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SdtAlias)().FirstOrDefault()
            '一方のプロパティのSdtAliasがnothingのとき
            If (workSdtAlias Is Nothing) Xor (answerSdtAlias Is Nothing) Then
                'プロパティのタグが違う
                Return False
            ElseIf Not workSdtAlias Is Nothing AndAlso Not answerSdtAlias Is Nothing Then
                'プロパティのタグが同じでない
                If Not IsSameVal_OpenXmlSimpleType(workSdtAlias.Val, answerSdtAlias.Val, Nothing) Then
                    Return False
                End If
            End If
            'プロパティのSdtPlaceholder取得
            Dim workSdtPlaceholder = workSdtProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SdtPlaceholder)().FirstOrDefault()
            'プレースホルダーの有無が異なる
            If workSdtPlaceholder Is Nothing Then
                'プレースフォルダーがない
                Return False
            Else
                'プロパティのDataBinding取得
                Dim workDataBinding = workSdtProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.DataBinding)().FirstOrDefault()
                ' Only the work side must have a data binding; its XPath is then compared with the
                ' answer's.
                Dim answerDataBinding = answerSdtProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.DataBinding)().FirstOrDefault()
                'コンテンツコントロール内の要素の存在有無が異なる
                If workDataBinding Is Nothing Then
                    Return False
                ElseIf Not IsSameVal_OpenXmlSimpleType(workDataBinding.XPath, answerDataBinding.XPath, Nothing) Then
                    Return False
                Else
                    'コンテンツコントロールの中身の段落に含まれる文字列の取得
                    Dim workSdtContent = workSdtBlock.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SdtContentBlock)().FirstOrDefault()
                    Dim answerSdtContent = answerSdtBlock.Elements(Of DocumentFormat.OpenXml.Wordprocessing.SdtContentBlock)().FirstOrDefault()
                    ' Looks only at direct child paragraphs of the control content and keeps the
                    ' first one that has a Text node equal to the constant.
                    Dim workParagraph = workSdtContent.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)() _
                        .FirstOrDefault(
                            Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)() _
                                            .Where(Function(u) u.Text.Equals(TargetParagraphText)).Count() > 0
                    )
                    '対象段落
                    Dim answerParagraph = answerSdtContent.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)() _
                        .FirstOrDefault(
                            Function(t) t.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)() _
                                            .Where(Function(u) u.Text.Equals(TargetParagraphText)).Count() > 0
                    )
                    '段落に設定されているスタイルの型を取得
                    Dim workStyle = GetStyleByParagraph(WorkDocument, workParagraph)
                    'スタイルが設定されていない場合
                    If workStyle Is Nothing Then
                        ' Nothing comes back when no paragraph holds the target text, when it
                        ' has no style id, or when no style's StyleId matches it.
                        Return False
                    Else
                        '段落に設定されているスタイルの型を取得
                        Dim answerStyle = GetStyleByParagraph(AnswerDocument, answerParagraph)
                        '段落に同じスタイルの型が設定されていない場合
                        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
                            ' Compares the display names of the two resolved styles, not their
                            ' ids.
                            Return False
                        Else
                            'ワークの段落のパラグラフプロパティの取得
                            Dim workParagraphProperties = workParagraph.ParagraphProperties
                            Dim answerParagraphProperties = answerParagraph.ParagraphProperties
                            ' A target paragraph without properties cannot carry a style id, so
                            ' this branch also fails the check.
                            If workParagraphProperties Is Nothing Then
                                Return False
                            ElseIf Not IsSameParagraphProperties(workParagraphProperties, answerParagraphProperties) Then
                                Return False
                            Else
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks only three things: the paragraph style id, the justification and the colour of the
    ''' paragraph mark. Each one passes when absent on both sides, fails when present on only one,
    ''' and is compared by value when present on both. Other properties are never read.
    ''' </summary>
    Private Function IsSameParagraphProperties(workParagraphProperties As DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties, answerParagraphProperties As DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties) As Boolean
        '何もしていない段落しか存在しない場合
        If (workParagraphProperties Is Nothing) Xor (answerParagraphProperties Is Nothing) Then
            Return False
        ElseIf workParagraphProperties Is Nothing AndAlso answerParagraphProperties Is Nothing Then
            Return True
        Else
            'ワークのパラグラフスタイル
            Dim workStyleId = workParagraphProperties.ParagraphStyleId
            Dim answerStyleId = answerParagraphProperties.ParagraphStyleId
            'パラグラフスタイルがない場合
            If (workStyleId Is Nothing) Xor (answerStyleId Is Nothing) Then
                Return False
            ElseIf Not workStyleId Is Nothing AndAlso Not answerStyleId Is Nothing Then
                ' This repeats the id check at the property level, so both the id and the resolved
                ' style name must agree.
                If Not IsSameVal_OpenXmlSimpleType(workStyleId.Val, answerStyleId.Val, Nothing) Then
                    Return False
                End If
            End If
            '揃え位置（文字単位)
            Dim workJustification = workParagraphProperties.Justification
            Dim answerJustification = answerParagraphProperties.Justification
            '「揃え位置（文字単位)」が存在しない場合
            If (workJustification Is Nothing) Xor (answerJustification Is Nothing) Then
                Return False
            ElseIf Not workJustification Is Nothing AndAlso Not answerJustification Is Nothing Then
                If Not IsSameVal_OpenXmlSimpleType(workJustification.Val, answerJustification.Val, Nothing) Then
                    Return False
                End If
            End If
            ' These properties format the paragraph mark. Only their Color child is read, so a
            ' difference such as bold on the mark alone does not fail the check.
            Dim workMarkRunProperties = workParagraphProperties.ParagraphMarkRunProperties
            Dim answerMarkRunProperties = answerParagraphProperties.ParagraphMarkRunProperties
            'マーク書式プロパティ集が存在する
            If (workMarkRunProperties Is Nothing) Xor (answerMarkRunProperties Is Nothing) Then
                Return False
            ElseIf Not workMarkRunProperties Is Nothing AndAlso Not answerMarkRunProperties Is Nothing Then
                '「色」要素が存在する場合
                Dim workColor = workMarkRunProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Color)().FirstOrDefault()
                Dim answerColor = answerMarkRunProperties.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Color)().FirstOrDefault()
                If (workColor Is Nothing) Xor (answerColor Is Nothing) Then
                    Return False
                ElseIf Not workColor Is Nothing AndAlso Not answerColor Is Nothing Then
                    '「色」のval属性が異なる
                    If Not IsSameVal_OpenXmlSimpleType(workColor.Val, answerColor.Val, Nothing) Then
                        Return False
                    ElseIf Not IsSameVal_OpenXmlSimpleType(workColor.ThemeColor, answerColor.ThemeColor, Nothing) Then
                        Return False
                    End If
                End If
            End If
            ' Reached only when all three checked properties agree.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the first style whose StyleId equals the paragraph's ParagraphStyleId. Returns
    ''' Nothing when the styles part has no Styles element, when there is no paragraph, when the
    ''' paragraph has no properties or no style id, or when no style matches.
    ''' </summary>
    Public Function GetStyleByParagraph(document As WordprocessingDocument, paragraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph) As DocumentFormat.OpenXml.Wordprocessing.Style
        Dim styles = document.StyleDefinitionsPart.Styles
        If styles Is Nothing Then
            Return Nothing
        Else
            ' The null-conditional operators let a missing paragraph or missing properties fall
            ' through to the Nothing return below.
            Dim paragraphProp = paragraph?.ParagraphProperties
            If paragraphProp?.ParagraphStyleId Is Nothing Then
                Return Nothing
            Else
                ' Searches the whole Styles tree and returns the first style in document order
                ' whose StyleId equals the paragraph's style id.
                Return styles.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Style)() _
                        .Where(Function(c) c.StyleId.Value = paragraphProp.ParagraphStyleId.Val.Value) _
                        .FirstOrDefault()
            End If
        End If
    End Function
End Class
