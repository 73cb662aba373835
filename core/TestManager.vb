Namespace Core

    ''' <summary>
    ''' 試験の実施モード
    ''' </summary>
    Public Enum TestMode
        ''' <summary>練習モード（課題の編集）</summary>
        Edit
        ''' <summary>実データの採点</summary>
        Quality
        ''' <summary>復元の確認</summary>
        RestoreCheck
    End Enum

    ''' <summary>
    ''' 実施中の試験の内容。練習プログラムが設定します。
    ''' </summary>
    Public Class TestContent
        ''' <summary>
        ''' Defaults to Edit, so a verifier run without setting the mode uses the practice checks.
        ''' </summary>
        Public Property TestMode As TestMode = TestMode.Edit
    End Class

    ''' <summary>
    ''' 実施中の試験を保持します。
    ''' </summary>
    Public Class TestManager
        ''' <summary>
        ''' One shared instance for the process. Verify reads its mode on each call, so a change
        ''' affects every verifier run afterwards.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New TestManager()

        Public Property CurrentTestContent As New TestContent()
    End Class

End Namespace
