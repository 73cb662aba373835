' Checks line spacing inside table cells. The two documents must have the same number of tables,
' and the first table of each is then walked row by row and cell by cell. Rows and cells must
' match in count. Each answer paragraph is paired by position with the work paragraph at the same
' index. The spacing rule must agree, and where either side sets a line value, that value must
' agree too.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier5_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        ' --- 項目： 表の枠の設定 ---
        If Me.WorkDocument.GetTables().Count <> Me.AnswerDocument.GetTables().Count Then
            Return False
        End If

        Dim tbl1 = Me.WorkDocument.GetTables().FirstOrDefault()
        Dim tbl2 = Me.AnswerDocument.GetTables().FirstOrDefault()

        ' Only the first table's direct rows are compared; any further tables are covered by the
        ' table count check alone.
        Dim trs1 = tbl1.Elements(Of TableRow)
        Dim trs2 = tbl2.Elements(Of TableRow)

        If trs1.Count <> trs2.Count Then
            Return False
        End If
        Dim trsLastIndex As Integer = trs2.Count - 1

        Dim tcs1 As IEnumerable(Of TableCell)
        Dim tcs2 As IEnumerable(Of TableCell)
        Dim pas1 As IEnumerable(Of Paragraph)
        Dim pas2 As IEnumerable(Of Paragraph)

        For r = 0 To trsLastIndex
            tcs1 = trs1(r).Elements(Of TableCell)
            tcs2 = trs2(r).Elements(Of TableCell)

            If tcs1.Count <> tcs2.Count Then
                Return False
            End If
            Dim tcsLastIndex As Integer = tcs2.Count - 1

            For c = 0 To tcsLastIndex
                pas1 = tcs1(c).Descendants(Of Paragraph)
                pas2 = tcs2(c).Descendants(Of Paragraph)

                ' The work cell may hold extra paragraphs, and only as many as the answer has are
                ' compared; for example, work 3 and answer 2 compares indexes 0 and 1.
                If pas1.Count < pas2.Count Then
                    Return False
                End If
                Dim paLastIndex As Integer = pas2.Count - 1
                For p = 0 To paLastIndex

                    If pas1(p).ParagraphProperties Is Nothing AndAlso pas2(p).ParagraphProperties Is Nothing Then
                        Continue For
                    End If

                    Dim sbl1 = pas1(p).ParagraphProperties?.SpacingBetweenLines
                    Dim sbl2 = pas2(p).ParagraphProperties?.SpacingBetweenLines

                    If sbl1 Is Nothing AndAlso sbl2 Is Nothing Then
                        Continue For
                    End If

                    If sbl1 Is Nothing Xor sbl2 Is Nothing Then
                        Return False
                    End If

                    If Not Me.IsSameVal_OpenXmlSimpleType(sbl1.LineRule, sbl2.LineRule, Nothing) Then
                        Return False
                    End If

                    ' When neither side sets a line value, the paragraph counts as matching once
                    ' the rule has been checked.
                    If sbl1.Line Is Nothing AndAlso sbl2.Line Is Nothing Then
                        Continue For
                    End If

                    If Not Me.IsSameVal_OpenXmlSimpleType(sbl1.Line, sbl2.Line, Nothing) Then
                        Return False
                    End If
                Next
            Next
        Next
        Return True
    End Function
End Class
