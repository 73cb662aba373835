' Checks a Word document's body for figure placement: the last paragraph must not hold a drawing,
' and at least one drawing must be found in one of three paragraphs located by text. Each
' paragraph's checks come from a Means record. A check accepts a drawing only if its horizontal
' and vertical anchor positions fall in the record's inclusive ranges and its extent meets the
' record's size bound. Each getter turns any exception into Nothing, so a missing paragraph, a
' missing position element or an unparsable offset counts only as "not found".
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_3
    Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

    Private Const TargetDrawingName As String = "図 1"

#Region "Mean"
    ''' <summary>
    ''' Immutable bundle of the text that identifies a paragraph and the bounds its drawing is
    ''' tested against. The Min/Max position pairs are inclusive limits on the anchor offsets.
    ''' </summary>
    Private Class Means
        Public Sub New(meanText As String, extentCx As Long, extentCy As Long,
                       posHMin As Long, posHMax As Long, posVMin As Long, posVMax As Long)
            Me.MeanText = meanText
            Me.ExtentCx = extentCx
            Me.ExtentCy = extentCy
            Me.PosHMin = posHMin
            Me.PosHMax = posHMax
            Me.PosVMin = posVMin
            Me.PosVMax = posVMax
        End Sub
        Public ReadOnly Property MeanText As String
        Public ReadOnly Property ExtentCx As Long
        Public ReadOnly Property ExtentCy As Long
        Public ReadOnly Property PosHMin As Long
        Public ReadOnly Property PosHMax As Long
        Public ReadOnly Property PosVMin As Long
        Public ReadOnly Property PosVMax As Long
    End Class

