Imports Zalrovan.Mos.Mos2019.Core
Imports System.Xml
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Compares the first 3D model in the last body paragraph of the work and the answer. It checks
''' camera, transform, object viewport, ambient light and point lights, each by the exact text of
''' its XML.
''' </summary>
Public Class Verifier3_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const ModelName As String = "3D モデル 5"

    ''' <summary>
    ''' Walks each document from the body's last paragraph down to the raw model3d element: first
    ''' AlternateContent, then the first Drawing in it, then the first GraphicData, then its first
    ''' child. The two OuterXml strings go to IsSame_Word3DObject, whose result decides the outcome.
    ''' The only early False here is a work paragraph without AlternateContent; any other missing
    ''' step throws instead.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' Only the last body paragraph is searched, so the model must be anchored there.
        Dim workLastParagraph As Paragraph = WorkDocument.Body.Elements(Of Paragraph).LastOrDefault
        ' LastOrDefault gives Nothing for a body with no paragraphs, so the body must hold at
        ' least one paragraph before Descendants can be called. Descendants searches the whole
        ' subtree, so an AlternateContent nested inside a run is found.
        Dim workAlternateContent As AlternateContent = workLastParagraph.Descendants(Of AlternateContent).FirstOrDefault

        If workAlternateContent Is Nothing Then
            ' A work whose last paragraph holds no AlternateContent fails here without further
            ' checks. The answer side is not tested the same way, so the answer document is
            ' expected to carry the model.
            Return False
        End If

        Dim answerLastParagraph As Paragraph = AnswerDocument.Body.Elements(Of Paragraph).LastOrDefault
        ' The answer goes through the same lookup chain as the work, so both strings passed on are
        ' reached by identical steps and can be compared.
        Dim answerAlternateContent As AlternateContent = answerLastParagraph.Descendants(Of AlternateContent).FirstOrDefault

        '作成者:   作業者に選択された3Dモデルの要素
        Dim workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = workAlternateContent.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
        ' Descendants is depth-first in document order, and inside AlternateContent the Choice
        ' branch comes before Fallback. The first Drawing and GraphicData found therefore come
        ' from the first Choice.
        Dim workGraphicData As DocumentFormat.OpenXml.Drawing.GraphicData = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData).FirstOrDefault
        ' The model3d content has no typed SDK class, so it is taken as an unknown element and
        ' re-parsed below as plain XML. The first child of graphicData must be such an element.
        Dim workUnknownElement As OpenXmlUnknownElement = workGraphicData.FirstChild

        '解答:   作業者に選択された3Dモデルと全く同じ要素
        Dim answerDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = answerAlternateContent.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
        Dim answerGraphicData As DocumentFormat.OpenXml.Drawing.GraphicData = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.GraphicData).FirstOrDefault
        ' Assigning FirstChild to OpenXmlUnknownElement is a narrowing conversion. It throws
        ' InvalidCastException if the first child is a typed SDK element, and a GraphicData with
        ' no children leaves Nothing, so the OuterXml call below throws.
        Dim answerUnknownElement As OpenXmlUnknownElement = answerGraphicData.FirstChild

        '3Dオブジェクトの成分同士を比較する
        If Not IsSame_Word3DObject(workUnknownElement.OuterXml, answerUnknownElement.OuterXml) Then
            ' A single mismatch anywhere in camera, transform, viewport or lights arrives here as
            ' False.
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' 作成者と解答の3Dオブジェクトが同値かを判定する。
    ''' </summary>
    Private Function IsSame_Word3DObject(WorkUnknownOuterXml As String, AnswerUnknownOuterXml As String) As Boolean

        ' Each string is loaded into its own XmlDocument. The namespace manager shares that
        ' document's NameTable, so building it before LoadXml works. LoadXml throws XmlException
        ' if the string is not well-formed.
        Dim workXmlDocument As New XmlDocument
        Dim workNamespaceManager As New XmlNamespaceManager(workXmlDocument.NameTable)
        workXmlDocument.LoadXml(WorkUnknownOuterXml)
        ' Binding am3d to the model3d URI lets every SelectSingleNode path below match by
        ' namespace rather than by the literal prefix.
        workNamespaceManager.AddNamespace("am3d", "http://schemas.microsoft.com/office/drawing/2017/model3d")

        'Answer 3Dオブジェクト
        Dim answerXmlDocument As New XmlDocument
        Dim answerNamespaceManager As New XmlNamespaceManager(answerXmlDocument.NameTable)
        answerXmlDocument.LoadXml(AnswerUnknownOuterXml)
        answerNamespaceManager.AddNamespace("am3d", "http://schemas.microsoft.com/office/drawing/2017/model3d")


        ''①表示されている 3D モデルの視点
        Dim workDictionary As New Dictionary(Of String, String)
        ' Both dictionaries map fixed key names to OuterXml text and are filled section by section
        ' throughout the method. Dictionary.Add throws ArgumentException on a repeated key, so a
        ' second camera, trans or ambientLight in one document throws instead of being compared.
        ' If one of them is absent, its keys are never added and the later lookup throws
        ' KeyNotFoundException.
        Dim answerDictionary As New Dictionary(Of String, String)

        ' GetElementsByTagName matches the literal qualified name, so it relies on the document
        ' using the prefix am3d. SelectSingleNode matches by namespace URI through the manager.
        Dim AM3dcameras As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:camera")

        ' GetElementsByTagName returns matching elements from anywhere in the document, in
        ' document order. Together with the Add calls, this means each document must hold exactly
        ' one camera.
        For Each AM3dcamera As XmlNode In AM3dcameras
            ' A relative path only looks at direct children of this camera, so a point light's pos
            ' elsewhere is not picked up. A missing child gives Nothing, and the OuterXml call
            ' below then throws NullReferenceException.
            Dim workAm3dPos As XmlNode = AM3dcamera.SelectSingleNode("am3d:pos", workNamespaceManager)
            Dim workAm3dUp As XmlNode = AM3dcamera.SelectSingleNode("am3d:up", workNamespaceManager)
            Dim workAm3dLookAt As XmlNode = AM3dcamera.SelectSingleNode("am3d:lookAt", workNamespaceManager)
            Dim workAm3dPerspective As XmlNode = AM3dcamera.SelectSingleNode("am3d:perspective", workNamespaceManager)
            workDictionary.Add("am3dPos", workAm3dPos.OuterXml)
            workDictionary.Add("am3dUp", workAm3dUp.OuterXml)
            workDictionary.Add("am3dLookAt", workAm3dLookAt.OuterXml)
            workDictionary.Add("am3dPerspective", workAm3dPerspective.OuterXml)
            ' These reads require every attribute to be present, since a missing attribute throws
            ' here. Only the OuterXml strings in the dictionaries are compared.
            Dim workAm3dPosZ As String = workAm3dPos.Attributes("z").Value
            Dim workAm3dPosY As String = workAm3dPos.Attributes("y").Value
            Dim workAm3dPosX As String = workAm3dPos.Attributes("x").Value
            Dim workAm3dUpDZ As String = workAm3dUp.Attributes("dz").Value
            Dim workAm3dUpDY As String = workAm3dUp.Attributes("dy").Value
            Dim workAm3dUpDX As String = workAm3dUp.Attributes("dx").Value
            Dim workAm3dLookAtZ As String = workAm3dLookAt.Attributes("z").Value
            Dim workAm3dLookAtY As String = workAm3dLookAt.Attributes("y").Value
            Dim workAm3dLookAtX As String = workAm3dLookAt.Attributes("x").Value
            Dim workPerspectFov As String = workAm3dPerspective.Attributes("fov").Value
        Next

        ' The answer side repeats the camera pass with its own manager and dictionary under the
        ' same keys, so each comparison below pairs like with like.
        Dim AM3dcameras_ As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:camera")

        For Each AM3dcamera_ As XmlNode In AM3dcameras_
            Dim answerAm3dPos As XmlNode = AM3dcamera_.SelectSingleNode("am3d:pos", answerNamespaceManager)
            Dim answerAm3dUp As XmlNode = AM3dcamera_.SelectSingleNode("am3d:up", answerNamespaceManager)
            Dim answerAm3dLookAt As XmlNode = AM3dcamera_.SelectSingleNode("am3d:lookAt", answerNamespaceManager)
            Dim answerAm3dPerspective As XmlNode = AM3dcamera_.SelectSingleNode("am3d:perspective", answerNamespaceManager)
            answerDictionary.Add("am3dPos", answerAm3dPos.OuterXml)
            answerDictionary.Add("am3dUp", answerAm3dUp.OuterXml)
            answerDictionary.Add("am3dLookAt", answerAm3dLookAt.OuterXml)
            answerDictionary.Add("am3dPerspective", answerAm3dPerspective.OuterXml)
            Dim answerAm3dPosZ As String = answerAm3dPos.Attributes("z").Value
            Dim answerAm3dPosY As String = answerAm3dPos.Attributes("y").Value
            Dim answerAm3dPosX As String = answerAm3dPos.Attributes("x").Value
            Dim answerAm3dUpDZ As String = answerAm3dUp.Attributes("dz").Value
            Dim answerAm3dUpDY As String = answerAm3dUp.Attributes("dy").Value
            Dim answerAm3dUpDX As String = answerAm3dUp.Attributes("dx").Value
            Dim answerAm3dLookAtZ As String = answerAm3dLookAt.Attributes("z").Value
            Dim answerAm3dLookAtY As String = answerAm3dLookAt.Attributes("y").Value
            Dim answerAm3dLookAtX As String = answerAm3dLookAt.Attributes("x").Value
        Next

        ' The comparison is ordinal string equality of OuterXml. Attribute order and number text
        ' must match exactly, so x="0" and x="0.0" differ.
        If Not answerDictionary("am3dPos").Equals(workDictionary("am3dPos")) Then
            Return False
        End If

        ' Each later check runs only if every earlier one matched. The order decides which
        ' difference ends the method first, but not the result.
        If Not answerDictionary("am3dUp").Equals(workDictionary("am3dUp")) Then
            Return False
        End If

        If Not answerDictionary("am3dLookAt").Equals(workDictionary("am3dLookAt")) Then
            Return False
        End If

        ' perspective is compared as a whole element, so its fov and any other attribute on it
        ' must match textually.
        If Not answerDictionary("am3dPerspective").Equals(workDictionary("am3dPerspective")) Then
            Return False
        End If


        ''②表示されている 3D モデルの位置合わせ
        Dim AM3dtrans As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:trans")
        ' Transform entries go into the same dictionaries as the camera entries. Their keys are
        ' all distinct from the camera keys, so the sections do not collide.
        For Each AM3dtran As XmlNode In AM3dtrans
            Dim workAm3dMeterPerModelUnit As XmlNode = AM3dtran.SelectSingleNode("am3d:meterPerModelUnit", workNamespaceManager)
            Dim workAm3dPreTrans As XmlNode = AM3dtran.SelectSingleNode("am3d:preTrans", workNamespaceManager)
            Dim workAm3dScale As XmlNode = AM3dtran.SelectSingleNode("am3d:scale", workNamespaceManager)
            ' The path is relative to trans, so sx, sy and sz are found under its scale child.
            Dim workAm3dScaleSX As XmlNode = AM3dtran.SelectSingleNode("am3d:scale/am3d:sx", workNamespaceManager)
            Dim workAm3dScaleSY As XmlNode = AM3dtran.SelectSingleNode("am3d:scale/am3d:sy", workNamespaceManager)
            Dim workAm3dScaleSZ As XmlNode = AM3dtran.SelectSingleNode("am3d:scale/am3d:sz", workNamespaceManager)
            Dim workAm3dRot As XmlNode = AM3dtran.SelectSingleNode("am3d:rot", workNamespaceManager)
            Dim workAm3dPostTrans As XmlNode = AM3dtran.SelectSingleNode("am3d:postTrans", workNamespaceManager)
            workDictionary.Add("am3dMeterPerModelUnit", workAm3dMeterPerModelUnit.OuterXml)
            workDictionary.Add("am3dPreTrans", workAm3dPreTrans.OuterXml)
            workDictionary.Add("am3dScale", workAm3dScale.OuterXml)
            workDictionary.Add("am3dScaleSX", workAm3dScaleSX.OuterXml)
            workDictionary.Add("am3dScaleSY", workAm3dScaleSY.OuterXml)
            workDictionary.Add("am3dScaleSZ", workAm3dScaleSZ.OuterXml)
            workDictionary.Add("am3dRot", workAm3dRot.OuterXml)
            workDictionary.Add("am3dPostTrans", workAm3dPostTrans.OuterXml)
            ' As in the camera pass, these reads need d and n on meterPerModelUnit and on each
            ' scale factor, dx, dy and dz on preTrans and postTrans, and ax on rot. Any missing
            ' attribute makes .Value throw NullReferenceException.
            Dim workMeterPerModelUnitDouble As String = workAm3dMeterPerModelUnit.Attributes("d").Value
            Dim workMeterPerModelUnitN As String = workAm3dMeterPerModelUnit.Attributes("n").Value
            Dim workTransDZ As String = workAm3dPreTrans.Attributes("dz").Value
            Dim workTransDY As String = workAm3dPreTrans.Attributes("dy").Value
            Dim workTransDX As String = workAm3dPreTrans.Attributes("dx").Value
            Dim workScaleSX As String = workAm3dScaleSX.Attributes("d").Value
            Dim workScaleSXN As String = workAm3dScaleSX.Attributes("n").Value
            Dim workScaleSY As String = workAm3dScaleSY.Attributes("d").Value
            Dim workScaleSYN As String = workAm3dScaleSY.Attributes("n").Value
            Dim workScaleSZ As String = workAm3dScaleSZ.Attributes("d").Value
            Dim workScaleSZN As String = workAm3dScaleSZ.Attributes("n").Value
            Dim workRotAx As String = workAm3dRot.Attributes("ax").Value
            Dim workPostTransDZ As String = workAm3dPostTrans.Attributes("dz").Value
            Dim workPostTransDY As String = workAm3dPostTrans.Attributes("dy").Value
            Dim workPostTransDX As String = workAm3dPostTrans.Attributes("dx").Value
        Next

        ' The answer transform pass mirrors the work pass and stores its results under the same
        ' keys.
        Dim AM3dtrans_ As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:trans")
        For Each AM3dtran_ As XmlNode In AM3dtrans_
            Dim answerAm3dMeterPerModelUnit As XmlNode = AM3dtran_.SelectSingleNode("am3d:meterPerModelUnit", answerNamespaceManager)
            Dim answerAm3dPreTrans As XmlNode = AM3dtran_.SelectSingleNode("am3d:preTrans", answerNamespaceManager)
            Dim answerAm3dScale As XmlNode = AM3dtran_.SelectSingleNode("am3d:scale", answerNamespaceManager)
            ' Both managers bind am3d to the same URI, so either one resolves these paths.
            Dim answerAm3dScaleSX As XmlNode = AM3dtran_.SelectSingleNode("am3d:scale/am3d:sx", workNamespaceManager)
            Dim answerAm3dScaleSY As XmlNode = AM3dtran_.SelectSingleNode("am3d:scale/am3d:sy", workNamespaceManager)
            Dim answerAm3dScaleSZ As XmlNode = AM3dtran_.SelectSingleNode("am3d:scale/am3d:sz", workNamespaceManager)
            Dim answerAm3dRot As XmlNode = AM3dtran_.SelectSingleNode("am3d:rot", answerNamespaceManager)
            Dim answerAm3dPostTrans As XmlNode = AM3dtran_.SelectSingleNode("am3d:postTrans", answerNamespaceManager)
            answerDictionary.Add("am3dMeterPerModelUnit", answerAm3dMeterPerModelUnit.OuterXml)
            answerDictionary.Add("am3dPreTrans", answerAm3dPreTrans.OuterXml)
            answerDictionary.Add("am3dScale", answerAm3dScale.OuterXml)
            answerDictionary.Add("am3dScaleSX", answerAm3dScaleSX.OuterXml)
            answerDictionary.Add("am3dScaleSY", answerAm3dScaleSY.OuterXml)
            answerDictionary.Add("am3dScaleSZ", answerAm3dScaleSZ.OuterXml)
            answerDictionary.Add("am3dRot", answerAm3dRot.OuterXml)
            answerDictionary.Add("am3dPostTrans", answerAm3dPostTrans.OuterXml)
            Dim answerMeterPerModelUnitDouble As String = answerAm3dMeterPerModelUnit.Attributes("d").Value
            Dim answerMeterPerModelUnitN As String = answerAm3dMeterPerModelUnit.Attributes("n").Value
            Dim answerTransDZ As String = answerAm3dPreTrans.Attributes("dz").Value
            Dim answerTransDY As String = answerAm3dPreTrans.Attributes("dy").Value
            Dim answerTransDX As String = answerAm3dPreTrans.Attributes("dx").Value
            Dim answerScaleSX As String = answerAm3dScaleSX.Attributes("d").Value
            Dim answerScaleSXN As String = answerAm3dScaleSX.Attributes("n").Value
            Dim answerScaleSY As String = answerAm3dScaleSY.Attributes("d").Value
            Dim answerScaleSYN As String = answerAm3dScaleSY.Attributes("n").Value
            Dim answerScaleSZ As String = answerAm3dScaleSZ.Attributes("d").Value
            Dim answerScaleSZN As String = answerAm3dScaleSZ.Attributes("n").Value
            Dim answerRotAx As String = answerAm3dRot.Attributes("ax").Value
            Dim answerPostTransDZ As String = answerAm3dPostTrans.Attributes("dz").Value
            Dim answerPostTransDY As String = answerAm3dPostTrans.Attributes("dy").Value
            Dim answerPostTransDX As String = answerAm3dPostTrans.Attributes("dx").Value
        Next

        ' meterPerModelUnit is compared as full element text, so its d and n attributes must both
        ' match exactly.
        If Not answerDictionary("am3dMeterPerModelUnit").Equals(workDictionary("am3dMeterPerModelUnit")) Then
            Return False
        End If

        ' sx, sy and sz are children of scale, so comparing scale as a whole covers all three.
        If Not answerDictionary("am3dScale").Equals(workDictionary("am3dScale")) Then
            Return False
        End If

        ' rot is compared as one element string, so ax and every other attribute it carries must
        ' agree.
        If Not answerDictionary("am3dRot").Equals(workDictionary("am3dRot")) Then
            Return False
        End If

        If Not answerDictionary("am3dPostTrans").Equals(workDictionary("am3dPostTrans")) Then
            Return False
        End If


        ''③表示されている 3D モデルのプロパティ(obj要素のオブジェクトビューポート)
        Dim AM3dobjViewports As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:objViewport")
        ' The entry is seeded with an empty string so that a document with no objViewport still
        ' has the key. No viewport on both sides compares equal, and if there are several, the
        ' last one wins.
        workDictionary.Add("am3dObjViewport", String.Empty)
        For Each AM3dobjViewport As XmlNode In AM3dobjViewports
            workDictionary("am3dObjViewport") = AM3dobjViewport.OuterXml
        Next

        ' The answer viewport gets the same empty-string seed and the same last-one-wins loop, so
        ' both sides follow one rule.
        Dim AM3dobjViewports_ As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:objViewport")
        answerDictionary.Add("am3dObjViewport", String.Empty)
        For Each AM3dobjViewport_ As XmlNode In AM3dobjViewports_
            answerDictionary("am3dObjViewport") = AM3dobjViewport_.OuterXml
        Next

        ' With no objViewport on either side, both values are empty and equal. If only one side
        ' has one, an empty string meets element text and the model fails.
        If Not answerDictionary("am3dObjViewport").Equals(workDictionary("am3dObjViewport")) Then
            Return False
        End If


        '④表示されている 3D モデルの照明
        'ambientLight要素の子要素すべて
        Dim AM3dambientLights As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:ambientLight")
        ' The ambient light is required in both documents, with clr and illuminance children; a
        ' missing child throws on OuterXml.
        For Each AM3dambientLight As XmlNode In AM3dambientLights
            ' clr and illuminance are looked up as direct children of the ambient light, so a clr
            ' belonging to a point light is not taken here.
            Dim workAm3dClr As XmlNode = AM3dambientLight.SelectSingleNode("am3d:clr", workNamespaceManager)
            Dim workAm3dIlluminance As XmlNode = AM3dambientLight.SelectSingleNode("am3d:illuminance", workNamespaceManager)
            workDictionary.Add("am3dclr", workAm3dClr.OuterXml)
            workDictionary.Add("am3dilluminance", workAm3dIlluminance.OuterXml)
            ' Both d and n must exist on illuminance, or the read throws.
            Dim workIlluminanceVal As String = workAm3dIlluminance.Attributes("d").Value
            Dim workIlluminanceN As String = workAm3dIlluminance.Attributes("n").Value
        Next

        ' The answer ambient-light pass fills the same two keys as the work pass.
        Dim AM3dambientLights_ As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:ambientLight")
        For Each AM3dambientLight_ As XmlNode In AM3dambientLights_
            Dim answerAm3dClr As XmlNode = AM3dambientLight_.SelectSingleNode("am3d:clr", answerNamespaceManager)
            Dim answerAm3dIlluminance As XmlNode = AM3dambientLight_.SelectSingleNode("am3d:illuminance", answerNamespaceManager)
            answerDictionary.Add("am3dclr", answerAm3dClr.OuterXml)
            answerDictionary.Add("am3dilluminance", answerAm3dIlluminance.OuterXml)
            Dim answerIlluminanceVal As String = answerAm3dIlluminance.Attributes("d").Value
            Dim answerIlluminanceN As String = answerAm3dIlluminance.Attributes("n").Value
        Next

        ' clr is compared as whole element text, so everything nested inside it must match
        ' exactly.
        If Not answerDictionary("am3dclr").Equals(workDictionary("am3dclr")) Then
            Return False
        End If

        ' illuminance is compared as one string, so its d and n must both be textually identical.
        If Not answerDictionary("am3dilluminance").Equals(workDictionary("am3dilluminance")) Then
            Return False
        End If

        '⑤表示されている 3D モデルの照明
        'ptLightの子要素
        Dim AM3dptLights As XmlNodeList = workXmlDocument.GetElementsByTagName("am3d:ptLight")
        ' Point lights are kept in document order and compared by position, not matched by
        ' content.
        Dim workPtLights = New List(Of Word3DObjectPtLight)
        ' A list is used here rather than the dictionaries, so any number of point lights can be
        ' collected without key collisions.
        For Each AM3dptLight As XmlNode In AM3dptLights
            Dim workAm3dClr As XmlNode = AM3dptLight.SelectSingleNode("am3d:clr", workNamespaceManager)
            Dim workAm3dintensity As XmlNode = AM3dptLight.SelectSingleNode("am3d:intensity", workNamespaceManager)
            Dim workAm3dPos As XmlNode = AM3dptLight.SelectSingleNode("am3d:pos", workNamespaceManager)
            ' Each point light needs clr, intensity and pos as direct children. A missing one
            ' makes OuterXml throw before the light is stored.
            Dim word3DObjectPtLight As New Word3DObjectPtLight(workAm3dClr.OuterXml, workAm3dintensity.OuterXml, workAm3dPos.OuterXml)
            workPtLights.Add(word3DObjectPtLight)
        Next

        ' The answer point lights are collected in their own document order, ready for pairing by
        ' index with the work list.
        Dim AM3dptLights_ As XmlNodeList = answerXmlDocument.GetElementsByTagName("am3d:ptLight")
        Dim answerPtLights = New List(Of Word3DObjectPtLight)
        For Each AM3dptLight_ As XmlNode In AM3dptLights_
            Dim answerAm3dClr As XmlNode = AM3dptLight_.SelectSingleNode("am3d:clr", answerNamespaceManager)
            Dim answerAm3dintensity As XmlNode = AM3dptLight_.SelectSingleNode("am3d:intensity", answerNamespaceManager)
            Dim answerAm3dPos As XmlNode = AM3dptLight_.SelectSingleNode("am3d:pos", answerNamespaceManager)
            Dim word3DObjectPtLight As New Word3DObjectPtLight(answerAm3dClr.OuterXml, answerAm3dintensity.OuterXml, answerAm3dPos.OuterXml)
            answerPtLights.Add(word3DObjectPtLight)
        Next

        ' The work must have as many point lights as the answer; with 2 in the answer and 3 in
        ' the work, the model fails.
        If workPtLights.Count <> answerPtLights.Count Then
            ' The count check also keeps the index loop below within range for workPtLights.
            Return False
        End If
        ' Lights are paired by index. With answer lights A, B and work lights B, A, the first pair
        ' differs and the model fails even though the same two lights exist. With zero lights on
        ' both sides, the loop does not run and the check passes.
        For i As Integer = 0 To answerPtLights.Count - 1
            If Not answerPtLights(i).Am3d_PtLightClr.Equals(workPtLights(i).Am3d_PtLightClr) Then
                Return False
            End If
            If Not answerPtLights(i).Am3d_PtLightIntensity.Equals(workPtLights(i).Am3d_PtLightIntensity) Then
                Return False
            End If
            ' This pos is the light's own child, found relative to its ptLight, not the camera pos
            ' compared earlier.
            If Not answerPtLights(i).Am3d_PtLightPos.Equals(workPtLights(i).Am3d_PtLightPos) Then
                Return False
            End If
        Next

        ' Reached only when the camera, transform, viewport, ambient light and every point light
        ' pair all matched.
        Return True

    End Function

    ''' <summary>
    ''' Holds the OuterXml of one point light's clr, intensity and pos. Instances are compared field
    ''' by field, since Equals is not overridden.
    ''' </summary>
    Private Class Word3DObjectPtLight

        ''' <summary>
        ''' Stores the three strings as given. The caller passes OuterXml text, so the properties
        ''' hold element markup rather than parsed values.
        ''' </summary>
        Public Sub New(am3dPtLightClr As String, am3dPtLightIntensity As String, am3dPtLightPos As String)
            Me.Am3d_PtLightClr = am3dPtLightClr
            Me.Am3d_PtLightIntensity = am3dPtLightIntensity
            Me.Am3d_PtLightPos = am3dPtLightPos
        End Sub

        ''' <summary>
        ''' Read-only auto-properties are set once in the constructor and afterwards only read by
        ''' the pairwise comparison.
        ''' </summary>
        Public ReadOnly Property Am3d_PtLightClr As String
        Public ReadOnly Property Am3d_PtLightIntensity As String
        Public ReadOnly Property Am3d_PtLightPos As String
    End Class

End Class
