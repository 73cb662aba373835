Imports Microsoft.Win32

Namespace Core

    ''' <summary>
    ''' レジストリから読んだ値
    ''' </summary>
    Public Class RegistoryInfo(Of T)
        ''' <summary>値。値がない場合は T の既定値（Integer なら 0 = オフ）</summary>
        Public Property Value As T
    End Class

    ''' <summary>
    ''' Word 2019 の表示オプション（HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Word\Options の値）
    ''' </summary>
    Public Class WordRegistry(Of T)

        Private Const OptionsKeyName As String = "Software\Microsoft\Office\16.0\Word\Options"

#Region "オプション"
        ''' <summary>隠し文字を表示する（1 = オン、0 = オフ）</summary>
        Public Shared ReadOnly Property ShowHiddenText As New WordRegistry(Of T)("ShowHiddenText")
        ''' <summary>すべての編集記号を表示する（1 = オン、0 = オフ）</summary>
        Public Shared ReadOnly Property ShowAllFormatting As New WordRegistry(Of T)("ShowAllFormatting")
#End Region

        ''' <summary>値の名前</summary>
        Public ReadOnly Property Name As String

        ''' <summary>
        ''' Private, so the only instances are the shared options above, one pair for each T used.
        ''' </summary>
        Private Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>
        ''' 現在の値を読みます
        ''' </summary>
        Public Function GetRegistoryInfo() As RegistoryInfo(Of T)
            Dim info As New RegistoryInfo(Of T)
            ' OpenSubKey opens the key read-only and gives Nothing when the key is missing. A
            ' missing key or value leaves Value at T's default.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(OptionsKeyName)
                If key IsNot Nothing Then
                    Dim value As Object = key.GetValue(Name)
                    If value IsNot Nothing Then
                        ' T has to fit the stored value: a DWORD comes back as Integer, so the
                        ' options are read as WordRegistry(Of Integer).
                        info.Value = CType(value, T)
                    End If
                End If
            End Using
            Return info
        End Function

        ''' <summary>
        ''' 値を書きます（キーがなければ作ります）
        ''' </summary>
        Public Sub SetValueToRegistry(value As T)
            ' CreateSubKey opens the key for writing and creates any missing keys on the path.
            ' SetValue picks the registry kind from the runtime type of value, so an Integer is
            ' written as a DWORD.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(OptionsKeyName)
                key.SetValue(Name, value)
            End Using
        End Sub

    End Class

End Namespace
