Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The rules every grader rests on: which checks the public call runs in each mode, how
''' GetParagraph matches, and how the IsSameVal_ comparisons decide.
''' </summary>
Public Class CoreTests

    ''' <summary>Records the checks the public call runs, and answers as told.</summary>
    Private Class Probe
        Inherits AbstractWordprocessingDocumentVerifier
        ''' <summary>
        ''' Collects the names of the overridden checks in call order, so a test can assert both
        ''' which checks the public call ran and their sequence. The list is never cleared, so each
        ''' scenario needs a fresh Probe.
        ''' </summary>
        Public Ran As New List(Of String)
        ''' <summary>
        ''' Each flag is the value the matching override returns. The defaults make every check pass
        ''' and keep the mistake check out of the real-data modes, so a test sets only the flag it
        ''' wants to fail.
        ''' </summary>
        Public Inner As Boolean = True, Real As Boolean = True, Mistake As Boolean = True, MistakeAtReal As Boolean = False

        Protected Overrides Function VerifyInner() As Boolean
            Ran.Add("Inner") : Return Inner
        End Function
        Protected Overrides Function VerifyRealInner() As Boolean
            Ran.Add("Real") : Return Real
        End Function
        Protected Overrides Function VerifyInnerMistake() As Boolean
            Ran.Add("Mistake") : Return Mistake
        End Function
        Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
            Get
                Return MistakeAtReal
            End Get
        End Property

        ''' <summary>
        ''' Exposes the protected comparison to the tests and passes range through unchanged.
        ''' Nothing means an exact comparison, as the range assertions below show.
        ''' </summary>
        Public Function SameValue(Of T As OpenXmlSimpleType)(work As T, answer As T, Optional range As Integer? = Nothing) As Boolean
            Return IsSameVal_OpenXmlSimpleType(work, answer, range)
        End Function
        Public Function SameLeaf(Of T As OpenXmlElement)(work As T, answer As T) As Boolean
            Return IsSameVal_OpenXmlLeafElement(work, answer)
        End Function
    End Class

    ''' <summary>
    ''' One plain paragraph serves as both work and answer, so any False grade comes from the
    ''' probe's flags and not from a content difference.
    ''' </summary>
    Private ReadOnly Document As String = MakeDocument(P("a"))

    <Fact>
    Public Sub EditModeRunsInnerAndMistake()
        Dim probe As New Probe With {.Mistake = False}
        ' The failing mistake check makes the Edit grade False even though the inner check passed.
        ' Ran shows Inner ran first, then Mistake.
        Assert.False(Grade(probe, Document, Document, TestMode.Edit))
        Assert.Equal({"Inner", "Mistake"}, probe.Ran)
    End Sub

    <Fact>
    Public Sub RealModesRunRealInnerAndMistakeOnlyWhenAsked()
        Dim probe As New Probe With {.Mistake = False}
        ' Quality runs only the real-data check. The failing mistake flag never counts because
        ' MistakeAtReal is False, so the grade is True.
        Assert.True(Grade(probe, Document, Document, TestMode.Quality))
        Assert.Equal({"Real"}, probe.Ran)

        probe = New Probe With {.Mistake = False, .MistakeAtReal = True}
        ' With MistakeAtReal set, RestoreCheck runs the mistake check after the real one, and its
        ' False decides the grade.
        Assert.False(Grade(probe, Document, Document, TestMode.RestoreCheck))
        Assert.Equal({"Real", "Mistake"}, probe.Ran)
    End Sub

    <Fact>
    Public Sub AThrowingCheckFails()
        ' These inputs are ones that make a check throw, as the test name marks them. Verify is
        ' expected to return False rather than let the exception out.
        Assert.False(Grade(New Verifier3_1_2(), MakeDocument(""), MakeDocument(""), TestMode.Edit))
        Assert.False(Grade(New Verifier1_2_6(), MakeDocument(P("x")), MakeDocument(P("x"))))
    End Sub

    <Fact>
    Public Sub GetParagraphMatchesWholeOrPartText()
        Dim path As String = MakeDocument(
            "<w:tbl><w:tr><w:tc><w:p><w:r><w:t>in a </w:t></w:r><w:r><w:t>table</w:t></w:r></w:p></w:tc></w:tr></w:tbl>" &
            "<w:p><w:r><w:t>shape</w:t></w:r><w:r><w:drawing><wp:inline><a:graphic><a:graphicData><wps:wsp><wps:txbx><w:txbxContent>" & P("box") &
            "</w:txbxContent></wps:txbx></wps:wsp></a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p>" &
            "<w:p><w:del><w:r><w:delText>gone</w:delText></w:r></w:del><w:r><w:t>kept</w:t></w:r></w:p>")
        Using document = Zalrovan.Mos.Mos2019.Core.WordprocessingDocument.Open(path)
            ' The fourth argument admits paragraphs inside a table. Without it the cell's
            ' paragraph is not found, even though its text, split over two runs, equals the search
            ' text as a whole.
            Assert.Null(document.GetParagraph("in a table", False, False, False))
            Assert.NotNull(document.GetParagraph("in a table", False, False, True))
            ' A part of a paragraph's text matches only when the first argument is True.
            Assert.Null(document.GetParagraph("a tab", False, False, True))
            Assert.NotNull(document.GetParagraph("a tab", True, False, True))
            ' The outer paragraph is returned. Its InnerText also holds the text-box paragraph
            ' nested in its drawing, which gives "shapebox".
            Assert.Equal("shapebox", document.GetParagraph("shape", True, False, True).InnerText)
            ' With whole-text matching, "shape" is found when the second argument is True but not
            ' when every flag is False (next line). That flag therefore changes how the nested
            ' text-box text counts in the comparison.
            Assert.NotNull(document.GetParagraph("shape", False, True, True))
            Assert.Null(document.GetParagraph("shape", False, False, False))
            ' The paragraph also holds "gone" inside a deletion, yet "kept" still matches as the
            ' whole text.
            Assert.NotNull(document.GetParagraph("kept", False, False, True))
        End Using
    End Sub

    <Fact>
    Public Sub SimpleValuesCompareByValueOrWithinRange()
        Dim probe As New Probe()
        ' Two Nothing values are equal. One Nothing against a value is unequal, in either order.
        Assert.True(probe.SameValue(Of StringValue)(Nothing, Nothing))
        Assert.False(probe.SameValue(New StringValue("1"), Nothing))
        Assert.False(probe.SameValue(Nothing, New StringValue("1")))
        ' Two values built differently but both holding True compare equal, so the comparison is
        ' by value and not by instance.
        Assert.True(probe.SameValue(New OnOffValue(True), OnOffValue.FromBoolean(True)))
        ' An absent Val on both sides, first checked to be Nothing, compares equal.
        Assert.True(New Bold().Val Is Nothing AndAlso probe.SameValue(New Bold().Val, New Bold().Val))
        ' With range 110, the values 2835 and 2900 differ by 65 and pass, while 2835 and 2946
        ' differ by 111 and fail. Without a range, the same difference of 65 fails.
        Assert.True(probe.SameValue(New StringValue("2835"), New StringValue("2900"), 110))
        Assert.False(probe.SameValue(New StringValue("2835"), New StringValue("2946"), 110))
        Assert.False(probe.SameValue(New StringValue("2835"), New StringValue("2900")))
        Dim left = New EnumValue(Of JustificationValues)(JustificationValues.Left)
        ' Enum values compare by member, so Left against Center is unequal.
        Assert.False(probe.SameValue(left, New EnumValue(Of JustificationValues)(JustificationValues.Center)))
    End Sub

    <Fact>
    Public Sub LeafElementsCompareByAttributesAndText()
        Dim probe As New Probe()
        Assert.True(probe.SameLeaf(Of LevelText)(Nothing, Nothing))
        ' A leaf element against Nothing is unequal, just as for simple values.
        Assert.False(probe.SameLeaf(New LevelText With {.Val = "%1."}, Nothing))
        Assert.True(probe.SameLeaf(New LevelText With {.Val = "%1."}, New LevelText With {.Val = "%1."}))
        ' Leaf elements of the same type differ when an attribute value differs, here only in the
        ' last character of Val.
        Assert.False(probe.SameLeaf(New LevelText With {.Val = "%1."}, New LevelText With {.Val = "%1)"}))
    End Sub

End Class
