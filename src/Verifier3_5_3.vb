' Compares the caption and the description of the first table in the work document with those of
' the first table in the answer document. Returns False when the work document has no table or
' when either value differs.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_5_3
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean

        '比較対象の存在確認
        If WorkDocument.GetTables().Count = 0 Then
            Return False
        End If

        '対象の表を取得
        Dim WorkTable As Table = WorkDocument.GetTables().FirstOrDefault()
        Dim AnswerTable As Table = AnswerDocument.GetTables().FirstOrDefault()

        '比較をはじめる
        Dim WorkTableProp As TableProperties = WorkTable.Elements(Of TableProperties)().FirstOrDefault()
        Dim AnswerTableProp As TableProperties = AnswerTable.Elements(Of TableProperties)().FirstOrDefault()

        '表題
        If Not IsSameVal_OpenXmlLeafElement(WorkTableProp.TableCaption, AnswerTableProp.TableCaption) Then
            Return False
        End If

        '説明文
        If Not IsSameVal_OpenXmlLeafElement(WorkTableProp.TableDescription, AnswerTableProp.TableDescription) Then
            Return False
        End If

        Return True

    End Function

End Class
