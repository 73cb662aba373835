Imports System.Drawing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Namespace Core

    ''' <summary>
    ''' 課題文書（学習者が保存した文書）を正解文書と比べて採点する検証クラスの基底
    ''' </summary>
    Public MustInherit Class AbstractWordprocessingDocumentVerifier

#Region "文書"
        ''' <summary>課題文書</summary>
        Protected Property WorkDocument As WordprocessingDocument
        ''' <summary>正解文書</summary>
        Protected Property AnswerDocument As WordprocessingDocument
#End Region

#Region "検証"
        ''' <summary>
        ''' 課題文書と正解文書を読み取り専用で開いて検証し、両方を閉じます。
        ''' 練習モード（TestMode.Edit）では VerifyInner と VerifyInnerMistake、
        ''' 実データの採点では VerifyRealInner と、IsNeedMistakeCheckAtReal が True のときだけ VerifyInnerMistake を行います。
        ''' 行ったすべての検証に合格したときだけ True。検証中の例外は不合格です。
        ''' </summary>
        Public Function Verify(workFilePath As String, answerFilePath As String) As Boolean
            ' WordprocessingDocument here is Core.WordprocessingDocument, whose Open is read-only.
            ' Failures to open either file happen before the Try, so they reach the caller instead
            ' of becoming False. If the answer file fails to open, Using still closes the work
            ' file.
            Using work As WordprocessingDocument = WordprocessingDocument.Open(workFilePath),
                  answer As WordprocessingDocument = WordprocessingDocument.Open(answerFilePath)
                ' Subclasses see the documents only through these properties. They are set before
                ' any Verify* call, so calling a Verify* method outside Verify finds Nothing.
                WorkDocument = work
                AnswerDocument = answer
                Try
                    ' The mode is read from the shared TestManager on every call, so the caller
                    ' sets it before Verify. Edit takes this branch; Quality and RestoreCheck both
                    ' take the next line. AndAlso skips the mistake check once VerifyInner fails.
                    If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Edit Then
                        Return VerifyInner() AndAlso VerifyInnerMistake()
                    End If
                    ' With the default IsNeedMistakeCheckAtReal of False, the OrElse is already
                    ' True and VerifyInnerMistake is never called. A subclass that returns True
                    ' makes the mistake check part of the real result.
                    Return VerifyRealInner() AndAlso (Not IsNeedMistakeCheckAtReal OrElse VerifyInnerMistake())
                Catch ex As Exception
                    ' Any exception from a subclass check is logged under the concrete verifier's
                    ' name and counted as a fail, not rethrown.
                    Trace.TraceWarning("{0}: {1}", [GetType]().Name, ex)
                    Return False
                Finally
                    ' Cleared in Finally, before Using disposes the packages, so the verifier
                    ' keeps no reference to a closed document between calls.
                    WorkDocument = Nothing
                    AnswerDocument = Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' 課題の検証
        ''' </summary>
        Protected MustOverride Function VerifyInner() As Boolean

        ''' <summary>
        ''' 実データ用の検証。既定は VerifyInner
        ''' </summary>
        Protected Overridable Function VerifyRealInner() As Boolean
            Return VerifyInner()
        End Function

        ''' <summary>
        ''' 課題以外の箇所を誤って変更していないかの検証。既定は合格
        ''' </summary>
        Protected Overridable Function VerifyInnerMistake() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' 実データの採点時にも VerifyInnerMistake を行うか（既定は練習モードだけ）
        ''' </summary>
        Protected Overridable ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
            Get
                Return False
            End Get
        End Property
#End Region

#Region "比較"
        ''' <summary>
        ''' 属性値が同じか。どちらもない場合は同じ、片方だけない場合は異なる。
        ''' range を指定すると、数値の差が range 以内なら同じ
        ''' </summary>
        Protected Function IsSameVal_OpenXmlSimpleType(Of T As OpenXmlSimpleType)(work As T, answer As T, Optional range As Integer? = Nothing) As Boolean
            ' A missing attribute (Nothing) and an attribute object without a value count the
            ' same, as missing.
            Dim hasWork As Boolean = work IsNot Nothing AndAlso work.HasValue
            Dim hasAnswer As Boolean = answer IsNot Nothing AndAlso answer.HasValue
            If Not hasWork OrElse Not hasAnswer Then
                ' Both missing gives True and one missing gives False. Example: work has w:top and
                ' answer does not, so the result is False.
                Return hasWork = hasAnswer
            End If
            If range.HasValue Then
                Dim workNumber, answerNumber As Decimal
                ' The tolerance applies only when both texts parse as Decimal; otherwise the exact
                ' comparisons below decide. Example: range 20 with 1440 against 1425 gives 15,
                ' within range, so True; against 1400 the difference is 40, so False.
                If Decimal.TryParse(work.InnerText, workNumber) AndAlso Decimal.TryParse(answer.InnerText, answerNumber) Then
                    Return System.Math.Abs(workNumber - answerNumber) <= range.Value
                End If
            End If
            ' On/off values are compared by their Boolean value, so written forms such as "1",
            ' "true" and "on" count as equal, which a text comparison would not allow.
            If TypeOf work Is OnOffValue AndAlso TypeOf answer Is OnOffValue Then
                Return CType(CObj(work), OnOffValue).Value = CType(CObj(answer), OnOffValue).Value
            End If
            ' Everything else is compared by its exact serialized text.
            Return work.InnerText = answer.InnerText
        End Function

        ''' <summary>
        ''' 葉要素が同じ（属性と文字が同じ）か。どちらもない場合は同じ、片方だけない場合は異なる
        ''' </summary>
        Protected Function IsSameVal_OpenXmlLeafElement(Of T As OpenXmlElement)(work As T, answer As T) As Boolean
            If work Is Nothing OrElse answer Is Nothing Then
                Return work Is Nothing AndAlso answer Is Nothing
            End If
            ' Each attribute becomes a namespace:name=value string and the list is sorted.
            ' Attribute order then does not matter, but every attribute and its exact text must
            ' match. InnerText includes the text of all descendants, not just the element's own
            ' text.
            Dim workAttributes = work.GetAttributes().Select(Function(a) a.NamespaceUri & ":" & a.LocalName & "=" & a.Value).OrderBy(Function(s) s)
            Dim answerAttributes = answer.GetAttributes().Select(Function(a) a.NamespaceUri & ":" & a.LocalName & "=" & a.Value).OrderBy(Function(s) s)
            Return workAttributes.SequenceEqual(answerAttributes) AndAlso work.InnerText = answer.InnerText
        End Function

        ''' <summary>
        ''' 上下左右の余白が、それぞれの許容差以内で同じか。どちらもない場合は同じ
        ''' </summary>
        Protected Function ComparePageMargin(work As PageMargin, answer As PageMargin, topRange As Integer, bottomRange As Integer, leftRange As Integer, rightRange As Integer) As Boolean
            If work Is Nothing OrElse answer Is Nothing Then
                Return work Is Nothing AndAlso answer Is Nothing
            End If
            ' Page margins in OOXML are in twentieths of a point, so a range of 20 allows a
            ' difference of one point on that side.
            Return IsSameVal_OpenXmlSimpleType(work.Top, answer.Top, topRange) AndAlso
                   IsSameVal_OpenXmlSimpleType(work.Bottom, answer.Bottom, bottomRange) AndAlso
                   IsSameVal_OpenXmlSimpleType(work.Left, answer.Left, leftRange) AndAlso
                   IsSameVal_OpenXmlSimpleType(work.Right, answer.Right, rightRange)
        End Function

        ''' <summary>
        ''' ハイパーリンクの表示テキスト（w:t の連結）
        ''' </summary>
        Protected Function GetText(hyperlink As Hyperlink) As String
            ' Only w:t text is joined, with no separator; tabs and breaks add nothing.
            Return String.Concat(hyperlink.Descendants(Of Text)().Select(Function(t) t.Text))
        End Function

        ''' <summary>
        ''' 2点がどちらも、閉じた折れ線 geometry で囲まれた領域の内側にあるか
        ''' </summary>
        Protected Function IsPointInsideGeometry(firstPoint As Point, secondPoint As Point, geometry As List(Of Point)) As Boolean
            ' Both points must be inside, and the first point that fails ends the check.
            Return IsInside(firstPoint, geometry) AndAlso IsInside(secondPoint, geometry)
        End Function

        ''' <summary>
        ''' 点から右へ延ばした半直線が辺と交わる回数が奇数なら内側
        ''' </summary>
        Private Shared Function IsInside(target As Point, geometry As List(Of Point)) As Boolean
            Dim inside As Boolean = False
            For i As Integer = 0 To geometry.Count - 1
                Dim a As Point = geometry(i)
                ' Mod wraps the last vertex back to the first, so geometry need not repeat its
                ' start point. An empty list has no edges and gives False.
                Dim b As Point = geometry((i + 1) Mod geometry.Count)
                ' An edge counts only when it straddles the target's Y, which also skips
                ' horizontal edges and so avoids a zero divisor. The X test asks whether the
                ' crossing lies right of the target. Example: square (0,0),(10,0),(10,10),(0,10)
                ' with target (5,5) has crossings at X=10 and X=0; only 10 is right of 5, one
                ' toggle, so inside.
                If (a.Y > target.Y) <> (b.Y > target.Y) AndAlso
                   target.X < CDbl(b.X - a.X) * (target.Y - a.Y) / (b.Y - a.Y) + a.X Then
                    inside = Not inside
                End If
            Next
            Return inside
        End Function
#End Region

    End Class

End Namespace
