' Reads the work document's core properties XML and passes only when both the creator entry and
' the last-modified-by entry are empty or missing.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Xml

''' <summary>
''' 文書のプロパティ内の作成者が削除され、最終更新者が変更されていないか
''' </summary>
Public Class Verifier5_3_4
    Inherits Zalrovan.Mos.Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        'プロパティ
        Dim WpCoreProperty As Packaging.CoreFilePropertiesPart = WorkDocument.Document.CoreFilePropertiesPart

        '作成者タグ取得
        Dim creatorText As String = Me.GetFirstInnerTextByTagName(WpCoreProperty, "dc:creator")
        '削除されていることを確認
        If Not String.IsNullOrEmpty(creatorText) Then
            Return False
        End If

        '最終更新者タグ取得
        Dim lastModifiedByText As String = Me.GetFirstInnerTextByTagName(WpCoreProperty, "cp:lastModifiedBy")
        '変更されていないことを確認
        If Not String.IsNullOrEmpty(lastModifiedByText) Then
            Return False
        End If

        Return True
    End Function


    Private Function GetFirstInnerTextByTagName(openXmlPart As Packaging.OpenXmlPart, tagName As String) As String
        ' A document without a core properties part ends here with an exception rather than a
        ' False result.
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException
        End If

        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing

        xmlDoc.Load(openXmlPart.GetStream)

        ' Matches on the qualified name as written, so the part must use the dc and cp prefixes
        ' for these lookups to find anything.
        Dim nodeList As XmlNodeList = xmlDoc.GetElementsByTagName(tagName)

        For i As Integer = 0 To nodeList.Count - 1 Step 1
            Dim node As XmlNode = nodeList.Item(i)

            ' Returns inside the first iteration, so only the first matching element counts; when
            ' none is found, String.Empty is returned.
            Return node.InnerText
        Next

        Return String.Empty

    End Function

End Class
