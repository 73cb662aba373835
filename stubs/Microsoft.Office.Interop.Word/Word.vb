' Stand-in for the Word host's automation library (Microsoft.Office.Interop.Word): Word is a host
' and is not rebuilt. Only the members that Verifier2_4_2 calls are here. The file is read with the
' Open XML SDK (Word opens Open XML content whatever the file's extension); a binary .doc can't be
' read, which is this stand-in's limit.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Word アプリケーション
''' </summary>
Public Class Application

    ''' <summary>開いた文書</summary>
    Public ReadOnly Property Documents As New Documents()

    ''' <summary>最後に開いた文書の選択範囲</summary>
    Public ReadOnly Property Selection As Selection
        Get
            If Documents.Active Is Nothing Then
                Throw New InvalidOperationException("文書が開かれていません。")
            End If
            Return Documents.Active.Selection
        End Get
    End Property

    ''' <summary>
    ''' Word を終了します。文書は開いたときに読み終えているので、代役では何もしません。
    ''' </summary>
    Public Sub Quit()
    End Sub

End Class

''' <summary>
''' 開いた文書の集まり
''' </summary>
Public Class Documents

    ''' <summary>最後に開いた文書</summary>
    Friend Property Active As Document

    ''' <summary>
    ''' 文書を開きます。
    ''' </summary>
    Public Function Open(FileName As Object) As Document
        Active = New Document(CStr(FileName))
        Return Active
    End Function

End Class

''' <summary>
''' 文書。本文（メインストーリー）の文字と、文字ごとの太字・斜体・下線を持ちます。
''' </summary>
Public Class Document

#Region "本文"
    ''' <summary>本文の文字。段落の終わりは vbCr（Word の文字位置と同じく 0 から数えます）</summary>
    Friend ReadOnly Text As String
    ''' <summary>文字ごとの {太字, 斜体, 下線}（Word が返す値）</summary>
    Friend ReadOnly Formats As New List(Of Integer())
    ''' <summary>選択範囲</summary>
    Friend ReadOnly Selection As Selection
#End Region

    ''' <summary>Word の WdUnderline の値（w:u の val から）</summary>
    Private Shared ReadOnly UnderlineValues As New Dictionary(Of String, Integer) From {
        {"single", 1}, {"words", 2}, {"double", 3}, {"dotted", 4}, {"thick", 6}, {"dash", 7},
        {"dotDash", 9}, {"dotDotDash", 10}, {"wave", 11}, {"dottedHeavy", 20}, {"dashedHeavy", 23},
        {"dashDotHeavy", 25}, {"dashDotDotHeavy", 26}, {"wavyHeavy", 27}, {"dashLong", 39},
        {"wavyDouble", 43}, {"dashLongHeavy", 55}
    }

    ''' <summary>
    ''' 文書を読み取り専用で開いて本文を読み、閉じます。
    ''' </summary>
    Friend Sub New(fileName As String)
        Dim builder As New System.Text.StringBuilder()
        Using package As WordprocessingDocument = WordprocessingDocument.Open(fileName, False)
            Dim styles As W.Styles = package.MainDocumentPart.StyleDefinitionsPart?.Styles
            ' テキストボックスの中は別のストーリーなので含めません
            For Each paragraph In package.MainDocumentPart.Document.Body.Descendants(Of W.Paragraph)().
                Where(Function(p) Not p.Ancestors(Of W.TextBoxContent)().Any())
                For Each run In paragraph.Descendants(Of W.Run)().Where(Function(r) r.Ancestors(Of W.Paragraph)().First() Is paragraph)
                    Dim format As Integer() = GetFormat(run, paragraph, styles)
                    ' Only w:t text is read here. Word counts tabs, breaks, symbols and the
                    ' end-of-cell marks in tables as characters, but this stub adds nothing for
                    ' them, so positions after them differ from Word's.
                    For Each runText In run.Elements(Of W.Text)()
                        builder.Append(runText.Text)
                        Formats.AddRange(Enumerable.Repeat(format, runText.Text.Length))
                    Next
                Next
                builder.Append(vbCr)
                ' The paragraph mark always gets no bold, italic or underline in this stub, while
                ' Word gives the mark its own formatting from the paragraph. A range that takes in
                ' the mark can therefore read differently from Word.
                Formats.Add({0, 0, 0})
            Next
        End Using
        Text = builder.ToString()
        Selection = New Selection(Me)
    End Sub

    ''' <summary>
    ''' 文書を閉じます。文書は開いたときに読み終えて閉じているので、代役では何もしません。
    ''' </summary>
    Public Sub Close(Optional SaveChanges As Object = Nothing)
    End Sub

    ''' <summary>
    ''' 文字列の {太字, 斜体, 下線}。直接の書式、文字スタイル、段落スタイル（基準スタイルをたどる）、既定の順に、最初に指定のあるもの
    ''' </summary>
    Private Shared Function GetFormat(run As W.Run, paragraph As W.Paragraph, styles As W.Styles) As Integer()
        Dim sources As New List(Of OpenXmlElement) From {run.RunProperties}
        AddStyle(sources, styles, run.RunProperties?.RunStyle?.Val?.Value)
        Dim paragraphStyleId As String = If(paragraph.ParagraphProperties?.ParagraphStyleId?.Val?.Value,
            styles?.Elements(Of W.Style)().FirstOrDefault(Function(s) s.Type?.InnerText = "paragraph" AndAlso s.Default?.Value)?.StyleId?.Value)
        AddStyle(sources, styles, paragraphStyleId)
        sources.Add(styles?.DocDefaults?.RunPropertiesDefault?.RunPropertiesBaseStyle)

        Dim bold = sources.Select(Function(s) s?.GetFirstChild(Of W.Bold)()).FirstOrDefault(Function(e) e IsNot Nothing)
        Dim italic = sources.Select(Function(s) s?.GetFirstChild(Of W.Italic)()).FirstOrDefault(Function(e) e IsNot Nothing)
        Dim underline = sources.Select(Function(s) s?.GetFirstChild(Of W.Underline)()).FirstOrDefault(Function(e) e IsNot Nothing)
        Dim underlineValue As Integer = 0
        If underline?.Val IsNot Nothing Then
            UnderlineValues.TryGetValue(underline.Val.InnerText, underlineValue)
        End If
        Return {If(bold IsNot Nothing AndAlso (bold.Val Is Nothing OrElse bold.Val.Value), -1, 0),
                If(italic IsNot Nothing AndAlso (italic.Val Is Nothing OrElse italic.Val.Value), -1, 0),
                underlineValue}
    End Function

    ''' <summary>
    ''' スタイルとその基準スタイルの文字書式を順に加えます。
    ''' </summary>
    Private Shared Sub AddStyle(sources As List(Of OpenXmlElement), styles As W.Styles, styleId As String)
        Dim visited As New HashSet(Of String)
        While styleId IsNot Nothing AndAlso styles IsNot Nothing AndAlso visited.Add(styleId)
            Dim style As W.Style = styles.Elements(Of W.Style)().FirstOrDefault(Function(s) s.StyleId?.Value = styleId)
            sources.Add(style?.StyleRunProperties)
            styleId = style?.BasedOn?.Val?.Value
        End While
    End Sub

