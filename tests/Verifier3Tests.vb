''' <summary>
''' Checks the chapter 3 graders, each with one or more xUnit facts. Each fact builds an answer
''' document and works that differ from it in one property, then asserts that Grade passes the
''' answer and fails the work. Documents are assembled from XML fragments by the PR and Drawing
''' helpers together with shared helpers such as P, PP and MakeDocument. Extra package parts are
''' attached by actions on the main document part, joined with Delegate.Combine or invoked one after
''' another in a lambda. Modes lets a case repeat in both test modes, and partial works go through
''' GradeWithoutThrowing.
''' </summary>
Public Class Verifier3Tests

    ''' <summary>A paragraph of one run holding runXml.</summary>
    Private Function PR(runXml As String) As String
        ' runXml is inserted raw into a run that has no run properties.
        Return "<w:p><w:r>" & runXml & "</w:r></w:p>"
    End Function

    ''' <summary>A drawing: inline > graphic > graphicData; inlineXml goes before the graphic.</summary>
    Private Function Drawing(graphicData As String, Optional uri As String = "", Optional inlineXml As String = "") As String
        ' uri is written into graphicData's uri attribute, empty by default. inlineXml, such as a
        ' wp:docPr, goes inside wp:inline before a:graphic.
        Return "<w:drawing><wp:inline>" & inlineXml & "<a:graphic><a:graphicData uri=""" & uri & """>" &
               graphicData & "</a:graphicData></a:graphic></wp:inline></w:drawing>"
    End Function

    ''' <summary>
    ''' Tests that loop over this array expect the same outcome in Edit and in Quality mode.
    ''' </summary>
    Private ReadOnly Modes As TestMode() = {TestMode.Edit, TestMode.Quality}

    <Fact>
    Public Sub Verifier3_1_1()
        ' 最後の 3 段落を縦置きの新しいセクションにする。誤り: 向きを横のまま
        Dim make = Function(orient As String) MakeDocument(
            "<w:p><w:pPr><w:sectPr><w:pgSz w:orient=""landscape""/></w:sectPr></w:pPr></w:p>" &
            String.Concat(Enumerable.Repeat("<w:p w:rsidR=""00000001""/>", 3)) &
            "<w:sectPr w:rsidR=""00000001""><w:pgSz" & orient & "/><w:docGrid w:linePitch=""360""/></w:sectPr>")
        ' The first paragraph ends a landscape section. The final body sectPr has no orient in the
        ' answer, and the failing work adds landscape there only.
        Assert.True(Grade(New Verifier3_1_1(), make(""), make("")))
        Assert.False(Grade(New Verifier3_1_1(), make(" w:orient=""landscape"""), make("")))
    End Sub

    <Fact>
    Public Sub Verifier3_1_2()
        Dim answer As String = MakeDocument(P("袖"))
        Assert.True(Grade(New Verifier3_1_2(), MakeDocument(P("袖")), answer))
        ' The failing work differs from the answer only in the paragraph's text.
        Assert.False(Grade(New Verifier3_1_2(), MakeDocument(P("そで")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_1_3()
        ' 表と行のセルの間隔。誤り: 間隔なし
        Dim make = Function(spacing As String) MakeDocument(
            "<w:tbl><w:tblPr>" & spacing & "<w:tblCellMar><w:top w:w=""0""/><w:bottom w:w=""0""/></w:tblCellMar></w:tblPr>" &
            "<w:tr><w:trPr>" & spacing & "</w:trPr><w:tc><w:tcPr><w:tcW w:type=""auto""/></w:tcPr><w:p/></w:tc></w:tr></w:tbl>")
        ' The same spacing element goes into both tblPr and trPr. The zero top and bottom cell
        ' margins stay fixed, so the failing work lacks only the spacing.
        Dim answer As String = make("<w:tblCellSpacing w:w=""20""/>")
        Assert.True(Grade(New Verifier3_1_3(), answer, answer))
        Assert.False(Grade(New Verifier3_1_3(), make(""), answer))
        ' 表の既定のセル余白なし
        Assert.False(GradeWithoutThrowing(New Verifier3_1_3(), MakeDocument("<w:tbl><w:tblPr><w:tblCellSpacing w:w=""20""/></w:tblPr><w:tr/></w:tbl>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_1_4()
        ' 範囲を 2 段組み（2 段目が狭い）にする。誤り: 2 段目が広い
        Dim section = Function(columns As String) MakeDocument(
            "<w:p><w:pPr/></w:p>" & P("必要な道具と素材") & P("目数段数カウンター") & "<w:p><w:pPr><w:sectPr>" & columns & "</w:sectPr></w:pPr></w:p>")
        ' num 2 and equalWidth 0 are fixed, so only the order of the two widths varies. The answer
        ' has 5000 then 3000, making the second column the narrower one.
        Dim make = Function(widths As String) section("<w:cols w:num=""2"" w:equalWidth=""0"">" & widths & "</w:cols>")
        Dim answer As String = make("<w:col w:w=""5000""/><w:col w:w=""3000""/>")
        Assert.True(Grade(New Verifier3_1_4(), answer, answer))
        Assert.False(Grade(New Verifier3_1_4(), make("<w:col w:w=""3000""/><w:col w:w=""5000""/>"), answer))
        ' 等幅の 2 段（equalWidth なし）、1 段（num なし）
        For Each columns In {"<w:cols w:num=""2"" w:space=""425""/>", "<w:cols w:space=""425""/>"}
            Assert.False(GradeWithoutThrowing(New Verifier3_1_4(), section(columns), answer))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_1_5()
        ' 3D モデルの向きを変える。誤り: 回転なし
        Dim model = Function(rotation As String, lights As String) MakeDocument(P("a") & PR("<mc:AlternateContent xmlns:am3d=""http://schemas.microsoft.com/office/drawing/2017/model3d"">" &
            "<mc:Choice Requires=""am3d"">" & Drawing("<am3d:model3d><am3d:camera><am3d:pos x=""0"" y=""0"" z=""1""/><am3d:up dx=""0"" dy=""1"" dz=""0""/>" &
                "<am3d:lookAt x=""0"" y=""0"" z=""0""/><am3d:perspective fov=""1""/></am3d:camera><am3d:trans>" &
                "<am3d:meterPerModelUnit n=""1"" d=""1""/><am3d:preTrans dx=""0"" dy=""0"" dz=""0""/><am3d:scale>" &
                "<am3d:sx n=""1"" d=""1""/><am3d:sy n=""1"" d=""1""/><am3d:sz n=""1"" d=""1""/></am3d:scale>" &
                "<am3d:rot ax=""" & rotation & """/><am3d:postTrans dx=""0"" dy=""0"" dz=""0""/></am3d:trans>" &
                "<am3d:ambientLight><am3d:clr/><am3d:illuminance n=""1"" d=""1""/></am3d:ambientLight>" & lights & "</am3d:model3d>",
                "http://schemas.microsoft.com/office/drawing/2017/model3d") & "</mc:Choice></mc:AlternateContent>"))
        ' Models built by make have no point lights; model inserts lights after the ambient light.
        Dim make = Function(rotation As String) model(rotation, "")
        Dim answer As String = make("1800000")
        Assert.True(Grade(New Verifier3_1_5(), answer, answer))
        Assert.False(Grade(New Verifier3_1_5(), make("0"), answer))
        ' 点光源が解答より多い、少ない
        Dim light As String = "<am3d:ptLight><am3d:clr/><am3d:intensity n=""1"" d=""1""/><am3d:pos x=""1"" y=""1"" z=""1""/></am3d:ptLight>"
        ' Here the answer itself has one point light and the work has two, with the same rotation.
        ' The light count is the only difference.
        Assert.False(Grade(New Verifier3_1_5(), model("1800000", light & light), model("1800000", light)))
        ' The reverse: a work with no point lights, graded against an answer that has one.
        Assert.False(GradeWithoutThrowing(New Verifier3_1_5(), answer, model("1800000", light)))
    End Sub

    <Fact>
    Public Sub Verifier3_1_6()
        ' フッターはスタイル付きの段落を持つコンテンツコントロールだけ。誤り: ヘッダーを残す（実データの採点でも誤り）
        Dim footer As String = "<w:ftr><w:sdt><w:sdtPr><w:placeholder><w:docPart w:val=""x""/></w:placeholder><w:dataBinding w:xpath=""/x""/></w:sdtPr>" &
            "<w:sdtContent>" & PP("<w:pStyle w:val=""F""/>", "ハンドメイド教室「セーターの編み方」") & "</w:sdtContent></w:sdt></w:ftr>"
        ' Joins a footer part action with a styles part action that defines styleId F named
        ' "footer". The combined delegate runs both in order.
        Dim withFooter = Function(ftr As String) [Delegate].Combine(Part(Of FooterPart)(ftr),
            Part(Of StyleDefinitionsPart)("<w:styles><w:style w:styleId=""F""><w:name w:val=""footer""/></w:style></w:styles>"))
        Dim parts As Action(Of MainDocumentPart) = withFooter(footer)
        Dim answer As String = MakeDocument(P("a"), parts)
        ' The mistake adds an empty header part on top of the same footer and styles.
        Dim mistake As String = MakeDocument(P("a"), [Delegate].Combine(parts, Part(Of HeaderPart)("<w:hdr/>")))
        Assert.True(Grade(New Verifier3_1_6(), answer, answer))
        ' The mistake is graded only in Quality mode.
        Assert.False(Grade(New Verifier3_1_6(), mistake, answer, TestMode.Quality))
        ' 対象の文字列の段落がない、段落にスタイル ID がない（配置だけ）
        For Each changed In {footer.Replace("「セーターの編み方」", ""), footer.Replace("<w:pStyle w:val=""F""/>", "<w:jc w:val=""center""/>")}
            Assert.False(GradeWithoutThrowing(New Verifier3_1_6(), MakeDocument(P("a"), withFooter(changed)), answer))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_2_3()
        ' SmartArt の配色を変える。誤り: 元の配色のまま
        Dim diagram = Function(category As String, points As String) MakeDocument(P("a"),
            Sub(m)
                ' Part(Of T)(xml) yields an action that is invoked with m at once, so both parts
                ' are added in one lambda without Delegate.Combine.
                Part(Of DiagramColorsPart)("<dgm:colorsDef><dgm:catLst><dgm:cat type=""" & category & """/></dgm:catLst>" &
                    "<dgm:styleLbl name=""node0""><dgm:fillClrLst><a:schemeClr val=""accent3""/></dgm:fillClrLst></dgm:styleLbl>" &
                    "<dgm:styleLbl name=""node1""><dgm:fillClrLst><a:schemeClr val=""accent4""/></dgm:fillClrLst></dgm:styleLbl></dgm:colorsDef>")(m)
                Part(Of DiagramDataPart)("<dgm:dataModel><dgm:ptLst>" & points & "</dgm:ptLst></dgm:dataModel>")(m)
            End Sub)
        ' category goes into the cat type attribute: "colorful" for the answer, "accent1" for the
        ' failure.
        Dim make = Function(category As String) diagram(category, "")
        Dim answer As String = make("colorful")
        Assert.True(Grade(New Verifier3_2_3(), answer, answer))
        Assert.False(Grade(New Verifier3_2_3(), make("accent1"), answer))
        ' 図形の文字を消す（図形の数は同じ）
        Assert.False(GradeWithoutThrowing(New Verifier3_2_3(), diagram("colorful", "<dgm:pt><dgm:t><a:p/></dgm:t></dgm:pt>"),
            diagram("colorful", "<dgm:pt><dgm:t><a:p><a:r><a:t>水やり</a:t></a:r></a:p></dgm:t></dgm:pt>")))
    End Sub

    <Fact>
    Public Sub Verifier3_2_4()
        ' 図に光彩（18pt）を付ける。誤り: 大きさが違う
        Dim glow = Function(radius As String, color As String) MakeDocument(PR(Drawing(
            "<pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""じょうろ.png""/></pic:nvPicPr><pic:spPr><a:effectLst><a:glow rad=""" & radius & """>" & color & "</a:glow></a:effectLst></pic:spPr></pic:pic>")))
        ' The accent4 scheme color with its satMod and alpha stays fixed, so only the glow radius
        ' varies.
        Dim make = Function(radius As String) glow(radius, "<a:schemeClr val=""accent4""><a:satMod val=""175000""/><a:alpha val=""40000""/></a:schemeClr>")
        ' The glow radius is in EMU, 12700 per point, so 228600 is 18 pt and the failing 127000 is
        ' 10 pt.
        Dim answer As String = make("228600")
        Assert.True(Grade(New Verifier3_2_4(), answer, answer))
        Assert.False(Grade(New Verifier3_2_4(), make("127000"), answer))
        ' テーマにない色の光彩
        Assert.False(GradeWithoutThrowing(New Verifier3_2_4(), glow("228600", "<a:srgbClr val=""FFC000""/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_2_5()
        ' 図を行内に置く。誤り: 浮動のまま
        Dim make = Function(placement As String) MakeDocument(P("害虫") & PR("<w:drawing><wp:" & placement & "/></w:drawing>"))
        Dim answer As String = make("inline")
        For Each mode In Modes
            Assert.True(Grade(New Verifier3_2_5(), answer, answer, mode))
            Assert.False(Grade(New Verifier3_2_5(), make("anchor"), answer, mode))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_3_1()
        ' 2 段落にブックマークを付ける。誤り: 付けない
        Dim answer As String = MakeDocument("<w:p><w:bookmarkStart w:id=""0"" w:name=""軽食の内容""/><w:r><w:t>ドリンク類</w:t></w:r></w:p>" &
            "<w:p><w:r><w:t>焼き菓子類</w:t></w:r><w:bookmarkEnd w:id=""0""/></w:p>")
        Assert.True(Grade(New Verifier3_3_1(), answer, answer))
        Assert.False(Grade(New Verifier3_3_1(), MakeDocument(P("ドリンク類") & P("焼き菓子類")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_4_2()
        ' 「参照2」の段落が解答と同じ（ここでは見出しの次の段落）。誤り: 見出しにも付ける（実データの採点でも誤り）
        Dim r As String = "<w:rPr><w:rStyle w:val=""R""/></w:rPr>"
        ' Defines character style R named "Intense Reference". The same action is passed to every
        ' make call.
        Dim styles = Part(Of StyleDefinitionsPart)("<w:styles><w:style w:type=""character"" w:styleId=""R""><w:name w:val=""Intense Reference""/></w:style></w:styles>")
        ' The second and fourth paragraphs take r, the third takes none, and the first takes
        ' heading. The failure puts r on the first paragraph as well.
        Dim make = Function(heading As String) MakeDocument(PP(heading, "猫の習性") & PP(r, "毛繕い") & PP("", "猫の身体") & PP(r, "足"), styles)
        Dim answer As String = make("")
        For Each mode In Modes
            Assert.True(Grade(New Verifier3_4_2(), answer, answer, mode))
            Assert.False(Grade(New Verifier3_4_2(), make(r), answer, mode))
        Next
        ' 見出しに「参照2」、ほかは段落の書式なし、最後の段落が「猫の身体」
        Dim headings As String = MakeDocument(PP(r, "猫の習性") & P("毛繕い") & P("足") & PP(r, "猫の身体"), styles)
        Assert.True(Grade(New Verifier3_4_2(), headings, headings))
        ' スタイルの部品に「参照2」がない文書（見出しには段落スタイル）
        Dim plain As String = MakeDocument(PP("<w:pStyle w:val=""1""/>", "猫の習性") & P("毛繕い") & P("猫の身体") & P("足"), Part(Of StyleDefinitionsPart)("<w:styles/>"))
        Assert.True(Grade(New Verifier3_4_2(), plain, plain))
    End Sub

    <Fact>
    Public Sub Verifier3_4_3()
        ' フッターに右揃えのページ番号。誤り: ヘッダーにも入れる（実データの採点でも誤り）
        Dim footer = Part(Of FooterPart)("<w:ftr><w:sdt><w:sdtContent><w:p><w:pPr><w:jc w:val=""right""/></w:pPr><w:r><w:t>p.</w:t></w:r>" &
            "<w:r><w:instrText xml:space=""preserve""> PAGE    \* MERGEFORMAT </w:instrText></w:r></w:p></w:sdtContent></w:sdt></w:ftr>")
        Dim answer As String = MakeDocument(P("a"), footer)
        ' The mistake keeps the footer and adds a header paragraph with "p.".
        Dim mistake As String = MakeDocument(P("a"), [Delegate].Combine(footer, Part(Of HeaderPart)("<w:hdr>" & P("p.") & "</w:hdr>")))
        For Each mode In Modes
            Assert.True(Grade(New Verifier3_4_3(), answer, answer, mode))
            Assert.False(Grade(New Verifier3_4_3(), mistake, answer, mode))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_4_4()
        ' 資料文献（書籍）を登録し、文の後に引用を入れる。誤り: 市区町村も入れる
        Dim cited As String = "<w:p><w:r><w:t>猫のひげは名残だそうです。</w:t></w:r><w:r><w:instrText xml:space=""preserve""> CITATION 山田太18 \l 1041 </w:instrText></w:r>" &
            "<w:r><w:t xml:space=""preserve""> [山田太郎 2018]</w:t></w:r></w:p>"
        ' Adds a bibliography custom XML part holding one book source. more is inserted between
        ' Year and Publisher.
        Dim source = Function(more As String) New Action(Of MainDocumentPart)(Sub(m) WritePart(m.AddCustomXmlPart(CustomXmlPartType.Bibliography),
                "<b:Sources xmlns:b=""http://schemas.openxmlformats.org/officeDocument/2006/bibliography""><b:Source><b:SourceType>Book</b:SourceType>" &
                "<b:Author><b:Author><b:NameList><b:Person><b:Last>山田</b:Last><b:First>太郎</b:First></b:Person></b:NameList></b:Author></b:Author>" &
                "<b:Title>猫の不思議</b:Title><b:Year>2018</b:Year>" & more & "<b:Publisher>ねずみ出版社</b:Publisher></b:Source></b:Sources>"))
        Dim make = Function(more As String) MakeDocument(cited, source(more))
        Dim answer As String = make("")
        Assert.True(Grade(New Verifier3_4_4(), answer, answer))
        ' The only difference is an extra City element in the source.
        Assert.False(Grade(New Verifier3_4_4(), make("<b:City>東京</b:City>"), answer))
        ' 引用を入れない
        Assert.False(Grade(New Verifier3_4_4(), MakeDocument(P("猫のひげは名残だそうです。"), source("")), answer))
        ' 資料文献が 2 つ目のカスタム XML、カスタム XML がない
        Dim other As Action(Of MainDocumentPart) = Sub(m) WritePart(m.AddCustomXmlPart(CustomXmlPartType.CustomXml), "<x/>")
        ' A plain custom XML part is added first, so the bibliography is the second custom XML
        ' part. The grade still passes.
        Assert.True(Grade(New Verifier3_4_4(), MakeDocument(cited, [Delegate].Combine(other, source(""))), answer))
        ' The citation is present, but the document has no custom XML part at all.
        Assert.False(GradeWithoutThrowing(New Verifier3_4_4(), MakeDocument(cited), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_1()
        ' SmartArt のスタイルを変える。誤り: 元のスタイルのまま
        Dim make = Function(style As String) MakeDocument(PR(Drawing("", "http://schemas.openxmlformats.org/drawingml/2006/diagram")),
            Sub(m)
                Part(Of DiagramPersistLayoutPart)("<dsp:drawing><dsp:spTree/></dsp:drawing>")(m)
                Part(Of DiagramStylePart)("<dgm:styleDef uniqueId=""urn:microsoft.com/office/officeart/2005/8/quickstyle/" & style & """/>")(m)
            End Sub)
        ' "3d4" for the answer, "simple1" for the failure.
        Dim answer As String = make("3d4")
        Assert.True(Grade(New Verifier3_5_1(), answer, answer))
        Assert.False(Grade(New Verifier3_5_1(), make("simple1"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_3()
        ' 表に代替テキスト。誤り: なし
        Dim make = Function(properties As String) MakeDocument("<w:tbl><w:tblPr>" & properties & "</w:tblPr><w:tr><w:tc><w:p/></w:tc></w:tr></w:tbl>")
        ' Both caption and description are set; the failing table has neither.
        Dim answer As String = make("<w:tblCaption w:val=""講座""/><w:tblDescription w:val=""一覧""/>")
        Assert.True(Grade(New Verifier3_5_3(), answer, answer))
        Assert.False(Grade(New Verifier3_5_3(), make(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_4()
        ' 本文の書式を解除する。誤り: 表題の書式も解除する（実データの採点でも誤り）
        Dim make = Function(title As String) MakeDocument(P("お馴染みの森田花江先生をお迎えしての俳句教室も開催されます。") & P("『渓谷散歩』講座一覧", title))
        Dim answer As String = make("<w:b/><w:sz w:val=""32""/>")
        For Each mode In Modes
            Assert.True(Grade(New Verifier3_5_4(), answer, answer, mode))
            Assert.False(Grade(New Verifier3_5_4(), make(""), answer, mode))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_5_5()
        ' サブタイトル（件名）を入れる。誤り: 入れない
        Dim make = Function(subject As String) MakeDocument(P("a"), Sub(m) m.OpenXmlPackage.PackageProperties.Subject = subject)
        Dim answer As String = make("俳句教室")
        Assert.True(Grade(New Verifier3_5_5(), answer, answer))
        Assert.False(Grade(New Verifier3_5_5(), make(Nothing), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_6()
        ' 範囲の段落のインデントと行間。誤り: 別の段落にもインデント（実データの採点でも誤り）
        Dim format As String = "<w:spacing w:line=""360"" w:lineRule=""auto""/><w:ind w:left=""420""/>"
        Dim make = Function(more As String) MakeDocument(more & PP(format, "秋の中央渓谷は") & PP(format, "皆さまのお申し込みをお待ちしています。"))
        Dim answer As String = make("")
        For Each mode In Modes
            Assert.True(Grade(New Verifier3_5_6(), answer, answer, mode))
            ' Adds a paragraph with the same format before the target range.
            Assert.False(Grade(New Verifier3_5_6(), make(PP(format, "□準備するもの")), answer, mode))
        Next
        ' 行間なし（段落後の間隔だけ）
        Dim after As String = MakeDocument(PP("<w:spacing w:after=""120""/><w:ind w:left=""420""/>", "秋の中央渓谷は") & PP(format, "皆さまのお申し込みをお待ちしています。"))
        Assert.False(GradeWithoutThrowing(New Verifier3_5_6(), after, answer))
        ' 範囲の最初の文を書き換えた
        Assert.False(GradeWithoutThrowing(New Verifier3_5_6(), MakeDocument(PP(format, "秋の渓谷は") & PP(format, "皆さまのお申し込みをお待ちしています。")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_7()
        ' 図形の文字を中央揃えに。誤り: 左揃えのまま
        Dim make = Function(justification As String) MakeDocument(PR(Drawing(
            "<wps:wsp><wps:txbx><w:txbxContent>" & PP("<w:jc w:val=""" & justification & """/>", "中央町カルチャー教室").Replace("<w:r>", "<w:r><w:rPr><w:sz w:val=""40""/></w:rPr>") &
            "</w:txbxContent></wps:txbx></wps:wsp>", "", "<wp:docPr id=""5"" name=""四角形: 角を丸くする 5""/>")))
        Dim answer As String = make("center")
        Assert.True(Grade(New Verifier3_5_7(), answer, answer))
        Assert.False(Grade(New Verifier3_5_7(), make("left"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_7_1()
        ' 文字を赤い線の楕円で囲む。誤り: 線の色が違う
        Dim make = Function(color As String) MakeDocument("<w:p><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:anchor>" &
            "<wp:positionH relativeFrom=""column""><wp:posOffset>-100000</wp:posOffset></wp:positionH>" &
            "<wp:positionV relativeFrom=""paragraph""><wp:posOffset>300000</wp:posOffset></wp:positionV><wp:extent cx=""1"" cy=""1""/>" &
            "<wp:effectExtent l=""0"" t=""0"" r=""0"" b=""0""/><a:graphic><a:graphicData><wps:wsp><wps:cNvSpPr/><wps:spPr><a:prstGeom prst=""ellipse""/><a:noFill/>" &
            "<a:ln><a:solidFill><a:srgbClr val=""" & color & """/></a:solidFill></a:ln></wps:spPr></wps:wsp></a:graphicData></a:graphic></wp:anchor></w:drawing>" &
            "</mc:Choice><mc:Fallback><w:pict><v:oval/></w:pict></mc:Fallback></mc:AlternateContent></w:r><w:r><w:t>ネットワーク研修</w:t></w:r></w:p>")
        Dim answer As String = make("FF0000")
        Assert.True(Grade(New Verifier3_7_1(), answer, answer))
        Assert.False(Grade(New Verifier3_7_1(), make("0000FF"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_7_2()
        ' ヘッダーの内容を削除する。誤り: 残す
        Dim author As Action(Of MainDocumentPart) = Sub(m) m.OpenXmlPackage.PackageProperties.LastModifiedBy = "森田"
        Dim answer As String = MakeDocument(P("a"), author)
        Dim mistake As String = MakeDocument(P("a"), [Delegate].Combine(author, Part(Of HeaderPart)("<w:hdr>" & P("案内") & "</w:hdr>")))
        For Each mode In Modes
            Assert.True(Grade(New Verifier3_7_2(), answer, answer, mode))
            Assert.False(Grade(New Verifier3_7_2(), mistake, answer, mode))
        Next
    End Sub

    <Fact>
    Public Sub Verifier3_7_3()
        ' 文書フォルダーにテンプレートとして保存する。誤り: 保存しない
        Dim answer As String = MakeDocument(P("a"))
        ' The template's file name under DocumentsFolder.
        Dim template As String = IO.Path.Combine(DocumentsFolder, "研修案内のひな型.dotx")
        ' The template file does not exist yet, so the grade must fail.
        Assert.False(Grade(New Verifier3_7_3(), answer, answer))
        ' The folder must exist before the template is written; CreateDirectory does nothing if it
        ' is already there.
        IO.Directory.CreateDirectory(DocumentsFolder)
        Try
            ' An empty file under that name is enough for the grade to pass here.
            IO.File.WriteAllText(template, "")
            Assert.True(Grade(New Verifier3_7_3(), answer, answer))
        Finally
            ' The template is removed in Finally, even after a failed assertion, so later runs
            ' start without it.
            IO.File.Delete(template)
        End Try
    End Sub

End Class
