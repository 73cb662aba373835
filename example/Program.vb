Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 練習プログラムの役を務める例: 試験モードを設定し、課題の検証クラスを作って文書を渡し、結果を表示します。
''' settings では課題の設定ワーカーを作り、手順（バックアップ、クリア、復元、バックアップの破棄）を順に行います。
''' </summary>
Module Program

    Private Const Usage As String =
        "usage: verify X_Y_Z work.docx answer.docx [--mode Edit|Quality|RestoreCheck] [--show-comments true|false]" & vbLf &
        "       settings X_Y_Z backup|remove|restore|remove-backup [...] RepeatLesson|RestoreDecision [--mode Edit|Quality|RestoreCheck]"

    Function Main(args As String()) As Integer
        ' Options are removed from a copy, so the checks on the argument count below see only the
        ' command words.
        Dim arguments As New List(Of String)(args)
        Dim mode As TestMode = TestMode.Edit
        Dim modeIndex As Integer = arguments.IndexOf("--mode")
        If modeIndex >= 0 Then
            ' Enum.TryParse here is case-sensitive and also accepts numbers, so "--mode 1" selects
            ' Quality.
            If modeIndex + 1 >= arguments.Count OrElse Not [Enum].TryParse(arguments(modeIndex + 1), mode) Then
                Return Fail()
            End If
            ' Drops the flag and its value. Only the first --mode is handled; a second one stays
            ' and changes the count.
            arguments.RemoveRange(modeIndex, 2)
        End If
        ' Set before any verifier or worker runs, since Verify reads the mode on each call.
        TestManager.Instance.CurrentTestContent.TestMode = mode
        ' 学習者が閉じたときに Word がコメントを表示していたか（既定は表示）
        Dim showIndex As Integer = arguments.IndexOf("--show-comments")
        If showIndex >= 0 Then
            Dim showComments As Boolean
            ' Boolean.TryParse accepts only true or false, in any case; 1 and 0 are rejected.
            If showIndex + 1 >= arguments.Count OrElse Not Boolean.TryParse(arguments(showIndex + 1), showComments) Then
                Return Fail()
            End If
            Zalrovan.Mos.Mos2019.WorkOfficeManager.LastStatus.ShowComments = showComments
            arguments.RemoveRange(showIndex, 2)
        End If

        ' Exactly four words must remain: verify, the id, the work file and the answer file.
        ' Example: id 3_1_2 looks up the class Verifier3_1_2 in the assembly of Verifier3_1_2; an
        ' unknown name gives Nothing.
        If arguments.Count = 4 AndAlso arguments(0) = "verify" Then
            Dim verifierType As Type = GetType(Zalrovan.Mos.Word2019.Verifier3_1_2).Assembly.GetType("Zalrovan.Mos.Word2019.Verifier" & arguments(1))
            If verifierType Is Nothing Then
                Return Fail()
            End If
            ' 検証中の例外（不合格の理由）を標準エラーに出します
            Trace.Listeners.Add(New ConsoleTraceListener(True))
            ' CType throws if the type found is not a verifier, and CreateInstance needs a public
            ' parameterless constructor.
            Dim verifier = CType(Activator.CreateInstance(verifierType), AbstractWordprocessingDocumentVerifier)
            Dim result As Boolean = verifier.Verify(arguments(2), arguments(3))
            Console.WriteLine(If(result, "PASS", "FAIL"))
            ' Exit codes: 0 for pass, 1 for fail, and 2 for usage errors from Fail.
            Return If(result, 0, 1)
        End If

        If arguments.Count >= 4 AndAlso arguments(0) = "settings" Then
            ' The words between the id and the last word are the steps, and the last word is the
            ' mode. Example: "settings X backup remove RepeatLesson" gives GetRange(2, 2), so
            ' backup and then remove, both in mode RepeatLesson.
            Return RunSettings(arguments(1), arguments.GetRange(2, arguments.Count - 3), arguments.Last())
        End If
        Return Fail()
    End Function

    ''' <summary>
    ''' 設定ワーカーの手順を、1つのワーカーで順に行います（レジストリのワーカーはバックアップをメモリに持つため）
    ''' </summary>
    Private Function RunSettings(id As String, steps As List(Of String), modeName As String) As Integer
        Dim workerType As Type = GetType(Zalrovan.Mos.Word2019.Verifier3_1_2).Assembly.GetType("Zalrovan.Mos.Word2019.SettingsWorker" & id)
        Dim mode As AbstractSettingsWorker.RestoreMode
        If workerType Is Nothing OrElse Not [Enum].TryParse(modeName, mode) OrElse
           steps.Except({"backup", "remove", "restore", "remove-backup"}).Any() Then
            Return Fail()
        End If
        Dim worker = CType(Activator.CreateInstance(workerType), AbstractSettingsWorker)
        For Each [step] As String In steps
            ' 手順の例外は標準エラーに出して終了します
            Try
                Select Case [step]
                    Case "backup" : worker.BackupSettings(mode)
                    Case "remove" : worker.RemoveSettings()
                    Case "restore" : worker.RestoreSettings(mode)
                    Case "remove-backup" : worker.RemoveBackupSettings(mode)
                End Select
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                ' Steps that already ran are not undone when a later step fails.
                Return 1
            End Try
            Console.WriteLine([step] & " done")
        Next
        Return 0
    End Function

    Private Function Fail() As Integer
        Console.Error.WriteLine(Usage)
        Return 2
    End Function

End Module
