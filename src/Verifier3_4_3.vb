' Checks that a page-number content control in a footer is right-aligned and that no header holds
' any text run. VerifyInner scans only footer parts, and VerifyInnerMistake inspects only header
' parts.
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' ヘッダー／フッター内の [ページ番号] フィールド設定  
''' 問題文
'''   3.4.3 文書内の上部または下部に [ページ番号] フィールドを挿入し、配置を右揃えにします。
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_4_3
    Inherits AbstractWordprocessingDocumentVerifier

#Region " Verify系処理 "

    Protected Overrides ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 検証処理（メイン処理）
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        ' ページ番号フィールド条件判定用
        Dim fieldFound As Boolean = False

        ' フッターの判定
        For Each footer In WorkDocument.Document.MainDocumentPart.FooterParts
            ' sdtタグの取得
            For Each field In footer.Footer.Descendants(Of SdtBlock)()
                ' sdtタグ内のフィールドコードの判定
                If field.InnerText.StartsWith("p. PAGE    \* MERGEFORMAT") Then
                    ' フィールド内のページ番号の配置を取得
                    Dim fieldJustification As Justification = field.Descendants(Of Justification)().FirstOrDefault()
                    ' A matching block with no justification element is skipped rather than
                    ' failed: it neither sets fieldFound nor ends the search.
                    If fieldJustification Is Nothing Then
                        Continue For
                    End If
                    ' ページ番号位置の設定合否判定 (右揃え)
                    If "right".Equals(fieldJustification.Val.InnerText) = False Then
                        ' A single matching block with any other alignment fails at once, even if
                        ' another footer holds a right-aligned one.
                        Return False
                    End If
                    ' フィールドの存在確認のフラグを成立させる
                    fieldFound = True
                End If
            Next
        Next
        ' Returns False when no footer holds a matching right-aligned block, for example when the
        ' page number is only in a header.
        Return fieldFound
    End Function

    ''' <summary>
    '''　検証処理（異なる場合）
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' ヘッダーに内容が含まれる場合
        Dim headers As List(Of HeaderPart) = WorkDocument.Document.MainDocumentPart.HeaderParts.ToList()
        ' A header part counts as used when it contains at least one run, so header parts with no
        ' runs are allowed.
        Dim headersWithRuns As IEnumerable(Of HeaderPart) = headers.Where(Function(h) h.Header.Descendants(Of Run)().Count > 0)
        ' Example: with two header parts, one with no runs and one with a run, the count is 1 and
        ' the method returns False.
        If headersWithRuns.Count <> 0 Then
            Return False
        End If
        Return True
    End Function

#End Region
End Class