#End Region

    ''' <summary>
    ''' MinMean and MidMean use the same numbers, and for them the extents act as lower bounds. For
    ''' MaxMean, GetMaxMean uses the extents as upper bounds instead.
    ''' </summary>
    Private ReadOnly Property MinMean As New Means(
                                          meanText:="たとえば、身長170cmのオフィスワークの男性の場合は、一日に、",
                                          extentCx:=1028880,
                                          extentCy:=1028880,
                                          posHMin:=4198620,
                                          posHMax:=4927600,
                                          posVMin:=209550,
                                          posVMax:=224790)
    ''' <summary>
    ''' GetMidMean reads no vertical position, so PosVMin and PosVMax here take part in no check.
    ''' </summary>
    Private ReadOnly Property MidMean As New Means(
                                            meanText:="63.58 × 25～30 ＝1590～1907Kcalが必要ということになります。",
                                            extentCx:=1028880,
                                            extentCy:=1028880,
                                            posHMin:=4198620,
                                            posHMax:=4927600,
                                            posVMin:=209550,
                                            posVMax:=224790)
    ''' <summary>
    ''' The vertical range starts at 0, so a drawing whose offset is placed exactly at the paragraph
    ''' top (offset 0) still passes.
    ''' </summary>
    Private ReadOnly Property MaxMean As New Means(
                                           meanText:="その他こころがけたいこと",
                                           extentCx:=1028880,
                                           extentCy:=1028880,
                                           posHMin:=4198620,
                                           posHMax:=4927600,
                                           posVMin:=0,
                                           posVMax:=156210)

    ''' <summary>
    ''' Returns True only when the last-paragraph test passes and at least one of the three getters
    ''' yields a drawing.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' LastOrDefault gives Nothing for a body without paragraphs, and this method has no guard
        ' or Try for that case.
        Dim lastParagraphElement As Paragraph = WorkDocument.Body.Elements(Of Paragraph).LastOrDefault()

        ' Where enumerates the paragraph's direct children (runs, properties), so a Drawing
        ' anywhere under any child makes the verification fail.
        If lastParagraphElement.Where(Function(t) t.Descendants(Of Drawing).Count > 0).Count > 0 Then
            Return False
        End If

        ' All three lookups run independently; none depends on the others' result.
        Dim minMeanDrawing As Drawing = GetMinMean()
        Dim midMeanDrawing As Drawing = GetMidMean()
        Dim maxMeanDrawing As Drawing = GetMaxMean()

        ' Passes if any single getter succeeds. For example, a document where only the MaxMean
        ' paragraph qualifies still returns True.
        If minMeanDrawing Is Nothing AndAlso midMeanDrawing Is Nothing AndAlso maxMeanDrawing Is Nothing Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' 2番目Minの意味の図を取得します
    ''' </summary>
    Private Function GetMinMean() As Drawing
        ' Any exception in the lookup or checks below ends in the Catch and yields Nothing.
        Try
            Dim minMeanParagraph As Paragraph = WorkDocument.GetParagraph(MinMean.MeanText, False, True, True)
            ' The WrapNone test covers the whole paragraph, so it can be met by a drawing other
            ' than the first one checked below.
            If Not minMeanParagraph.Descendants(Of WrapNone)().Count > 0 Then
                Return Nothing
            End If

            ' Only the first drawing in the paragraph is validated; later drawings are ignored.
            Dim targetDrawing As Drawing = minMeanParagraph.Descendants(Of Drawing).FirstOrDefault()
            If targetDrawing Is Nothing Then
                Return Nothing
            End If

            Dim hp = targetDrawing.Descendants(Of HorizontalPosition).FirstOrDefault()
            ' An anchor with an offset must be column-relative and lie within range: 4500000
            ' passes, 4100000 fails. An anchor without an offset must be right-aligned instead.
            If Not hp.PositionOffset Is Nothing Then
                If hp.RelativeFrom.Value <> HorizontalRelativePositionValues.Column Then
                    Return Nothing
                End If
                If Not (Long.Parse(hp.PositionOffset.Text) >= MinMean.PosHMin And Long.Parse(hp.PositionOffset.Text) <= MinMean.PosHMax) Then
                    Return Nothing
                End If
            Else
                If Not hp.HorizontalAlignment.InnerText.Equals("right") Then
                    Return Nothing
                End If
            End If

            Dim vp = targetDrawing.Descendants(Of VerticalPosition).FirstOrDefault()
            ' The drawing must be paragraph-relative vertically. An offset of 215000 lies in
            ' 209550–224790 and passes, while 230000 fails.
            If vp.RelativeFrom.Value <> VerticalRelativePositionValues.Paragraph Then
                Return Nothing
            End If
            If Not (Long.Parse(vp.PositionOffset.Text) >= MinMean.PosVMin And Long.Parse(vp.PositionOffset.Text) <= MinMean.PosVMax) Then
                Return Nothing
            End If

            Dim ext = targetDrawing.Descendants(Of Extent).FirstOrDefault()
            ' The extent is a minimum here: a cx of 1000000 is below 1028880 and is rejected,
            ' while 1028880 or more passes.
            If MinMean.ExtentCx > ext.Cx.Value Then
                Return Nothing
            End If
            If MinMean.ExtentCy > ext.Cy.Value Then
                Return Nothing
            End If
            Return targetDrawing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' 2番目Midの意味の図を取得します
    ''' </summary>
    Private Function GetMidMean() As Drawing
        Try
            Dim midMeanParagraph As Paragraph = WorkDocument.GetParagraph(MidMean.MeanText, False, True, True)
            ' Same sequence as GetMinMean except that no vertical position test follows the
            ' horizontal one.
            If Not midMeanParagraph.Descendants(Of WrapNone)().Count > 0 Then
                Return Nothing
            End If

            Dim targetDrawing As Drawing = midMeanParagraph.Descendants(Of Drawing).FirstOrDefault()
            If targetDrawing Is Nothing Then
                Return Nothing
            End If

            Dim hp = targetDrawing.Descendants(Of HorizontalPosition).FirstOrDefault()
            If Not hp.PositionOffset Is Nothing Then
                If hp.RelativeFrom.Value <> HorizontalRelativePositionValues.Column Then
                    Return Nothing
                End If
                If Not (Long.Parse(hp.PositionOffset.Text) >= MidMean.PosHMin And Long.Parse(hp.PositionOffset.Text) <= MidMean.PosHMax) Then
                    Return Nothing
                End If
            Else
                If Not hp.HorizontalAlignment.InnerText.Equals("right") Then
                    Return Nothing
                End If
            End If

            Dim ext = targetDrawing.Descendants(Of Extent).FirstOrDefault()
            If MidMean.ExtentCx > ext.Cx.Value Then
                Return Nothing
            End If
            If MidMean.ExtentCy > ext.Cy.Value Then
                Return Nothing
            End If
            Return targetDrawing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' 2番目Maxの意味の図を取得します
    ''' </summary>
    Private Function GetMaxMean() As Drawing
        Try
            Dim maxMeanParagraph As Paragraph = WorkDocument.GetParagraph(MaxMean.MeanText, False, True, True)

            ' Unlike the other two getters, there is no WrapNone requirement before taking the
            ' paragraph's first drawing.
            Dim targetDrawing As Drawing = maxMeanParagraph.Descendants(Of Drawing).FirstOrDefault()
            If targetDrawing Is Nothing Then
                Return Nothing
            End If

            Dim hp = targetDrawing.Descendants(Of HorizontalPosition).FirstOrDefault()
            If Not hp.PositionOffset Is Nothing Then
                If hp.RelativeFrom.Value <> HorizontalRelativePositionValues.Column Then
                    Return Nothing
                End If
                If Not (Long.Parse(hp.PositionOffset.Text) >= MaxMean.PosHMin And Long.Parse(hp.PositionOffset.Text) <= MaxMean.PosHMax) Then
                    Return Nothing
                End If
            Else
                If Not hp.HorizontalAlignment.InnerText.Equals("right") Then
                    Return Nothing
                End If
            End If

            Dim vp = targetDrawing.Descendants(Of VerticalPosition).FirstOrDefault()
            If vp.RelativeFrom.Value <> VerticalRelativePositionValues.Paragraph Then
                Return Nothing
            End If
            If Not (Long.Parse(vp.PositionOffset.Text) >= MaxMean.PosVMin And Long.Parse(vp.PositionOffset.Text) <= MaxMean.PosVMax) Then
                Return Nothing
            End If

            Dim ext = targetDrawing.Descendants(Of Extent).FirstOrDefault()
            ' The comparison is reversed compared with the other getters, so the extent is a
            ' maximum. A cx of 1100000 exceeds 1028880 and is rejected, while 1028880 or less
            ' passes.
            If ext.Cx.Value > MaxMean.ExtentCx Then
                Return Nothing
            End If
            If ext.Cy.Value > MaxMean.ExtentCy Then
                Return Nothing
            End If
            Return targetDrawing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
