' Checks that the document holds exactly one bibliography source with the expected book details
' and that a citation field follows a given sentence. VerifyInner reads the sources through
' GetElementsByTagName, which reparses each custom XML part and rebuilds the matching elements as
' Open XML objects. It then checks each source field and finally matches the field code and
' displayed text within the paragraph text.
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Bibliography
Imports System.Reflection
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' 指定された文字列に「参考文献フィールド」が設置されていることを確認します。
''' </summary>
Public Class Verifier3_4_4
    Inherits AbstractWordprocessingDocumentVerifier

#Region "定数定義"
    Private Const TargetText As String = "名残だそうです。"
    ''' <summary>
    ''' This regular expression is appended to TargetText. \d+ accepts any numeric tag suffix and
    ''' \\l matches a literal backslash-l. Example: 名残だそうです。 CITATION 山田太18 \l 1041  [山田太郎 2018]
    ''' matches, with two spaces before the bracket.
    ''' </summary>
    Private Const TextPattern As String = " CITATION 山田太\d+ \\l 1041  \[山田太郎 2018\]"
#End Region

#Region "Verify処理"
    Protected Overrides Function VerifyInner() As Boolean
        ' 資料文献を取得
        Dim srcs As IList(Of Source) = WorkDocument.Document.MainDocumentPart.CustomXmlParts.SelectMany(Function(p) GetElementsByTagName(Of Source)(p, "b:Source")).ToList()
        ' Every custom XML part is searched, so the bibliography part need not be the first.
        ' Exactly one source is allowed, so a second citation source fails.
        If srcs.Count <> 1 Then
            Return False
        End If
        Dim src As Source = srcs.FirstOrDefault()
        If src Is Nothing Then
            Return False
        End If
        If Not "Book".Equals(src.SourceType.Text) Then
            Return False
        End If
        Dim author As Author = src.AuthorList.Author
        If author Is Nothing Then
            Return False
        End If
        ' InnerText joins all text under the author, so a name split into 山田 and 太郎 compares as
        ' 山田太郎.
        If Not "山田太郎".Equals(author.InnerText) Then
            Return False
        End If
        If Not "猫の不思議".Equals(src.Title.Text) Then
            Return False
        End If
        If Not "2018".Equals(src.Year.Text) Then
            Return False
        End If
        ' The source must have no city element at all.
        If src.City IsNot Nothing Then
            Return False
        End If
        If Not "ねずみ出版社".Equals(src.Publisher.Text) Then
            Return False
        End If
        ' 指定された文字列の直後に参考文献フィールド（フィールドコードと表示文字列）があること
        Dim paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        ' IsMatch searches anywhere in the paragraph text. Other text may come before the
        ' sentence, but the field code and display text must follow it directly.
        If paragraph Is Nothing OrElse Not Regex.IsMatch(paragraph.InnerText, TargetText & TextPattern) Then
            Return False
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' T must have a public constructor that takes one String, and each matching node's outer XML
    ''' is passed to it. Tags are matched by qualified name, so the prefix must match the one
    ''' written in the part.
    ''' </summary>
    Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If
        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, external references in the part are not resolved while loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(openXmlPart.GetStream())

        Dim result As List(Of T) = New List(Of T)()
        Dim targetXmlNodeList As XmlNodeList = xmlDoc.GetElementsByTagName(tagName)
        Dim type As Type = GetType(T)   ' 要素の型
        Dim ci As ConstructorInfo = type.GetConstructor(New List(Of Type)({GetType(String)}).ToArray)
        For index = 0 To targetXmlNodeList.Count - 1
            Dim targetXmlNode As XmlNode = targetXmlNodeList.Item(index)
            result.Add(ci.Invoke(New List(Of Object)({targetXmlNode.OuterXml}).ToArray))
        Next

        Return result
    End Function
End Class
