Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 練習プログラムの役を務める例: 試験モードを設定し、課題の検証クラスを作って文書を渡し、結果を表示します。
''' </summary>
Module Program

    Private Const Usage As String =
        "usage: verify X_Y_Z work.docx answer.docx [--mode Edit|Quality|RestoreCheck] [--show-comments true|false]"

    Function Main(args As String()) As Integer
        Dim arguments As New List(Of String)(args)
        Dim mode As TestMode = TestMode.Edit
        Dim modeIndex As Integer = arguments.IndexOf("--mode")
        If modeIndex >= 0 Then
            If modeIndex + 1 >= arguments.Count OrElse Not [Enum].TryParse(arguments(modeIndex + 1), mode) Then
                Return Fail()
            End If
            arguments.RemoveRange(modeIndex, 2)
        End If
        TestManager.Instance.CurrentTestContent.TestMode = mode
        ' 学習者が閉じたときに Word がコメントを表示していたか（既定は表示）
        Dim showIndex As Integer = arguments.IndexOf("--show-comments")
        If showIndex >= 0 Then
            Dim showComments As Boolean
            If showIndex + 1 >= arguments.Count OrElse Not Boolean.TryParse(arguments(showIndex + 1), showComments) Then
                Return Fail()
            End If
            Zalrovan.Mos.Mos2019.WorkOfficeManager.LastStatus.ShowComments = showComments
            arguments.RemoveRange(showIndex, 2)
        End If

        If arguments.Count = 4 AndAlso arguments(0) = "verify" Then
            Dim verifierType As Type = GetType(Zalrovan.Mos.Word2019.Verifier3_1_2).Assembly.GetType("Zalrovan.Mos.Word2019.Verifier" & arguments(1))
            If verifierType Is Nothing Then
                Return Fail()
            End If
            ' 検証中の例外（不合格の理由）を標準エラーに出します
            Trace.Listeners.Add(New ConsoleTraceListener(True))
            Dim verifier = CType(Activator.CreateInstance(verifierType), AbstractWordprocessingDocumentVerifier)
            Dim result As Boolean = verifier.Verify(arguments(2), arguments(3))
            Console.WriteLine(If(result, "PASS", "FAIL"))
            Return If(result, 0, 1)
        End If
        Return Fail()
    End Function

    Private Function Fail() As Integer
        Console.Error.WriteLine(Usage)
        Return 2
    End Function

End Module
