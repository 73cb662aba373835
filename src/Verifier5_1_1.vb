Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports DocumentFormat.OpenXml.Office2010.Drawing
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Linq
Imports System.Drawing
Imports Point = System.Drawing.Point
Imports System.Collections.Generic

''' <summary>
''' Checks that background removal was applied to "Picture 3" and that every foreground mark
''' lies inside the outline in CoordinateList.
''' </summary>
Public Class Verifier5_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The default marquee, built from its edges like the marquee rectangle below: left and
    ''' top 10000, right and bottom 90000.
    ''' </summary>
    Private Shared OuterRectangle As Rectangle = Rectangle.FromLTRB(10000, 10000, 90000, 90000)
    ''' <summary>
    ''' Shared by all instances and filled on first use, so the outline is built only once per
    ''' process.
    ''' </summary>
    Private Shared _coordinateList As List(Of Point)

    ''' <summary>
    ''' Closed outline, because the last point repeats the first (40000, 20000). Its points
    ''' share the coordinate space of the ForegroundMark coordinates tested against it.
    ''' </summary>
    Private ReadOnly Property CoordinateList As List(Of Point)
        Get
            ' The Nothing check means the list is built only on the first read. Later reads return
            ' that same list object, so every verifier instance reads, and could change, one
            ' shared list.
            If _coordinateList Is Nothing Then
                _coordinateList = New List(Of Point)
                ' Points are listed in sequence around the shape. Across all entries X stays
                ' between 22500 and 87100 and Y between 18300 and 72000. That puts the whole
                ' outline inside OuterRectangle's 10000 to 90000 bounds, so marks that pass the
                ' outline test also sit inside any marquee accepted below.
                _coordinateList.Add(New Point(40000, 20000))
                _coordinateList.Add(New Point(38000, 20000))
                _coordinateList.Add(New Point(36000, 19000))
                _coordinateList.Add(New Point(34000, 19000))
                _coordinateList.Add(New Point(32000, 19500))
                _coordinateList.Add(New Point(30000, 20600))
                _coordinateList.Add(New Point(28000, 22100))
                _coordinateList.Add(New Point(26000, 24100))
                _coordinateList.Add(New Point(24000, 27100))
                _coordinateList.Add(New Point(23000, 30000))
                _coordinateList.Add(New Point(23000, 30000))
                _coordinateList.Add(New Point(22500, 33000))
                _coordinateList.Add(New Point(22500, 36500))
                _coordinateList.Add(New Point(23300, 39000))
                _coordinateList.Add(New Point(25000, 42000))
                _coordinateList.Add(New Point(26500, 44000))
                _coordinateList.Add(New Point(28500, 45500))
                _coordinateList.Add(New Point(30500, 47000))
                _coordinateList.Add(New Point(32500, 48300))
                _coordinateList.Add(New Point(34500, 49200))
                _coordinateList.Add(New Point(36800, 50000))
                _coordinateList.Add(New Point(38800, 50500))
                _coordinateList.Add(New Point(41000, 51000))
                _coordinateList.Add(New Point(42800, 51000))
                _coordinateList.Add(New Point(45000, 50500))
                _coordinateList.Add(New Point(47500, 49800))
                _coordinateList.Add(New Point(49800, 48800))
                _coordinateList.Add(New Point(51600, 47800))
                _coordinateList.Add(New Point(53000, 46800))
                _coordinateList.Add(New Point(54500, 45800))
                _coordinateList.Add(New Point(56000, 44800))
                _coordinateList.Add(New Point(56500, 45800))
                _coordinateList.Add(New Point(56500, 46800))
                _coordinateList.Add(New Point(55500, 48500))
                _coordinateList.Add(New Point(54000, 50000))
                _coordinateList.Add(New Point(53000, 53000))
                _coordinateList.Add(New Point(52500, 55500))
                _coordinateList.Add(New Point(52300, 58000))
                _coordinateList.Add(New Point(52800, 60000))
                _coordinateList.Add(New Point(53900, 62500))
                _coordinateList.Add(New Point(55100, 64300))
                _coordinateList.Add(New Point(56500, 66000))
                _coordinateList.Add(New Point(58500, 68000))
                _coordinateList.Add(New Point(60500, 69000))
                _coordinateList.Add(New Point(62500, 70100))
                _coordinateList.Add(New Point(64500, 71100))
                _coordinateList.Add(New Point(66500, 71700))
                _coordinateList.Add(New Point(68500, 72000))
                _coordinateList.Add(New Point(70500, 72000))
                _coordinateList.Add(New Point(72500, 71900))
                _coordinateList.Add(New Point(74500, 71300))
                _coordinateList.Add(New Point(76500, 70300))
                _coordinateList.Add(New Point(78500, 69100))
                _coordinateList.Add(New Point(80500, 68100))
                _coordinateList.Add(New Point(82500, 66500))
                _coordinateList.Add(New Point(84500, 64500))
                _coordinateList.Add(New Point(86100, 62000))
                _coordinateList.Add(New Point(86900, 60000))
                _coordinateList.Add(New Point(87100, 57500))
                _coordinateList.Add(New Point(87100, 55500))
                _coordinateList.Add(New Point(86800, 53500))
                _coordinateList.Add(New Point(86000, 51500))
                _coordinateList.Add(New Point(84900, 49500))
                _coordinateList.Add(New Point(83400, 47500))
                _coordinateList.Add(New Point(81600, 45900))
                _coordinateList.Add(New Point(79800, 44800))
                _coordinateList.Add(New Point(77800, 43900))
                _coordinateList.Add(New Point(75800, 43600))
                _coordinateList.Add(New Point(73800, 44600))
                _coordinateList.Add(New Point(71800, 45000))
                _coordinateList.Add(New Point(70800, 44000))
                _coordinateList.Add(New Point(70000, 42900))
                _coordinateList.Add(New Point(69000, 44100))
                _coordinateList.Add(New Point(67500, 44900))
                _coordinateList.Add(New Point(65500, 43900))
                _coordinateList.Add(New Point(63500, 43500))
                _coordinateList.Add(New Point(61500, 43800))
                _coordinateList.Add(New Point(59800, 44500))
                _coordinateList.Add(New Point(58500, 45500))
                _coordinateList.Add(New Point(57300, 44500))
                _coordinateList.Add(New Point(57300, 43500))
                _coordinateList.Add(New Point(58800, 42200))
                _coordinateList.Add(New Point(60000, 40000))
                _coordinateList.Add(New Point(61000, 37500))
                _coordinateList.Add(New Point(61500, 34500))
                _coordinateList.Add(New Point(61200, 31500))
                _coordinateList.Add(New Point(60800, 29000))
                _coordinateList.Add(New Point(59300, 26000))
                _coordinateList.Add(New Point(57500, 24000))
                _coordinateList.Add(New Point(55500, 22000))
                _coordinateList.Add(New Point(53000, 20000))
                _coordinateList.Add(New Point(50000, 19000))
                _coordinateList.Add(New Point(47500, 18800))
                _coordinateList.Add(New Point(45500, 20000))
                _coordinateList.Add(New Point(43500, 20000))
                _coordinateList.Add(New Point(42100, 18300))
                _coordinateList.Add(New Point(40000, 20000))
            End If
            Return _coordinateList
        End Get
    End Property

    ''' <summary>
    ''' Runs a chain of checks on the learner's document and returns False at the first one that
    ''' fails. The order is: the named picture is present, background removal is present, the
    ''' marquee is at least as large as the default, there is at least one foreground mark, and
    ''' every mark is accepted by the geometry test.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' The learner's picture is found by its name "Picture 3". Without it the task fails.
        Dim wkNVPR As DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties = WorkDocument.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties) _
            .FirstOrDefault(Function(cnvpr) "Picture 3".Equals(cnvpr.Name.Value))
        ' The literal is the receiver of Equals, so a Name whose Value is Nothing fails the
        ' ordinal, case-sensitive match instead of throwing. Only the first matching element in
        ' document order is used, so a later picture with the same name is never examined.
        If wkNVPR Is Nothing Then
            Return False
        End If

        Dim ansNVPR As DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties = AnswerDocument.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties) _
            .FirstOrDefault(Function(cnvpr) "Picture 3".Equals(cnvpr.Name.Value))

        ' Ancestors walks upward from the non-visual properties, so FirstOrDefault yields the
        ' nearest enclosing Picture element. Every later search is then limited to this one image
        ' rather than the whole body.
        Dim wkPic As Picture = wkNVPR.Ancestors(Of Picture).FirstOrDefault()
        Dim ansPic As Picture = ansNVPR.Ancestors(Of Picture).FirstOrDefault()

        Dim wkBlipFill As BlipFill = wkPic.Descendants(Of BlipFill).FirstOrDefault()
        Dim ansBlipFill As BlipFill = ansPic.Descendants(Of BlipFill).FirstOrDefault()

        ' Only the first BackgroundRemoval found under the picture is examined. Any later one in
        ' the same picture is ignored.
        Dim wkBackgroundRemoval As BackgroundRemoval = wkPic.Descendants(Of BackgroundRemoval)().FirstOrDefault()
        Dim ansBackgroundRemoval As BackgroundRemoval = ansPic.Descendants(Of BackgroundRemoval)().FirstOrDefault()

        ' No background removal on the picture fails the task.
        If wkBackgroundRemoval Is Nothing Then
            ' Without the removal element there is no marquee and no marks to check, so nothing
            ' further can pass.
            Return False
        End If
        ' The marquee's Left, Top, Right and Bottom are its edges.
        Dim wkRectangle As Rectangle = Rectangle.FromLTRB( _
            wkBackgroundRemoval.MarqueeLeft.Value, _
            wkBackgroundRemoval.MarqueeTop.Value, _
            wkBackgroundRemoval.MarqueeRight.Value, _
            wkBackgroundRemoval.MarqueeBottom.Value)
        ' Contains requires Left and Top <= 10000 and Right and Bottom >= 90000. For example,
        ' top 0, bottom 100000, left 0 and right 100000 pass.
        If Not wkRectangle.Contains(OuterRectangle) Then
            ' Worked case: a marquee of left 12000, top 5000, right 95000, bottom 95000 fails,
            ' because 12000 is greater than 10000. The learner's marquee may be larger than the
            ' default on any side but never smaller on any side.
            Return False
        End If
        'wkの領域内に、mark外の要素が存在するか確認する
        Dim wkForegroundMarks As IEnumerable(Of ForegroundMark) = wkBackgroundRemoval.Elements(Of ForegroundMark)()
        ' At least one foreground mark is required, so an empty mark set fails.
        If wkForegroundMarks.Count = 0 Then
            ' Elements looks only at direct children of the background removal element, so
            ' foreground marks nested deeper are not counted. Count enumerates the marks once
            ' here, and the loop below enumerates them again.
            Return False
        End If
        ' Each mark's two endpoints go to IsPointInsideGeometry with the outline. A single
        ' rejected mark fails the whole task.
        For Each wkForegroundMark As ForegroundMark In wkForegroundMarks
            ' Each mark supplies two points, taken from its first and second coordinate pairs.
            ' They are compared with CoordinateList as raw values, with no scaling, so both must
            ' use the same numeric range.
            Dim firstPoint As Point = New Point With {.X = wkForegroundMark.FirstXCoordinate.Value, .Y = wkForegroundMark.FirstYCoordinate.Value}
            Dim secondPoint As Point = New Point With {.X = wkForegroundMark.SecondXCoordinate.Value, .Y = wkForegroundMark.SecondYCoordinate.Value}
            ' Both endpoints go into one call, so the decision is made per mark, not per point.
            ' The loop stops at the first rejected mark, and marks after it are never examined.
            If Not IsPointInsideGeometry(firstPoint, secondPoint, CoordinateList) Then
                Return False
            End If
        Next

        ' True is reached only when the named picture was found, it carries background removal,
        ' its marquee covers the default rectangle, and each of its one or more marks passed the
        ' geometry test.
        Return True
    End Function

End Class
