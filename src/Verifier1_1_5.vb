' Grades a Word document against an answer document for a header and footer task. The work
' document must not turn on separate even and odd headers, no section may set a distinct first
' page, headers must not hold a direct run, a table or an unaccepted content control, and footers
' must match the answer's. VerifyInner and VerifyRealInner apply the same header rules but match
' footers differently: the first needs equal footer counts and compares them in pairs, while the
' second accepts one or three footers and walks the answer's footers. Footer matching goes down
' through IsSameFooter, IsSameTable, IsSameTableProperties, IsSameTblCellMar, IsSameTableGrid,
' IsSameTableRow and IsSameSdtBlock, and each returns False at the first difference it finds.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2019.Core


''' <summary>
''' Reads WorkDocument and AnswerDocument from the base verifier and keeps no state of its own, so
''' each Verify call reads the parts again.
''' </summary>
Public Class Verifier1_1_5

    Inherits AbstractWordprocessingDocumentVerifier

#Region "検証関数"
    ''' <summary>
    ''' Strict check. Each step returns False on its first failure, so True means no even/odd
    ''' setting, no first-page setting, no rejected header content, and footers that match the
    ''' answer one to one.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim _settings As Settings = WorkDocument.Settings.Base
        ' Any evenAndOddHeaders element directly under the settings root fails the check, whatever
        ' its value.
        If _settings.Elements(Of EvenAndOddHeaders)().Count > 0 Then Return False '偶数ページ/奇数ページ別指定が無いこと

        '1ページ目にページ独自設定がないこと
        Dim _titlePage As TitlePage = WorkDocument.Body.Descendants(Of TitlePage)().FirstOrDefault()
        ' TitlePage is searched among all Body descendants, so a titlePg in the properties of any
        ' section fails the check, not just the first section.
        If _titlePage IsNot Nothing Then Return False

        'ヘッダー内にRun、Table、SdtBlockが含まれていないこと
        Dim _headerParts = WorkDocument.Document.MainDocumentPart.HeaderParts _
                                       .Where(Function(t) t.Header.Descendants(Of SdtBlock)() IsNot Nothing)

        ' All three lookups run over the same header list, and a result other than Nothing from
        ' any of them marks rejected content.
        Dim _runObj As Run = GetHeaderRun(_headerParts)
        Dim _tableObj As Table = GetHeaderTable(_headerParts)
        Dim _sdtBlockobj As SdtBlock = GetHeaderSdtBlock(_headerParts)

        If _runObj IsNot Nothing Or _tableObj IsNot Nothing Or _sdtBlockobj IsNot Nothing Then Return False

        '文書内に全てのページ下部(フッター)が全く同じであること
        Dim _workFooterParts As IEnumerable(Of FooterPart) = WorkDocument.Document.MainDocumentPart.FooterParts
        Dim _answerFooterParts As IEnumerable(Of FooterPart) = AnswerDocument.Document.MainDocumentPart.FooterParts

        ' Counts must match exactly. A work document with 3 footers against an answer with 1 fails
        ' here, before any footer content is compared.
        If _workFooterParts.Count <> _answerFooterParts.Count Then
            Return False
        End If

        ' Footers are paired by their position in FooterParts, not by which page type references
        ' them.
        For i As Integer = 0 To _workFooterParts.Count - 1
            Dim _workFooterPart As FooterPart = _workFooterParts.ElementAtOrDefault(i)
            Dim _answerFooterPart As FooterPart = _answerFooterParts.ElementAtOrDefault(i)

            If Not IsSameFooter(_workFooterPart, _answerFooterPart) Then
                Return False
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Relaxed variant. The header rules are the same, but the work document's footer count may be
    ''' 1 or 3 whatever the answer has, and the answer's footers drive the comparison.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean

        '文書内の偶数ページ/奇数ページ別指定が無いこと
        Dim _settings As Settings = WorkDocument.Settings.Base
        If _settings.Elements(Of EvenAndOddHeaders)().Count > 0 Then Return False '偶数ページ/奇数ページ別指定が無いこと

        '1ページ目にページ独自設定がないこと
        Dim _titlePage As TitlePage = WorkDocument.Body.Descendants(Of TitlePage)().FirstOrDefault()
        If _titlePage IsNot Nothing Then Return False

        'ヘッダー内にRun、Table、SdtBlockが含まれていないこと
        Dim _headerParts = WorkDocument.Document.MainDocumentPart.HeaderParts _
                                       .Where(Function(t) t.Header.Descendants(Of SdtBlock)() IsNot Nothing)

        Dim _runObj As Run = GetHeaderRun(_headerParts)
        Dim _tableObj As Table = GetHeaderTable(_headerParts)
        Dim _sdtBlockobj As SdtBlock = GetHeaderSdtBlock(_headerParts)

        If _runObj IsNot Nothing Or _tableObj IsNot Nothing Or _sdtBlockobj IsNot Nothing Then Return False

        'フッターの数が1または3であり、各フッターが解答と同じであること
        Dim _workFooterParts As IEnumerable(Of FooterPart) = WorkDocument.Document.MainDocumentPart.FooterParts
        Dim _answerFooterParts As IEnumerable(Of FooterPart) = AnswerDocument.Document.MainDocumentPart.FooterParts

        ' Trace: a count of 2 gives Not False And Not False, which is True, so it fails. A count
        ' of 3 gives Not False And Not True, which is False, so it passes. A count of 0 also
        ' fails.
        If Not (_workFooterParts.Count = 1) And Not (_workFooterParts.Count = 3) Then
            Return False
        End If

        ' The loop bound is the answer's count. With 3 answer footers and 1 work footer, indexes 1
        ' and 2 give Nothing on the work side and IsSameFooter returns False. With 3 work footers
        ' and 1 answer footer, only the first work footer is compared.
        For i As Integer = 0 To _answerFooterParts.Count - 1
            Dim _workFooterPart As FooterPart = _workFooterParts.ElementAtOrDefault(i)
            Dim _answerFooterPart As FooterPart = _answerFooterParts.ElementAtOrDefault(i)

            If Not IsSameFooter(_workFooterPart, _answerFooterPart) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns False only when the work document has no header parts at all; any header part, even
    ''' an empty one, gives True.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        '文書内にヘッダーがない場合
        If WorkDocument.Document.MainDocumentPart.HeaderParts.Count = 0 Then
            Return False
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Compares only the first direct child table and the first direct child paragraph of each
    ''' footer; any further tables or paragraphs are not examined.
    ''' </summary>
    Private Function IsSameFooter(workFooterPart As FooterPart, answerFooterPart As FooterPart) As Boolean

        ' Null-conditional access turns a missing part into a missing footer; ElementAtOrDefault
        ' gives a missing part when the index runs past the end.
        Dim _workFooter As Footer = workFooterPart?.Footer
        Dim _answerFooter As Footer = answerFooterPart?.Footer

        ' 文書にヘッダー／フッタがない場合の特殊対応。
        ' 処理中にNULL参照が発生するので、
        ' 片方が存在してないときは、その時点で処理を抜けることとする。
        If (_workFooter Is Nothing) Xor (_answerFooter Is Nothing) Then Return False
        ' 両方に存在しないときはTrue 
        If (_workFooter Is Nothing) AndAlso (_answerFooter Is Nothing) Then Return True

        Dim _workFooterTable As Table = _workFooter.Elements(Of Table)().FirstOrDefault()
        Dim _answerFooterTable As Table = _answerFooter.Elements(Of Table)().FirstOrDefault()
        ' One footer with a table and the other without is a mismatch. When both lack a table, the
        ' table check is skipped.
        If (_workFooterTable Is Nothing) Xor (_answerFooterTable Is Nothing) Then Return False

        ' 両方ともTableがある場合
        If _workFooterTable IsNot Nothing AndAlso _answerFooterTable IsNot Nothing Then
            If Not IsSameTable(_workFooterTable, _answerFooterTable) Then Return False
        End If

        '最後にFooterに登録されているParagraph要素数を比較
        Dim _workFooterParagraph As Paragraph = _workFooter.Elements(Of Paragraph)().FirstOrDefault()
        Dim _answerFooterParagraph As Paragraph = _answerFooter.Elements(Of Paragraph)().FirstOrDefault()
        If (_workFooterParagraph Is Nothing) Xor (_answerFooterParagraph Is Nothing) Then Return False

        ' 両方ともParagraphがある場合
        If _workFooterParagraph IsNot Nothing AndAlso _answerFooterParagraph IsNot Nothing Then
            ' Only the number of child elements in the first paragraph is compared, not what they
            ' are. For example, a paragraph with pPr and two runs (3 children) matches any other
            ' paragraph with 3 children.
            If Not _workFooterParagraph.ChildElements.Count = _answerFooterParagraph.ChildElements.Count Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 表の比較
    ''' </summary>
    ''' <param name="workTable">解答対象TableElement</param>
    ''' <param name="answerTable">解答TableElement</param>
    ''' <returns>比較結果</returns>
    Private Function IsSameTable(workTable As Table, answerTable As Table) As Boolean
        ' If exactly one table has tblPr, they differ. If neither has one, property comparison is
        ' skipped and the grid and rows are still checked.
        Dim workTableProperties As TableProperties = workTable.Elements(Of TableProperties).FirstOrDefault()
        Dim answerTableProperties As TableProperties = answerTable.Elements(Of TableProperties)().FirstOrDefault()

        ' 片方が存在してないときは、その時点で処理を抜ける。
        ' 両方とも存在しない場合はNULLが返される。
        If (workTableProperties Is Nothing) Xor (answerTableProperties Is Nothing) Then Return False

        ' 両方に存在するときはTableProperties要素の比較
        If workTableProperties IsNot Nothing AndAlso answerTableProperties IsNot Nothing Then
            If Not IsSameTableProperties(workTableProperties, answerTableProperties) Then
                Return False
            End If
        End If

        '表要素の比較
        Dim _workTableGrid = workTable.Elements(Of TableGrid)().FirstOrDefault()
        Dim _answerTableGrid = answerTable.Elements(Of TableGrid)().FirstOrDefault()
        ' The grid comparison checks only the column count.
        If Not IsSameTableGrid(_workTableGrid, _answerTableGrid) Then Return False

        '表の行数を比較
        Dim _workTableRows = workTable.Elements(Of TableRow)()
        Dim _answerTableRows = answerTable.Elements(Of TableRow)()
        If (_workTableRows Is Nothing) Xor (_answerTableRows Is Nothing) Then Return False
        '両方にTableRowが存在する場合
        If _workTableRows IsNot Nothing AndAlso _answerTableRows IsNot Nothing Then

            '各表の行情報を比較する
            For i As Integer = 0 To _answerTableRows.Count - 1
                ' Rows are walked by the answer's row count. A work table with more rows than the
                ' answer still passes if its leading rows match, and a shorter one fails when
                ' ElementAtOrDefault gives Nothing.
                Dim _workRow As TableRow = _workTableRows.ElementAtOrDefault(i)
                Dim _answerRow As TableRow = _answerTableRows.ElementAtOrDefault(i)

                ' 解答対象の表の行が足りない場合
                If _workRow Is Nothing Then Return False
                ' Each row pair must match in text, row justification and content controls.
                If Not IsSameTableRow(_workRow, _answerRow) Then Return False
            Next

        End If

        Return True

    End Function

    ''' <summary>
    ''' TableProperties要素の比較
    ''' </summary>
    ''' <param name="workTableProperties">解答対象TablePropertiesElement</param>
    ''' <param name="answerTableProperties">解答TablePropertiesElement</param>
    ''' <returns>比較結果</returns>
    Private Function IsSameTableProperties(workTableProperties As TableProperties, answerTableProperties As TableProperties) As Boolean

        ' Not binds tighter than Xor, so this reads (work width present) Xor (answer width
        ' absent). That is True when both widths are present or both are absent, so the Else
        ' branch fires only when exactly one side has a width. The same pattern guards every block
        ' below and in IsSameTblCellMar.
        If Not (workTableProperties.TableWidth Is Nothing) Xor (answerTableProperties.TableWidth Is Nothing) Then
            ' When both widths are absent, the inner test is skipped and the width counts as
            ' equal.
            If workTableProperties.TableWidth IsNot Nothing AndAlso answerTableProperties.TableWidth IsNot Nothing Then
                '全体の幅が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Width, answerTableProperties.TableWidth.Width, Nothing) Then Return False

                '幅指示子が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableWidth.Type, answerTableProperties.TableWidth.Type, Nothing) Then Return False

            End If
        Else
            Return False
        End If


        ' Table justification follows the same both-or-neither rule before its Val is compared.
        If Not (workTableProperties.TableJustification Is Nothing) Xor (answerTableProperties.TableJustification Is Nothing) Then
            If workTableProperties.TableJustification IsNot Nothing AndAlso answerTableProperties.TableJustification IsNot Nothing Then
                '表の配置が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableJustification.Val, answerTableProperties.TableJustification.Val, Nothing) Then Return False
            End If
        Else
            Return False
        End If

        ' Default cell margins must be present on both sides or on neither; when present on both,
        ' the four sides are compared by IsSameTblCellMar.
        If Not (workTableProperties.TableCellMarginDefault Is Nothing) Xor (answerTableProperties.TableCellMarginDefault Is Nothing) Then
            If workTableProperties.TableCellMarginDefault IsNot Nothing AndAlso answerTableProperties.TableCellMarginDefault IsNot Nothing Then
                '各セルの余白が等しいこと
                If Not IsSameTblCellMar(workTableProperties.TableCellMarginDefault, answerTableProperties.TableCellMarginDefault) Then Return False
            End If
        Else
            Return False
        End If

        If Not (workTableProperties.TableLook Is Nothing) Xor (answerTableProperties.TableLook Is Nothing) Then

            ' Every TableLook attribute read here must match: the Val bitmask and the six flags
            ' for first and last row and column and for horizontal and vertical banding.
            If workTableProperties.TableLook IsNot Nothing AndAlso answerTableProperties.TableLook IsNot Nothing Then
                '解答対象の属性が含まれていること
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.Val, answerTableProperties.TableLook.Val, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.FirstRow, answerTableProperties.TableLook.FirstRow, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.LastRow, answerTableProperties.TableLook.LastRow, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.FirstColumn, answerTableProperties.TableLook.FirstColumn, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.LastColumn, answerTableProperties.TableLook.LastColumn, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.NoHorizontalBand, answerTableProperties.TableLook.NoHorizontalBand, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workTableProperties.TableLook.NoVerticalBand, answerTableProperties.TableLook.NoVerticalBand, Nothing) Then Return False

            End If
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' TableCellMargin要素の比較
    ''' </summary>
    ''' <param name="workCellMargin">解答対象TableCellMarginElement</param>
    ''' <param name="answerCellMargin">解答TableCellMarginElement</param>
    ''' <returns>比較結果</returns>
    Private Function IsSameTblCellMar(workCellMargin As TableCellMarginDefault, answerCellMargin As TableCellMarginDefault) As Boolean

        ' Each of top, left, bottom and right must be present on both sides or on neither. When
        ' present on both, its width and its type must match.
        If Not (workCellMargin.TopMargin Is Nothing) Xor (answerCellMargin.TopMargin Is Nothing) Then
            If workCellMargin.TopMargin IsNot Nothing AndAlso answerCellMargin.TopMargin IsNot Nothing Then
                '上の幅が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.TopMargin.Width, answerCellMargin.TopMargin.Width, Nothing) Then Return False

                '上の幅指示子が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.TopMargin.Type, answerCellMargin.TopMargin.Type, Nothing) Then Return False
            End If
        Else
            Return False
        End If

        ' Left and right are read through TableCellLeftMargin and TableCellRightMargin; the
        ' StartMargin and EndMargin elements are not compared.
        If Not (workCellMargin.TableCellLeftMargin Is Nothing) Xor (answerCellMargin.TableCellLeftMargin Is Nothing) Then
            If workCellMargin.TableCellLeftMargin IsNot Nothing AndAlso answerCellMargin.TableCellLeftMargin IsNot Nothing Then
                '左の幅が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.TableCellLeftMargin.Width, answerCellMargin.TableCellLeftMargin.Width, Nothing) Then Return False

                '左の幅指示子が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.TableCellLeftMargin.Type, answerCellMargin.TableCellLeftMargin.Type, Nothing) Then Return False
            End If
        Else
            Return False
        End If

        If Not (workCellMargin.BottomMargin Is Nothing) Xor (answerCellMargin.BottomMargin Is Nothing) Then
            If workCellMargin.BottomMargin IsNot Nothing AndAlso answerCellMargin.BottomMargin IsNot Nothing Then
                '下の幅が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.BottomMargin.Width, answerCellMargin.BottomMargin.Width, Nothing) Then Return False

                '下の幅指示子が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.BottomMargin.Type, answerCellMargin.BottomMargin.Type, Nothing) Then Return False

            End If
        Else
            Return False
        End If

        If Not (workCellMargin.TableCellRightMargin Is Nothing) Xor (answerCellMargin.TableCellRightMargin Is Nothing) Then
            If workCellMargin.TableCellRightMargin IsNot Nothing AndAlso answerCellMargin.TableCellRightMargin IsNot Nothing Then
                '右の幅が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.TableCellRightMargin.Width, answerCellMargin.TableCellRightMargin.Width, Nothing) Then Return False

                '右の幅指示子が等しいこと
                If Not IsSameVal_OpenXmlSimpleType(workCellMargin.TableCellRightMargin.Type, answerCellMargin.TableCellRightMargin.Type, Nothing) Then Return False
            End If
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 表の表要素を比較する
    ''' </summary>
    ''' <param name="workTableGrid"></param>
    ''' <param name="answerTableGrid"></param>
    ''' <returns></returns>
    Private Function IsSameTableGrid(workTableGrid As TableGrid, answerTableGrid As TableGrid) As Boolean

        ' Only the number of gridCol elements is compared, not their widths. For example, 3
        ' columns of 2000 twips match 3 columns of any width.
        Dim _workGridColumns As IEnumerable(Of GridColumn) = workTableGrid.Elements(Of GridColumn)
        Dim _answerGridColumns As IEnumerable(Of GridColumn) = answerTableGrid.Elements(Of GridColumn)

        '表の列数を比較
        If _workGridColumns.Count <> _answerGridColumns.Count Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 表の行データを比較する
    ''' </summary>
    ''' <param name="workTableRow">解答対象表行</param>
    ''' <param name="answerTableRow">解答表行</param>
    ''' <returns></returns>
    Private Function IsSameTableRow(workTableRow As TableRow, answerTableRow As TableRow) As Boolean
        '取り出すTableCell要素にTextが含まれているかチェック
        If answerTableRow.InnerText.Equals(workTableRow.InnerText) = False Then Return False

        'TableRowPropertiesに行の配置が含まれているかをチェック
        If workTableRow.TableRowProperties Is Nothing Xor answerTableRow.TableRowProperties Is Nothing Then Return False '片方だけTablePropertiesがある場合

        ' Inside row properties, only a TableJustification among the direct children is compared.
        ' Rows where both sides lack one pass.
        If workTableRow.TableRowProperties IsNot Nothing AndAlso answerTableRow.TableRowProperties IsNot Nothing Then
            Dim _workTableJustification As TableJustification = workTableRow.TableRowProperties().Elements(Of TableJustification)().FirstOrDefault()
            Dim _answerTableJustification As TableJustification = answerTableRow.TableRowProperties().Elements(Of TableJustification)().FirstOrDefault()
            If (_workTableJustification Is Nothing) Xor (_answerTableJustification Is Nothing) Then Return False
            If _workTableJustification IsNot Nothing AndAlso _answerTableJustification IsNot Nothing Then
                If Not IsSameVal_OpenXmlSimpleType(_workTableJustification.Val, _answerTableJustification.Val, Nothing) Then Return False
            End If
        End If

        Dim _workCells As IEnumerable(Of TableCell) = workTableRow.Elements(Of TableCell)()
        Dim _answerCells As IEnumerable(Of TableCell) = answerTableRow.Elements(Of TableCell)()
        If _workCells Is Nothing Xor _answerCells Is Nothing Then Return False
        If _workCells IsNot Nothing AndAlso _answerCells IsNot Nothing Then
            ' Cells are walked by the answer's cell count. ElementAtOrDefault gives Nothing past
            ' the end of the work row, which fails the row; extra work cells are ignored.
            For i As Integer = 0 To _answerCells.Count - 1
                ' 解答対象の行のセルが足りない場合
                If _workCells.ElementAtOrDefault(i) Is Nothing Then Return False
                ' Only the first content control that is a direct child of each cell is
                ' considered.
                Dim _workSdtBlock As SdtBlock = _workCells.ElementAtOrDefault(i).Elements(Of SdtBlock)().FirstOrDefault()
                Dim _answerSdtBlock As SdtBlock = _answerCells.ElementAtOrDefault(i).Elements(Of SdtBlock)().FirstOrDefault()
                ' Content controls are compared only when both cells have one. A cell with a
                ' control on one side only is not rejected here, though its text was already
                ' compared through the row's InnerText.
                If _workSdtBlock IsNot Nothing And _answerSdtBlock IsNot Nothing Then
                    '書式識別子と内容が同じか確認する
                    If Not IsSameSdtBlock(_workSdtBlock, _answerSdtBlock) Then Return False
                End If
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' 書式識別子が同じか比較する。
    ''' </summary>
    ''' <param name="workSdtBlock"></param>
    ''' <param name="answerSdtBlock"></param>
    ''' <returns></returns>
    Private Function IsSameSdtBlock(workSdtBlock As SdtBlock, answerSdtBlock As SdtBlock) As Boolean

        ' Formatting, alias and text of two block content controls are compared, and the first
        ' difference returns False.
        Dim _workSdtProp As SdtProperties = workSdtBlock.SdtProperties
        Dim _answerSdtProp As SdtProperties = answerSdtBlock.SdtProperties

        ' 各書式識子が設定されていない場合
        If _workSdtProp Is Nothing Xor _answerSdtProp Is Nothing Then Return False
        ' When neither control has properties, the method returns True without comparing the
        ' content block.
        If _workSdtProp Is Nothing AndAlso _answerSdtProp Is Nothing Then Return True

        ' 以下に各書式設定を比較する
        Dim _workRunProp As RunProperties = _workSdtProp.Elements(Of RunProperties).FirstOrDefault() '書式変更(フォント色、大文字に)が設定されていたら取得
        Dim _answerRunProp As RunProperties = _answerSdtProp.Elements(Of RunProperties)().FirstOrDefault()

        ' Only whether Caps is present is compared, not its value. Because of null-conditional
        ' access, a control with no rPr counts the same as one whose rPr lacks caps.
        If _workRunProp?.Caps Is Nothing Xor _answerRunProp?.Caps Is Nothing Then Return False
        ' Theme color and color value are passed to the helper even when one or both sides are
        ' Nothing; how Nothing is judged is up to IsSameVal_OpenXmlSimpleType.
        If Not IsSameVal_OpenXmlSimpleType(_workRunProp?.Color?.ThemeColor, _answerRunProp?.Color?.ThemeColor, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(_workRunProp?.Color?.Val, _answerRunProp?.Color?.Val, Nothing) Then Return False

        Dim _workSdtAlias As SdtAlias = _workSdtProp.Elements(Of SdtAlias)().FirstOrDefault() 'タグ情報が設定されていたら取得
        Dim _answerSdtAlias As SdtAlias = _answerSdtProp.Elements(Of SdtAlias)().FirstOrDefault()

        ' An alias on one side only is a mismatch; when both have one, their Val must match.
        If _workSdtAlias Is Nothing Xor _answerSdtAlias Is Nothing Then Return False
        If _workSdtAlias IsNot Nothing AndAlso _answerSdtAlias IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(_workSdtAlias.Val, _answerSdtAlias.Val, Nothing) Then Return False
        End If

        Dim _workSdtContentBlock As SdtContentBlock = workSdtBlock.SdtContentBlock
        Dim _answerSdtContentBlock As SdtContentBlock = answerSdtBlock.SdtContentBlock

        ' A content block on one side only is a mismatch; when both lack one, the controls count
        ' as equal.
        If _workSdtContentBlock Is Nothing Xor _answerSdtContentBlock Is Nothing Then Return False
        If _workSdtContentBlock Is Nothing AndAlso _answerSdtContentBlock Is Nothing Then Return True

        ' String.Equals compares ordinally and is case-sensitive, so text that differs only in
        ' case fails.
        If Not _workSdtContentBlock.InnerText.Equals(_answerSdtContentBlock.InnerText) Then Return False

        Return True

    End Function

#Region "ヘッダー内の各要素を取得する　以降、取得した要素が存在するかどうかを検証する"

    ''' <summary>
    ''' ヘッダー内のRunElementを取得する
    ''' </summary>
    ''' <param name="headerParts">ヘッダーパーツ</param>
    ''' <returns>Runelement</returns>
    Private Function GetHeaderRun(headerParts As IEnumerable(Of HeaderPart)) As Run

        '各headerPart内にRun要素が存在するかどうか調べる
        For Each _headerPart As HeaderPart In headerParts

            ' Only the first paragraph that is a direct child of the header is checked, and only
            ' its direct Run children. A run in a later paragraph, or one nested inside a
            ' hyperlink or another element, is not found.
            Dim _header As Header = _headerPart.Header
            Dim _paragraph As Paragraph = _header.Elements(Of Paragraph)().FirstOrDefault()

            If _paragraph IsNot Nothing Then
                Dim _headerRun As Run = _paragraph.Elements(Of Run)().FirstOrDefault() 'ヘッダー内にRun要素があるか
                ' The first run found in any header is returned; the caller checks only that the
                ' result is not Nothing.
                If _headerRun IsNot Nothing Then Return _headerRun
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' ヘッダー内のTableElementを取得する
    ''' </summary>
    ''' <param name="headerParts">ヘッダーパーツ</param>
    ''' <returns>TableElement</returns>
    Private Function GetHeaderTable(headerParts As IEnumerable(Of HeaderPart)) As Table

        '各headerPart内にtableelementが存在するかどうか調べる
        For Each _headerPart As HeaderPart In headerParts

            Dim _header As Header = _headerPart.Header
            ' Only direct child tables are checked, so a table nested inside a content control in
            ' the header is not returned here.
            Dim _headerTable As Table = _header.Elements(Of Table)().FirstOrDefault()
            If _headerTable IsNot Nothing Then
                Return _headerTable
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' ヘッダー内のSdtBlockを取得する
    ''' </summary>
    ''' <param name="headerParts">ヘッダーパーツ</param>
    ''' <returns>SdtBlock</returns>
    Private Function GetHeaderSdtBlock(headerParts As IEnumerable(Of HeaderPart)) As SdtBlock

        Dim _headerSdtBlocks As IEnumerable(Of SdtBlock)

        '各headerPart内にSdtBlock要素が存在するかどうか調べる
        For Each _headerPart As HeaderPart In headerParts

            Dim _header As Header = _headerPart.Header
            ' Only content controls that are direct children of the header are checked.
            _headerSdtBlocks = _header.Elements(Of SdtBlock)()

            If _headerSdtBlocks.Count > 0 Then

                For Each _headerSdtBlock As SdtBlock In _headerSdtBlocks
                    If _headerSdtBlock IsNot Nothing Then
                        Dim _sdtContentBlock As SdtContentBlock = _headerSdtBlock.Elements(Of SdtContentBlock)().FirstOrDefault()
                        ' A control with no content block is returned as rejected.
                        If _sdtContentBlock Is Nothing Then Return _headerSdtBlock
                        ' A control that has content is accepted only if its properties hold a
                        ' docPartObj element (SdtContentDocPartObject), which marks it as a
                        ' building-block control; any other control is returned as rejected.
                        Dim _sdtContentDocPartObject As SdtContentDocPartObject = _headerSdtBlock.SdtProperties.Elements(Of SdtContentDocPartObject)().FirstOrDefault()
                        If _sdtContentDocPartObject Is Nothing Then Return _headerSdtBlock
                    End If
                Next

            End If

        Next

        ' Nothing means every header's direct content controls were accepted, or that there were
        ' none.
        Return Nothing

    End Function

#End Region

End Class
