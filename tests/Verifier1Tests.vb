Imports System.IO

''' <summary>
''' One test for each grader of chapter 1: the model answer passes, a work with the exercise's
''' mistake fails.
''' </summary>
Public Class Verifier1Tests

#Region "共有の部品"
    ''' <summary>The export that 1_3_1 and 1_3_2 expect in Documents, line by line.</summary>
    Private Shared ReadOnly ExportLines As String() = {
        "合同作品展へようこそ！", "* 作品紹介", "> ステンドグラス", "* 展示作品：ランプ・鏡・パネル", "> パンフラワー",
        "* 展示作品：パーティーフラワー・ブーケ・小物", "> 陶芸", "* 展示作品：食器・花器・オブジェ", "* 絵画について",
        "今回は、会場内の休憩スペースに、毎年この作品展に深いご理解とご関心をいただいております「和亜土絵画サークル」の皆さんの油絵と日本画も特別に合同で展示させていただいております。合わせてお楽しみください。",
        "* その他のご案内", "合同作品展の開催期間中、入口ロビーにて、1日2回、午後2時と3時にボーカル＆",
        "ピアノのミニコンサートが開かれます。こちらもぜひお立ち寄りください。",
        "今回参加の各アトリエおよび教室における生徒募集等についてのお問い合わせは、各アトリエおよび教室に直接お願いいたします。"}

    ''' <summary>
    ''' Both 1_3_1 (under Quality) and 1_3_2 read this file. Each test deletes it in Finally, so a
    ''' leftover file cannot make another test pass.
    ''' </summary>
    Private Shared ReadOnly ExportPath As String = Path.Combine(DocumentsFolder, "作品展のお知らせ.txt")

    ''' <summary>A SmartArt drawing part; each item is the inner XML of one shape.</summary>
    Private Shared Sub AddSmartArt(main As MainDocumentPart, ParamArray shapes As String())
        ' Joining the items with the closing and opening shape tags and wrapping the result yields
        ' one dsp:sp per item. For example, items A and B give
        ' <dsp:sp>A</dsp:sp><dsp:sp>B</dsp:sp>. The part is added under the main part through
        ' MakeDocument's parts callback.
        WritePart(main.AddNewPart(Of DiagramPersistLayoutPart)(),
                  "<dsp:drawing><dsp:spTree><dsp:sp>" & String.Join("</dsp:sp><dsp:sp>", shapes) & "</dsp:sp></dsp:spTree></dsp:drawing>")
    End Sub

    ''' <summary>A SmartArt shape's text.</summary>
    Private Shared Function ShapeText(text As String) As String
        ' DrawingML text sits in a:p and a:r under txBody, not in the w: elements that P writes.
        Return "<dsp:txBody><a:p><a:r><a:t>" & text & "</a:t></a:r></a:p></dsp:txBody>"
    End Function

    ''' <summary>A run holding a floating drawing of this name.</summary>
    Private Shared Function Floating(name As String, Optional attributes As String = "") As String
        ' Extra attributes are inserted after name and before the closing slash, so callers pass
        ' whole name="value" pairs. Every drawing gets docPr id 1.
        Return "<w:r><w:drawing><wp:anchor><wp:docPr id=""1"" name=""" & name & """ " & attributes & "/></wp:anchor></w:drawing></w:r>"
    End Function
#End Region

    <Fact>
    Public Sub Verifier1_1_1()
        ' The fragment ends with the closing styleLbl tag, so appending it after each opening tag
        ' yields two complete style labels, node0 and node1.
        Dim label As String = "<dgm:fillClrLst><a:schemeClr val=""accent1""/></dgm:fillClrLst></dgm:styleLbl>"
        Dim answer As String = MakeDocument(P(""), Sub(m)
            AddSmartArt(m, ShapeText("資産"))
            WritePart(m.AddNewPart(Of DiagramColorsPart)(), "<dgm:colorsDef><dgm:catLst><dgm:cat type=""accent1"" pri=""11200""/></dgm:catLst>" &
                      "<dgm:styleLbl name=""node0"">" & label & "<dgm:styleLbl name=""node1"">" & label & "</dgm:colorsDef>")
        End Sub)
        ' Grading the answer against itself must pass before any failing variant means anything.
        Assert.True(Grade(New Verifier1_1_1(), answer, answer))
        ' No SmartArt inserted
        Assert.False(Grade(New Verifier1_1_1(), MakeDocument(P("")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_1_2()
        ' The watermark is a VML shape in a header content control. It is centred on the margin,
        ' at half opacity, with its text in the textpath's string attribute.
        Dim answer As String = MakeDocument(P(""), Sub(m) WritePart(m.AddNewPart(Of HeaderPart)(),
            "<w:hdr><w:sdt><w:sdtContent><w:p><w:r><w:pict><v:shape style=""mso-position-horizontal:center;mso-position-horizontal-relative:margin;" &
            "mso-position-vertical:center;mso-position-vertical-relative:margin""><v:fill opacity="".5""/>" &
            "<v:textpath style=""font-family:&quot;ＭＳ 明朝&quot;;font-size:1pt"" string=""複製を禁ず""/></v:shape></w:pict></w:r></w:p></w:sdtContent></w:sdt></w:hdr>"))
        Assert.True(Grade(New Verifier1_1_2(), answer, answer))
        ' The answer also passes under Quality, where the real-data check runs instead.
        Assert.True(Grade(New Verifier1_1_2(), answer, answer, TestMode.Quality))
        ' No watermark inserted
        Assert.False(Grade(New Verifier1_1_2(), MakeDocument(P("")), answer, TestMode.Quality))
    End Sub

    <Fact>
    Public Sub Verifier1_1_5()
        ' Every document gets a settings part, one header and one footer, and only the header XML
        ' varies.
        Dim make = Function(header As String) MakeDocument(P(""), Sub(m)
            WritePart(m.AddNewPart(Of DocumentSettingsPart)(), "<w:settings/>")
            WritePart(m.AddNewPart(Of HeaderPart)(), "<w:hdr>" & header & "</w:hdr>")
            WritePart(m.AddNewPart(Of FooterPart)(), "<w:ftr>" & P("1") & "</w:ftr>")
        End Sub)
        Dim answer As String = make("<w:p/>")
        Assert.True(Grade(New Verifier1_1_5(), answer, answer))
        Assert.True(Grade(New Verifier1_1_5(), answer, answer, TestMode.Quality))
        ' The header's text left in place
        Assert.False(Grade(New Verifier1_1_5(), make(P("会報")), answer))
        ' Footers of a table whose first cell holds a coloured content control
        Dim sdt As String = "<w:tc><w:sdt><w:sdtPr><w:rPr><w:color w:val=""FF0000""/></w:rPr></w:sdtPr><w:sdtContent><w:p/></w:sdtContent></w:sdt></w:tc>"
        ' A row of two cells. The first cell is a cell-level content control whose run properties
        ' set a red colour.
        Dim row As String = "<w:tr>" & sdt & "<w:tc><w:p/></w:tc></w:tr>"
        ' Builds count footer parts, each holding a table with the given rows, next to a plain
        ' header and settings part.
        Dim footers = Function(count As Integer, rows As String) MakeDocument(P(""), Sub(m)
            WritePart(m.AddNewPart(Of DocumentSettingsPart)(), "<w:settings/>")
            WritePart(m.AddNewPart(Of HeaderPart)(), "<w:hdr><w:p/></w:hdr>")
            For i As Integer = 1 To count
                WritePart(m.AddNewPart(Of FooterPart)(), "<w:ftr><w:tbl><w:tblGrid/>" & rows & "</w:tbl></w:ftr>")
            Next
        End Sub)
        ' The answer holds three footers, each with two identical rows.
        Dim tables As String = footers(3, row & row)
        Assert.True(Grade(New Verifier1_1_5(), tables, tables, TestMode.Quality))
        ' One footer where the answer has three (real data)
        Assert.False(GradeWithoutThrowing(New Verifier1_1_5(), footers(1, row & row), tables, TestMode.Quality))
        ' A row fewer; a row of one cell; a content control without run properties
        For Each rows As String In {row, "<w:tr>" & sdt & "</w:tr>" & row, row.Replace("<w:rPr><w:color w:val=""FF0000""/></w:rPr>", "") & row}
            ' Each variant keeps three footers but changes the rows. GradeWithoutThrowing also
            ' fails the test if a check threw, so each of these must end in a clean False.
            Assert.False(GradeWithoutThrowing(New Verifier1_1_5(), footers(3, rows), tables))
        Next
    End Sub

    <Fact>
    Public Sub Verifier1_2_6()
        ' A content control whose content is a heading paragraph followed by a nested content
        ' control holding the entries.
        Dim answer As String = MakeDocument("<w:sdt><w:sdtContent>" & P("参照文献") & "<w:sdt><w:sdtContent>" & P("文献") & "<w:p/><w:p/></w:sdtContent></w:sdt></w:sdtContent></w:sdt>")
        Assert.True(Grade(New Verifier1_2_6(), answer, answer))
        ' No bibliography inserted
        Assert.False(Grade(New Verifier1_2_6(), MakeDocument(P("")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_2_7()
        ' A floating picture aligned right to the margin and top to the paragraph, with square
        ' wrapping on both sides. Its blip refers to rIdImage, the id that make gives the image
        ' part.
        Dim body As String = "<w:p><w:r><w:t>和食器の名称</w:t></w:r><w:r><w:drawing><wp:anchor><wp:positionH relativeFrom=""margin""><wp:align>right</wp:align></wp:positionH>" &
            "<wp:positionV relativeFrom=""paragraph""><wp:align>top</wp:align></wp:positionV><wp:wrapSquare wrapText=""bothSides""/><wp:docPr id=""1"" name=""陶器_bp.png""/>" &
            "<a:graphic><a:graphicData><pic:pic><pic:blipFill><a:blip r:embed=""rIdImage""/></pic:blipFill></pic:pic></a:graphicData></a:graphic></wp:anchor></w:drawing></w:r></w:p>"
        ' The image part gets ten bytes of content, so the blip's relationship id resolves to an
        ' existing part.
        Dim make = Function(xml As String) MakeDocument(xml, Sub(m) m.AddImagePart(ImagePartType.Png, "rIdImage").FeedData(New MemoryStream(New Byte(9) {})))
        Dim answer As String = make(body)
        Assert.True(Grade(New Verifier1_2_7(), answer, answer))
        ' Another wrapping than the answer's
        Assert.False(Grade(New Verifier1_2_7(), make(body.Replace("bothSides", "largest")), answer))
        ' More text in the picture's paragraph (pattern A)
        Assert.True(Grade(New Verifier1_2_7(), make(body.Replace("名称<", "名称と用途<")), answer))
        ' The picture inline with text
        Assert.False(GradeWithoutThrowing(New Verifier1_2_7(), make(body.Replace("wp:anchor", "wp:inline")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_3_1()
        Dim answer As String = MakeDocument(P("合同作品展"))
        Assert.True(Grade(New Verifier1_3_1(), answer, answer))
        ' The word left unreplaced
        Assert.False(Grade(New Verifier1_3_1(), MakeDocument(P("共同作品展")), answer))
        ' Under Quality the grader also needs the export file. It is written just before the run
        ' and removed in Finally, even if the assertion fails.
        Try
            File.WriteAllLines(ExportPath, ExportLines)
            Assert.True(Grade(New Verifier1_3_1(), answer, answer, TestMode.Quality))
        Finally
            File.Delete(ExportPath)
        End Try
    End Sub

    <Fact>
    Public Sub Verifier1_3_2()
        Dim answer As String = MakeDocument(P(""))
        Try
            File.WriteAllLines(ExportPath, ExportLines)
            Assert.True(Grade(New Verifier1_3_2(), answer, answer))
            ' The file is written again because the passing Edit run deleted it. The last
            ' assertion shows grading fails once no file is left.
            File.WriteAllLines(ExportPath, ExportLines)
            Assert.True(Grade(New Verifier1_3_2(), answer, answer, TestMode.Quality))
            ' No export (the grader deleted the one it passed)
            Assert.False(Grade(New Verifier1_3_2(), answer, answer))
        Finally
            File.Delete(ExportPath)
        End Try
    End Sub

    <Fact>
    Public Sub Verifier1_4_1()
        ' Two SmartArt shapes. The failing variant keeps the first and leaves the second's text
        ' unchanged.
        Dim answer As String = MakeDocument(P(""), Sub(m) AddSmartArt(m, ShapeText("資産"), ShapeText("負債")))
        Assert.True(Grade(New Verifier1_4_1(), answer, answer))
        ' A shape's text left unchanged
        Assert.False(Grade(New Verifier1_4_1(), MakeDocument(P(""), Sub(m) AddSmartArt(m, ShapeText("資産"), ShapeText("テキスト"))), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_2()
        ' The first paragraph carries a section break and the body ends with the final section
        ' properties. Only the columns of that last section vary.
        Dim make = Function(columns As String) MakeDocument("<w:p><w:pPr><w:sectPr><w:docGrid w:linePitch=""360""/></w:sectPr></w:pPr></w:p>" & P("目は膨らみます。") & "<w:sectPr>" & columns & "</w:sectPr>")
        ' Two columns with a separator line between them.
        Dim answer As String = make("<w:cols w:num=""2"" w:sep=""1""/>")
        Assert.True(Grade(New Verifier1_4_2(), answer, answer))
        ' No columns set
        Assert.False(Grade(New Verifier1_4_2(), make(""), answer))
        ' One column as Word writes it: a spacing and no count
        Assert.False(GradeWithoutThrowing(New Verifier1_4_2(), make("<w:cols w:space=""425""/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_3()
        ' The text box sits in mc:AlternateContent, with a VML fallback. cx is its width in EMUs
        ' at 360000 per centimetre, so 3600000 is 10 cm and the failing 9000000 is 25 cm.
        Dim make = Function(cx As String) MakeDocument("<w:p><w:r><w:t>猫の生態について</w:t></w:r><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:anchor>" &
            "<wp:positionH relativeFrom=""column""><wp:posOffset>0</wp:posOffset></wp:positionH><wp:positionV relativeFrom=""paragraph""><wp:posOffset>0</wp:posOffset></wp:positionV>" &
            "<wp:extent cx=""" & cx & """ cy=""600000""/><wp:effectExtent l=""0"" t=""0"" r=""0"" b=""0""/><a:graphic><a:graphicData><wps:wsp><wps:cNvSpPr txBox=""1""/>" &
            "<wps:spPr><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom><a:noFill/></wps:spPr></wps:wsp></a:graphicData></a:graphic></wp:anchor></w:drawing></mc:Choice>" &
            "<mc:Fallback><w:pict><v:shapetype/><v:shape filled=""f"" stroked=""f""/></w:pict></mc:Fallback></mc:AlternateContent></w:r></w:p>")
        Dim answer As String = make("3600000")
        Assert.True(Grade(New Verifier1_4_3(), answer, answer))
        ' No text box inserted
        Assert.False(Grade(New Verifier1_4_3(), MakeDocument(P("猫の生態について")), answer))
        ' A text box wider than the maximum (25 cm)
        Assert.False(Grade(New Verifier1_4_3(), make("9000000"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_1()
        ' A text paragraph, an inline drawing's paragraph and a marker paragraph, in that order.
        ' The SmartArt part itself comes from the parts callback.
        Dim body As String = P("果物などで、食物繊維やビタミンを摂取します。") & "<w:p><w:r><w:drawing><wp:inline/></w:drawing></w:r></w:p>" & P("3つの栄養素")
        Dim answer As String = MakeDocument(body, Sub(m) AddSmartArt(m, ShapeText("炭水化物")))
        Assert.True(Grade(New Verifier1_5_1(), answer, answer))
        ' No SmartArt inserted
        Assert.False(Grade(New Verifier1_5_1(), MakeDocument(body), answer))
        ' An empty paragraph before the SmartArt's paragraph
        Dim work As String = MakeDocument(body.Replace("</w:p><w:p><w:r><w:drawing>", "</w:p><w:p/><w:p><w:r><w:drawing>"), Sub(m) AddSmartArt(m, ShapeText("炭水化物")))
        ' An extra empty paragraph before the drawing's paragraph still passes.
        Assert.True(Grade(New Verifier1_5_1(), work, answer))
        ' No marker paragraph after the SmartArt
        Assert.False(GradeWithoutThrowing(New Verifier1_5_1(), MakeDocument(body.Replace(P("3つの栄養素"), ""), Sub(m) AddSmartArt(m, ShapeText("炭水化物"))), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_2()
        Dim text As String = "わざわざスポーツジムに行かなくても、"
        Dim answer As String = MakeDocument(P(text, "<w:b/>"))
        Assert.True(Grade(New Verifier1_5_2(), answer, answer))
        ' The text left hidden
        Assert.False(Grade(New Verifier1_5_2(), MakeDocument(P(text, "<w:vanish/>")), answer))
        ' The phrase without run properties; a tab's run before the phrase in both documents
        Assert.True(Grade(New Verifier1_5_2(), MakeDocument(P(text)), answer))
        ' Substring(5) drops the "<w:p>" that starts P's output, which is five characters. The tab
        ' run and the text run therefore share one paragraph.
        Dim tabbed As String = MakeDocument("<w:p><w:r><w:tab/></w:r>" & P(text).Substring(5))
        ' The tabbed document is graded only against itself. A tab run before the phrase must not
        ' throw or fail.
        Assert.True(Grade(New Verifier1_5_2(), tabbed, tabbed))
        ' The phrase split across two runs
        Assert.False(GradeWithoutThrowing(New Verifier1_5_2(), MakeDocument("<w:p><w:r><w:t>わざわざ</w:t></w:r>" & P("スポーツジムに行かなくても、").Substring(5)), answer))
        ' The phrase reworded
        Assert.False(GradeWithoutThrowing(New Verifier1_5_2(), MakeDocument(P("スポーツジムに行かなくても、")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_5()
        ' Three paragraphs, with the middle sentence underlined. after sets the run properties of
        ' the last paragraph only.
        Dim make = Function(after As String) MakeDocument(P("前") & P("生活面でも次の項目をこころがけましょう。", "<w:u w:val=""single""/>") & P("後", after))
        Dim answer As String = make("")
        Assert.True(Grade(New Verifier1_5_5(), answer, answer))
        ' The underline also on the next paragraph (VerifyInnerMistake)
        Assert.False(Grade(New Verifier1_5_5(), make("<w:u w:val=""single""/>"), answer))
        ' The sentence only bold; the sentence edited away
        Assert.False(GradeWithoutThrowing(New Verifier1_5_5(), MakeDocument(P("前") & P("生活面でも次の項目をこころがけましょう。", "<w:b/>") & P("後")), answer))
        Assert.False(GradeWithoutThrowing(New Verifier1_5_5(), MakeDocument(P("前") & P("生活面", "<w:u w:val=""single""/>") & P("後")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_6()
        Dim fill = Function(color As String) "<dsp:spPr><a:solidFill><a:schemeClr val=""" & color & """/></a:solidFill></dsp:spPr>"
        ' A bookmarked paragraph with a described picture, then a paragraph with three floating
        ' drawings. The graders tell these drawings apart by name.
        Dim body As String = "<w:p><w:bookmarkStart w:id=""0"" w:name=""記事1""/>" & Floating("図 4", "descr=""猫""") & "</w:p><w:p>" &
            Floating("図表 3") & Floating("図表 1") & Floating("四角形: メモ 2") & "</w:p>"
        Dim answer As String = MakeDocument(body, Sub(m) AddSmartArt(m, fill("accent1"), fill("accent1")))
        Assert.True(Grade(New Verifier1_5_6(), answer, answer))
        ' The second SmartArt shape's colour changed
        Assert.False(Grade(New Verifier1_5_6(), MakeDocument(body, Sub(m) AddSmartArt(m, fill("accent1"), fill("accent2"))), answer))
        ' 図表 3 renamed; a SmartArt shape filled with an RGB colour
        Assert.False(GradeWithoutThrowing(New Verifier1_5_6(), MakeDocument(body.Replace("図表 3", "図表 9"), Sub(m) AddSmartArt(m, fill("accent1"), fill("accent1"))), answer))
        ' Only the element changes from schemeClr to srgbClr. The val attribute stays "accent1".
        Assert.False(GradeWithoutThrowing(New Verifier1_5_6(), MakeDocument(body, Sub(m) AddSmartArt(m, fill("accent1"), fill("accent1").Replace("schemeClr", "srgbClr"))), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_6_1()
        ' The heading runs carry a red colour, a size of 40 half-points (20 pt) and a solid text
        ' outline.
        Dim effect As String = "<w:rFonts w:hint=""eastAsia""/><w:color w:val=""FF0000""/><w:sz w:val=""40""/><w:szCs w:val=""40""/><w14:textOutline><w14:prstDash w14:val=""solid""/></w14:textOutline>"
        Dim centered As String = "<w:p><w:pPr><w:jc w:val=""center""/></w:pPr>"
        ' The headings are centred paragraphs with the effect properties. The body paragraph has
        ' an empty pPr and only a font hint, so the replacements below can target it by
        ' "<w:p><w:pPr/>".
        Dim xml As String = String.Concat({"ザックリと日本の歴史", "旧石器時代から古墳時代"}.Select(Function(t) P(t, effect).Replace("<w:p>", centered))) &
            P("私たち日本人の祖先は、", "<w:rFonts w:hint=""eastAsia""/>").Replace("<w:p>", "<w:p><w:pPr/>")
        ' String.Replace changes every occurrence in xml. For example, removing the jc element
        ' un-centres both headings, and "</w:pPr><w:r>" occurs only in the headings, because the
        ' body's pPr is self-closed.
        Dim make = Function(this As String, that As String) MakeDocument(xml.Replace(this, that))
        Dim answer As String = MakeDocument(xml)
        Assert.True(Grade(New Verifier1_6_1(), answer, answer))
        ' The body text also centred
        Assert.False(Grade(New Verifier1_6_1(), make("<w:p><w:pPr/>", centered), answer))
        ' The body text without paragraph properties; a tab run before each heading's text
        Assert.True(GradeWithoutThrowing(New Verifier1_6_1(), make("<w:pPr/>", ""), answer))
        Assert.True(GradeWithoutThrowing(New Verifier1_6_1(), make("</w:pPr><w:r>", "</w:pPr><w:r><w:tab/></w:r><w:r>"), answer))
        ' The body text's run with no properties, or with no fonts anywhere, in both
        For Each plain In {make("<w:rPr><w:rFonts w:hint=""eastAsia""/></w:rPr>", ""), make("w:rFonts w:hint=""eastAsia""", "w:lang w:val=""ja-JP""")}
            ' Each variant is graded against itself. The checks must neither throw nor fail when
            ' the body run lacks rPr or when no run carries rFonts.
            Assert.True(GradeWithoutThrowing(New Verifier1_6_1(), plain, plain))
        Next
        ' The headings left aligned; a heading split in two runs
        Assert.False(GradeWithoutThrowing(New Verifier1_6_1(), make("<w:jc w:val=""center""/>", ""), answer))
        ' Moves the first heading's last character into a run of its own.
        Assert.False(GradeWithoutThrowing(New Verifier1_6_1(), make("史</w:t>", "</w:t></w:r><w:r><w:t>史</w:t>"), answer))
        ' A heading reworded; the body text reworded
        For Each reworded In {make("ザックリ", "ざっくり"), make("祖先は", "先祖は")}
            Assert.False(GradeWithoutThrowing(New Verifier1_6_1(), reworded, answer))
        Next
    End Sub

    <Fact>
    Public Sub Verifier1_6_2()
        ' One table of one cell, with a width of 2000 dxa (twentieths of a point, so 100 pt).
        Dim answer As String = MakeDocument("<w:tbl><w:tr><w:tc><w:tcPr><w:tcW w:w=""2000"" w:type=""dxa""/></w:tcPr>" & P("時代") & "</w:tc></w:tr></w:tbl>")
        Assert.True(Grade(New Verifier1_6_2(), answer, answer))
        ' No table made
        Assert.False(Grade(New Verifier1_6_2(), MakeDocument(P("時代")), answer))
    End Sub

End Class
