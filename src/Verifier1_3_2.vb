' Checks that a plain-text file with a fixed name in the user's Documents folder holds exactly the
' expected lines, and deletes it once accepted. Each verify override passes the name to a file
' check. That check finds the file's encoding by scanning its raw bytes with GetCode, reads the
' file line by line in IsSameText and compares it with an expected line list. The practice check
' accepts only the practice list, while the real check accepts either list. A missing file fails
' the check and also deletes any file with the same base name and another extension.
Imports System.IO


Public Class Verifier1_3_2
    Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Looked up only directly inside the Documents folder, not in subfolders; its base name also
    ''' forms the wildcard used for cleanup.
    ''' </summary>
    Private Const TargetFileName As String = "作品展のお知らせ.txt"
    ''' <summary>
    ''' Each list holds fourteen expected file lines, compared ordinally and in order; the source
    ''' indentation lies outside the literals, so no expected line has leading spaces.
    ''' </summary>
    Private ReadOnly TargetTextsPractice As List(Of String)
    Private ReadOnly TargetTextsReal As List(Of String)

    Public Sub New()
        TargetTextsPractice = New List(Of String)({
            "合同作品展へようこそ！",
       "* 作品紹介",
           "> ステンドグラス",
               "* 展示作品：ランプ・鏡・パネル",
           "> パンフラワー",
               "* 展示作品：パーティーフラワー・ブーケ・小物",
           "> 陶芸",
               "* 展示作品：食器・花器・オブジェ",
            "* 絵画について",
               "今回は、会場内の休憩スペースに、毎年この作品展に深いご理解とご関心をいただいております「和亜土絵画サークル」の皆さんの油絵と日本画も特別に合同で展示させていただいております。合わせてお楽しみください。",
            "* その他のご案内",
               "合同作品展の開催期間中、入口ロビーにて、1日2回、午後2時と3時にボーカル＆",
           "ピアノのミニコンサートが開かれます。こちらもぜひお立ち寄りください。",
           "今回参加の各アトリエおよび教室における生徒募集等についてのお問い合わせは、各アトリエおよび教室に直接お願いいたします。"
        })

        ' Differs from the practice list only in the first, tenth and twelfth entries, where one
        ' word is replaced.
        TargetTextsReal = New List(Of String)({
            "共同作品展へようこそ！",
       "* 作品紹介",
           "> ステンドグラス",
               "* 展示作品：ランプ・鏡・パネル",
           "> パンフラワー",
               "* 展示作品：パーティーフラワー・ブーケ・小物",
           "> 陶芸",
               "* 展示作品：食器・花器・オブジェ",
            "* 絵画について",
               "今回は、会場内の休憩スペースに、毎年この作品展に深いご理解とご関心をいただいております「和亜土絵画サークル」の皆さんの油絵と日本画も特別に共同で展示させていただいております。合わせてお楽しみください。",
            "* その他のご案内",
               "共同作品展の開催期間中、入口ロビーにて、1日2回、午後2時と3時にボーカル＆",
           "ピアノのミニコンサートが開かれます。こちらもぜひお立ち寄りください。",
           "今回参加の各アトリエおよび教室における生徒募集等についてのお問い合わせは、各アトリエおよび教室に直接お願いいたします。"
        })

    End Sub

    Protected Overrides Function VerifyInner() As Boolean


        If Not VerifyFile(TargetFileName) Then
            Return False
        End If

        Return True
    End Function
    Protected Overrides Function VerifyRealInner() As Boolean


        If Not VerifyFileReal(TargetFileName) Then
            Return False
        End If

        Return True
    End Function

    Private Function VerifyFile(fileName As String) As Boolean
        Dim userDocDir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))

        Dim userDocFile As New FileInfo(Path.Combine(userDocDir.FullName, fileName))
        If userDocFile.Exists Then

            ' A mismatch returns before the delete, so only an accepted file is removed.
            If Not IsSameText(userDocFile, TargetTextsPractice) Then
                Return False
            End If

            ' 残っていたら消す
            userDocFile.Delete()

        Else

            ' The base name plus '.*' catches the same name saved with any other extension, and
            ' those files are removed before the check fails.
            Dim searchPat As String = Path.GetFileNameWithoutExtension(fileName) + ".*"
            Dim files() As System.IO.FileInfo
            files = userDocDir.GetFiles(searchPat)

            For Each fi As System.IO.FileInfo In files
                fi.Delete()
            Next

            Return False
        End If

        Return True
    End Function
    Private Function VerifyFileReal(fileName As String) As Boolean
        Dim userDocDir As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))

        Dim userDocFile As New FileInfo(Path.Combine(userDocDir.FullName, fileName))
        If userDocFile.Exists Then

            ' Not binds tighter than And, so this fails only when the file matches neither list;
            ' And does not short-circuit, so both comparisons read the file.
            If Not IsSameText(userDocFile, TargetTextsPractice) And Not IsSameText(userDocFile, TargetTextsReal) Then
                Return False
            End If

            ' 残っていたら消す
            userDocFile.Delete()
        Else

            Dim searchPat As String = Path.GetFileNameWithoutExtension(fileName) + ".*"
            Dim files() As System.IO.FileInfo
            files = userDocDir.GetFiles(searchPat)

            For Each fi As System.IO.FileInfo In files
                fi.Delete()
            Next

            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Requires the same line count and each line equal to its counterpart by ordinal comparison.
    ''' ReadLine splits on CR, LF or CRLF and adds no empty line for a final line break; an empty
    ''' file detects as ASCII, yields zero lines and fails.
    ''' </summary>
    Private Function IsSameText(textFile As FileInfo, TargetTexts As List(Of String)) As Boolean
        Dim str As String = ""
        Dim i As Integer = 0
        Dim fileLines As New List(Of String)()

        Using targetStream As StreamReader = New StreamReader(textFile.FullName, GetFileEncoding(textFile.FullName))

            str = targetStream.ReadLine()
            While Not str Is Nothing
                fileLines.Add(str)
                str = targetStream.ReadLine()
            End While
        End Using

        ' 行数が合っているか確認する。
        If Not TargetTexts.Count.Equals(fileLines.Count) Then
            Return False
        End If
        ' 文字列が合っているか確認する。
        For i = 0 To TargetTexts.Count - 1
            If Not TargetTexts.Item(i).Equals(fileLines.Item(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function GetFileEncoding(ByVal strFileName As String) As Text.Encoding
        Dim fs As New System.IO.FileStream(strFileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim bytes(fs.Length - 1) As Byte
        fs.Read(bytes, 0, bytes.Length)
        fs.Close()
        Return GetCode(bytes)

    End Function

    ''' <summary>
    ''' Tests run in a fixed order, control bytes, pure ASCII, escape sequences, then scores for
    ''' three multibyte encodings, and the first decisive test returns; binary content or a tied top
    ''' score gives Nothing.
    ''' </summary>
    Public Shared Function GetCode(ByVal bytes As Byte()) As System.Text.Encoding
        Dim e1, e2, e3, e4 As Byte
        Dim binary As Boolean = False
        Dim ascii As Boolean
        Dim sjis As Integer
        Dim euc As Integer
        Dim utf8 As Integer
        Dim i As Integer
        Dim size As Integer = bytes.Length

        For i = 0 To size - 1
            e1 = bytes(i)
            ' A zero followed by a byte below 128 is taken as UTF-16 little-endian text and
            ' returns at once, even if an earlier byte already set binary.
            If (e1 <= 6 OrElse e1 = 127) OrElse e1 = 255 Then
                binary = True
                If e1 = 0 AndAlso i < size - 1 AndAlso
           bytes(i + 1) <= 127 Then
                    Return System.Text.Encoding.Unicode
                End If
            End If
        Next
        If binary Then Return Nothing

        ' Any escape byte 27 or byte of 128 or more rules out ASCII; a file of only letters,
        ' digits and line breaks returns ASCII here.
        ascii = True
        For i = 0 To size - 1
            e1 = bytes(i)
            If e1 = 27 OrElse 128 <= e1 Then
                ascii = False
                Exit For
            End If
        Next

        If ascii Then Return System.Text.Encoding.ASCII

        ' Byte 27 followed by any of several fixed sequences returns code page 50220 at once; the
        ' bounds checks keep the longer four- and six-byte patterns inside the array.
        For i = 0 To size - 3
            e1 = bytes(i)
            e2 = bytes(i + 1)
            e3 = bytes(i + 2)
            If e1 = 27 Then
                If e2 = 36 AndAlso e3 = 64 Then
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                If e2 = 36 AndAlso e3 = 66 Then
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                If e2 = 40 AndAlso (e3 = 66 OrElse e3 = 74) Then
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                If e2 = 40 AndAlso e3 = 73 Then
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                If i < size - 3 Then
                    e4 = bytes(i + 3)
                    If e2 = 36 AndAlso e3 = 40 AndAlso e4 = 68 Then
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                    If i < size - 5 AndAlso
             e2 = 38 AndAlso e3 = 64 AndAlso e4 = 27 AndAlso
             bytes(i + 4) = 36 AndAlso bytes(i + 5) = 66 Then
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                End If
            End If
        Next

        ' Each of the three scans walks the bytes on its own, adding the length of every pair or
        ' triple that fits its lead and trail ranges and skipping past it by raising the loop
        ' counter. For bytes E3 81 82, the Shift-JIS scan takes E3 81 as a pair for 2, the EUC
        ' scan finds nothing for 0 and the UTF-8 scan takes all three for 3, so UTF8 wins.
        sjis = 0
        euc = 0
        utf8 = 0
        For i = 0 To size - 2
            e1 = bytes(i)
            e2 = bytes(i + 1)
            If ((&H81 <= e1 AndAlso e1 <= &H9F) OrElse
         (&HE0 <= e1 AndAlso e1 <= &HFC)) AndAlso
          ((&H40 <= e2 AndAlso e2 <= &H7E) OrElse
           (&H80 <= e2 AndAlso e2 <= &HFC)) Then
                sjis += 2
                i += 1
            End If
        Next
        For i = 0 To size - 2
            e1 = bytes(i)
            e2 = bytes(i + 1)
            If ((&HA1 <= e1 AndAlso e1 <= &HFE) AndAlso
          (&HA1 <= e2 AndAlso e2 <= &HFE)) OrElse
         (e1 = &H8E AndAlso (&HA1 <= e2 AndAlso
         e2 <= &HDF)) Then
                euc += 2
                i += 1
            ElseIf i < size - 2 Then
                e3 = bytes(i + 2)
                If e1 = &H8F AndAlso (&HA1 <= e2 AndAlso e2 <= &HFE) AndAlso
             (&HA1 <= e3 AndAlso e3 <= &HFE) Then
                    euc += 3
                    i += 2
                End If
            End If
        Next
        For i = 0 To size - 2
            e1 = bytes(i)
            e2 = bytes(i + 1)
            If (&HC0 <= e1 AndAlso e1 <= &HDF) AndAlso
         (&H80 <= e2 AndAlso e2 <= &HBF) Then
                utf8 += 2
                i += 1
            ElseIf i < size - 2 Then
                e3 = bytes(i + 2)
                If (&HE0 <= e1 AndAlso e1 <= &HEF) AndAlso
             (&H80 <= e2 AndAlso e2 <= &HBF) AndAlso
             (&H80 <= e3 AndAlso e3 <= &HBF) Then
                    utf8 += 3
                    i += 2
                End If
            End If
        Next
        Debug.WriteLine(String.Format("sjis = {0}, euc = {1}, utf8 = {2}", sjis, euc, utf8))
        ' A strict maximum is required: EUC maps to code page 51932, Shift-JIS to 932 and UTF-8 to
        ' UTF8.
        If euc > sjis AndAlso euc > utf8 Then
            Return System.Text.Encoding.GetEncoding(51932)
        ElseIf sjis > euc AndAlso sjis > utf8 Then
            Return System.Text.Encoding.GetEncoding(932)
        ElseIf utf8 > euc AndAlso utf8 > sjis Then
            Return System.Text.Encoding.UTF8
        End If
        Return Nothing
    End Function
End Class
