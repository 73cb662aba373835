''' <summary>
''' 学習者が Word を閉じたときの状態
''' </summary>
Public Class WorkOfficeStatus
    ''' <summary>コメントを表示していたか（Word の既定は表示）</summary>
    Public Property ShowComments As Boolean = True
End Class

''' <summary>
''' 学習者が操作する Word の状態を保持します。練習プログラムが設定します。
''' </summary>
Public Class WorkOfficeManager
    ''' <summary>学習者が最後に Word を閉じたときの状態</summary>
    Public Shared Property LastStatus As New WorkOfficeStatus()
End Class
