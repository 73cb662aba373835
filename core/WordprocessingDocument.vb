Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Pic = DocumentFormat.OpenXml.Drawing.Pictures
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports SdkDocument = DocumentFormat.OpenXml.Packaging.WordprocessingDocument

Namespace Core

    ''' <summary>
    ''' Word文書（SDKのパッケージ）を検証用に包むクラス
    ''' </summary>
    Public Class WordprocessingDocument
        Implements IDisposable

#Region "入れ子クラス"
        ''' <summary>
        ''' 段落と、その表示テキスト
        ''' </summary>
        Public Class ParagraphWrapper
            Public ReadOnly Property Source As Paragraph
            Public ReadOnly Property Text As String

            Public Sub New(document As WordprocessingDocument, paragraph As Paragraph)
                Source = paragraph
                ' The text is computed once, here, with text inside drawings, pictures and
                ' alternate content left out; later edits to the paragraph are not reflected.
                Text = GetParagraphText(paragraph, True)
            End Sub
        End Class

        ''' <summary>
        ''' 文書の設定（settings.xml）
        ''' </summary>
        Public Class SettingsWrapper
            Public ReadOnly Property Base As Settings

            Public Sub New(settings As Settings)
                Base = settings
            End Sub
        End Class
#End Region

#Region "生成と破棄"
        ''' <summary>SDKのパッケージ</summary>
        Public ReadOnly Property Document As SdkDocument

        ''' <summary>
        ''' Wraps a package that is already open, and takes it over: disposing this wrapper disposes
        ''' the package.
        ''' </summary>
        Public Sub New(document As SdkDocument)
            Me.Document = document
        End Sub

        ''' <summary>
        ''' 読み取り専用で開きます
        ''' </summary>
        Public Shared Function Open(path As String) As WordprocessingDocument
            ' False opens the package read-only, so the file on disk cannot change through this
            ' wrapper.
            Return New WordprocessingDocument(SdkDocument.Open(path, False))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Document.Dispose()
        End Sub
#End Region

#Region "部品"
        Public ReadOnly Property Body As Body
            Get
                ' Each access walks down from the package again. A missing main part or body gives
                ' a NullReferenceException.
                Return Document.MainDocumentPart.Document.Body
            End Get
        End Property

        Public ReadOnly Property Settings As SettingsWrapper
            Get
                ' A document without settings.xml still gives a wrapper, but its Base is Nothing,
                ' so callers test Base rather than the wrapper. A new wrapper is built on every
                ' access.
                Dim part = Document.MainDocumentPart.DocumentSettingsPart
                Return New SettingsWrapper(If(part Is Nothing, Nothing, part.Settings))
            End Get
        End Property

        Public ReadOnly Property NumberingDefinitionsPart As NumberingDefinitionsPart
            Get
                ' Nothing when the document has no numbering part; the next property likewise
                ' gives Nothing without a styles part.
                Return Document.MainDocumentPart.NumberingDefinitionsPart
            End Get
        End Property

        Public ReadOnly Property StyleDefinitionsPart As StyleDefinitionsPart
            Get
                Return Document.MainDocumentPart.StyleDefinitionsPart
            End Get
        End Property

        ''' <summary>サブタイトル（文書プロパティの件名）</summary>
        Public ReadOnly Property SubTitle As String
            Get
                ' Read from the package core properties; Nothing when the subject is not set.
                Return Document.PackageProperties.Subject
            End Get
        End Property

        ''' <summary>最終更新者</summary>
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return Document.PackageProperties.LastModifiedBy
            End Get
        End Property

        ''' <summary>最後のセクション（本文直下の sectPr）の余白</summary>
        Public ReadOnly Property PageMargin As PageMargin
            Get
                ' Only the sectPr directly under the body is used, which belongs to the last
                ' section; earlier section breaks inside paragraph properties are ignored. It
                ' gives Nothing when either element is missing.
                Dim sectionProperties = GetSectionProperties()
                Return If(sectionProperties Is Nothing, Nothing, sectionProperties.GetFirstChild(Of PageMargin)())
            End Get
        End Property
#End Region

