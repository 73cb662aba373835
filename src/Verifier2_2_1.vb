' Grades a Word exercise on inserting a 3-D model by comparing the model's XML in the work
' document with the same model in the answer document. VerifyInner finds the first top-level
' content control in each document and takes the third AlternateContent under it. It then reads
' the raw XML of the graphic data's first child and passes both strings to IsSame_Word3DObject.
' That method loads each string into its own XmlDocument and compares camera, transform, viewport
' presence, ambient light and point lights. It compares each group as serialized OuterXml strings
' and returns False at the first mismatch.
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
        ' The check fails if the work document has no top-level SdtBlock, for example when the
        ' examinee deleted the chapter content control.
        If workTopSdtBlock Is Nothing Then Return False

        '最上位問題（章）ノードを取得(解答)
        Dim ansTopSdtBlock As SdtBlock = Me.AnswerDocument.Body.Elements(Of SdtBlock)().FirstOrDefault()

        '上位問題（節）のAlternateContentを下図描画ブロックを格納している
        'すべて取得する
        Dim workAltContents = workTopSdtBlock.SdtContentBlock.Descendants(Of AlternateContent)()
        If workAltContents Is Nothing Then Return False

        ' The answer document gets no null check; it is expected to have the same content-control
        ' layout as the work document.
        Dim answerAltContents = ansTopSdtBlock.SdtContentBlock.Descendants(Of AlternateContent)()
        ' Index 2 selects the third AlternateContent under the chapter, so both documents must
        ' keep the model as the third alternate-content block in document order.
        Dim workDrawing As Drawing = workAltContents(2).Descendants(Of Drawing)().FirstOrDefault()
        Dim workGraphicData As GraphicData = workDrawing.Descendants(Of GraphicData)().FirstOrDefault()
        ' DirectCast needs the first child of GraphicData to have been parsed as an
        ' OpenXmlUnknownElement; any other element type throws InvalidCastException instead of
        ' returning False.
        Dim workUnknownElement As OpenXmlUnknownElement = DirectCast(workGraphicData.FirstChild, OpenXmlUnknownElement)

        Dim answerDrawing As Drawing = answerAltContents(2).Descendants(Of Drawing)().FirstOrDefault()
        Dim answerGraphicData As GraphicData = answerDrawing.Descendants(Of GraphicData)().FirstOrDefault()
        Dim answerUnknownElement As OpenXmlUnknownElement = DirectCast(answerGraphicData.FirstChild, OpenXmlUnknownElement)

        ' 3-Dオブジェクトの検証
        If Not Me.IsSame_Word3DObject(workUnknownElement.OuterXml, answerUnknownElement.OuterXml) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Compares two serialized 3-D model elements group by group and returns True only if every
    ''' compared OuterXml string matches exactly, so attribute order, prefixes and whitespace all
    ''' count.
    ''' </summary>
    Private Function IsSame_Word3DObject(WorkUnknownOuterXml As String, AnswerUnknownOuterXml As String) As Boolean
        ' 3-Dオブジェクトの検証
        Dim workXmlDocument As New XmlDocument
        ' Each document gets a manager built on its own NameTable; the am3d prefix must be
        ' registered before any SelectSingleNode call that uses it.
        Dim workNamespaceManager As New XmlNamespaceManager(workXmlDocument.NameTable)
        workXmlDocument.LoadXml(WorkUnknownOuterXml)
        workNamespaceManager.AddNamespace("am3d", "http://schemas.microsoft.com/office/drawing/2017/model3d")


        Dim answerXmlDocument As New XmlDocument
        Dim answerNamespaceManager As New XmlNamespaceManager(answerXmlDocument.NameTable)
        answerXmlDocument.LoadXml(AnswerUnknownOuterXml)
        answerNamespaceManager.AddNamespace("am3d", "http://schemas.microsoft.com/office/drawing/2017/model3d")

        ' Both dictionaries are keyed by a fixed label per element, and each Add throws
        ' ArgumentException on a repeated key. So each document may contain at most one camera,
        ' one trans, one objViewport entry and one ambient light.
        Dim workValues As New Dictionary(Of String, String)
        Dim answerValues As New Dictionary(Of String, String)

        ' GetElementsByTagName matches the qualified name as written, so it finds nodes only when
        ' the document itself uses the literal prefix am3d. The child lookups resolve am3d through
        ' the namespace manager instead.
        Dim workCameraTag As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:camera")
        ' 2020.07.22 タグ名取得メソッドをサーバ負荷軽減版ロジックに修正
        For Each workCamera As XmlNode In workCameraTag
            Dim Am3d_Pos = workCamera.SelectSingleNode("am3d:pos", workNamespaceManager)
            Dim Am3d_Up = workCamera.SelectSingleNode("am3d:up", workNamespaceManager)
            Dim Am3d_LookAt = workCamera.SelectSingleNode("am3d:lookAt", workNamespaceManager)
            Dim Am3d_Perspective = workCamera.SelectSingleNode("am3d:perspective", workNamespaceManager)
            ' If the camera has no pos, up, lookAt or perspective child, SelectSingleNode returns
            ' Nothing and OuterXml throws. If the document has no camera at all, the later
            ' dictionary lookups throw KeyNotFoundException.
            workValues.Add("am3dPos", Am3d_Pos.OuterXml)
            workValues.Add("am3dUp", Am3d_Up.OuterXml)
            workValues.Add("am3dLookAt", Am3d_LookAt.OuterXml)
            workValues.Add("am3dPerspective", Am3d_Perspective.OuterXml)
            ' The attribute values are read into locals and not compared. Reading them still
            ' requires each attribute to be present, because Attributes("z") returns Nothing for a
            ' missing attribute and .Value then throws.
            Dim am3d_PosAttrValZ As String = Am3d_Pos.Attributes("z").Value
            Dim am3d_PosAttrValY As String = Am3d_Pos.Attributes("y").Value
            Dim am3d_PosAttrValX As String = Am3d_Pos.Attributes("x").Value

            Dim am3d_UpAttrValDz As String = Am3d_Up.Attributes("dz").Value
            Dim am3d_UpAttrValDy As String = Am3d_Up.Attributes("dy").Value
            Dim am3d_UpAttrValDx As String = Am3d_Up.Attributes("dx").Value

            Dim am3d_LookAtAttrValZ As String = Am3d_LookAt.Attributes("z").Value
            Dim am3d_LookAtAttrValY As String = Am3d_LookAt.Attributes("y").Value
            Dim am3d_LookAtAttrValX As String = Am3d_LookAt.Attributes("x").Value
            Dim am3d_PerspectiveAttrValFov As String = Am3d_Perspective.Attributes("fov").Value
        Next
        ' Mirrors the work-camera loop for the answer, so both dictionaries end up with the same
        ' four camera keys.
        Dim answerCameraTag As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:camera")
        For Each answerCamera As XmlNode In answerCameraTag
            Dim Am3d_Pos = answerCamera.SelectSingleNode("am3d:pos", answerNamespaceManager)
            Dim Am3d_Up = answerCamera.SelectSingleNode("am3d:up", answerNamespaceManager)
            Dim Am3d_LookAt = answerCamera.SelectSingleNode("am3d:lookAt", answerNamespaceManager)
            Dim Am3d_Perspective = answerCamera.SelectSingleNode("am3d:perspective", answerNamespaceManager)
            answerValues.Add("am3dPos", Am3d_Pos.OuterXml)
            answerValues.Add("am3dUp", Am3d_Up.OuterXml)
            answerValues.Add("am3dLookAt", Am3d_LookAt.OuterXml)
            answerValues.Add("am3dPerspective", Am3d_Perspective.OuterXml)

            Dim Am3d_PosAttrValZ As String = Am3d_Pos.Attributes("z").Value
            Dim Am3d_PosAttrValY As String = Am3d_Pos.Attributes("y").Value
            Dim Am3d_PosAttrValX As String = Am3d_Pos.Attributes("x").Value

            Dim Am3d_UpAttrValDz As String = Am3d_Up.Attributes("dz").Value
            Dim Am3d_UpAttrValDy As String = Am3d_Up.Attributes("dy").Value
            Dim Am3d_UpAttrValDx As String = Am3d_Up.Attributes("dx").Value

            Dim Am3d_LookAtAttrValZ As String = Am3d_LookAt.Attributes("z").Value
            Dim Am3d_LookAtAttrValY As String = Am3d_LookAt.Attributes("y").Value
            Dim Am3d_LookAtAttrValX As String = Am3d_LookAt.Attributes("x").Value
        Next
        ' Compares the whole serialized element, so pos with x="1" y="2" z="3" differs from the
        ' same values in another attribute order.
        If Not answerValues("am3dPos").Equals(workValues("am3dPos")) Then
            Return False
        End If
        If Not answerValues("am3dUp").Equals(workValues("am3dUp")) Then
            Return False
        End If
        If Not answerValues("am3dLookAt").Equals(workValues("am3dLookAt")) Then
            Return False
        End If
        If Not answerValues("am3dPerspective").Equals(workValues("am3dPerspective")) Then
            Return False
        End If

        ' Collects the model transform: scale, meter-per-model-unit ratio, rotation and the
        ' translations before and after it.
        Dim workTransformTag As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:trans")
        For Each workTransform As XmlNode In workTransformTag
            Dim Am3d_MeterPerModelUnit = workTransform.SelectSingleNode("am3d:meterPerModelUnit", workNamespaceManager)
            Dim Am3d_PreTrans = workTransform.SelectSingleNode("am3d:preTrans", workNamespaceManager)
            Dim Am3d_Scale = workTransform.SelectSingleNode("am3d:scale", workNamespaceManager)
            ' The sx, sy and sz children are also stored separately, but only am3dScale is
            ' compared later. Its OuterXml already includes those three children.
            Dim Am3d_SScaleSX = workTransform.SelectSingleNode("am3d:scale/am3d:sx", workNamespaceManager)
            Dim Am3d_SScaleSY = workTransform.SelectSingleNode("am3d:scale/am3d:sy", workNamespaceManager)
            Dim Am3d_SScaleSZ = workTransform.SelectSingleNode("am3d:scale/am3d:sz", workNamespaceManager)
            Dim Am3d_Rot = workTransform.SelectSingleNode("am3d:rot", workNamespaceManager)
            Dim Am3d_PostTrans = workTransform.SelectSingleNode("am3d:postTrans", workNamespaceManager)
            workValues.Add("am3dMeterPerModelUnit", Am3d_MeterPerModelUnit.OuterXml)
            workValues.Add("am3dPreTrans", Am3d_PreTrans.OuterXml)
            workValues.Add("am3dScale", Am3d_Scale.OuterXml)
            workValues.Add("am3dScaleSX", Am3d_SScaleSX.OuterXml)
            workValues.Add("am3dScaleSY", Am3d_SScaleSY.OuterXml)
            workValues.Add("am3dScaleSZ", Am3d_SScaleSZ.OuterXml)
            workValues.Add("am3dRot", Am3d_Rot.OuterXml)
            workValues.Add("am3dPostTrans", Am3d_PostTrans.OuterXml)


            ' As with the camera, these attribute reads only enforce that each attribute exists;
            ' their values do not take part in the result.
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

        ' Mirrors the work transform loop and adds the same eight keys to answerValues.
        Dim answerTransformTag As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:trans")
        For Each answerTransform As XmlNode In answerTransformTag
            Dim Am3d_MeterPerModelUnit = answerTransform.SelectSingleNode("am3d:meterPerModelUnit", answerNamespaceManager)
            Dim Am3d_PreTrans = answerTransform.SelectSingleNode("am3d:preTrans", answerNamespaceManager)
            Dim Am3d_Scale = answerTransform.SelectSingleNode("am3d:scale", answerNamespaceManager)
            ' These three lookups run against answer nodes but resolve am3d through the work
            ' document's manager, which registers am3d under the same model3d URI.
            Dim Am3d_SScaleSX = answerTransform.SelectSingleNode("am3d:scale/am3d:sx", workNamespaceManager)
            Dim Am3d_SScaleSY = answerTransform.SelectSingleNode("am3d:scale/am3d:sy", workNamespaceManager)
            Dim Am3d_SScaleSZ = answerTransform.SelectSingleNode("am3d:scale/am3d:sz", workNamespaceManager)
            Dim Am3d_Rot = answerTransform.SelectSingleNode("am3d:rot", answerNamespaceManager)
            Dim Am3d_PostTrans = answerTransform.SelectSingleNode("am3d:postTrans", answerNamespaceManager)
            answerValues.Add("am3dMeterPerModelUnit", Am3d_MeterPerModelUnit.OuterXml)
            answerValues.Add("am3dPreTrans", Am3d_PreTrans.OuterXml)
            answerValues.Add("am3dScale", Am3d_Scale.OuterXml)
            answerValues.Add("am3dScaleSX", Am3d_SScaleSX.OuterXml)
            answerValues.Add("am3dScaleSY", Am3d_SScaleSY.OuterXml)
            answerValues.Add("am3dScaleSZ", Am3d_SScaleSZ.OuterXml)
            answerValues.Add("am3dRot", Am3d_Rot.OuterXml)
            answerValues.Add("am3dPostTrans", Am3d_PostTrans.OuterXml)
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
        ' Checks MeterPerModelUnit, PreTrans, Scale, Rot and PostTrans in that order and stops at
        ' the first difference.
        If Not answerValues("am3dMeterPerModelUnit").Equals(workValues("am3dMeterPerModelUnit")) Then
            Return False
        End If
        If Not answerValues("am3dPreTrans").Equals(workValues("am3dPreTrans")) Then
            Return False
        End If
        If Not answerValues("am3dScale").Equals(workValues("am3dScale")) Then
            Return False
        End If
        If Not answerValues("am3dRot").Equals(workValues("am3dRot")) Then
            Return False
        End If
        If Not answerValues("am3dPostTrans").Equals(workValues("am3dPostTrans")) Then
            Return False
        End If

        ' The key is seeded with String.Empty, so a document without objViewport still has an
        ' entry and the later lookup cannot fail.
        Dim workObjViewportTag As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:objViewport")
        workValues.Add("am3dObjViewport", String.Empty)
        For Each workObjViewport As XmlNode In workObjViewportTag
            ' OuterXml of an element is never blank, so any objViewport found sets the entry to
            ' "False". The check therefore compares only presence: one present and one absent
            ' gives "False" against an empty entry, and the result is False.
            workValues("am3dObjViewport") = CStr(String.IsNullOrWhiteSpace(workObjViewport.OuterXml))
        Next
        Dim answerObjViewportTag As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:objViewport")
        answerValues.Add("am3dObjViewport", String.Empty)
        For Each answerObjViewport As XmlNode In answerObjViewportTag
            answerValues("am3dObjViewport") = CStr(String.IsNullOrWhiteSpace(answerObjViewport.OuterXml))
        Next
        ' Both present or both absent passes; the viewport's attributes and children are not
        ' compared.
        If Not answerValues("am3dObjViewport").Equals(workValues("am3dObjViewport")) Then
            Return False
        End If

        ' The clr and illuminance keys are lowercase, unlike the other keys; the answer loop and
        ' the comparisons use the same spelling.
        Dim workAmbientLightTag As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:ambientLight")
        For Each workAmbientLight As XmlNode In workAmbientLightTag
            Dim Am3d_Clr = workAmbientLight.SelectSingleNode("am3d:clr", workNamespaceManager)
            Dim Am3d_Illuminance = workAmbientLight.SelectSingleNode("am3d:illuminance", workNamespaceManager)
            workValues.Add("am3dclr", Am3d_Clr.OuterXml)
            workValues.Add("am3dilluminance", Am3d_Illuminance.OuterXml)


            ' Only the presence of d and n on illuminance is enforced here; the comparison below
            ' uses the whole illuminance element.
            Dim Am3d_IlluminanceAttValD As String = Am3d_Illuminance.Attributes("d").Value
            Dim Am3d_IlluminanceAttValN As String = Am3d_Illuminance.Attributes("n").Value

        Next
        Dim answerAmbientLightTag As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:ambientLight")
        For Each answerAmbientLight As XmlNode In answerAmbientLightTag
            Dim Am3d_Clr = answerAmbientLight.SelectSingleNode("am3d:clr", answerNamespaceManager)
            Dim Am3d_Illuminance = answerAmbientLight.SelectSingleNode("am3d:illuminance", answerNamespaceManager)
            answerValues.Add("am3dclr", Am3d_Clr.OuterXml)
            answerValues.Add("am3dilluminance", Am3d_Illuminance.OuterXml)

            Dim Am3d_IlluminanceAttValD As String = Am3d_Illuminance.Attributes("d").Value
            Dim Am3d_IlluminanceAttValN As String = Am3d_Illuminance.Attributes("n").Value

        Next
        ' Color and illuminance of the ambient light are compared as full elements, including any
        ' color child markup inside clr.
        If Not answerValues("am3dclr").Equals(workValues("am3dclr")) Then
            Return False
        End If
        If Not answerValues("am3dilluminance").Equals(workValues("am3dilluminance")) Then
            Return False
        End If

        ' Point lights are kept in lists instead of the dictionaries because a model can carry
        ' several of them. Each list entry holds one light's three serialized parts.
        Dim workPtLights As New List(Of Word3DObjectPtLight)
        Dim answerPtLights As New List(Of Word3DObjectPtLight)
        ' Each pos lookup is relative to its ptLight node, so it does not pick up the camera's pos
        ' collected earlier.
        Dim workptLightTag As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:ptLight")
        For Each workptLightNode As XmlNode In workptLightTag
            Dim Am3d_Clr = workptLightNode.SelectSingleNode("am3d:clr", workNamespaceManager)
            Dim Am3d_Intensity = workptLightNode.SelectSingleNode("am3d:intensity", workNamespaceManager)
            Dim Am3d_Pos = workptLightNode.SelectSingleNode("am3d:pos", workNamespaceManager)
            ' A ptLight without clr, intensity or pos makes OuterXml throw on the missing node.
            workPtLights.Add(New Word3DObjectPtLight(Am3d_Clr.OuterXml, Am3d_Intensity.OuterXml, Am3d_Pos.OuterXml))
        Next

        Dim answerPtLightTag As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:ptLight")
        For Each answerPtLightNode As XmlNode In answerPtLightTag
            Dim Am3d_Clr = answerPtLightNode.SelectSingleNode("am3d:clr", answerNamespaceManager)
            Dim Am3d_Intensity = answerPtLightNode.SelectSingleNode("am3d:intensity", answerNamespaceManager)
            Dim Am3d_Pos = answerPtLightNode.SelectSingleNode("am3d:pos", answerNamespaceManager)
            answerPtLights.Add(New Word3DObjectPtLight(Am3d_Clr.OuterXml, Am3d_Intensity.OuterXml, Am3d_Pos.OuterXml))
        Next

        ' Lights are matched by position in document order and the loop runs over the answer
        ' count. If the work has three lights and the answer two, only the first two are compared.
        ' If the work has fewer lights than the answer, workPtLights(i) throws
        ' ArgumentOutOfRangeException.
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
        ' Reached only when every group compared above matched exactly.
        Return True

    End Function

    ''' <summary>
    ''' Holds the serialized clr, intensity and pos of one point light so that lights from both
    ''' documents can be compared field by field at the same index.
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
