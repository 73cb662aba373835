''' <summary>
''' The graders of chapter 4: each model answer passes, and the work with the change left undone fails.
''' </summary>
Public Class Verifier4Tests

#Region "XML"
    ''' <summary>A paragraph of one run with paragraph properties.</summary>
    Private Function PP(paragraphProperties As String, text As String, Optional runProperties As String = "") As String
        Return P(text, runProperties).Insert(5, "<w:pPr>" & paragraphProperties & "</w:pPr>")
    End Function

    ''' <summary>A floating drawing named name, with wrap, holding graphicData of uri.</summary>
    Private Function Anchor(name As String, wrap As String, uri As String, data As String, Optional positions As String = "") As String
        Return "<w:drawing><wp:anchor behindDoc=""0""><wp:simplePos x=""0"" y=""0""/>" & positions &
               "<wp:extent cx=""100"" cy=""50""/>" & wrap & "<wp:docPr id=""1"" name=""" & name & """/><a:graphic><a:graphicData uri=""" &
               uri & """>" & data & "</a:graphicData></a:graphic></wp:anchor></w:drawing>"
    End Function

    ''' <summary>A text box holding text, wrapped by wrap, with the VML fallback shape.</summary>
    Private Function TextBox(text As String, wrap As String, Optional positions As String = "") As String
        Return "<w:p><w:r><mc:AlternateContent><mc:Choice Requires=""wps"">" &
               Anchor("テキスト ボックス 1", wrap, "http://schemas.microsoft.com/office/word/2010/wordprocessingShape",
                      "<wps:wsp><wps:txbx><w:txbxContent>" & P(text) & "</w:txbxContent></wps:txbx></wps:wsp>", positions) &
               "</mc:Choice><mc:Fallback><w:pict><v:shape id=""s1""/></w:pict></mc:Fallback></mc:AlternateContent></w:r></w:p>"
    End Function

    ''' <summary>An inline picture named name with a preset shape.</summary>
    Private Function Picture(name As String, preset As String) As String
        Return "<w:p><w:r><w:drawing><wp:inline><wp:docPr id=""1"" name=""" & name & """/><a:graphic><a:graphicData uri=""" &
               "http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:pic><pic:spPr><a:prstGeom prst=""" & preset &
               """/></pic:spPr></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p>"
    End Function

    ''' <summary>A section break held by an empty paragraph.</summary>
    Private Function Break(sectionProperties As String) As String
        Return "<w:p><w:pPr><w:sectPr>" & sectionProperties & "</w:sectPr></w:pPr></w:p>"
    End Function
#End Region

    <Fact>
    Public Sub Verifier4_1_2()
        Dim work As Func(Of String, String) = Function(type) MakeDocument(
            "<w:p><w:pPr><w:sectPr w:rsidR=""00000001"" w:rsidSect=""00000001""/></w:pPr></w:p>" & P("＊＊＊ 参加確認書 ＊＊＊") &
            "<w:sectPr w:rsidR=""00000002"" w:rsidSect=""00000002""><w:type w:val=""" & type & """/></w:sectPr>")
        Dim answer As String = work("nextPage")
        Assert.True(Grade(New Verifier4_1_2(), answer, answer))
        Assert.False(Grade(New Verifier4_1_2(), work("continuous"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_3()
        Dim work As Func(Of String, String) = Function(spacing) MakeDocument(
            PP("", "前") & PP(spacing, "参加・不参加") & PP("", "後"))
        Dim answer As String = work("<w:spacing w:before=""240""/>")
        Assert.True(Grade(New Verifier4_1_3(), answer, answer) AndAlso Grade(New Verifier4_1_3(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_1_3(), work(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_4()
        Dim work As Func(Of String, String) = Function(width) MakeDocument(
            P("参加・不参加") & "<w:tbl><w:tblGrid><w:gridCol w:w=""" & width & """/><w:gridCol w:w=""2000""/></w:tblGrid>" &
            "<w:tr><w:tc>" & P("参加者氏名") & "</w:tc><w:tc><w:p/></w:tc></w:tr></w:tbl>" & P(""))
        Dim answer As String = work("3500")
        Assert.True(Grade(New Verifier4_1_4(), answer, answer))
        Assert.False(Grade(New Verifier4_1_4(), work("2835"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_5()
        Dim answer As String = MakeDocument(P("10月23日", "<w:highlight w:val=""yellow""/>"))
        Assert.True(Grade(New Verifier4_1_5(), answer, answer))
        Assert.False(Grade(New Verifier4_1_5(), MakeDocument(P("10月23日", "<w:b/>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_6()
        Dim answer As String = MakeDocument(P("さつまいも掘り会", "<w:b/>") & P("ご家族でご参加ください。"))
        Dim work As String = MakeDocument(P("さつまいも掘り会", "<w:b/>") &
            "<w:p><w:ins w:id=""1"" w:author=""a""><w:r><w:t>ご家族でご参加ください。</w:t></w:r></w:ins></w:p>")
        Assert.True(Grade(New Verifier4_1_6(), answer, answer) AndAlso Grade(New Verifier4_1_6(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_1_6(), work, answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_1()
        Dim work As Func(Of String, String) = Function(wrap) MakeDocument(TextBox("入場無料！", wrap,
            "<wp:positionH relativeFrom=""margin""><wp:align>right</wp:align></wp:positionH>" &
            "<wp:positionV relativeFrom=""line""><wp:align>inside</wp:align></wp:positionV>"))
        Dim answer As String = work("<wp:wrapSquare wrapText=""bothSides""/>")
        Assert.True(Grade(New Verifier4_2_1(), answer, answer))
        Assert.False(Grade(New Verifier4_2_1(), work("<wp:wrapTopAndBottom/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_2()
        Dim work As Func(Of String, String) = Function(preset) MakeDocument(Picture("フラワー3.jpg", preset) & Picture("押し花3.jpg", "rect"))
        Dim answer As String = work("ellipse")
        Assert.True(Grade(New Verifier4_2_2(), answer, answer) AndAlso Grade(New Verifier4_2_2(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_2_2(), work("rect"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_3()
        Const Text As String = "山北駅前の大通りを右に進み、最初の十字路を左に曲がり、道なりに"
        Dim answer As String = MakeDocument(P(Text, "<w:b/>"))
        Assert.True(Grade(New Verifier4_2_3(), answer, answer) AndAlso Grade(New Verifier4_2_3(), answer, answer, TestMode.Quality))
        Assert.False(Grade(New Verifier4_2_3(), MakeDocument(P(Text)), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_4()
        Dim work As Func(Of String, String) = Function(columns) MakeDocument(
            Break("<w:docGrid w:type=""lines"" w:linePitch=""360""/>") & P("プレストフラワーとは、") &
            P("素晴らしさをお近くでご覧ください。") & Break("<w:cols w:num=""" & columns & """ w:space=""425""/>"))
        Dim answer As String = work("2")
        Assert.True(Grade(New Verifier4_2_4(), answer, answer))
        Assert.False(Grade(New Verifier4_2_4(), work("1"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_5()
        Dim answer As String = MakeDocument("", Sub(m) WritePart(m,
            "<w:document><w:background w:color=""FFE599"" w:themeColor=""accent4"" w:themeTint=""66""/><w:body/></w:document>"))
        Assert.True(Grade(New Verifier4_2_5(), answer, answer))
        Assert.False(Grade(New Verifier4_2_5(), MakeDocument(P("")), answer))
    End Sub

End Class
