' Compares a student's Word document with an answer document for a diagram recolor task. It
' requires exactly one diagram colors part, a matching color-transform category type, the same set
' of scheme colors in the fill lists of the style labels "node0" and "node1", and diagram text
' identical in order to the answer's. VerifyInner runs these checks in sequence and returns False
' at the first mismatch. IsSameSchemaClrNames compares one style label at a time, using
' PickSchemeColorValues to reduce each fill list to its distinct scheme color values.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Drawing

Public Class Verifier3_2_3
    Inherits AbstractWordprocessingDocumentVerifier
    '''<inheritdoc/>
    Protected Overrides Function VerifyInner() As Boolean

        '次の条件を満たしていれば正解とする。
        '(1)ダイアグラムのパーツ数が1個
        '(2)ダイアグラムの配色「カラフル - アクセント 3 から 4」
        '(3)テキストの変更はそのまま
        '(4)その他の設定はスキップ

        'ダイアグラムのパーツ数が1個
        If WorkDocument.Document.MainDocumentPart.DiagramColorsParts.Count <> 1 Then
            Return False
        End If

        ' With exactly one work colors part guaranteed, FirstOrDefault selects that part, and the
        ' answer's first colors part serves as the reference.
        Dim workDiaColors As DiagramColorsPart = WorkDocument.Document.MainDocumentPart.DiagramColorsParts.FirstOrDefault
        Dim answerDiaColors As DiagramColorsPart = AnswerDocument.Document.MainDocumentPart.DiagramColorsParts.FirstOrDefault
        If workDiaColors Is Nothing Then
            Return False
        End If

        '配色
        Dim scWork As ColorTransformCategory = workDiaColors.RootElement.Descendants(Of ColorTransformCategory).FirstOrDefault()
        ' Only the first color-transform category in each part is compared, and a work part
        ' without one fails.
        If scWork Is Nothing Then
            Return False
        End If
        Dim scAnswer As ColorTransformCategory = answerDiaColors.RootElement.Descendants(Of ColorTransformCategory).FirstOrDefault()
        ' The category type is compared through the base helper, with Nothing as its third
        ' argument.
        If Not IsSameVal_OpenXmlSimpleType(scWork.Type, scAnswer.Type, Nothing) Then
            Return False
        End If
        '配色の詳細 ※限定的なシーンなので大まかに判断する

        If Not IsSameSchemaClrNames(workDiaColors, answerDiaColors, "node0") Then
            Return False
        End If
        If Not IsSameSchemaClrNames(workDiaColors, answerDiaColors, "node1") Then
            Return False
        End If

        '文字列の比較
        Dim workDiaData As DiagramDataPart = WorkDocument.Document.MainDocumentPart.DiagramDataParts.FirstOrDefault()
        Dim answerDiaData As DiagramDataPart = AnswerDocument.Document.MainDocumentPart.DiagramDataParts.FirstOrDefault()

        ' Counting TextBody elements catches added or removed diagram nodes, including nodes whose
        ' text is empty, which the Text comparison below would not notice.
        Dim workTextBodies As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Diagrams.TextBody) = workDiaData.RootElement.Descendants(Of DocumentFormat.OpenXml.Drawing.Diagrams.TextBody)()
        Dim answerTextBodies As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Diagrams.TextBody) = answerDiaData.RootElement.Descendants(Of DocumentFormat.OpenXml.Drawing.Diagrams.TextBody)()

        If workTextBodies.Count <> answerTextBodies.Count() Then
            Return False
        End If

        ' Text elements are gathered across all text bodies in document order, so the same words
        ' split into a different number of runs shift the positions compared below.
        Dim workArray As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Text) = workDiaData.RootElement.Descendants(Of DocumentFormat.OpenXml.Drawing.Text)()
        Dim answerArray As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Text) = answerDiaData.RootElement.Descendants(Of DocumentFormat.OpenXml.Drawing.Text)()

        Dim q As Integer
        ' Texts are compared by position with exact, case-sensitive equality, so their order must
        ' match the answer's. Fewer work texts fail; work texts beyond the answer's count are not
        ' compared.
        If workArray.Count < answerArray.Count Then
            Return False
        End If
        ' For example, answer texts A, B against work texts B, A fail at q = 0, even though both
        ' hold the same words.
        For q = 0 To answerArray.Count - 1
            If workArray(q).InnerText.Equals(answerArray(q).InnerText) = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Finds the first style label whose Name equals name in each part and takes its first fill
    ''' color list. It then requires equal child counts and the same distinct scheme colors,
    ''' ignoring order. For example, accent3, accent4 against accent4, accent3 passes, while
    ''' accent3, accent3 against accent3, accent4 fails, because the distinct lists hold 1 and 2
    ''' entries.
    ''' </summary>
    Private Function IsSameSchemaClrNames(workPart As DiagramColorsPart, answerPart As DiagramColorsPart, name As String) As Boolean

        Dim workPStyleLabel As ColorTransformStyleLabel = workPart.RootElement.Descendants(Of ColorTransformStyleLabel).Where(Function(sl) name.Equals(sl.Name)).FirstOrDefault()
        Dim answerPStyleLabel As ColorTransformStyleLabel = answerPart.RootElement.Descendants(Of ColorTransformStyleLabel).Where(Function(sl) name.Equals(sl.Name)).FirstOrDefault()
        Dim workFillList As FillColorList = workPStyleLabel.Elements(Of FillColorList)().FirstOrDefault()
        Dim answerFillList As FillColorList = answerPStyleLabel.Elements(Of FillColorList)().FirstOrDefault()

        If workFillList Is Nothing Then
            Return False
        End If
        If answerFillList Is Nothing Then
            Return False
        End If
        ' Count here counts every child element of the fill list, not only scheme colors.
        If workFillList.Count <> answerFillList.Count Then
            Return False
        End If

        Dim workList As List(Of DocumentFormat.OpenXml.Drawing.SchemeColorValues) = PickSchemeColorValues(workFillList)
        Dim answerList As List(Of DocumentFormat.OpenXml.Drawing.SchemeColorValues) = PickSchemeColorValues(answerFillList)
        ' Both lists are free of duplicates, so equal counts plus every work value being found in
        ' the answer list means the two sets are equal.
        If workList.Count <> answerList.Count Then
            Return False
        End If
        For Each sc As DocumentFormat.OpenXml.Drawing.SchemeColorValues In workList
            If answerList.Contains(sc) = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects the Val of each direct SchemeColor child in first-seen order and drops repeats;
    ''' fill colors of other element types are ignored.
    ''' </summary>
    Private Function PickSchemeColorValues(fillColorList As FillColorList) As List(Of DocumentFormat.OpenXml.Drawing.SchemeColorValues)
        Dim ret As New List(Of DocumentFormat.OpenXml.Drawing.SchemeColorValues)
        fillColorList.Elements(Of SchemeColor)().ToList().ForEach(
          Sub(sc)
              If ret.Contains(sc.Val) = False Then
                  ret.Add(sc.Val)
              End If
          End Sub)
        Return ret
    End Function

End Class