End Class

''' <summary>
''' 選択範囲。Start から End の手前までの文字です。
''' </summary>
Public Class Selection

    ''' <summary>選択範囲の文書</summary>
    Friend ReadOnly Document As Document

    Friend Sub New(document As Document)
        Me.Document = document
        Find = New Find(Me)
    End Sub

    ''' <summary>検索（選択範囲を見つけた文字列へ動かします）</summary>
    Public ReadOnly Property Find As Find

    ''' <summary>開始位置</summary>
    Public Property Start As Integer

    ''' <summary>終了位置</summary>
    Friend Property [End] As Integer

    ''' <summary>
    ''' 選択範囲を設定します。
    ''' </summary>
    Public Sub SetRange(Start As Integer, [End] As Integer)
        Me.Start = Start
        ' In Word, End is public and can be read or set directly; in this stub, code outside the
        ' assembly can change it only through SetRange.
        Me.[End] = [End]
    End Sub

    ''' <summary>選択範囲の文字の範囲</summary>
    Public ReadOnly Property Range As Range
        Get
            Return New Range(Document, Start, [End])
        End Get
    End Property

End Class

''' <summary>
''' 文字の範囲の書式。Word と同じく、書式のない範囲は 0、一部だけの範囲は wdUndefined（9999999）を返します。
''' </summary>
Public Class Range

    Private Const WdUndefined As Integer = 9999999
    Private ReadOnly formats As List(Of Integer())

    Friend Sub New(document As Document, start As Integer, [end] As Integer)
        ' 空の範囲は挿入位置の文字の書式
        formats = document.Formats.Skip(start).Take(System.Math.Max([end] - start, 1)).ToList()
    End Sub

    ''' <summary>太字（すべて太字なら True = -1）</summary>
    Public ReadOnly Property Bold As Integer
        Get
            Return GetValue(0)
        End Get
    End Property

    ''' <summary>斜体（すべて斜体なら True = -1）</summary>
    Public ReadOnly Property Italic As Integer
        Get
            Return GetValue(1)
        End Get
    End Property

    ''' <summary>下線（WdUnderline の値）</summary>
    Public ReadOnly Property Underline As Integer
        Get
            Return GetValue(2)
        End Get
    End Property

    Private Function GetValue(index As Integer) As Integer
        Dim values = formats.Select(Function(f) f(index)).Distinct().ToList()
        Return If(values.Count = 1, values(0), WdUndefined)
    End Function

End Class

''' <summary>
''' 選択範囲からの検索
''' </summary>
Public Class Find

    Private ReadOnly selection As Selection

    Friend Sub New(selection As Selection)
        Me.selection = selection
    End Sub

    ''' <summary>検索する文字列</summary>
    Public Property Text As String = ""

    ''' <summary>
    ''' 書式の検索条件を消します。代役は書式で検索しないので何もしません。
    ''' </summary>
    Public Sub ClearFormatting()
    End Sub

    ''' <summary>
    ''' 選択範囲の終わりから文書の終わりへ、次の Text（大文字と小文字は区別しない）を探し、見つけたら選択範囲をそこへ動かして True。
    ''' 見つからなければ選択範囲はそのままで False
    ''' </summary>
    Public Function Execute() As Boolean
        Dim documentText As String = selection.Document.Text
        If String.IsNullOrEmpty(Text) OrElse selection.End > documentText.Length Then
            Return False
        End If
        ' The search text is matched literally here. Word gives ^ codes such as ^p (paragraph
        ' mark) and ^t (tab) a special meaning in Find.Text.
        Dim index As Integer = documentText.IndexOf(Text, System.Math.Max(selection.End, 0), StringComparison.OrdinalIgnoreCase)
        If index < 0 Then
            Return False
        End If
        selection.SetRange(index, index + Text.Length)
        Return True
    End Function

End Class
