Imports System.IO

''' <summary>
''' Tests of the graders of chapter 2: the model answer passes, a work with the exercise's mistake
''' fails.
''' </summary>
Public Class Verifier2Tests

#Region "Snippets"
    ''' <summary>An inline drawing whose graphic data holds graphicXml.</summary>
    Private Shared Function Drawing(graphicXml As String) As String
        ' Wraps graphicXml in the fixed chain inline > graphic > graphicData. Shape, TextBox and
        ' Picture all build on it, so every drawing they make has the same nesting.
        Return "<w:drawing><wp:inline><a:graphic><a:graphicData>" & graphicXml & "</a:graphicData></a:graphic></wp:inline></w:drawing>"
    End Function

    ''' <summary>A paragraph holding one drawing.</summary>
    Private Shared Function Shape(graphicXml As String) As String
        ' Puts the drawing in one run inside its own paragraph, so each call adds exactly one body
        ' paragraph to the work.
        Return "<w:p><w:r>" & Drawing(graphicXml) & "</w:r></w:p>"
    End Function

    ''' <summary>A paragraph holding a text box of the given paragraphs.</summary>
    Private Shared Function TextBox(paragraphs As String) As String
        ' The given paragraphs go into w:txbxContent inside a wps:wsp shape. They are therefore
        ' nested in the drawing rather than being body paragraphs. For example, TextBox(P("x"))
        ' yields one body paragraph whose only content is the run holding the drawing.
        Return Shape("<wps:wsp><wps:txbx><w:txbxContent>" & paragraphs & "</w:txbxContent></wps:txbx></wps:wsp>")
    End Function

    ''' <summary>A paragraph holding a picture named name; blip is the inner XML of a:blip.</summary>
    Private Shared Function Picture(name As String, Optional blip As String = "") As String
        ' name is written into the cNvPr name attribute, and blip is inserted unescaped between
        ' the a:blip tags. With the default empty blip, the picture has no extension list and no
        ' r:embed reference. The id is always 1, so two pictures in one document share it.
        Return Shape("<pic:pic><pic:nvPicPr><pic:cNvPr id=""1"" name=""" & name & """/></pic:nvPicPr><pic:blipFill><a:blip>" & blip & "</a:blip></pic:blipFill></pic:pic>")
    End Function
#End Region

    <Fact>
    Public Sub Verifier2_2_1()
        ' Builds a content control holding three AlternateContent elements. Only the third
        ' declares the am3d namespace and carries the model after two empty ones. rotation goes
        ' into the ax attribute of am3d:rot, which is the only value that differs between works.
        Dim model3d = Function(rotation As String) MakeDocument("<w:sdt><w:sdtContent><w:p><w:r>" &
            "<mc:AlternateContent/><mc:AlternateContent/><mc:AlternateContent xmlns:am3d=""http://schemas.microsoft.com/office/drawing/2017/model3d""><mc:Choice Requires=""am3d"">" &
            Drawing("<am3d:model3d><am3d:camera><am3d:pos x=""0"" y=""0"" z=""9""/><am3d:up dx=""0"" dy=""1"" dz=""0""/><am3d:lookAt x=""0"" y=""0"" z=""0""/><am3d:perspective fov=""2""/></am3d:camera>" &
                "<am3d:trans><am3d:meterPerModelUnit n=""1"" d=""1""/><am3d:preTrans dx=""0"" dy=""0"" dz=""0""/><am3d:scale><am3d:sx n=""1"" d=""1""/><am3d:sy n=""1"" d=""1""/><am3d:sz n=""1"" d=""1""/></am3d:scale>" &
                "<am3d:rot ax=""" & rotation & """/><am3d:postTrans dx=""0"" dy=""0"" dz=""0""/></am3d:trans><am3d:ambientLight><am3d:clr/><am3d:illuminance n=""1"" d=""1""/></am3d:ambientLight></am3d:model3d>") &
            "</mc:Choice></mc:AlternateContent></w:r></w:p></w:sdtContent></w:sdt>")
        ' The passing work is built by a separate call with the same rotation, so the pass rests
        ' on equal content rather than on grading the answer file against itself.
        Dim answer As String = model3d("1200000")
        Assert.True(Grade(New Verifier2_2_1(), model3d("1200000"), answer))
        ' With "0" the document differs from the answer only in the ax attribute.
        Assert.False(Grade(New Verifier2_2_1(), model3d("0"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_4()
        ' Mail is shared by the answer and every work, so the cases differ only in the symbol run
        ' and in whether a text box is present.
        Const Mail As String = "<w:r><w:t>メール：waado-school@example.com</w:t></w:r>"
        Dim answer As String = MakeDocument(TextBox("<w:p><w:r><w:sym w:font=""Wingdings"" w:char=""F02A""/></w:r>" & Mail & "</w:p>"))
        Assert.True(Grade(New Verifier2_2_4(), MakeDocument(TextBox("<w:p><w:r><w:sym w:font=""Wingdings"" w:char=""F02A""/></w:r>" & Mail & "</w:p>")), answer))
        ' The text box stays but the w:sym run before the contact line is dropped.
        Assert.False(Grade(New Verifier2_2_4(), MakeDocument(TextBox("<w:p>" & Mail & "</w:p>")), answer))
        ' The contact line typed in the body, with no text box
        Assert.False(GradeWithoutThrowing(New Verifier2_2_4(), MakeDocument("<w:p>" & Mail & "</w:p>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_5()
        Const Text As String = "コミュニケーションの基本を学び、職場の人間関係やお客様対応などの対人関係能力をアップします。"
        ' gridSpan 2 makes the single cell span two grid columns. The failing work instead holds
        ' the same text in a first cell, followed by a second, empty cell.
        Dim merged As String = "<w:tbl><w:tr><w:tc><w:tcPr><w:gridSpan w:val=""2""/></w:tcPr>" & P(Text) & "</w:tc></w:tr></w:tbl>"
        Dim answer As String = MakeDocument(merged)
        Assert.True(Grade(New Verifier2_2_5(), MakeDocument(merged), answer))
        Assert.False(Grade(New Verifier2_2_5(), MakeDocument("<w:tbl><w:tr><w:tc>" & P(Text) & "</w:tc><w:tc><w:p/></w:tc></w:tr></w:tbl>"), answer))
        ' The sentence outside any table
        Assert.False(GradeWithoutThrowing(New Verifier2_2_5(), MakeDocument(P(Text)), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_1()
        ' Only w:top varies; right, bottom, left, header, footer and gutter are fixed. So 1417
        ' matches the answer and 1985 differs in that one attribute.
        Dim margins = Function(top As String) MakeDocument("<w:p/><w:sectPr><w:pgMar w:top=""" & top & """ w:right=""1417"" w:bottom=""1417"" w:left=""1417"" w:header=""851"" w:footer=""992"" w:gutter=""0""/></w:sectPr>")
        Dim answer As String = margins("1417")
        Assert.True(Grade(New Verifier2_3_1(), margins("1417"), answer))
        Assert.False(Grade(New Verifier2_3_1(), margins("1985"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_2()
        ' The answer's blip carries an extension list with an a14:imgProps artisticFilmGrain
        ' effect. The passing case grades the answer file against itself.
        Dim answer As String = MakeDocument(Picture("img_02.jpg", "<a:extLst><a:ext uri=""{BEBA8EAE-BF5A-486C-A8C5-ECC9F3942E4B}""><a14:imgProps><a14:imgLayer><a14:imgEffect><a14:artisticFilmGrain/></a14:imgEffect></a14:imgLayer></a14:imgProps></a:ext></a:extLst>"))
        Assert.True(Grade(New Verifier2_3_2(), answer, answer))
        ' Same picture name, but the blip is empty, so there is no effect extension.
        Assert.False(Grade(New Verifier2_3_2(), MakeDocument(Picture("img_02.jpg")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_5()
        Dim text As String = P("美味しいワインを手ごろな値段で楽しんでいただけるレストランです")
        ' Adds r:embed="rIdPhoto" to the blip so it points at the image part that image adds under
        ' the same relationship id.
        Dim photo = Function(name As String) Picture(name).Replace("<a:blip>", "<a:blip r:embed=""rIdPhoto"">")
        ' Every document built with image gets an image part with the same three bytes, so the
        ' answer and each work hold equal image data whatever the picture is named.
        Dim image As Action(Of MainDocumentPart) = Sub(m) m.AddImagePart("image/jpeg", "rIdPhoto").FeedData(New IO.MemoryStream({1, 2, 3}))
        Dim answer As String = MakeDocument(TextBox(text & photo("フィットチーネ_bp.jpg")), image)
        Assert.True(Grade(New Verifier2_3_5(), MakeDocument(TextBox(text & photo("フィットチーネ_bp.jpg")), image), answer))
        ' Word's own name for the picture: the image itself is compared with the answer's
        Assert.True(Grade(New Verifier2_3_5(), MakeDocument(TextBox(text & photo("図 1")), image), answer))
        ' Here the text box holds only the text, and the photo paragraph follows it in the body,
        ' outside the text box.
        Assert.False(Grade(New Verifier2_3_5(), MakeDocument(TextBox(text) & photo("図 1"), image), answer))
        ' The text in the body, in no drawing
        Assert.False(GradeWithoutThrowing(New Verifier2_3_5(), MakeDocument(text), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_6()
        ' Both leftChars and left are set, as in the answer's body paragraphs.
        Const Indent As String = "<w:ind w:leftChars=""100"" w:left=""210""/>"
        ' Four paragraphs: the first takes headingIndent, the second and fourth take bodyIndent,
        ' and the third never gets an indent.
        Dim menu = Function(headingIndent As String, bodyIndent As String) MakeDocument(
            PP(headingIndent, "生パスタ") & PP(bodyIndent, "手打ち") & PP("", "チーズ") & PP(bodyIndent, "産地直送"))
        Dim answer As String = menu("", Indent)
        ' Quality mode is used for the pass and for the indented-heading case. The unindented case
        ' uses Grade's default mode.
        Assert.True(Grade(New Verifier2_3_6(), menu("", Indent), answer, TestMode.Quality))
        Assert.False(Grade(New Verifier2_3_6(), menu("", ""), answer))
        ' 見出しまで字下げした作業は、実データの採点でも誤りのチェックで不合格
        Assert.False(Grade(New Verifier2_3_6(), menu(Indent, Indent), answer, TestMode.Quality))
    End Sub

    <Fact>
    Public Sub Verifier2_4_1()
        ' The same file serves as both work and answer in every call, so only the presence of the
        ' saved copy can change the result.
        Dim document As String = MakeDocument(P("アイスクリームミックス"))
        ' Each pair holds a mode and the file name expected in DocumentsFolder for that mode.
        For Each saved In {(TestMode.Edit, "w2-4-1"), (TestMode.Quality, "w2-4_アイスクリーム_bp")}
            Dim savedPath As String = Path.Combine(DocumentsFolder, saved.Item2 & ".docx")
            ' No copy exists yet, so the grade must fail.
            Assert.False(Grade(New Verifier2_4_1(), document, document, saved.Item1))
            ' MakeDocument returns a path, so the copy places the same document under the expected
            ' name. File.Copy without overwrite throws if that name already exists.
            File.Copy(document, savedPath)
            Try
                Assert.True(Grade(New Verifier2_4_1(), document, document, saved.Item1))
            Finally
                ' The copy is deleted in Finally, even after a failed assertion. Otherwise the
                ' next iteration or test, which expects no saved file, would fail and its copy
                ' would throw.
                File.Delete(savedPath)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub Verifier2_5_1()
        ' Adds a numbering part with abstract numbering 0, whose level 0 uses "%1." text and a 420
        ' hanging indent, plus num 1 pointing to it.
        Dim numbering As Action(Of MainDocumentPart) = Sub(main) WritePart(main.AddNewPart(Of NumberingDefinitionsPart)(),
            "<w:numbering><w:abstractNum w:abstractNumId=""0""><w:lvl w:ilvl=""0""><w:start w:val=""1""/><w:lvlText w:val=""%1.""/><w:pPr><w:ind w:left=""420"" w:hanging=""420""/></w:pPr></w:lvl></w:abstractNum>" &
            "<w:num w:numId=""1""><w:abstractNumId w:val=""0""/></w:num></w:numbering>")
        ' Gives the same paragraph properties to each of the three sentences. The answer gives
        ' each one numId 1 at ilvl 0; the failing work gives none.
        Dim jumps = Function(numberingProperties As String) MakeDocument(String.Concat(
            {"踏み切りは前向きか、後ろ向きか", "エッジで踏み切るか、トゥで突いて飛ぶか", "左右どちらの足か、またエッジを使って踏み切るか"}.Select(Function(t) PP(numberingProperties, t))), numbering)
        Dim answer As String = jumps("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>")
        Assert.True(Grade(New Verifier2_5_1(), jumps("<w:numPr><w:ilvl w:val=""0""/><w:numId w:val=""1""/></w:numPr>"), answer))
        Assert.False(Grade(New Verifier2_5_1(), jumps(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_2()
        Dim answer As String = MakeDocument(P("大きな喝采を浴びます。") & P("テレビ中継などで"))
        Assert.True(Grade(New Verifier2_5_2(), answer, answer))
        ' The failing work lacks the second paragraph that the answer has.
        Assert.False(Grade(New Verifier2_5_2(), MakeDocument(P("大きな喝采を浴びます。")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_3()
        ' Adds a comments part with one comment, and a commentsEx part whose done flag is the only
        ' difference: "0" for the answer, "1" for the failure.
        Dim comments = Function(done As String) MakeDocument(P("本文"), Sub(main)
            WritePart(main.AddNewPart(Of WordprocessingCommentsPart)(), "<w:comments><w:comment w:id=""0"" w:author=""a"">" & P("確認済み") & "</w:comment></w:comments>")
            WritePart(main.AddNewPart(Of WordprocessingCommentsExPart)(), "<w15:commentsEx xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml""><w15:commentEx w15:paraId=""00000001"" w15:done=""" & done & """/></w15:commentsEx>")
        End Sub)
        Dim answer As String = comments("0")
        Assert.True(Grade(New Verifier2_5_3(), comments("0"), answer))
        Assert.False(Grade(New Verifier2_5_3(), comments("1"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_6_4()
        ' titlePage is either a w:titlePg element or nothing in the body sectPr. Every document
        ' also gets an empty settings part.
        Dim section = Function(titlePage As String) MakeDocument("<w:p/><w:sectPr>" & titlePage & "</w:sectPr>",
            Sub(main) WritePart(main.AddNewPart(Of DocumentSettingsPart)(), "<w:settings/>"))
        Dim answer As String = section("<w:titlePg/>")
        Assert.True(Grade(New Verifier2_6_4(), section("<w:titlePg/>"), answer))
        Assert.False(Grade(New Verifier2_6_4(), section(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_7_3()
        ' Builds a heading paragraph, then two bold hyperlinked entries to anchor _Toc1, then a
        ' body paragraph. Only the first entry's text varies, and the failure shortens it.
        Dim contents = Function(first As String) MakeDocument(P("目次") & String.Concat(
            {first, "五味五色の効能と代表的な食べ物1"}.Select(Function(t) "<w:p><w:hyperlink w:anchor=""_Toc1""><w:r><w:rPr><w:b/></w:rPr><w:t>" & t & "</w:t></w:r></w:hyperlink></w:p>")) & P("本文"))
        Dim answer As String = contents("医食同源とは")
        For Each mode In {TestMode.Edit, TestMode.Quality}
            Assert.True(Grade(New Verifier2_7_3(), contents("医食同源とは"), answer, mode))
            Assert.False(Grade(New Verifier2_7_3(), contents("医食同源"), answer, mode))
            ' No contents heading
            Assert.False(GradeWithoutThrowing(New Verifier2_7_3(), MakeDocument(P("本文")), answer, mode))
        Next
    End Sub

    <Fact>
    Public Sub Verifier2_7_5()
        ' Each of the four target paragraphs ends with a run referencing endnote 1, which the
        ' endnotes part defines. extra is appended after them.
        Dim notes = Function(extra As String) MakeDocument(String.Concat(
            {"とき体に有害な物質があればそれを解毒", "われています。青（緑）色の食材は、肝臓の血の巡りを促し、代謝を助けます。疲労回復、免疫力", "塩味はただの塩味に加え、ミネラル", "気軽に普段の生活に医食同源の考え方を取り入れることで、サプリメント"}.
            Select(Function(t) "<w:p><w:r><w:t>" & t & "</w:t></w:r><w:r><w:endnoteReference w:id=""1""/></w:r></w:p>")) & extra,
            Sub(main) WritePart(main.AddNewPart(Of EndnotesPart)(), "<w:endnotes><w:endnote w:id=""1"">" & P("両親または兄弟姉妹") & "</w:endnote></w:endnotes>"))
        Dim answer As String = notes("")
        Assert.True(Grade(New Verifier2_7_5(), notes(""), answer, TestMode.Quality))
        ' 文末脚注に加えて脚注も挿入した作業は、実データの採点でも誤りのチェックで不合格
        Assert.False(Grade(New Verifier2_7_5(), notes("<w:p><w:r><w:footnoteReference w:id=""1""/></w:r></w:p>"), answer, TestMode.Quality))
        ' No target paragraph; a target followed by plain text, not an endnote reference
        Assert.False(GradeWithoutThrowing(New Verifier2_7_5(), MakeDocument(P("本文")), answer))
        ' The target text is present, but the run after it holds plain text instead of an endnote
        ' reference.
        Assert.False(GradeWithoutThrowing(New Verifier2_7_5(), MakeDocument("<w:p><w:r><w:t>とき体に有害な物質があればそれを解毒</w:t></w:r><w:r><w:t>する</w:t></w:r></w:p>"), answer))
    End Sub

End Class
