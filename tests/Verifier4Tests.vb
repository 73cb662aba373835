''' <summary>
''' The graders of chapter 4: each model answer passes, and the work with the change left undone fails.
''' </summary>
Public Class Verifier4Tests

#Region "XML"
    ''' <summary>A floating drawing named name, with wrap, holding graphicData of uri.</summary>
    Private Function Anchor(name As String, wrap As String, uri As String, data As String, Optional positions As String = "") As String
        ' Concatenates the anchor in a fixed child order: simplePos, then the optional positions
        ' markup, extent, the wrap element, docPr and the graphic. name and uri are spliced in
        ' unescaped. With an empty uri and empty data, as the header test passes for "図 1", the
        ' result is an anchored drawing whose graphicData holds nothing, used there as a floating
        ' picture that is not a text box.
        Return "<w:drawing><wp:anchor behindDoc=""0""><wp:simplePos x=""0"" y=""0""/>" & positions &
               "<wp:extent cx=""100"" cy=""50""/>" & wrap & "<wp:docPr id=""1"" name=""" & name & """/><a:graphic><a:graphicData uri=""" &
               uri & """>" & data & "</a:graphicData></a:graphic></wp:anchor></w:drawing>"
    End Function

    ''' <summary>A run holding a text box of text, wrapped by wrap, with the VML fallback shape.</summary>
    Private Function TextBox(text As String, wrap As String, Optional positions As String = "", Optional style As String = "") As String
        ' The shape sits in mc:Choice under the wordprocessingShape uri, and its text box holds
        ' one paragraph from P(text). The mc:Fallback holds a VML shape whose style attribute gets
        ' style verbatim. The anchor's name is fixed, so every text box built here carries the
        ' same docPr name. style is the only way the fallback differs between calls, which the
        ' z-index test relies on.
        Return "<w:r><mc:AlternateContent><mc:Choice Requires=""wps"">" &
               Anchor("テキスト ボックス 1", wrap, "http://schemas.microsoft.com/office/word/2010/wordprocessingShape",
                      "<wps:wsp><wps:txbx><w:txbxContent>" & P(text) & "</w:txbxContent></wps:txbx></wps:wsp>", positions) &
               "</mc:Choice><mc:Fallback><w:pict><v:shape id=""s1"" style=""" & style & """/></w:pict></mc:Fallback></mc:AlternateContent></w:r>"
    End Function

    ''' <summary>Positions by alignment to the right of the margin and inside the line.</summary>
    Private Const Aligned As String = "<wp:positionH relativeFrom=""margin""><wp:align>right</wp:align></wp:positionH>" &
        "<wp:positionV relativeFrom=""line""><wp:align>inside</wp:align></wp:positionV>"

    ''' <summary>An inline picture named name with a preset shape.</summary>
    Private Function Picture(name As String, preset As String) As String
        ' The preset goes into prstGeom under pic:spPr, so two calls that differ only in preset
        ' give pictures that differ only in shape geometry. The drawing is inline, with no wrap or
        ' position elements.
        Return "<w:p><w:r><w:drawing><wp:inline><wp:docPr id=""1"" name=""" & name & """/><a:graphic><a:graphicData uri=""" &
               "http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:pic><pic:spPr><a:prstGeom prst=""" & preset &
               """/></pic:spPr></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p>"
    End Function

    ''' <summary>A section break held by an empty paragraph.</summary>
    Private Function Break(sectionProperties As String) As String
        ' The sectPr sits inside the paragraph's pPr, so the paragraph closes a section and the
        ' properties passed apply to the section it ends, not to the body's final sectPr.
        Return "<w:p><w:pPr><w:sectPr>" & sectionProperties & "</w:sectPr></w:pPr></w:p>"
    End Function

    ''' <summary>The parts of a SmartArt graphic: its style, two shapes of fill, and the data points (by default 23).</summary>
    Private Function Diagram(style As String, Optional points As String = Nothing, Optional fill As String = "<a:schemeClr val=""accent1""/>") As Action(Of MainDocumentPart)
        ' Returns a callback over a MainDocumentPart, passed as MakeDocument's second argument, so
        ' the parts are added only when it is invoked. Each invocation adds a new style part,
        ' persist layout part and data part.
        Return Sub(m)
                   ' The style argument becomes the styleDef uniqueId, which is what the quick
                   ' style tests vary between the 3d1 and simple1 urns.
                   WritePart(m.AddNewPart(Of DiagramStylePart)(), "<dgm:styleDef uniqueId=""" & style & """/>")
                   ' Enumerable.Repeat with a count of 2 yields two identical shapes, each with a
                   ' solidFill holding fill and the same style references. Passing an srgbClr as
                   ' fill therefore changes both shapes at once.
                   WritePart(m.AddNewPart(Of DiagramPersistLayoutPart)(),
                             "<dsp:drawing><dsp:spTree>" & String.Concat(Enumerable.Repeat("<dsp:sp><dsp:spPr><a:solidFill>" & fill & "</a:solidFill></dsp:spPr><dsp:style><a:lnRef idx=""2""/><a:fillRef idx=""1""/><a:effectRef idx=""0""/><a:fontRef idx=""minor""/></dsp:style></dsp:sp>", 2)) & "</dsp:spTree></dsp:drawing>")
                   ' If(points, ...) keeps points whenever it is not Nothing, so an explicit list,
                   ' even an empty string, replaces the whole default. The default is 22 bare
                   ' points followed by one whose presLayoutVars hold a dir with no val: 22 + 1 =
                   ' 23 points, with the direction stored last.
                   WritePart(m.AddNewPart(Of DiagramDataPart)(), "<dgm:dataModel><dgm:ptLst>" & If(points, String.Concat(Enumerable.Repeat("<dgm:pt/>", 22)) &
                             "<dgm:pt><dgm:prSet><dgm:presLayoutVars><dgm:dir/></dgm:presLayoutVars></dgm:prSet></dgm:pt>") & "</dgm:ptLst></dgm:dataModel>")
               End Sub
    End Function
#End Region

    ''' <summary>
    ''' Grades the type of the last section: the answer's final body sectPr has type nextPage, and
    ''' the same document with continuous must fail.
    ''' </summary>
    <Fact>
    Public Sub Verifier4_1_2()
        ' Only the final sectPr's type varies. The paragraph-held sectPr before the title has no
        ' type, and the title paragraph stays the same, so any difference the grader sees comes
        ' from the type alone.
        Dim work As Func(Of String, String) = Function(type) MakeDocument(
            "<w:p><w:pPr><w:sectPr w:rsidR=""00000001"" w:rsidSect=""00000001""/></w:pPr></w:p>" & P("＊＊＊ 参加確認書 ＊＊＊") &
            "<w:sectPr w:rsidR=""00000002"" w:rsidSect=""00000002""><w:type w:val=""" & type & """/></w:sectPr>")
        Dim answer As String = work("nextPage")
        ' Grade takes the verifier, the work and then the answer. Each model answer is first
        ' graded against itself.
        Assert.True(Grade(New Verifier4_1_2(), answer, answer))
        Assert.False(Grade(New Verifier4_1_2(), work("continuous"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_3()
        Dim work As Func(Of String, String) = Function(spacing) MakeDocument(
            PP("", "前") & PP(spacing, "参加・不参加") & PP("", "後"))
        ' Only the middle paragraph gets before="240". Its neighbours are built with PP and empty
        ' properties.
        Dim answer As String = work("<w:spacing w:before=""240""/>")
        Assert.True(Grade(New Verifier4_1_3(), answer, answer) AndAlso Grade(New Verifier4_1_3(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_1_3(), work(""), answer))
        ' The target last, and the paragraph above it also spaced
        Dim last As Func(Of String, String) = Function(above) MakeDocument(PP(above, "前") & PP("<w:spacing w:before=""240""/>", "参加・不参加"))
        ' Here the work spaces both paragraphs while the answer spaces only the target. Spacing
        ' added to the paragraph above must fail even though the target matches.
        Assert.False(Grade(New Verifier4_1_3(), last("<w:spacing w:before=""240""/>"), last("")))
        ' Neighbours without paragraph properties, as plain paragraphs are
        Dim plain As String = MakeDocument(P("前") & PP("<w:spacing w:before=""240""/>", "参加・不参加") & P("後"))
        ' Neighbours built with P instead of PP carry no pPr, and grading that document against
        ' itself must still pass.
        Assert.True(Grade(New Verifier4_1_3(), plain, plain))
    End Sub

    <Fact>
    Public Sub Verifier4_1_4()
        ' Only the table's first grid column width varies: 3500 in the answer and 2835 in the
        ' work. The second column stays 2000 in both.
        Dim work As Func(Of String, String) = Function(width) MakeDocument(
            P("参加・不参加") & "<w:tbl><w:tblGrid><w:gridCol w:w=""" & width & """/><w:gridCol w:w=""2000""/></w:tblGrid>" &
            "<w:tr><w:tc>" & P("参加者氏名") & "</w:tc><w:tc><w:p/></w:tc></w:tr></w:tbl>" & P(""))
        Dim answer As String = work("3500")
        Assert.True(Grade(New Verifier4_1_4(), answer, answer))
        Assert.False(Grade(New Verifier4_1_4(), work("2835"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_5()
        ' A yellow highlight on the date run is the graded change; bold in its place must fail.
        Dim answer As String = MakeDocument(P("10月23日", "<w:highlight w:val=""yellow""/>"))
        Assert.True(Grade(New Verifier4_1_5(), answer, answer))
        Assert.False(Grade(New Verifier4_1_5(), MakeDocument(P("10月23日", "<w:b/>")), answer))
        ' No highlight: a run without properties, or with others only; or the text altered
        For Each work As String In {P("10月23日"), P("10月23日", "<w:b/>"), P("10月24日", "<w:highlight w:val=""yellow""/>")}
            ' Each work differs from the answer in one way: a run with no rPr, an rPr with bold
            ' only, or the highlight kept on altered text.
            Assert.False(GradeWithoutThrowing(New Verifier4_1_5(), MakeDocument(work), answer))
        Next
        ' A second run without properties in the answer and with a font hint in the work
        Dim two As Func(Of String, String) = Function(rPr) MakeDocument("<w:p><w:r><w:rPr><w:highlight w:val=""yellow""/></w:rPr>" &
            "<w:t>10月23日</w:t></w:r><w:r>" & rPr & "<w:t>（土）</w:t></w:r></w:p>")
        ' The work's second run gains an rPr holding only an eastAsia font hint, while the
        ' answer's second run has none. This must pass, so a hint-only rPr on an untouched run is
        ' not read as a difference.
        Assert.True(Grade(New Verifier4_1_5(), two("<w:rPr><w:rFonts w:hint=""eastAsia""/></w:rPr>"), two("")))
    End Sub

    <Fact>
    Public Sub Verifier4_1_6()
        Dim answer As String = MakeDocument(P("さつまいも掘り会", "<w:b/>") & P("ご家族でご参加ください。"))
        ' In the work the second paragraph's run sits inside w:ins, a tracked insertion, and must
        ' fail. The same text as a plain run passes.
        Dim work As String = MakeDocument(P("さつまいも掘り会", "<w:b/>") &
            "<w:p><w:ins w:id=""1"" w:author=""a""><w:r><w:t>ご家族でご参加ください。</w:t></w:r></w:ins></w:p>")
        Assert.True(Grade(New Verifier4_1_6(), answer, answer) AndAlso Grade(New Verifier4_1_6(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_1_6(), work, answer))
        ' The title's bold change rejected (a run without properties), the title lengthened, or altered
        For Each title As String In {P("さつまいも掘り会"), P("さつまいも掘り会のご案内", "<w:b/>"), P("いも掘り会", "<w:b/>")}
            ' Each title differs from the answer's bold title while the second paragraph stays
            ' plain: bold missing, text lengthened, or text shortened. All of these must fail.
            Assert.False(GradeWithoutThrowing(New Verifier4_1_6(), MakeDocument(title & P("ご家族でご参加ください。")), answer))
        Next
    End Sub

    <Fact>
    Public Sub Verifier4_2_1()
        ' Only the wrap element varies. Positions come from Aligned, so the text box is placed by
        ' alignment in both the work and the answer.
        Dim work As Func(Of String, String) = Function(wrap) MakeDocument("<w:p>" & TextBox("入場無料！", wrap, Aligned) & "</w:p>")
        Dim answer As String = work("<wp:wrapSquare wrapText=""bothSides""/>")
        Assert.True(Grade(New Verifier4_2_1(), answer, answer))
        Assert.False(Grade(New Verifier4_2_1(), work("<wp:wrapTopAndBottom/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_2()
        ' The second picture stays rect in both documents, so the grade rests on the first
        ' picture's geometry alone.
        Dim work As Func(Of String, String) = Function(preset) MakeDocument(Picture("フラワー3.jpg", preset) & Picture("押し花3.jpg", "rect"))
        Dim answer As String = work("ellipse")
        Assert.True(Grade(New Verifier4_2_2(), answer, answer) AndAlso Grade(New Verifier4_2_2(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_2_2(), work("rect"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_3()
        Const Text As String = "山北駅前の大通りを右に進み、最初の十字路を左に曲がり、道なりに"
        ' The answer is bold over the whole route sentence; the same text without rPr must fail.
        Dim answer As String = MakeDocument(P(Text, "<w:b/>"))
        Assert.True(Grade(New Verifier4_2_3(), answer, answer) AndAlso Grade(New Verifier4_2_3(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_2_3(), MakeDocument(P(Text)), answer))
        ' The target text altered, so no paragraph holds it
        Assert.False(GradeWithoutThrowing(New Verifier4_2_3(), MakeDocument(P("山北駅前の大通りを左に進み", "<w:b/>")), answer))
        ' The paragraph goes on past the target text
        Dim longer As String = MakeDocument(P(Text & "進みます。", "<w:b/>"))
        Assert.True(Grade(New Verifier4_2_3(), longer, longer))
        ' A text box anchored inside the target text, which the mistake check reads with it
        Assert.False(GradeWithoutThrowing(New Verifier4_2_3(), MakeDocument(P(Text, "<w:b/>").Replace("、最初", "</w:t></w:r><w:r><w:rPr><w:b/></w:rPr>" &
            "<w:pict><v:shape><v:textbox><w:txbxContent>" & P("X", "<w:b/>") & "</w:txbxContent></v:textbox></v:shape></w:pict></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>、最初")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_4()
        ' Section 1 ends with a docGrid break before the passage. The passage's section ends with
        ' a break whose cols carries the column count, 2 in the answer and 1 in the work, with a
        ' spacing of 425 in both.
        Dim work As Func(Of String, String) = Function(columns) MakeDocument(
            Break("<w:docGrid w:type=""lines"" w:linePitch=""360""/>") & P("プレストフラワーとは、") &
            P("素晴らしさをお近くでご覧ください。") & Break("<w:cols w:num=""" & columns & """ w:space=""425""/>"))
        Dim answer As String = work("2")
        Assert.True(Grade(New Verifier4_2_4(), answer, answer))
        Assert.False(Grade(New Verifier4_2_4(), work("1"), answer))
        ' Columns without a count (one column), before the next break or in the last section
        Dim passage As String = Break("<w:docGrid w:type=""lines"" w:linePitch=""360""/>") & P("プレストフラワーとは、") & P("素晴らしさをお近くでご覧ください。")
        ' Here cols has no num, first in a paragraph-held break and then in the body's final
        ' sectPr. Both must fail against the two-column answer.
        Assert.False(GradeWithoutThrowing(New Verifier4_2_4(), MakeDocument(passage & Break("<w:cols w:space=""425""/>")), answer))
        Assert.False(GradeWithoutThrowing(New Verifier4_2_4(), MakeDocument(passage & "<w:sectPr><w:cols w:space=""425""/></w:sectPr>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_5()
        ' WritePart on the main part itself writes a whole document whose background sets a colour
        ' with a theme colour and tint, and whose body is empty.
        Dim answer As String = MakeDocument("", Sub(m) WritePart(m,
            "<w:document><w:background w:color=""FFE599"" w:themeColor=""accent4"" w:themeTint=""66""/><w:body/></w:document>"))
        Assert.True(Grade(New Verifier4_2_5(), answer, answer))
        Assert.False(Grade(New Verifier4_2_5(), MakeDocument(P("")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_3_1()
        ' The range sits between two fixed marker paragraphs. The answer puts A and B in one
        ' paragraph, with B's run starting with a tab, while the work puts them in two table
        ' cells.
        Dim work As Func(Of String, String) = Function(range) MakeDocument(
            P("自己管理できているか、下の項目をチェックしてみましょう。") & range & P("規則正しい睡眠と休息を！"))
        Dim answer As String = work("<w:p><w:r><w:t>A</w:t></w:r><w:r><w:tab/><w:t>B</w:t></w:r></w:p>")
        Assert.True(Grade(New Verifier4_3_1(), answer, answer))
        Assert.False(Grade(New Verifier4_3_1(), work("<w:tbl><w:tr><w:tc>" & P("A") & "</w:tc><w:tc>" & P("B") & "</w:tc></w:tr></w:tbl>"), answer))
        ' The marker paragraphs deleted
        Assert.False(GradeWithoutThrowing(New Verifier4_3_1(), MakeDocument(P("A")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_3_2()
        ' The date is a run inside an sdt in the same paragraph as the title run; the title
        ' paragraph alone must fail.
        Dim answer As String = MakeDocument("<w:p><w:r><w:t>血圧の測り方</w:t></w:r><w:sdt><w:sdtContent><w:r><w:t>2019年4月1日</w:t></w:r></w:sdtContent></w:sdt></w:p>")
        Assert.True(Grade(New Verifier4_3_2(), answer, answer))
        Assert.False(Grade(New Verifier4_3_2(), MakeDocument(P("血圧の測り方")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_3_3()
        ' footnotePr in the body sectPr sets numFmt, and a footnoteReference to id 1 sits in the
        ' body. upperRoman is the answer and decimal must fail.
        Dim work As Func(Of String, String) = Function(format) MakeDocument("<w:p><w:r><w:footnoteReference w:id=""1""/></w:r></w:p>" &
            "<w:sectPr><w:footnotePr><w:numFmt w:val=""" & format & """/></w:footnotePr></w:sectPr>")
        Dim answer As String = work("upperRoman")
        Assert.True(Grade(New Verifier4_3_3(), answer, answer))
        Assert.False(Grade(New Verifier4_3_3(), work("decimal"), answer))
        ' Footnote properties without a number format (the default one)
        Assert.False(GradeWithoutThrowing(New Verifier4_3_3(), MakeDocument("<w:p><w:r><w:footnoteReference w:id=""1""/></w:r></w:p>" &
            "<w:sectPr><w:footnotePr><w:numRestart w:val=""eachPage""/></w:footnotePr></w:sectPr>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_3_4()
        ' Every paragraph gets this eastAsia font hint, so the target differs from the others only
        ' in the colour and size added after it.
        Const Hint As String = "<w:rFonts w:hint=""eastAsia""/>"
        Dim work As Func(Of String, String) = Function(effect) MakeDocument(P("規則正しい睡眠と休息を！", Hint & effect) &
            P("ストレスは溜め込まないようにしている", Hint) & P("国民皆保険制度のもと", Hint))
        Dim answer As String = work("<w:color w:val=""FF0000""/><w:sz w:val=""28""/>")
        Assert.True(Grade(New Verifier4_3_4(), answer, answer) AndAlso Grade(New Verifier4_3_4(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_3_4(), work(""), answer))
        ' Other paragraphs without run properties
        Dim plain As Func(Of String, String, String) = Function(target, other) MakeDocument(P(target, Hint & "<w:color w:val=""FF0000""/><w:sz w:val=""28""/>") &
            other & P("国民皆保険制度のもと"))
        Dim plainAnswer As String = plain("規則正しい睡眠と休息を！", P("ストレスは溜め込まないようにしている"))
        Assert.True(Grade(New Verifier4_3_4(), plainAnswer, plainAnswer))
        ' Another paragraph in fewer runs than the answer, or altered; the target altered
        Assert.False(GradeWithoutThrowing(New Verifier4_3_4(), plainAnswer,
            plain("規則正しい睡眠と休息を！", "<w:p><w:r><w:t>ストレスは</w:t></w:r><w:r><w:t>溜め込まないようにしている</w:t></w:r></w:p>")))
        Assert.False(GradeWithoutThrowing(New Verifier4_3_4(), plain("規則正しい睡眠と休息を！", P("ストレスは溜め込まない")), plainAnswer))
        Assert.False(GradeWithoutThrowing(New Verifier4_3_4(), plain("規則正しい睡眠を！", P("ストレスは溜め込まないようにしている")), plainAnswer))
    End Sub

    <Fact>
    Public Sub Verifier4_3_5()
        ' The text box is anchored at a vertical offset of 0 from the paragraph, with no
        ' horizontal position; only the wrap varies.
        Dim work As Func(Of String, String) = Function(wrap) MakeDocument("<w:p>" & TextBox("A", wrap,
            "<wp:positionV relativeFrom=""paragraph""><wp:posOffset>0</wp:posOffset></wp:positionV>") & "</w:p>")
        Dim answer As String = work("<wp:wrapSquare wrapText=""bothSides""/>")
        Assert.True(Grade(New Verifier4_3_5(), answer, answer))
        Assert.False(Grade(New Verifier4_3_5(), work("<wp:wrapTopAndBottom/>"), answer))
        ' The text box set in line with text: an inline drawing, without an anchor
        Assert.False(GradeWithoutThrowing(New Verifier4_3_5(), MakeDocument("<w:p><w:r><w:drawing><wp:inline><wp:extent cx=""100"" cy=""50""/>" &
            "<wp:docPr id=""1"" name=""テキスト ボックス 1""/></wp:inline></w:drawing></w:r></w:p>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_4_1()
        Const Text As String = "の生産地の土地の気候や土壌によって左右されるため、指定地域の優良ワインか、日常的に飲むテーブルワイン"
        ' The answer ends the text run with a run holding footnoteReference id 1. The added
        ' footnotes part holds footnote 1 with its paragraph, and the text alone must fail.
        Dim answer As String = MakeDocument("<w:p><w:r><w:t>" & Text & "</w:t></w:r><w:r><w:footnoteReference w:id=""1""/></w:r></w:p>",
            Sub(m) WritePart(m.AddNewPart(Of FootnotesPart)(), "<w:footnotes><w:footnote w:id=""1"">" & P("価格が安く日常的に楽しめるワイン") & "</w:footnote></w:footnotes>"))
        Assert.True(Grade(New Verifier4_4_1(), answer, answer))
        Assert.False(Grade(New Verifier4_4_1(), MakeDocument(P(Text)), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_4_2()
        ' The body is one empty paragraph; content goes into one paragraph of a HeaderPart added
        ' to the main part.
        Dim header As Func(Of String, String) = Function(content) MakeDocument(P(""), Sub(m) WritePart(m.AddNewPart(Of HeaderPart)(),
            "<w:hdr><w:p>" & content & "</w:p></w:hdr>"))
        ' The work holds a wrapNone text box placed by Aligned, followed by whatever sdt is
        ' passed, all in the same header paragraph.
        Dim work As Func(Of String, String) = Function(sdt) header(TextBox("A", "<wp:wrapNone/>", Aligned) & sdt)
        ' The sdt's rPr sets red and its alias is the name passed; its content is one date run.
        Dim control As Func(Of String, String) = Function(name) "<w:sdt><w:sdtPr><w:rPr><w:color w:val=""FF0000""/></w:rPr><w:alias w:val=""" & name & """/></w:sdtPr>" &
            "<w:sdtContent><w:r><w:t>2019/4/1</w:t></w:r></w:sdtContent></w:sdt>"
        Dim answer As String = work(control("日付"))
        Assert.True(Grade(New Verifier4_4_2(), answer, answer) AndAlso Grade(New Verifier4_4_2(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_4_2(), work(""), answer))
        ' The date control under another alias
        Assert.False(Grade(New Verifier4_4_2(), work(control("発行日")), answer))
        ' No plain run; a text run first; a picture without text box; an offset left or top; the date without colour
        Dim dated As String = control("日付")
        ' Each Replace call swaps one align element of Aligned for a posOffset of 0, so each of
        ' those works differs from the answer in one position only. The last entry strips the
        ' sdt's rPr, removing the red colour.
        For Each content In {dated, "<w:r><w:t>A</w:t></w:r>" & dated, "<w:r>" & Anchor("図 1", "<wp:wrapNone/>", "", "", Aligned) & "</w:r>" & dated,
                             TextBox("A", "<wp:wrapNone/>", Aligned.Replace("<wp:align>right</wp:align>", "<wp:posOffset>0</wp:posOffset>")) & dated,
                             TextBox("A", "<wp:wrapNone/>", Aligned.Replace("<wp:align>inside</wp:align>", "<wp:posOffset>0</wp:posOffset>")) & dated,
                             TextBox("A", "<wp:wrapNone/>", Aligned) & dated.Replace("<w:rPr><w:color w:val=""FF0000""/></w:rPr>", "")}
            Assert.False(GradeWithoutThrowing(New Verifier4_4_2(), header(content), answer))
        Next
    End Sub

    <Fact>
    Public Sub Verifier4_4_3()
        ' style reaches only the VML fallback, so z-index is the one difference: -1 in the answer
        ' and 1 in the work.
        Dim work As Func(Of String, String) = Function(style) MakeDocument("<w:p>" & TextBox("ワインについての豆知識", "<wp:wrapNone/>", style:=style) & "</w:p>")
        Dim answer As String = work("position:absolute;z-index:-1")
        Assert.True(Grade(New Verifier4_4_3(), answer, answer))
        Assert.False(Grade(New Verifier4_4_3(), work("position:absolute;z-index:1"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_4_5()
        ' The same spacing string goes into both tblPr and trPr. top, if given, comes first in
        ' tblCellMar, ahead of fixed left and right margins of 99.
        Dim work As Func(Of String, String, String) = Function(spacing, top) MakeDocument("<w:tbl><w:tblPr>" & spacing &
            "<w:tblCellMar>" & top & "<w:left w:w=""99"" w:type=""dxa""/><w:right w:w=""99"" w:type=""dxa""/></w:tblCellMar></w:tblPr><w:tr><w:trPr>" & spacing &
            "</w:trPr><w:tc><w:tcPr><w:tcW w:w=""0"" w:type=""auto""/></w:tcPr><w:p/></w:tc></w:tr></w:tbl>")
        Dim cellSpacing As String = "<w:tblCellSpacing w:w=""20"" w:type=""dxa""/>"
        Dim answer As String = work(cellSpacing, "")
        Assert.True(Grade(New Verifier4_4_5(), answer, answer))
        Assert.False(Grade(New Verifier4_4_5(), work("", ""), answer))
        ' A top cell margin set
        Assert.False(Grade(New Verifier4_4_5(), work(cellSpacing, "<w:top w:w=""57"" w:type=""dxa""/>"), answer))
        ' No default cell margins: the answer's left and right margins unset, and passing against itself
        Dim bare As String = MakeDocument("<w:tbl><w:tblPr>" & cellSpacing & "</w:tblPr><w:tr><w:trPr>" & cellSpacing &
            "</w:trPr><w:tc><w:tcPr><w:tcW w:w=""0"" w:type=""auto""/></w:tcPr><w:p/></w:tc></w:tr></w:tbl>")
        Assert.False(GradeWithoutThrowing(New Verifier4_4_5(), bare, answer))
        Assert.True(Grade(New Verifier4_4_5(), bare, bare))
    End Sub

    <Fact>
    Public Sub Verifier4_5_1()
        ' Both paragraphs are at level 0; the first uses num 1 and the second the numId passed.
        ' Nums 1 and 2 both point to abstract 0, whose single level is decimal "%1.". The answer
        ' puts the second item in a separate num instance of the same definition, while the work
        ' keeps it in num 1.
        Dim work As Func(Of Integer, String) = Function(numId) MakeDocument(
            PP("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>", "とじ針、まち針") &
            PP("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""" & numId & """/></w:numPr>", "ほつれ止め"),
            Sub(m) WritePart(m.AddNewPart(Of NumberingDefinitionsPart)(), "<w:numbering><w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0"">" &
                "<w:numFmt w:val=""decimal""/><w:lvlText w:val=""%1.""/><w:pPr><w:ind w:left=""420"" w:hanging=""420""/></w:pPr></w:lvl></w:abstractNum>" &
                "<w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num><w:num w:numId=""2""><w:abstractNumId w:val=""0""/></w:num></w:numbering>"))
        Dim answer As String = work(2)
        Assert.True(Grade(New Verifier4_5_1(), answer, answer))
        Assert.False(Grade(New Verifier4_5_1(), work(1), answer))
        ' The target without numbering
        Assert.False(GradeWithoutThrowing(New Verifier4_5_1(), MakeDocument(
            PP("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>", "とじ針、まち針") & P("ほつれ止め")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_5_2()
        ' An inline drawing whose graphicData carries only the diagram uri; the diagram parts
        ' themselves come from Diagram.
        Const Graphic As String = "<w:p><w:r><w:drawing><wp:inline><a:graphic>" &
            "<a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/diagram""/></a:graphic></wp:inline></w:drawing></w:r></w:p>"
        Const Quick3D As String = "urn:microsoft.com/office/officeart/2005/8/quickstyle/3d1"
        Dim work As Func(Of String, String) = Function(s) MakeDocument(Graphic, Diagram(s))
        Dim answer As String = work(Quick3D)
        Assert.True(Grade(New Verifier4_5_2(), answer, answer))
        Assert.False(Grade(New Verifier4_5_2(), work("urn:microsoft.com/office/officeart/2005/8/quickstyle/simple1"), answer))
        ' No layout variables at all (the default direction); the reversed direction stored first
        Assert.True(Grade(New Verifier4_5_2(), MakeDocument(Graphic, Diagram(Quick3D, String.Concat(Enumerable.Repeat("<dgm:pt/>", 23)))), answer))
        Assert.False(GradeWithoutThrowing(New Verifier4_5_2(), MakeDocument(Graphic, Diagram(Quick3D,
            "<dgm:pt><dgm:prSet><dgm:presLayoutVars><dgm:dir val=""rev""/></dgm:presLayoutVars></dgm:prSet></dgm:pt>" & String.Concat(Enumerable.Repeat("<dgm:pt/>", 22)))), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_5_3()
        ' Replace on "wp:anchor" renames both the start and end tags of the third drawing, "テキスト
        ' ボックス 2". Passing "wp:inline" turns it into an inline element that keeps an anchor's
        ' children, while passing "wp:anchor" leaves it as built. The table and the first two
        ' anchors stay the same.
        Dim body As Func(Of String, String) = Function(wrap) "<w:tbl><w:tblGrid/><w:tr><w:tc>" & P("適している編み物") & "</w:tc></w:tr></w:tbl>" &
            "<w:p><w:r>" & Anchor("図表 1", "", "", "") & Anchor("図 3", "", "", "") & Anchor("テキスト ボックス 2", "", "", "").Replace("wp:anchor", wrap) &
            "</w:r></w:p>"
        Dim work As Func(Of String, String) = Function(wrap) MakeDocument(body(wrap), Diagram("simple1"))
        Dim answer As String = work("wp:anchor")
        Assert.True(Grade(New Verifier4_5_3(), answer, answer) AndAlso Grade(New Verifier4_5_3(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_5_3(), work("wp:inline"), answer))
        ' The table's phrase split across runs; no drawing named 図 3; a shape filled with an RGB colour
        For Each doc In {MakeDocument(body("wp:anchor").Replace("適している編み物", "適している</w:t></w:r><w:r><w:t>編み物"), Diagram("simple1")),
                         MakeDocument(body("wp:anchor").Replace("図 3", "図 4"), Diagram("simple1")),
                         MakeDocument(body("wp:anchor"), Diagram("simple1", fill:="<a:srgbClr val=""FF0000""/>"))}
            Assert.False(GradeWithoutThrowing(New Verifier4_5_3(), doc, answer))
        Next
    End Sub

    <Fact>
    Public Sub Verifier4_7_2()
        ' The quote keeps a left indent of 420 in every call. spacing is added before that indent,
        ' and after gives the following paragraph's properties.
        Dim work As Func(Of String, String, String) = Function(spacing, after) MakeDocument(PP("", "前") &
            PP(spacing & "<w:ind w:left=""420""/>", "「九月二十日のころ、…月見るけしきなり。」") & PP(after, "後"))
        Dim line As String = "<w:spacing w:line=""360"" w:lineRule=""auto""/>"
        Dim answer As String = work(line, "")
        Assert.True(Grade(New Verifier4_7_2(), answer, answer))
        Assert.False(Grade(New Verifier4_7_2(), work("", ""), answer))
        ' The paragraph after the quote also indented
        Assert.False(Grade(New Verifier4_7_2(), work(line, "<w:ind w:leftChars=""200"" w:left=""420""/>"), answer))
        ' The paragraphs around the quote without paragraph properties
        Assert.True(Grade(New Verifier4_7_2(), MakeDocument(P("前") & PP(line & "<w:ind w:left=""420""/>", "「九月二十日のころ、…月見るけしきなり。」") & P("後")), answer))
        ' The quote's opening reworded
        Assert.False(GradeWithoutThrowing(New Verifier4_7_2(), MakeDocument(P("前") & PP(line, "「九月のころ、…月見るけしきなり。」") & P("後")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_7_3()
        Dim answer As String = MakeDocument(P("京都の寺"))
        Assert.True(Grade(New Verifier4_7_3(), answer, answer))
        ' Only the paragraph text differs: "古都の寺" in place of "京都の寺" must fail.
        Assert.False(Grade(New Verifier4_7_3(), MakeDocument(P("古都の寺")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_7_4()
        ' The picture is named "月". The SVG image part gets stroke both in its MsftOfcThm class
        ' name and, after "#", as the path's stroke attribute, so the two always agree within one
        ' document.
        Dim work As Func(Of String, String) = Function(stroke) MakeDocument(P("◇月の美しさ") & "<w:p><w:r><w:drawing><wp:inline><a:graphic><a:graphicData " &
            "uri=""http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""月""/></pic:nvPicPr></pic:pic>" &
            "</a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p>", Sub(m) WritePart(m.AddImagePart("image/svg+xml"),
            "<svg><style>.MsftOfcThm_" & stroke & "_Stroke{}</style><path stroke=""#" & stroke & """ stroke-width=""2""/></svg>"))
        Dim answer As String = work("Accent4_lumMod_60_lumOff_40")
        Assert.True(Grade(New Verifier4_7_4(), answer, answer))
        Assert.False(Grade(New Verifier4_7_4(), work("Text1"), answer))
    End Sub

End Class
