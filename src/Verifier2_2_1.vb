Imports System.Xml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml


''' <summary>
''' 3-D オブジェクトの挿し込み
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_2_1
    Inherits Mos2019.Core.AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 内部検証処理を行います。
    ''' </summary>
    ''' <returns>検証結果を返します。</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        '最上位問題（章）ノードを取得(ワーク)
        Dim workTopSdtBlock As SdtBlock = Me.WorkDocument.Body.Elements(Of SdtBlock)().FirstOrDefault()
        ' Only the first top-level content control is examined. If the work document has none, the
        ' task fails.
        If workTopSdtBlock Is Nothing Then Return False

        '最上位問題（章）ノードを取得(解答)
        Dim ansTopSdtBlock As SdtBlock = Me.AnswerDocument.Body.Elements(Of SdtBlock)().FirstOrDefault()

        '上位問題（節）のAlternateContentを下図描画ブロックを格納している
        'すべて取得する
        Dim workAltContents = workTopSdtBlock.SdtContentBlock.Descendants(Of AlternateContent)()
        If workAltContents Is Nothing Then Return False

        Dim answerAltContents = ansTopSdtBlock.SdtContentBlock.Descendants(Of AlternateContent)()
        ' The 3-D model sits in the third AlternateContent of the top block (index 2). With fewer
        ' than three, this and the following calls throw an exception rather than returning False.
        Dim workDrawing As Drawing = workAltContents(2).Descendants(Of Drawing)().FirstOrDefault()
        Dim workGraphicData As GraphicData = workDrawing.Descendants(Of GraphicData)().FirstOrDefault()
        ' DirectCast throws InvalidCastException if the first child of graphicData is parsed as a
        ' typed element instead of an unknown one.
        Dim workUnknownElement As OpenXmlUnknownElement = DirectCast(workGraphicData.FirstChild, OpenXmlUnknownElement)

        Dim answerDrawing As Drawing = answerAltContents(2).Descendants(Of Drawing)().FirstOrDefault()
        Dim answerGraphicData As GraphicData = answerDrawing.Descendants(Of GraphicData)().FirstOrDefault()
        Dim answerUnknownElement As OpenXmlUnknownElement = DirectCast(answerGraphicData.FirstChild, OpenXmlUnknownElement)

        ' 3-Dオブジェクトの検証
        If Not Me.IsSame_Word3DObject(workUnknownElement.OuterXml, answerUnknownElement.OuterXml) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Compares the 3-D model settings of the work XML and the answer XML in this order: camera,
    ''' transform, viewport, ambient light, point lights. Returns False at the first difference. A
    ''' missing required element throws an exception instead.
    ''' </summary>
    Private Function IsSame_Word3DObject(WorkUnknownOuterXml As String, AnswerUnknownOuterXml As String) As Boolean
        ' 3-Dオブジェクトの検証
        Dim xmlDocWorkA As New XmlDocument
        ' The prefix am3d must be registered before any XPath query uses this manager, otherwise
        ' SelectSingleNode throws XPathException for an undefined prefix.
        Dim objNamespaceA As New XmlNamespaceManager(xmlDocWorkA.NameTable)
        xmlDocWorkA.LoadXml(WorkUnknownOuterXml)
        objNamespaceA.AddNamespace("am3d", "http://schemas.microsoft.com/office/drawing/2017/model3d")


        Dim xmlDocAnswerA As New XmlDocument
        Dim objNamespaceQ As New XmlNamespaceManager(xmlDocAnswerA.NameTable)
        xmlDocAnswerA.LoadXml(AnswerUnknownOuterXml)
        objNamespaceQ.AddNamespace("am3d", "http://schemas.microsoft.com/office/drawing/2017/model3d")

        Dim dictworkA As New Dictionary(Of String, String)
        Dim dictAnswerA As New Dictionary(Of String, String)

        ' GetElementsByTagName matches the literal qualified name, so this finds the camera only
        ' when the document uses the prefix am3d. The namespace manager set up above affects only
        ' the XPath calls inside the loop.
        Dim workCameraTag As XmlNodeList = xmlDocWorkA.GetElementsByTagName("am3d:camera")
        ' 2020.07.22 タグ名取得メソッドをサーバ負荷軽減版ロジックに修正
        For Each workCamera As XmlNode In workCameraTag
            ' SelectSingleNode returns Nothing when a child is missing, and reading OuterXml then
            ' throws. So pos, up, lookAt and perspective are all required.
            Dim Am3d_Pos = workCamera.SelectSingleNode("am3d:pos", objNamespaceA)
            Dim Am3d_Up = workCamera.SelectSingleNode("am3d:up", objNamespaceA)
            Dim Am3d_LookAt = workCamera.SelectSingleNode("am3d:lookAt", objNamespaceA)
            Dim Am3d_Perspective = workCamera.SelectSingleNode("am3d:perspective", objNamespaceA)
            ' Dictionary.Add throws ArgumentException on a second camera, so each document must
            ' hold exactly one. With none, the key lookup below throws KeyNotFoundException
            ' instead of returning False.
            dictworkA.Add("am3dPos", Am3d_Pos.OuterXml)
            dictworkA.Add("am3dUp", Am3d_Up.OuterXml)
            dictworkA.Add("am3dLookAt", Am3d_LookAt.OuterXml)
            dictworkA.Add("am3dPerspective", Am3d_Perspective.OuterXml)
            Dim am3d_PosAttrValZ As String = Am3d_Pos.Attributes("z").Value
            Dim am3d_PosAttrValY As String = Am3d_Pos.Attributes("y").Value
            Dim am3d_PosAttrValX As String = Am3d_Pos.Attributes("x").Value

            Dim am3d_UpAttrValDz As String = Am3d_Up.Attributes("dz").Value
            Dim am3d_UpAttrValDy As String = Am3d_Up.Attributes("dy").Value
            Dim am3d_UpAttrValDx As String = Am3d_Up.Attributes("dx").Value

            Dim am3d_LookAttAttrValZ As String = Am3d_LookAt.Attributes("z").Value
            Dim am3d_LookAttAttrValY As String = Am3d_LookAt.Attributes("y").Value
            Dim am3d_LookAttAttrValX As String = Am3d_LookAt.Attributes("x").Value
            Dim am3d_PerspectiveAttrValFov As String = Am3d_Perspective.Attributes("fov").Value
        Next
        Dim answerCameraTag As XmlNodeList = xmlDocAnswerA.GetElementsByTagName("am3d:camera")
        For Each answerCamera As XmlNode In answerCameraTag
            Dim Am3d_Pos = answerCamera.SelectSingleNode("am3d:pos", objNamespaceQ)
            Dim Am3d_Up = answerCamera.SelectSingleNode("am3d:up", objNamespaceQ)
            Dim Am3d_LookAt = answerCamera.SelectSingleNode("am3d:lookAt", objNamespaceQ)
            Dim Am3d_Perspective = answerCamera.SelectSingleNode("am3d:perspective", objNamespaceQ)
            dictAnswerA.Add("am3dPos", Am3d_Pos.OuterXml)
            dictAnswerA.Add("am3dUp", Am3d_Up.OuterXml)
            dictAnswerA.Add("am3dLookAt", Am3d_LookAt.OuterXml)
            dictAnswerA.Add("am3dPerspective", Am3d_Perspective.OuterXml)

            Dim Am3d_PosAttrValZ As String = Am3d_Pos.Attributes("z").Value
            Dim Am3d_PosAttrValY As String = Am3d_Pos.Attributes("y").Value
            Dim Am3d_PosAttrValX As String = Am3d_Pos.Attributes("x").Value

            Dim Am3d_UpAttrValDz As String = Am3d_Up.Attributes("dz").Value
            Dim Am3d_UpAttrValDy As String = Am3d_Up.Attributes("dy").Value
            Dim Am3d_UpAttrValDx As String = Am3d_Up.Attributes("dx").Value

            Dim Am3d_LookAttAttrValZ As String = Am3d_LookAt.Attributes("z").Value
            Dim Am3d_LookAttAttrValY As String = Am3d_LookAt.Attributes("y").Value
            Dim Am3d_LookAttAttrValX As String = Am3d_LookAt.Attributes("x").Value
        Next
        ' Every check compares OuterXml strings ordinally, so attribute order, prefixes and number
        ' text must match exactly. For example, x="0" and x="0.0" count as different.
        If Not dictAnswerA("am3dPos").Equals(dictworkA("am3dPos")) Then
            Return False
        End If
        If Not dictAnswerA("am3dUp").Equals(dictworkA("am3dUp")) Then
            Return False
        End If
        If Not dictAnswerA("am3dLookAt").Equals(dictworkA("am3dLookAt")) Then
            Return False
        End If
        If Not dictAnswerA("am3dPerspective").Equals(dictworkA("am3dPerspective")) Then
            Return False
        End If

        ' Same rules as the camera: exactly one trans per document, with meterPerModelUnit,
        ' preTrans, scale (with sx, sy and sz), rot and postTrans all present.
        Dim workTransformTag As XmlNodeList = xmlDocWorkA.GetElementsByTagName("am3d:trans")
        For Each workTransform As XmlNode In workTransformTag
            Dim Am3d_MeterPerModelUnit = workTransform.SelectSingleNode("am3d:meterPerModelUnit", objNamespaceA)
            Dim Am3d_PreTrans = workTransform.SelectSingleNode("am3d:preTrans", objNamespaceA)
            Dim Am3d_Scale = workTransform.SelectSingleNode("am3d:scale", objNamespaceA)
            Dim Am3d_SScaleSX = workTransform.SelectSingleNode("am3d:scale/am3d:sx", objNamespaceA)
            Dim Am3d_SScaleSY = workTransform.SelectSingleNode("am3d:scale/am3d:sy", objNamespaceA)
            Dim Am3d_SScaleSZ = workTransform.SelectSingleNode("am3d:scale/am3d:sz", objNamespaceA)
            Dim Am3d_Rot = workTransform.SelectSingleNode("am3d:rot", objNamespaceA)
            Dim Am3d_PostTrans = workTransform.SelectSingleNode("am3d:postTrans", objNamespaceA)
            dictworkA.Add("am3dMeterPerModelUnit", Am3d_MeterPerModelUnit.OuterXml)
            dictworkA.Add("am3dPreTrans", Am3d_PreTrans.OuterXml)
            dictworkA.Add("am3dScale", Am3d_Scale.OuterXml)
            dictworkA.Add("am3dScaleSX", Am3d_SScaleSX.OuterXml)
            dictworkA.Add("am3dScaleSY", Am3d_SScaleSY.OuterXml)
            dictworkA.Add("am3dScaleSZ", Am3d_SScaleSZ.OuterXml)
            dictworkA.Add("am3dRot", Am3d_Rot.OuterXml)
            dictworkA.Add("am3dPostTrans", Am3d_PostTrans.OuterXml)


            Dim Am3d_MeterPerModelUnitAttValD As String = Am3d_MeterPerModelUnit.Attributes("d").Value
            Dim Am3d_MeterPerModelUnitAttValN As String = Am3d_MeterPerModelUnit.Attributes("n").Value

            Dim Am3d_PreTransAttValDz As String = Am3d_PreTrans.Attributes("dz").Value
            Dim Am3d_PreTransAttValDy As String = Am3d_PreTrans.Attributes("dy").Value
            Dim Am3d_PreTransAttValDx As String = Am3d_PreTrans.Attributes("dx").Value

            Dim Am3d_SscaleSXAttValD As String = Am3d_SScaleSX.Attributes("d").Value
            Dim Am3d_SscaleSXAttValN As String = Am3d_SScaleSX.Attributes("n").Value

            Dim Am3d_SscaleSYAttValD As String = Am3d_SScaleSY.Attributes("d").Value
            Dim Am3d_SscaleSYAttValN As String = Am3d_SScaleSY.Attributes("n").Value

            Dim Am3d_SscaleSZAttValD As String = Am3d_SScaleSZ.Attributes("d").Value
            Dim Am3d_SscaleSZAttValN As String = Am3d_SScaleSZ.Attributes("n").Value

            Dim Am3d_RotAttValAx As String = Am3d_Rot.Attributes("ax").Value
            Dim Am3d_PostTransAttValDz As String = Am3d_PostTrans.Attributes("dz").Value
            Dim Am3d_PostTransAttValDy As String = Am3d_PostTrans.Attributes("dy").Value
            Dim Am3d_PostTransAttValDx As String = Am3d_PostTrans.Attributes("dx").Value
        Next

        Dim answerTransformTag As XmlNodeList = xmlDocAnswerA.GetElementsByTagName("am3d:trans")
        For Each answerTransform As XmlNode In answerTransformTag
            Dim Am3d_MeterPerModelUnit = answerTransform.SelectSingleNode("am3d:meterPerModelUnit", objNamespaceQ)
            Dim Am3d_PreTrans = answerTransform.SelectSingleNode("am3d:preTrans", objNamespaceQ)
            Dim Am3d_Scale = answerTransform.SelectSingleNode("am3d:scale", objNamespaceQ)
            Dim Am3d_SScaleSX = answerTransform.SelectSingleNode("am3d:scale/am3d:sx", objNamespaceA)
            Dim Am3d_SScaleSY = answerTransform.SelectSingleNode("am3d:scale/am3d:sy", objNamespaceA)
            Dim Am3d_SScaleSZ = answerTransform.SelectSingleNode("am3d:scale/am3d:sz", objNamespaceA)
            Dim Am3d_Rot = answerTransform.SelectSingleNode("am3d:rot", objNamespaceQ)
            Dim Am3d_PostTrans = answerTransform.SelectSingleNode("am3d:postTrans", objNamespaceQ)
            dictAnswerA.Add("am3dMeterPerModelUnit", Am3d_MeterPerModelUnit.OuterXml)
            dictAnswerA.Add("am3dPreTrans", Am3d_PreTrans.OuterXml)
            dictAnswerA.Add("am3dScale", Am3d_Scale.OuterXml)
            dictAnswerA.Add("am3dScaleSX", Am3d_SScaleSX.OuterXml)
            dictAnswerA.Add("am3dScaleSY", Am3d_SScaleSY.OuterXml)
            dictAnswerA.Add("am3dScaleSZ", Am3d_SScaleSZ.OuterXml)
            dictAnswerA.Add("am3dRot", Am3d_Rot.OuterXml)
            dictAnswerA.Add("am3dPostTrans", Am3d_PostTrans.OuterXml)
            Dim Am3d_MeterPerModelUnitAttValD As String = Am3d_MeterPerModelUnit.Attributes("d").Value
            Dim Am3d_MeterPerModelUnitAttValN As String = Am3d_MeterPerModelUnit.Attributes("n").Value

            Dim Am3d_PreTransAttValDz As String = Am3d_PreTrans.Attributes("dz").Value
            Dim Am3d_PreTransAttValDy As String = Am3d_PreTrans.Attributes("dy").Value
            Dim Am3d_PreTransAttValDx As String = Am3d_PreTrans.Attributes("dx").Value

            Dim Am3d_SscaleSXAttValD As String = Am3d_SScaleSX.Attributes("d").Value
            Dim Am3d_SscaleSXAttValN As String = Am3d_SScaleSX.Attributes("n").Value

            Dim Am3d_SscaleSYAttValD As String = Am3d_SScaleSY.Attributes("d").Value
            Dim Am3d_SscaleSYAttValN As String = Am3d_SScaleSY.Attributes("n").Value

            Dim Am3d_SscaleSZAttValD As String = Am3d_SScaleSZ.Attributes("d").Value
            Dim Am3d_SscaleSZAttValN As String = Am3d_SScaleSZ.Attributes("n").Value

            Dim Am3d_RotAttValAx As String = Am3d_Rot.Attributes("ax").Value
            Dim Am3d_PostTransAttValDz As String = Am3d_PostTrans.Attributes("dz").Value
            Dim Am3d_PostTransAttValDy As String = Am3d_PostTrans.Attributes("dy").Value
            Dim Am3d_PostTransAttValDx As String = Am3d_PostTrans.Attributes("dx").Value
        Next
        If Not dictAnswerA("am3dMeterPerModelUnit").Equals(dictworkA("am3dMeterPerModelUnit")) Then
            Return False
        End If
        If Not dictAnswerA("am3dPreTrans").Equals(dictworkA("am3dPreTrans")) Then
            Return False
        End If
        ' The scale string includes its sx, sy and sz children, so this one check covers all three
        ' axes.
        If Not dictAnswerA("am3dScale").Equals(dictworkA("am3dScale")) Then
            Return False
        End If
        If Not dictAnswerA("am3dRot").Equals(dictworkA("am3dRot")) Then
            Return False
        End If
        If Not dictAnswerA("am3dPostTrans").Equals(dictworkA("am3dPostTrans")) Then
            Return False
        End If

        Dim workObjViewportTag As XmlNodeList = xmlDocWorkA.GetElementsByTagName("am3d:objViewport")
        ' This records only whether a viewport is present. The value stays empty when there is no
        ' objViewport and becomes "False" once one exists, because an element's OuterXml is never
        ' blank. Both documents must agree on having a viewport.
        dictworkA.Add("am3dObjViewport", String.Empty)
        For Each workObjViewport As XmlNode In workObjViewportTag
            dictworkA("am3dObjViewport") = CStr(String.IsNullOrWhiteSpace(workObjViewport.OuterXml))
        Next
        Dim answerObjViewportTag As XmlNodeList = xmlDocAnswerA.GetElementsByTagName("am3d:objViewport")
        dictAnswerA.Add("am3dObjViewport", String.Empty)
        For Each answerObjViewport As XmlNode In answerObjViewportTag
            dictAnswerA("am3dObjViewport") = CStr(String.IsNullOrWhiteSpace(answerObjViewport.OuterXml))
        Next
        If Not dictAnswerA("am3dObjViewport").Equals(dictworkA("am3dObjViewport")) Then
            Return False
        End If

        ' Each document needs exactly one ambientLight, with clr and illuminance both present.
        Dim workAmbientLightTag As XmlNodeList = xmlDocWorkA.GetElementsByTagName("am3d:ambientLight")
        For Each workAmbientLight As XmlNode In workAmbientLightTag
            Dim Am3d_Clr = workAmbientLight.SelectSingleNode("am3d:clr", objNamespaceA)
            Dim Am3d_Illuminance = workAmbientLight.SelectSingleNode("am3d:illuminance", objNamespaceA)
            dictworkA.Add("am3dclr", Am3d_Clr.OuterXml)
            dictworkA.Add("am3dilluminance", Am3d_Illuminance.OuterXml)


            Dim Am3d_IlluminanceAttValD As String = Am3d_Illuminance.Attributes("d").Value
            Dim Am3d_IlluminanceAttValN As String = Am3d_Illuminance.Attributes("n").Value

        Next
        Dim answerAmbientLightTag As XmlNodeList = xmlDocAnswerA.GetElementsByTagName("am3d:ambientLight")
        For Each answerAmbientLight As XmlNode In answerAmbientLightTag
            Dim Am3d_Clr = answerAmbientLight.SelectSingleNode("am3d:clr", objNamespaceQ)
            Dim Am3d_Illuminance = answerAmbientLight.SelectSingleNode("am3d:illuminance", objNamespaceQ)
            dictAnswerA.Add("am3dclr", Am3d_Clr.OuterXml)
            dictAnswerA.Add("am3dilluminance", Am3d_Illuminance.OuterXml)

            Dim Am3d_IlluminanceAttValD As String = Am3d_Illuminance.Attributes("d").Value
            Dim Am3d_IlluminanceAttValN As String = Am3d_Illuminance.Attributes("n").Value

        Next
        ' This clr key comes from ambientLight only. Point light colours are kept in
        ' Word3DObjectPtLight, so the two never collide in the dictionary.
        If Not dictAnswerA("am3dclr").Equals(dictworkA("am3dclr")) Then
            Return False
        End If
        If Not dictAnswerA("am3dilluminance").Equals(dictworkA("am3dilluminance")) Then
            Return False
        End If

        Dim workPtLights As New List(Of Word3DObjectPtLight)
        Dim answerPtLights As New List(Of Word3DObjectPtLight)
        Dim workptLightTag As XmlNodeList = xmlDocWorkA.GetElementsByTagName("am3d:ptLight")
        For Each workptLightNode As XmlNode In workptLightTag
            Dim Am3d_Clr = workptLightNode.SelectSingleNode("am3d:clr", objNamespaceA)
            Dim Am3d_Intensity = workptLightNode.SelectSingleNode("am3d:intensity", objNamespaceA)
            Dim Am3d_Pos = workptLightNode.SelectSingleNode("am3d:pos", objNamespaceA)
            workPtLights.Add(New Word3DObjectPtLight(Am3d_Clr.OuterXml, Am3d_Intensity.OuterXml, Am3d_Pos.OuterXml))
        Next

        Dim answerPtLightTag As XmlNodeList = xmlDocAnswerA.GetElementsByTagName("am3d:ptLight")
        For Each answerPtLightNode As XmlNode In answerPtLightTag
            Dim Am3d_Clr = answerPtLightNode.SelectSingleNode("am3d:clr", objNamespaceQ)
            Dim Am3d_Intensity = answerPtLightNode.SelectSingleNode("am3d:intensity", objNamespaceQ)
            Dim Am3d_Pos = answerPtLightNode.SelectSingleNode("am3d:pos", objNamespaceQ)
            answerPtLights.Add(New Word3DObjectPtLight(Am3d_Clr.OuterXml, Am3d_Intensity.OuterXml, Am3d_Pos.OuterXml))
        Next

        ' Lights are paired by their order in the document, not matched by content. The loop runs
        ' over the answer's count, so the work document needs at least as many point lights or the
        ' index throws.
        For i As Integer = 0 To answerPtLights.Count - 1 Step 1
            If Not answerPtLights(i).Am3d_PtLightClr.Equals(workPtLights(i).Am3d_PtLightClr) Then
                Return False
            End If
            If Not answerPtLights(i).Am3d_PtLightIntensity.Equals(workPtLights(i).Am3d_PtLightIntensity) Then
                Return False
            End If
            If Not answerPtLights(i).Am3d_PtLightPos.Equals(workPtLights(i).Am3d_PtLightPos) Then
                Return False
            End If
        Next
        ' Reached only when every compared setting matches.
        Return True

    End Function

    ''' <summary>
    ''' Holds the OuterXml of one point light's clr, intensity and pos, so lights can be compared by
    ''' their position in the list.
    ''' </summary>
    Private Class Word3DObjectPtLight
        Public Sub New(am3dPtLightClr As String, am3dPtLightIntensity As String, am3dPtLightPos As String)

            Me.Am3d_PtLightClr = am3dPtLightClr

            Me.Am3d_PtLightIntensity = am3dPtLightIntensity
            Me.Am3d_PtLightPos = am3dPtLightPos
        End Sub

        Public ReadOnly Property Am3d_PtLightClr As String
        Public ReadOnly Property Am3d_PtLightIntensity As String
        Public ReadOnly Property Am3d_PtLightPos As String
    End Class

End Class
