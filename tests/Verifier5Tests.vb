''' <summary>
''' One test per grader of chapter 5: the model answer passes, a work with the exercise's mistake fails.
''' </summary>
Public Class Verifier5Tests

    ''' <summary>A paragraph holding one inline drawing named name, whose graphic data of uri holds graphic.</summary>
    Private Function Inline(name As String, uri As String, graphic As String) As String
        Return "<w:p><w:r><w:drawing><wp:inline><wp:extent cx=""1"" cy=""1""/><wp:docPr id=""1"" name=""" & name &
               """/><a:graphic><a:graphicData uri=""http://schemas." & uri & """>" & graphic &
               "</a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p>"
    End Function

    ''' <summary>A picture named name whose image layer holds effect.</summary>
    Private Function Pic(name As String, effect As String) As String
        ' The same name goes into both the drawing's docPr and the picture's cNvPr. The effect is
        ' placed inside a14:imgEffect, nested in an a:ext under the blip, so an empty effect still
        ' leaves an empty imgLayer in the picture.
        Return Inline(name, "openxmlformats.org/drawingml/2006/picture",
                      "<pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name & """/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip><a:extLst>" &
                      "<a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect>" & effect &
                      "</a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst></a:blip></pic:blipFill><pic:spPr/></pic:pic>")
    End Function

    ''' <summary>A paragraph of runs, with paragraph properties.</summary>
    Private Function Para(pPr As String, ParamArray runs As String()) As String
        ' A w:pPr element is written even when pPr is empty. An empty pPr therefore yields the
        ' exact text "<w:pPr></w:pPr>", which the Verifier5_2_4 test removes with Replace.
        Return "<w:p><w:pPr>" & pPr & "</w:pPr>" & String.Concat(runs) & "</w:p>"
    End Function

    ''' <summary>A run of text.</summary>
    Private Function R(text As String, Optional rPr As String = "") As String
        ' Every run built here carries a w:rPr element, even an empty one. Tests that need a run
        ' with no rPr at all therefore build their paragraphs another way.
        Return "<w:r><w:rPr>" & rPr & "</w:rPr><w:t>" & text & "</w:t></w:r>"
    End Function

    ''' <summary>A table of rows; each row's cells are given as "text|tcPr|pPr" separated by "^".</summary>
    Private Function Tbl(ParamArray rows As String()) As String
        ' For example, the row "a|x^b" gives two cells: "a|x" becomes "a|x||" and splits to a, x,
        ' empty, empty, while "b" becomes "b||" and splits to b, empty, empty. Each cell then
        ' holds one paragraph of one run.
        Return "<w:tbl>" & String.Concat(rows.Select(Function(row) "<w:tr>" & String.Concat(row.Split("^"c).Select(
            Function(c)
                ' Appending "||" ensures at least three fields, so f(1) and f(2) exist even when
                ' the cell gives only its text. Any extra trailing fields are ignored.
                Dim f = (c & "||").Split("|"c)
                Return "<w:tc><w:tcPr>" & f(1) & "</w:tcPr>" & Para(f(2), R(f(0))) & "</w:tc>"
            End Function)) & "</w:tr>")) & "</w:tbl>"
    End Function

    <Fact>
    Public Sub Verifier5_1_1()
        ' Builds a backgroundRemoval around one fixed foreground mark, with the marquee edges
        ' passed as attributes. On that scale 100000 is the full width or height; the test
        ' comments count 50000 as 50%.
        Dim removal As Func(Of String, String) = Function(marquee) "<a14:backgroundRemoval " & marquee & "><a14:foregroundMark x1=""30000"" y1=""35000"" x2=""40000"" y2=""40000""/></a14:backgroundRemoval>"
        ' The model answer's marquee spans the whole picture, with top and left at 0 and bottom
        ' and right at 100000.
        Dim answer As String = MakeDocument(Pic("Picture 3", removal("t=""0"" b=""100000"" l=""0"" r=""100000""")))
        Assert.True(Grade(New Verifier5_1_1(), answer, answer))
        ' The picture keeps its name but has no image effect at all.
        Assert.False(Grade(New Verifier5_1_1(), MakeDocument(Pic("Picture 3", "")), answer))
        ' The marquee's left edge pulled in to 50%
        Assert.False(Grade(New Verifier5_1_1(), MakeDocument(Pic("Picture 3", removal("t=""10000"" b=""90000"" l=""50000"" r=""90000"""))), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_2()
        ' The artistic effect is an empty artisticMarker element. The failing work's picture has
        ' the same name and no effect.
        Dim answer As String = MakeDocument(Pic("Picture 26", "<a14:artisticMarker/>"))
        Assert.True(Grade(New Verifier5_1_2(), answer, answer))
        Assert.False(Grade(New Verifier5_1_2(), MakeDocument(Pic("Picture 26", "")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_3()
        ' The year sits in a content control after the sentence's run in the same paragraph. The
        ' failing work has the same concatenated text as plain paragraph text, so the grader
        ' cannot pass it on text alone.
        Dim answer As String = MakeDocument(Para("", R("高まります。"), "<w:sdt><w:sdtContent>" & R("2020年") & "</w:sdtContent></w:sdt>"))
        Assert.True(Grade(New Verifier5_1_3(), answer, answer))
        Assert.False(Grade(New Verifier5_1_3(), MakeDocument(P("高まります。2020年")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_5()
        ' The answer adds an endnotes part holding one endnote with an empty paragraph. The
        ' failing work has the same body and no endnotes part.
        Dim answer As String = MakeDocument(P("本文"), Part(Of EndnotesPart)("<w:endnotes><w:endnote w:id=""1""><w:p/></w:endnote></w:endnotes>"))
        Assert.True(Grade(New Verifier5_1_5(), answer, answer))
        Assert.False(Grade(New Verifier5_1_5(), MakeDocument(P("本文")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_6()
        ' Abstract numbering 0 defines level 0 as a bullet with the ※ character and a hanging
        ' indent of 420 twips. Numbering instance 1 points to it, and numPr below refers to numId
        ' 1 at level 0.
        Dim numbering = Part(Of NumberingDefinitionsPart)("<w:numbering><w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0""><w:numFmt w:val=""bullet""/><w:lvlText w:val=""※""/>" &
                                                         "<w:pPr><w:ind w:left=""420"" w:hanging=""420""/></w:pPr></w:lvl></w:abstractNum><w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num></w:numbering>")
        Dim items = {"脂溶性ビタミン", "水溶性ビタミン", "ミネラル", "食物繊維"}
        Dim numPr As String = "<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>"
        ' Every item becomes its own numbered paragraph, and each document built in this test is
        ' given the same numbering part.
        Dim answer As String = MakeDocument(String.Concat(items.Select(Function(t) Para(numPr, R(t)))), numbering)
        Assert.True(Grade(New Verifier5_1_6(), answer, answer))
        ' With the index, i < 2 keeps numPr only on the first two items, leaving the last two as
        ' plain paragraphs with the same text.
        Assert.False(GradeWithoutThrowing(New Verifier5_1_6(), MakeDocument(String.Concat(items.Select(Function(t, i) Para(If(i < 2, numPr, ""), R(t)))), numbering), answer))
        ' An item's text missing
        Assert.False(GradeWithoutThrowing(New Verifier5_1_6(), MakeDocument(String.Concat(items.Skip(1).Select(Function(t) Para(numPr, R(t)))), numbering), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_1()
        ' The heading's run carries only an East Asian font hint. The answer is graded in Quality
        ' mode here, while the failing cases use the default mode.
        Dim answer As String = MakeDocument(P("世界遺産について", "<w:rFonts w:hint=""eastAsia""/>") & P("世界遺産とは"))
        Assert.True(Grade(New Verifier5_2_1(), answer, answer, TestMode.Quality))
        ' This work matches the answer except that the heading's run also carries bold.
        Assert.False(Grade(New Verifier5_2_1(), MakeDocument(P("世界遺産について", "<w:rFonts w:hint=""eastAsia""/><w:b/>") & P("世界遺産とは")), answer))
        ' The heading's text changed; the text below it changed; the heading's run without fonts
        Assert.False(GradeWithoutThrowing(New Verifier5_2_1(), MakeDocument(P("世界遺産") & P("世界遺産とは")), answer))
        ' Here the heading matches the answer and only the paragraph below it is shortened.
        Assert.False(GradeWithoutThrowing(New Verifier5_2_1(), MakeDocument(P("世界遺産について", "<w:rFonts w:hint=""eastAsia""/>") & P("世界遺産")), answer))
        Assert.False(GradeWithoutThrowing(New Verifier5_2_1(), MakeDocument(P("世界遺産について", "<w:b/>") & P("世界遺産とは")), answer))
        ' An outline with no dash on either side
        Dim outlined As String = MakeDocument(P("世界遺産について", "<w:rFonts w:hint=""eastAsia""/><w14:textOutline w14:w=""9525""><w14:noFill/></w14:textOutline>") & P("世界遺産とは"))
        ' An outline whose line has no fill still passes when the same document is used as its own
        ' answer.
        Assert.True(Grade(New Verifier5_2_1(), outlined, outlined))
    End Sub

    <Fact>
    Public Sub Verifier5_2_2()
        ' The first row's single cell spans two grid columns, and the second row has two cells,
        ' the first vertically centered.
        Dim answer As String = MakeDocument(Tbl("世界遺産の種類|<w:gridSpan w:val=""2""/>", "文化|<w:vAlign w:val=""center""/>^自然|"))
        Assert.True(Grade(New Verifier5_2_2(), answer, answer))
        ' The first row "世界遺産の種類|^|" splits into a cell with the text and no span, plus a cell
        ' whose fields are all empty.
        Assert.False(Grade(New Verifier5_2_2(), MakeDocument(Tbl("世界遺産の種類|^|", "文化|<w:vAlign w:val=""center""/>^自然|")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_3()
        ' The second table has two rows. The failing work keeps both tables but drops the 屋久島 row.
        Dim answer As String = MakeDocument(Tbl("世界遺産の種類") & Tbl("日本の自然遺産", "屋久島"))
        Assert.True(Grade(New Verifier5_2_3(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier5_2_3(), MakeDocument(Tbl("世界遺産の種類") & Tbl("日本の自然遺産")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_4()
        ' The double bar leaves tcPr empty and puts the spacing in the cell paragraph's pPr. A
        ' line value of 360 with the auto rule is 1.5 lines, measured in 240ths of a line.
        Dim answer As String = MakeDocument(Tbl("知床||<w:spacing w:line=""360"" w:lineRule=""auto""/>"))
        Assert.True(Grade(New Verifier5_2_4(), answer, answer))
        Assert.False(Grade(New Verifier5_2_4(), MakeDocument(Tbl("知床")), answer))
        ' A cell paragraph without properties; a cell with fewer paragraphs
        Assert.False(GradeWithoutThrowing(New Verifier5_2_4(), MakeDocument(Tbl("知床").Replace("<w:pPr></w:pPr>", "")), answer))
        ' The arguments are reversed here: the work is the model answer, and the expected
        ' document's cell gains a second paragraph before </w:tc>.
        Assert.False(GradeWithoutThrowing(New Verifier5_2_4(), answer, MakeDocument(Tbl("知床||<w:spacing w:line=""360"" w:lineRule=""auto""/>").Replace("</w:tc>", P("屋久島") & "</w:tc>"))))
    End Sub

    <Fact>
    Public Sub Verifier5_2_5()
        ' Replace on "<w:tr>" adds tblHeader to every row, which is the single row here. The
        ' failing work is the same table without it.
        Dim answer As String = MakeDocument(Tbl("日本の文化遺産").Replace("<w:tr>", "<w:tr><w:trPr><w:tblHeader/></w:trPr>"))
        Assert.True(Grade(New Verifier5_2_5(), answer, answer))
        Assert.False(Grade(New Verifier5_2_5(), MakeDocument(Tbl("日本の文化遺産")), answer))
        ' No table holding the text
        Assert.False(GradeWithoutThrowing(New Verifier5_2_5(), MakeDocument(P("日本の文化遺産")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_1()
        Dim text As String = "3～4時間程度（初心者はガイドブックの所要時間の約1.5倍を目安）に目的のコースを選び、"
        ' The link points by anchor to a bookmark name rather than to a relationship. The failing
        ' work keeps the same text in a plain run.
        Dim answer As String = MakeDocument(Para("", R(text), "<w:hyperlink w:anchor=""_参考：高山植物"">" & R("高山植物") & "</w:hyperlink>"))
        Assert.True(Grade(New Verifier5_3_1(), answer, answer))
        Assert.False(Grade(New Verifier5_3_1(), MakeDocument(Para("", R(text), R("高山植物"))), answer))
        ' No link, and the paragraph's text changed
        Assert.False(GradeWithoutThrowing(New Verifier5_3_1(), MakeDocument(P("高山植物")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_2()
        ' The shape's outline is 12700 EMU wide, which is 1 point, and is filled with the RGB
        ' color 000000.
        Dim shape As String = Inline("波線 3", "microsoft.com/office/word/2010/wordprocessingShape",
                                     "<wps:wsp><wps:cNvSpPr/><wps:spPr><a:ln w=""12700""><a:solidFill><a:srgbClr val=""000000""/></a:solidFill></a:ln></wps:spPr><wps:bodyPr/></wps:wsp>")
        Dim answer As String = MakeDocument(shape)
        Assert.True(Grade(New Verifier5_3_2(), answer, answer))
        ' Both Replace calls turn the outline color into the theme color accent1 while leaving the
        ' width unchanged.
        Assert.False(Grade(New Verifier5_3_2(), MakeDocument(shape.Replace("a:srgbClr", "a:schemeClr").Replace("000000", "accent1")), answer))
        ' An outline without fill
        Assert.False(GradeWithoutThrowing(New Verifier5_3_2(), MakeDocument(shape.Replace("<a:solidFill><a:srgbClr val=""000000""/></a:solidFill>", "<a:noFill/>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_3()
        Dim sectPr As String = "<w:sectPr w:rsidR=""00A"" w:rsidSect=""00A""/>"
        ' The first paragraph's pPr holds a sectPr, which ends the first section. Replace turns
        ' "00A" into "00B" in the body-level sectPr and opens it to add an A4-sized page size
        ' marked landscape.
        Dim body As String = Para(sectPr, R("表紙")) & P("参考：高山植物") & sectPr.Replace("A", "B").Replace("/>", "><w:pgSz w:w=""16838"" w:h=""11906"" w:orient=""landscape""/></w:sectPr>")
        Dim answer As String = MakeDocument(body)
        Assert.True(Grade(New Verifier5_3_3(), answer, answer))
        ' Only the orient attribute is removed, so the page keeps its landscape width and height
        ' but loses the orientation flag.
        Assert.False(Grade(New Verifier5_3_3(), MakeDocument(body.Replace(" w:orient=""landscape""", "")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_4()
        ' Returns a part writer that casts the main part's package to a WordprocessingDocument to
        ' add a core properties part. That part has the title 高山植物 and whatever creator XML is
        ' passed in.
        Dim core = Function(creator As String) New Action(Of MainDocumentPart)(Sub(m) WritePart(CType(m.OpenXmlPackage, Packaging.WordprocessingDocument).AddCoreFilePropertiesPart(),
            "<cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:title>高山植物</dc:title>" & creator & "</cp:coreProperties>"))
        Dim answer As String = MakeDocument(P("本文"), core(""))
        Assert.True(Grade(New Verifier5_3_4(), answer, answer))
        ' The answer has no creator element, while this work names one.
        Assert.False(Grade(New Verifier5_3_4(), MakeDocument(P("本文"), core("<dc:creator>山田</dc:creator>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_4_1()
        ' The headings are set B's, which the real-data check looks up in the answer.
        Dim marks As String = "<w:rPr><w:sz w:val=""21""/><w:szCs w:val=""21""/></w:rPr>"
        ' The marks string is a paragraph-mark rPr placed in pPr, with a size of 21 half-points,
        ' or 10.5 points. The first paragraph is built with Para and R, so its run carries an rPr
        ' the next Replace can find.
        Dim body As String = Para("", R("このたびは、ビジネス")) & P("当日は、2Fで受付をお済ませいただき、教室にお入りください。") & Para(marks, R("申し込み確認書")) & Para(marks, R("■3F　ビジネス研修"))
        Dim answer As String = MakeDocument(body)
        Assert.True(Grade(New Verifier5_4_1(), answer, answer, TestMode.Quality))
        ' The only run whose rPr is directly followed by text starting with "この" is the first one,
        ' so only that run gains bold.
        Assert.False(Grade(New Verifier5_4_1(), MakeDocument(body.Replace("</w:rPr><w:t>この", "<w:b/></w:rPr><w:t>この")), answer))
        ' The first target paragraph's text changed
        Assert.False(GradeWithoutThrowing(New Verifier5_4_1(), MakeDocument(body.Replace("このたびは、ビジネス", "このたびは")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_4_5()
        ' The same font name is set for the ASCII, East Asian and high ANSI slots, so the two
        ' documents differ only in the font chosen.
        Dim font = Function(name As String) R("©和阿土ビジネススクール", "<w:rFonts w:ascii=""" & name & """ w:eastAsia=""" & name & """ w:hAnsi=""" & name & """/>")
        Dim answer As String = MakeDocument(Para("", font("游ゴシック")))
        Assert.True(Grade(New Verifier5_4_5(), answer, answer))
        Assert.False(Grade(New Verifier5_4_5(), MakeDocument(Para("", font("游明朝"))), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_3()
        ' Replacing "wp:inline>" changes both the opening and closing tags to wp:anchor. The
        ' extent is swapped for a position 4500000 EMU from the column, 0 from the paragraph, a
        ' 1000000-square size and no wrapping.
        Dim picture As String = Pic("図 1", "").Replace("wp:inline>", "wp:anchor>").Replace("<wp:extent cx=""1"" cy=""1""/>",
            "<wp:positionH relativeFrom=""column""><wp:posOffset>4500000</wp:posOffset></wp:positionH><wp:positionV relativeFrom=""paragraph""><wp:posOffset>0</wp:posOffset></wp:positionV><wp:extent cx=""1000000"" cy=""1000000""/><wp:wrapNone/>")
        ' The heading text is appended to the picture's own paragraph, so the anchor belongs to
        ' the heading. The failing work puts the heading in a paragraph before the picture's.
        Dim body As String = picture.Replace("</w:p>", "<w:r><w:t>その他こころがけたいこと</w:t></w:r></w:p>")
        Dim answer As String = MakeDocument(body & P("おわり"))
        Assert.True(Grade(New Verifier5_5_3(), answer, answer))
        Assert.False(Grade(New Verifier5_5_3(), MakeDocument(P("その他こころがけたいこと") & picture), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_4()
        ' The target paragraph is centered and its paragraph-mark properties are bold at 28
        ' half-points. The failing work has the same three texts with no properties.
        Dim body As String = P("前") & Para("<w:jc w:val=""center""/><w:rPr><w:b/><w:sz w:val=""28""/></w:rPr>", R("標準体重×カロリー値＝一日に必要なカロリー")) & P("後")
        Dim answer As String = MakeDocument(body)
        Assert.True(Grade(New Verifier5_5_4(), answer, answer))
        Assert.False(Grade(New Verifier5_5_4(), MakeDocument(P("前") & P("標準体重×カロリー値＝一日に必要なカロリー") & P("後")), answer))
        ' The sentence changed
        Assert.False(GradeWithoutThrowing(New Verifier5_5_4(), MakeDocument(P("前") & P("標準体重×カロリー値") & P("後")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_5()
        ' After the phrase come a tracked insertion of 食事 as one run and a tracked deletion of 献立.
        Dim body As String = P("食生活") & Para("", R("バランスのよい"), "<w:ins w:id=""1"" w:author=""a"">" & R("食事") & "</w:ins><w:del w:id=""2"" w:author=""a""><w:r><w:delText>献立</w:delText></w:r></w:del>")
        ' The answer's settings are empty, so change tracking is off. The failing work has
        ' identical content with trackRevisions set.
        Dim answer As String = MakeDocument(body, Part(Of DocumentSettingsPart)("<w:settings/>"))
        Assert.True(Grade(New Verifier5_5_5(), answer, answer))
        Assert.False(Grade(New Verifier5_5_5(), MakeDocument(body, Part(Of DocumentSettingsPart)("<w:settings><w:trackRevisions/></w:settings>")), answer))
        ' No tracked insertion; no tracked deletion; an insertion of two runs
        Dim change = Function(find As String, replacement As String) MakeDocument(body.Replace(find, replacement), Part(Of DocumentSettingsPart)("<w:settings/>"))
        Assert.False(GradeWithoutThrowing(New Verifier5_5_5(), change("<w:ins w:id=""1"" w:author=""a"">" & R("食事") & "</w:ins>", R("食事")), answer))
        Assert.False(GradeWithoutThrowing(New Verifier5_5_5(), change("<w:del w:id=""2"" w:author=""a""><w:r><w:delText>献立</w:delText></w:r></w:del>", ""), answer))
        ' The inserted run is split into two runs inside the same w:ins.
        Assert.False(GradeWithoutThrowing(New Verifier5_5_5(), change(R("食事"), R("食") & R("事")), answer))
        ' The target phrase reworded
        Assert.False(GradeWithoutThrowing(New Verifier5_5_5(), change("バランスのよい", "よい"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_6_1()
        Dim first As String = P("無理のない範囲で楽しく活動できるPTAを目指しています。以下に各部、委員会の主な活動をご紹介します。保護者の皆様はご参加くださいますようお願い申し上げます。")
        ' The second paragraph is the target. The failing work keeps only the first paragraph.
        Dim answer As String = MakeDocument(first & P("学年部全体で部長、副部長、書記、会計を選出します。月一回程度の運営委員会に出席します。さまざまな保護者の方、担任の先生と接する機会が増えますので、クラス全体の様子また学校全体の様子がよく分かるようになります。"))
        Assert.True(Grade(New Verifier5_6_1(), answer, answer))
        Assert.False(Grade(New Verifier5_6_1(), MakeDocument(first), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_6_2()
        Dim font As String = "<w:rFonts w:ascii=""HG丸ｺﾞｼｯｸM-PRO"" w:eastAsia=""HG丸ｺﾞｼｯｸM-PRO"" w:hAnsi=""HG丸ｺﾞｼｯｸM-PRO""/>"
        ' The font is set both on the paragraph mark and on the run.
        Dim answer As String = MakeDocument(Para("<w:rPr>" & font & "</w:rPr>", R("PTA活動のご案内", font)))
        Assert.True(Grade(New Verifier5_6_2(), answer, answer))
        Assert.False(Grade(New Verifier5_6_2(), MakeDocument(Para("<w:rPr/>", R("PTA活動のご案内"))), answer))
        ' A run without run properties
        Assert.False(GradeWithoutThrowing(New Verifier5_6_2(), MakeDocument(PP("<w:rPr>" & font & "</w:rPr>", "PTA活動のご案内")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_7_1()
        ' The text sits in one shape of a persisted diagram layout part. The failing work has a
        ' different shape text under the same body.
        Dim diagram = Function(text As String) Part(Of DiagramPersistLayoutPart)("<dsp:drawing><dsp:spTree><dsp:sp><dsp:txBody><a:p><a:r><a:t>" & text & "</a:t></a:r></a:p></dsp:txBody></dsp:sp></dsp:spTree></dsp:drawing>")
        Dim answer As String = MakeDocument(P("簿記の五大要素"), diagram("資産"))
        Assert.True(Grade(New Verifier5_7_1(), answer, answer))
        Assert.False(Grade(New Verifier5_7_1(), MakeDocument(P("簿記の五大要素"), diagram("テキスト")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_7_2()
        ' All four page margins are 1134 twips, which is 2 cm at 567 twips per centimeter.
        Dim margin As String = "<w:sectPr><w:pgMar w:top=""1134"" w:right=""1134"" w:bottom=""1134"" w:left=""1134"" w:header=""851"" w:footer=""992"" w:gutter=""0""/></w:sectPr>"
        Dim answer As String = MakeDocument(P("簿記") & margin)
        Assert.True(Grade(New Verifier5_7_2(), answer, answer))
        ' Replace moves all four margins to 1701 twips, about 3 cm, while the header and footer
        ' distances stay as they are.
        Assert.False(Grade(New Verifier5_7_2(), MakeDocument(P("簿記") & margin.Replace("1134", "1701")), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_7_3()
        Dim black As String = "<w:rPr><w:color w:val=""000000""/></w:rPr>"
        ' A date control whose sdtPr holds the given rPr ahead of an alias named name, around one
        ' run of the date.
        Dim sdt As Func(Of String, String, String) = Function(name, rPr) "<w:sdt><w:sdtPr>" & rPr & "<w:alias w:val=""" & name & """/></w:sdtPr><w:sdtContent>" & R("2020年4月1日") & "</w:sdtContent></w:sdt>"
        Dim parts As Func(Of String, Action(Of MainDocumentPart)) =
            Function(dates)
                Return Sub(m)
                           ' The header paragraph is right-aligned and holds the label run
                           ' followed by the given date markup.
                           WritePart(m.AddNewPart(Of HeaderPart)(), "<w:hdr>" & Para("<w:jc w:val=""right""/>", R("作成日"), dates) & "</w:hdr>")
                           WritePart(m.AddNewPart(Of FooterPart)(), "<w:ftr>" & P("簿記") & "</w:ftr>")
                       End Sub
            End Function
        Dim answer As String = MakeDocument(P("本文"), parts(sdt("日付", black)))
        Assert.True(Grade(New Verifier5_7_3(), answer, answer, TestMode.Quality))
        ' This work has only the footer, with no header and therefore no date control.
        Assert.False(Grade(New Verifier5_7_3(), MakeDocument(P("本文"), Part(Of FooterPart)("<w:ftr>" & P("簿記") & "</w:ftr>")), answer))
        ' The date control under another alias
        Assert.False(Grade(New Verifier5_7_3(), MakeDocument(P("本文"), parts(sdt("発行日", black))), answer))
        ' The date control without run properties
        Assert.False(GradeWithoutThrowing(New Verifier5_7_3(), MakeDocument(P("本文"), parts(sdt("日付", ""))), answer))
        ' Against two controls, the second turned into a run without properties
        Assert.False(GradeWithoutThrowing(New Verifier5_7_3(), MakeDocument(P("本文"), parts(sdt("日付", black) & "<w:r><w:t>2020年4月1日</w:t></w:r>")),
                                          MakeDocument(P("本文"), parts(sdt("日付", black) & sdt("日付", black)))))
    End Sub

End Class