#Region "段落"
        ''' <summary>
        ''' 本文のすべての段落（表やテキストボックス内を含む、文書順）
        ''' </summary>
        Public Function GetParagraphs() As IEnumerable(Of Paragraph)
            ' ToList takes a snapshot, so the result can be enumerated more than once and does not
            ' follow later changes to the body.
            Return Body.Descendants(Of Paragraph)().ToList()
        End Function

        Public ReadOnly Property Paragraphs As List(Of ParagraphWrapper)
            Get
                ' Builds new wrappers and recomputes every paragraph's text on each access, so
                ' keep the result when looping.
                Return GetParagraphs().Select(Function(p) New ParagraphWrapper(Me, p)).ToList()
            End Get
        End Property

        ''' <summary>
        ''' テキストで段落を探し、最初に見つかった段落を返します。見つからない場合は Nothing
        ''' </summary>
        ''' <param name="text">探すテキスト</param>
        ''' <param name="isLike">True: 段落のテキストが text を含む　False: 段落のテキストが text と一致する</param>
        ''' <param name="isExcludeObjectText">True: 図形やテキストボックス内の文字を段落のテキストに含めない</param>
        ''' <param name="isDeep">True: 表やテキストボックス内の段落も探す　False: 本文直下の段落だけを探す</param>
        Public Function GetParagraph(text As String, isLike As Boolean, isExcludeObjectText As Boolean, isDeep As Boolean) As Paragraph
            ' Descendants also reaches paragraphs in tables, text boxes and other nested content.
            ' Elements takes only the body's direct children, so table cells are skipped.
            Dim candidates As IEnumerable(Of Paragraph) = If(isDeep, Body.Descendants(Of Paragraph)(), Body.Elements(Of Paragraph)())
            For Each p As Paragraph In candidates
                Dim paragraphText As String = GetParagraphText(p, isExcludeObjectText)
                ' Contains is ordinal and case-sensitive, and with isLike an empty text matches
                ' the first candidate. Example: "Hello" is found in a paragraph reading "Hello
                ' world" with isLike True, but not with False.
                If If(isLike, paragraphText.Contains(text), paragraphText = text) Then
                    Return p
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' 段落の表示テキスト（w:t の連結。削除された文字とフィールドコードは含まない）
        ''' </summary>
        Private Shared Function GetParagraphText(paragraph As Paragraph, isExcludeObjectText As Boolean) As String
            ' Deleted text and field codes live in other element types than Text, so taking only
            ' Text leaves them out.
            Dim texts As IEnumerable(Of Text) = paragraph.Descendants(Of Text)()
            If isExcludeObjectText Then
                ' The nearest Paragraph ancestor must be this paragraph, which drops text from
                ' nested paragraphs such as those in a text box. The second test drops text under
                ' drawings, VML pictures and alternate content. With isExcludeObjectText False,
                ' nested text is joined in document order.
                texts = texts.Where(Function(t) t.Ancestors(Of Paragraph)().First() Is paragraph AndAlso
                                        Not t.Ancestors().Any(Function(a) TypeOf a Is Drawing OrElse TypeOf a Is Picture OrElse TypeOf a Is AlternateContent))
            End If
            Return String.Concat(texts.Select(Function(t) t.Text))
        End Function
#End Region

#Region "表・セクション・スタイル"
        Public Function GetTables() As IEnumerable(Of Table)
            ' Includes nested tables in document order, as a snapshot list.
            Return Body.Descendants(Of Table)().ToList()
        End Function

        ''' <summary>
        ''' 文書の最後のセクションの設定（本文直下の sectPr）
        ''' </summary>
        Public Function GetSectionProperties() As SectionProperties
            ' Nothing when the body has no direct sectPr.
            Return Body.Elements(Of SectionProperties)().LastOrDefault()
        End Function

        ''' <summary>
        ''' 段落または文字のスタイル名。段落にスタイルがない場合は既定の段落スタイル名、
        ''' 要素がない場合やスタイルが見つからない場合は空文字
        ''' </summary>
        Public Function GetStyleName(element As OpenXmlElement) As String
            Dim styleId As String = Nothing
            ' Paragraph is the style type used for a Paragraph element; a RunStyle element
            ' switches it to Character.
            Dim styleType As StyleValues = StyleValues.Paragraph
            ' Only a Paragraph or a RunStyle element (the w:rStyle, not the run itself) is
            ' handled. A Run or any other element gives an empty string.
            If TypeOf element Is Paragraph Then
                Dim properties = CType(element, Paragraph).ParagraphProperties
                If properties IsNot Nothing AndAlso properties.ParagraphStyleId IsNot Nothing Then
                    styleId = properties.ParagraphStyleId.Val
                End If
            ElseIf TypeOf element Is RunStyle Then
                styleId = CType(element, RunStyle).Val
                styleType = StyleValues.Character
            Else
                Return String.Empty
            End If

            ' With no style id, the default style of the chosen type (w:default true) is used;
            ' otherwise the w:styleId must match exactly. Example: a paragraph with no pStyle
            ' gives the name of the default paragraph style.
            Dim style As Style = GetStyles().FirstOrDefault(Function(s) If(styleId Is Nothing,
                s.Type IsNot Nothing AndAlso s.Type.Value = styleType AndAlso s.Default IsNot Nothing AndAlso s.Default.Value,
                s.StyleId IsNot Nothing AndAlso s.StyleId.Value = styleId))
            If style Is Nothing OrElse style.StyleName Is Nothing Then
                Return String.Empty
            End If
            Return style.StyleName.Val.Value
        End Function

        ''' <summary>
        ''' スタイル名（w:name）でスタイルを探します。見つからない場合は Nothing
        ''' </summary>
        Public Function GetStyleByName(name As String) As Style
            ' An exact match on the stored w:name; the first matching style in styles.xml wins.
            Return GetStyles().FirstOrDefault(Function(s) s.StyleName IsNot Nothing AndAlso s.StyleName.Val = name)
        End Function

        Private Function GetStyles() As IEnumerable(Of Style)
            ' A document without styles.xml gives an empty sequence. GetStyleName then returns an
            ' empty string and GetStyleByName returns Nothing.
            If StyleDefinitionsPart Is Nothing OrElse StyleDefinitionsPart.Styles Is Nothing Then
                Return Enumerable.Empty(Of Style)()
            End If
            Return StyleDefinitionsPart.Styles.Elements(Of Style)()
        End Function
#End Region

#Region "図・リンク・脚注"
        ''' <summary>
        ''' 名前（wp:docPr の name、または画像の pic:cNvPr の name）で図を探します
        ''' </summary>
        Public Function GetDrawing(name As String) As Drawing
            ' Only drawings in the body are searched, not headers or footers. The first drawing
            ' whose wp:docPr or any pic:cNvPr inside it has exactly this name is returned.
            Return Body.Descendants(Of Drawing)().FirstOrDefault(
                Function(d) d.Descendants(Of DW.DocProperties)().Any(Function(p) p.Name = name) OrElse
                            d.Descendants(Of Pic.NonVisualDrawingProperties)().Any(Function(p) p.Name = name))
        End Function

        ''' <summary>
        ''' 中の文字（テキストボックスなど）が text を含む図を探します
        ''' </summary>
        Public Function GetDrawingByText(text As String) As Drawing
            ' All w:t text inside the drawing is joined without separators, so a phrase split
            ' across text-box paragraphs can still match. An empty text matches the first drawing.
            Return Body.Descendants(Of Drawing)().FirstOrDefault(
                Function(d) String.Concat(d.Descendants(Of Text)().Select(Function(t) t.Text)).Contains(text))
        End Function

        ''' <summary>
        ''' 名前（pic:cNvPr の name、または図の wp:docPr の name）で画像を探します
        ''' </summary>
        Public Function GetPicture(name As String) As Pic.Picture
            For Each d As Drawing In Body.Descendants(Of Drawing)()
                ' When the drawing's docPr carries the name, the first picture inside it is
                ' returned even if its own cNvPr name differs. A named drawing holding no picture,
                ' such as a shape, is passed over and the search goes on.
                Dim isNamed As Boolean = d.Descendants(Of DW.DocProperties)().Any(Function(p) p.Name = name)
                For Each picture As Pic.Picture In d.Descendants(Of Pic.Picture)()
                    If isNamed OrElse picture.Descendants(Of Pic.NonVisualDrawingProperties)().Any(Function(p) p.Name = name) Then
                        Return picture
                    End If
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' 表示テキストで本文のハイパーリンクを探します
        ''' </summary>
        ''' <param name="isLike">True: text を含む　False: text と一致する</param>
        Public Function getHyperLink(text As String, isLike As Boolean) As Hyperlink
            ' Only w:hyperlink elements in the body are searched. A link built from a HYPERLINK
            ' field is not such an element and is not found.
            Return Body.Descendants(Of Hyperlink)().FirstOrDefault(
                Function(h)
                    Dim linkText As String = String.Concat(h.Descendants(Of Text)().Select(Function(t) t.Text))
                    Return If(isLike, linkText.Contains(text), linkText = text)
                End Function)
        End Function

        ''' <summary>
        ''' 文書の脚注（区切り線などの特殊な脚注を除く）
        ''' </summary>
        Public Function GetFootNotes() As List(Of Footnote)
            Dim part = Document.MainDocumentPart.FootnotesPart
            If part Is Nothing OrElse part.Footnotes Is Nothing Then
                Return New List(Of Footnote)()
            End If
            ' Separator and continuation notes carry a w:type; a note without one is a normal
            ' note, so both Nothing and Normal pass. Example: a file with a separator, a
            ' continuation separator and two user notes gives a list of two.
            Return part.Footnotes.Elements(Of Footnote)().Where(Function(n) n.Type Is Nothing OrElse n.Type.Value = FootnoteEndnoteValues.Normal).ToList()
        End Function

        ''' <summary>
        ''' 文書の文末脚注（区切り線などの特殊な文末脚注を除く）
        ''' </summary>
        Public Function GetEndNotes() As List(Of Endnote)
            Dim part = Document.MainDocumentPart.EndnotesPart
            If part Is Nothing OrElse part.Endnotes Is Nothing Then
                Return New List(Of Endnote)()
            End If
            ' The same filter as for footnotes, applied to the endnotes part.
            Return part.Endnotes.Elements(Of Endnote)().Where(Function(n) n.Type Is Nothing OrElse n.Type.Value = FootnoteEndnoteValues.Normal).ToList()
        End Function
#End Region

    End Class

End Namespace
