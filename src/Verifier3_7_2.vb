' Checks that every header and footer in the task document is free of text runs, and for the
' ordinary check also that the document records who last modified it. VerifyInner and
' VerifyRealInner both scan the header and footer parts of the main document part. VerifyRealInner
' skips the last-modified test and tolerates a header part whose Header is not loaded.
' GetElementsByTagName reads a part's raw XML and rebuilds the matching nodes as typed OpenXML
' elements.
Imports System.Reflection
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Xml

''' <summary>
''' Verifier3_7_2
''' </summary>
Public Class Verifier3_7_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim headerParts As System.Collections.Generic.List(Of Packaging.HeaderPart) = Me.WorkDocument.Document.MainDocumentPart.HeaderParts.ToList()

        ' A single run in any header part fails the check, even a run with no text; paragraphs
        ' without runs are allowed.
        If headerParts.Where(Function(h) h.Header.Descendants(Of Wordprocessing.Run).Count > 0).Count <> 0 Then
            Return False
        End If

        Dim footerParts As System.Collections.Generic.List(Of Packaging.FooterPart) = Me.WorkDocument.Document.MainDocumentPart.FooterParts.ToList()

        If footerParts.Where(Function(h) h.Footer.Descendants(Of Wordprocessing.Run).Count > 0).Count <> 0 Then
            Return False
        End If

        '課題文書の最終更新者が設定されているか
        If String.IsNullOrEmpty(Me.WorkDocument.LastModifiedBy) Then
            ' An empty or missing LastModifiedBy fails; any non-empty value passes.
            Return False
        End If

        Return True

    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        Dim headerParts = Me.WorkDocument.Document.MainDocumentPart.HeaderParts.ToList()

        ' A header part whose Header is Nothing is skipped here instead of being dereferenced.
        If headerParts.Where(Function(h) h.Header IsNot Nothing AndAlso h.Header.Descendants(Of Wordprocessing.Run).Count > 0).Count <> 0 Then
            Return False
        End If

        Dim footerParts = Me.WorkDocument.Document.MainDocumentPart.FooterParts.ToList()

        If footerParts.Where(Function(h) h.Footer.Descendants(Of Wordprocessing.Run).Count > 0).Count <> 0 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' XMLファイルのノードからOpenXML要素Listを取得
    ''' </summary>
    ''' <param name="openXmlPart">パート</param>
    ''' <param name="tagName">タグ</param>
    ''' <returns>名称空間の情報を使用して、OpenXML要素のListとして取得</returns>
    Private Function GetElementsByTagName(Of T)(ByVal openXmlPart As OpenXmlPart, ByVal tagName As String) As List(Of T)
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException
        End If

        Dim xdoc As New XmlDocument()
        ' Setting XmlResolver to Nothing stops the load from resolving external DTDs or entities.
        xdoc.XmlResolver = Nothing
        xdoc.Load(openXmlPart.GetStream)

        Dim OpenXmlElementList As New List(Of T)
        ' Matching is by the qualified tag name as written in the XML, prefix included, for
        ' example "w:r".
        Dim nodeList As XmlNodeList = xdoc.GetElementsByTagName(tagName)

        ' T needs a public constructor taking one String, and each element is built from its
        ' node's outer XML. If no such constructor exists, the Invoke call fails.
        Dim OpenXmlElementConstructorInfo As ConstructorInfo =
            GetType(T).GetConstructor(
                New List(Of System.Type)(
                New System.Type() {GetType(String)}).ToArray)

        For i As Integer = 0 To nodeList.Count - 1
            Dim n As XmlNode = nodeList(i)
            OpenXmlElementList.Add(
                CType(OpenXmlElementConstructorInfo.Invoke(
                        New List(Of Object)(New Object() {n.OuterXml}).ToArray),
                    T))
        Next
        Return OpenXmlElementList
    End Function
End Class
