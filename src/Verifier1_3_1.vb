' Checks a text export of the work document, together with the document's own paragraph text. The
' constructor fills _targetTexts with the exact lines the export must contain. VerifyInner checks
' only the document's paragraphs. VerifyRealInner looks for TargetFileName in the user's Documents
' folder; if the file is there, it reads it in the encoding picked by GetFileEncoding and GetCode
' and compares it line by line, and otherwise it falls back to the paragraph check. GetCode
' chooses the encoding from byte patterns alone.
Imports System.Text
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetFileName As String = "作品展のお知らせ.txt"

    ''' <summary>
    ''' 準備
    ''' </summary>
    Sub New()

        MyBase.New

        ' Order matters, because the export must reproduce these lines one for one. One sentence
        ' is split across two entries, so the file has to break at the same point.
        Dim iniTargetList As List(Of String) = New List(Of String)

        iniTargetList.Add("合同作品展へようこそ！")
        iniTargetList.Add("* 作品紹介")
        iniTargetList.Add("> ステンドグラス")
        iniTargetList.Add("* 展示作品：ランプ・鏡・パネル")
        iniTargetList.Add("> パンフラワー")
        iniTargetList.Add("* 展示作品：パーティーフラワー・ブーケ・小物")
        iniTargetList.Add("> 陶芸")
        iniTargetList.Add("* 展示作品：食器・花器・オブジェ")
        iniTargetList.Add("* 絵画について")
        iniTargetList.Add("今回は、会場内の休憩スペースに、毎年この作品展に深いご理解とご関心をいただいております「和亜土絵画サークル」の皆さんの油絵と日本画も特別に合同で展示させていただいております。合わせてお楽しみください。")
        iniTargetList.Add("* その他のご案内")
        iniTargetList.Add("合同作品展の開催期間中、入口ロビーにて、1日2回、午後2時と3時にボーカル＆")
        iniTargetList.Add("ピアノのミニコンサートが開かれます。こちらもぜひお立ち寄りください。")
        iniTargetList.Add("今回参加の各アトリエおよび教室における生徒募集等についてのお問い合わせは、各アトリエおよび教室に直接お願いいたします。")

        ' _targetTexts is set only here and is read by IsSameText.
        _targetTexts = New List(Of String)(iniTargetList)

    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        '作業ファイル（投稿原稿のネタ）の検査
        If Not IsSameTextForWorkDocument() Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        ' Personal is the user's Documents folder.
        Dim documentsFolder As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Dim exportFile As FileInfo = New FileInfo(Path.Combine(documentsFolder.FullName, TargetFileName))

        ' A missing export is not a failure; the document check runs instead.
        If exportFile.Exists Then

            'エクスポートの検査
            If IsSameText(exportFile) = False Then
                Return False
            End If
        Else

            'ファイルは削除されているものと見て、ファイルの検査直接行う
            If Not IsSameTextForWorkDocument() Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Function IsSameTextForWorkDocument()

        ' Only direct paragraph children of the body are counted, so text inside tables or content
        ' controls is not seen. Any paragraph that still contains the first string fails, and at
        ' least one paragraph must contain the second string.
        Dim targetParaCount_A As Integer = WorkDocument.Body.Elements(Of Paragraph)().Count(Function(p) p.InnerText.Contains("共同"))

        If targetParaCount_A > 0 Then
            Return False
        End If

        Dim targetParaCount_B As Integer = WorkDocument.Body.Elements(Of Paragraph)().Count(Function(p) p.InnerText.Contains("合同"))

        If targetParaCount_B <= 0 Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameText(ByVal textFile As FileInfo) As Boolean

        Dim strData As String = ""
        Dim idx As Integer = 0
        Dim fileLines As New List(Of String)()

        ' ReadLine strips line endings and yields no extra empty line for a final line break, but
        ' a blank line elsewhere is kept and counted.
        Using sr As New StreamReader(textFile.FullName, GetFileEncoding(textFile.FullName))

            strData = sr.ReadLine()

            Do While Not strData Is Nothing

                fileLines.Add(strData)

                strData = sr.ReadLine()
            Loop

        End Using

        ' Line counts must match before any text is compared, which also keeps the indexed reads
        ' below within range.
        If _targetTexts.Count.Equals(fileLines.Count) = False Then
            Return False
        End If

        For idx = 0 To _targetTexts.Count - 1
            ' String.Equals here is an ordinal, case-sensitive comparison, so a trailing space or
            ' a different full-width character fails.
            If _targetTexts.Item(idx).Equals(fileLines.Item(idx)) = False Then
                Return False
            End If
        Next

        Return True
    End Function

#Region "private メソッド"
    ''' <summary>
    ''' ファイルの文字コードを取得する
    ''' </summary>
    ''' <param name="strFileName">
    ''' 文字コードを調べるファイル名
    ''' </param>
    ''' <returns>
    ''' 判断できた時は、Encodingオブジェクト。
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetFileEncoding(ByVal strFileName As String) As System.Text.Encoding

        'ファイルを読み込む
        Dim fs As System.IO.FileStream = New System.IO.FileStream(strFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        ' For an empty file, fs.Length - 1 is -1 and the array is empty. GetCode then finds
        ' neither binary nor non-ASCII bytes and returns ASCII.
        Dim bs(CInt(fs.Length - 1)) As Byte

        fs.Read(bs, 0, bs.Length)

        fs.Close()

        'Encodingを調べる
        Return GetCode(bs)

    End Function

    ''' <summary>
    ''' 引数byte配列のコードを調べる
    ''' </summary>
    ''' <param name="bytes">
    ''' コードを調べるbyte配列
    ''' </param>
    ''' <returns>
    ''' 判断できた時は、EncodingBase派生オブジェクト。
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function GetCode(ByVal bytes As Byte()) As Encoding
        Dim bLen As Integer = bytes.Length
        Dim b1, b2, b3, b4 As Byte
        Dim bBin As Boolean = False
        Dim i As Integer
        ' U+0000～U+0006、U+007F、U+00FFの文字があればBinary
        For i = 0 To bLen - 1
            b1 = bytes(i)
            ' The first 0x00 followed by a byte of 0x7F or less returns Encoding.Unicode at once.
            ' For example, 41 00 42 00 returns it at index 1. Any other byte in this set only
            ' marks the data as binary.
            If b1 <= 6 OrElse b1 = 127 OrElse b1 = 255 Then
                bBin = True
                ' 0x00の次が0x7F以下ならUnicode
                If b1 = 0 AndAlso i < bLen - 1 AndAlso bytes(i + 1) <= &H7F Then Return Encoding.Unicode
            End If
        Next
        'バイナリならNothing
        If bBin Then Return Nothing

        Dim bAsc As Boolean = True

        For i = 0 To bLen - 1
            b1 = bytes(i)
            ' An ESC byte (27), or any byte at or above Const_AscU, means the data is not plain
            ' ASCII, so the detailed checks below run.
            If b1 = 27 OrElse Const_AscU <= b1 Then bAsc = False : Exit For
        Next
        'ただの英数字ならASCII
        If bAsc Then Return Encoding.ASCII

        '明示的なバイナリ以外が見つかったので、判定を開始
        For i = 0 To bLen - 3
            b1 = bytes(i)
            b2 = bytes(i + 1)
            b3 = bytes(i + 2)

            ' The first recognized escape sequence returns code page 50220, and this happens
            ' before any of the byte-pair counts are taken.
            If b1 = 27 Then
                ' ESC $ @　JIS X 0208-1978
                If b2 = 36 AndAlso b3 = 64 Then Return Encoding.GetEncoding(50220)
                ' ESC $ B　JIS X 0208-1983
                If b2 = 36 AndAlso b3 = 66 Then Return Encoding.GetEncoding(50220)
                ' ESC ( B　JIS ASC
                ' ESC ( J　JIS X 0201-1976
                If b2 = 40 AndAlso (b3 = 66 OrElse b3 = 74) Then Return Encoding.GetEncoding(50220)
                ' ESC ( I　JIS X 0201-1976 カナ
                If b2 = 40 AndAlso b3 = 73 Then Return Encoding.GetEncoding(50220)

                If i < bLen - 3 Then
                    b4 = bytes(i + 3)
                    ' ESC $ ( D　JIS X 0212-1990
                    If b2 = 36 AndAlso b3 = 40 AndAlso b4 = 68 Then Return Encoding.GetEncoding(50220)
                    ' ESC & @ ESC $ B　JIS X 0208-1990
                    If i < bLen - 5 AndAlso b2 = &H26 AndAlso b3 = &H40 AndAlso b4 = 27 _
                        AndAlso bytes(i + 4) = &H24 AndAlso bytes(i + 5) = &H42 Then Return Encoding.GetEncoding(50220)
                End If
            End If
        Next

        ' Shift_JIS
        ' EUC
        ' UTF-8
        Dim sjisCount As Integer = 0
        Dim eucCount As Integer = 0
        Dim utf8Count As Integer = 0

        ' Each of the three loops counts the bytes that form a valid multi-byte sequence for its
        ' encoding. After a match the loop skips past those bytes, so no byte is counted twice.
        For i = 0 To bLen - 2
            ' Shift_JISをチェック
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If ((&H81 <= b1 AndAlso b1 <= &H9F) OrElse (&HE0 <= b1 AndAlso b1 <= &HFC)) AndAlso _
               ((&H40 <= b2 AndAlso b2 <= &H7E) OrElse (&H80 <= b2 AndAlso b2 <= &HFC)) Then
                sjisCount += 2
                i += 1
            End If
        Next

        For i = 0 To bLen - 2
            ' EUCをチェック
            b1 = bytes(i)
            b2 = bytes(i + 1)
            ' AndAlso binds tighter than OrElse, so this reads as a pair of bytes both in A1..FE,
            ' or an 8E lead byte followed by a byte in A1..DF.
            If (&HA1 <= b1 AndAlso b1 <= &HFE) AndAlso _
               (&HA1 <= b2 AndAlso b2 <= &HFE) OrElse (b1 = &H8E AndAlso &HA1 <= b2 AndAlso b2 <= &HDF) Then
                eucCount += 2
                i += 1
            ElseIf i < bLen - 2 Then
                b3 = bytes(i + 2)

                If b1 = &H8F AndAlso (&HA1 <= b2 AndAlso b2 <= &HFE) AndAlso (&HA1 <= b3 AndAlso b3 <= &HFE) Then
                    eucCount += 3
                    i += 2
                    Continue For
                End If
            End If
        Next

        For i = 0 To bLen - 2
            ' UTF-8をチェック
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If (&HC0 <= b1 AndAlso b1 <= &HDF) AndAlso (&H80 <= b2 AndAlso b2 <= &HBF) Then
                utf8Count += 2
                i += 1
            ElseIf i < bLen - 2 Then
                b3 = bytes(i + 2)
                If (&HE0 <= b1 AndAlso b1 <= &HEF) AndAlso _
                   (&H80 <= b2 AndAlso b2 <= &HBF) AndAlso (&H80 <= b3 AndAlso b3 <= &HBF) Then
                    utf8Count += 3
                    i += 2
                    Continue For
                End If
            End If
        Next
        ' 4バイト以上のUTF-8は未チェック
        Debug.WriteLine($"sjis = {sjisCount}, euc = {eucCount}, utf8 = {utf8Count}")

        ' The single strictly highest count wins. For the bytes E5 90 88, Shift_JIS counts 2, EUC
        ' counts 0 and UTF-8 counts 3, so UTF8 is returned. A tie for the highest count falls
        ' through to Nothing.
        If (eucCount > sjisCount) AndAlso (eucCount > utf8Count) Then
            Return Encoding.GetEncoding(51932)
        End If

        If (sjisCount > eucCount) AndAlso (sjisCount > utf8Count) Then
            Return Encoding.GetEncoding(932)
        End If

        If (utf8Count > eucCount) AndAlso (utf8Count > sjisCount) Then
            Return Encoding.UTF8
        End If

        Return Nothing
    End Function

#End Region

#Region "Private 定数"

    ''' <summary>
    ''' Bytes at or above this value lie outside 7-bit ASCII.
    ''' </summary>
    Private Const Const_AscU As Integer = 128
#End Region

#Region "private 変数"
    Private _targetTexts As List(Of String)
#End Region

End Class
