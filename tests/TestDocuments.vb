Imports System.IO
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the test documents from short XML and grades them through the public call, as the
''' practice program does. Shared by the tests of every grader.
''' </summary>
Public Module TestDocuments

    ''' <summary>Prefixes that the XML of any part may use.</summary>
    Private Const Namespaces As String =
        " xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""" &
        " xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""" &
        " xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing""" &
        " xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""" &
        " xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture""" &
        " xmlns:wps=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape""" &
        " xmlns:wpg=""http://schemas.microsoft.com/office/word/2010/wordprocessingGroup""" &
        " xmlns:mc=""http://schemas.openxmlformats.org/markup-compatibility/2006""" &
        " xmlns:v=""urn:schemas-microsoft-com:vml"" xmlns:o=""urn:schemas-microsoft-com:office:office""" &
        " xmlns:w14=""http://schemas.microsoft.com/office/word/2010/wordml""" &
        " xmlns:wp14=""http://schemas.microsoft.com/office/word/2010/wordprocessingDrawing""" &
        " xmlns:a14=""http://schemas.microsoft.com/office/drawing/2010/main""" &
        " xmlns:dgm=""http://schemas.openxmlformats.org/drawingml/2006/diagram""" &
        " xmlns:dsp=""http://schemas.microsoft.com/office/drawing/2008/diagram"""

    ''' <summary>The test home (test.runsettings): Documents under Mono.</summary>
    Public ReadOnly Property DocumentsFolder As String =
        Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

    ''' <summary>
    ''' Writes a .docx whose body holds bodyXml; parts adds other parts to the main part.
    ''' </summary>
    Public Function MakeDocument(bodyXml As String, Optional parts As Action(Of MainDocumentPart) = Nothing) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".docx")
        Using document = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(path, WordprocessingDocumentType.Document)
            Dim main As MainDocumentPart = document.AddMainDocumentPart()
            WritePart(main, "<w:document><w:body>" & bodyXml & "</w:body></w:document>")
            If parts IsNot Nothing Then parts(main)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Writes a part from its root element's XML; the prefixes above are declared on the root.
    ''' </summary>
    Public Sub WritePart(part As OpenXmlPart, rootXml As String)
        Dim nameEnd As Integer = rootXml.IndexOfAny({" "c, ">"c, "/"c})
        Using stream As New MemoryStream(Encoding.UTF8.GetBytes(rootXml.Insert(nameEnd, Namespaces)))
            part.FeedData(stream)
        End Using
    End Sub

    ''' <summary>A paragraph of one run.</summary>
    Public Function P(text As String, Optional runProperties As String = "") As String
        Return "<w:p><w:r>" & If(runProperties = "", "", "<w:rPr>" & runProperties & "</w:rPr>") &
               "<w:t xml:space=""preserve"">" & text & "</w:t></w:r></w:p>"
    End Function

    ''' <summary>A paragraph of one run, with paragraph properties.</summary>
    Public Function PP(paragraphProperties As String, text As String, Optional runProperties As String = "") As String
        Return P(text, runProperties).Insert(5, "<w:pPr>" & paragraphProperties & "</w:pPr>")
    End Function

    ''' <summary>Adds a part of type T to the main part, written from its root element's XML.</summary>
    Public Function Part(Of T As {OpenXmlPart, IFixedContentTypePart})(rootXml As String) As Action(Of MainDocumentPart)
        Return Sub(m) WritePart(m.AddNewPart(Of T)(), rootXml)
    End Function

    ''' <summary>Grades work against answer in the given test mode, through the public call.</summary>
    Public Function Grade(verifier As AbstractWordprocessingDocumentVerifier, work As String, answer As String, Optional mode As TestMode = TestMode.Edit) As Boolean
        TestManager.Instance.CurrentTestContent.TestMode = mode
        Return verifier.Verify(work, answer)
    End Function

    ''' <summary>
    ''' Grades as Grade does, and fails the test when a check threw: Verify counts a throw as a
    ''' fail and traces it, so only the trace tells a crash from a clean False.
    ''' </summary>
    Public Function GradeWithoutThrowing(verifier As AbstractWordprocessingDocumentVerifier, work As String, answer As String, Optional mode As TestMode = TestMode.Edit) As Boolean
        Dim traced As New StringWriter()
        Dim listener As New TextWriterTraceListener(traced)
        Trace.Listeners.Add(listener)
        Try
            Dim result As Boolean = Grade(verifier, work, answer, mode)
            listener.Flush()
            Assert.True(traced.ToString() = "", traced.ToString())
            Return result
        Finally
            Trace.Listeners.Remove(listener)
        End Try
    End Function

End Module
