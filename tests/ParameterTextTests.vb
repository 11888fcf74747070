Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class ParameterTextTests

    ''' <summary>
    ''' The canonic form is, in brackets, bi:text, then program and key pairs separated by
    ''' semicolons, then the text itself.
    ''' </summary>
    Private Const cCanonic As String = "[bi:text;program=ZWAD_TEXTS;key=001;Sales overview]"

    <Fact>
    Public Sub SetCanonicTextStoresBackendAndDirectTexts()
        Dim lParam As XmlElement = TemplateXmlTests.BIElement("<bi:param name='CAPTION' value='%NV%'/>")
        Dim lTexts As New WADBiTextNodes
        ' A canonic string becomes a bi:text child of the param, carrying program and key as
        ' attributes and the text as content; True reports a change.
        Assert.True(lTexts.setCanonicText(lParam, cCanonic))
        Dim lBiText As XmlElement = CType(lParam.SelectSingleNode("bi:text", cNS), XmlElement)
        Assert.Equal("ZWAD_TEXTS", lBiText.GetAttribute("program"))
        Assert.Equal("001", lBiText.GetAttribute("key"))
        Assert.Equal("Sales overview", lBiText.InnerText)

        ' "%NV%" clears the text: the bi:text child is removed and the param has no children left.
        Assert.True(lTexts.setCanonicText(lParam, "%NV%"))
        Assert.False(lParam.HasChildNodes)

        Assert.True(lTexts.setCanonicText(lParam, "Revenue"))
        Assert.Equal("Revenue", lParam.GetAttribute("value"))
        ' Setting the same direct text again returns False, so callers can tell whether anything
        ' changed; a new text returns True.
        Assert.False(lTexts.setCanonicText(lParam, "Revenue"))
        Assert.True(lTexts.setCanonicText(lParam, "Costs"))
        Assert.Equal("Costs", lParam.GetAttribute("value"))
    End Sub

    <Fact>
    Public Sub DisplayTextInBothNameModes()
        Dim lParam As XmlElement = TemplateXmlTests.BIElement("<bi:param name='CAPTION' value='Revenue'/>")
        Dim lTexts As New WADBiTextNodes
        Assert.Equal("Revenue", WADBiTextNodes.getDisplayText(lParam))
        lTexts.setCanonicText(lParam, cCanonic)
        ' Technical name mode is a Shared setting, so it is reset in Finally for the tests that
        ' follow.
        PubSettings.AppSettings.BoolTechNameMode = True
        Try
            ' In technical mode a param holding a bi:text shows its canonic string; once a direct
            ' text is set, that value is shown instead.
            Assert.Equal(cCanonic, WADBiTextNodes.getDisplayText(lParam))
            Assert.True(lTexts.setCanonicText(lParam, "Costs"))
            Assert.Equal("Costs", WADBiTextNodes.getDisplayText(lParam))
        Finally
            PubSettings.AppSettings.BoolTechNameMode = False
        End Try
    End Sub

    <Fact>
    Public Sub OnlyTextParametersOfTheMetadataTakeTexts()
        ' The answer comes from the metadata: CAPTION takes texts, WIDTH is known but does not,
        ' and an unknown name gives False rather than an error.
        Assert.True(WADBiTextNodes.isBiTextCapableNode(TemplateXmlTests.BIElement("<bi:param name='CAPTION'/>")))
        Assert.False(WADBiTextNodes.isBiTextCapableNode(TemplateXmlTests.BIElement("<bi:param name='WIDTH'/>")))
        Assert.False(WADBiTextNodes.isBiTextCapableNode(TemplateXmlTests.BIElement("<bi:param name='NOT_IN_METADATA'/>")))
    End Sub

    <Fact>
    Public Sub BiTextsBecomeStringsAndBack()
        Dim lTemplate As XmlElement = TemplateXmlTests.BIElement("<bi:template><p>Hello <bi:text program='P' key='K'>World</bi:text>!</p><p><bi:text id='A1'>Top [10] regions</bi:text></p></bi:template>")
        Dim lOriginal As String = lTemplate.OuterXml
        ' Two bi:text elements are turned into inline strings. The round trip must restore the
        ' exact markup, including the id attribute and the bracketed [10] inside a text.
        Assert.Equal(2, WADsBIText.biTextNodesToString(lTemplate))
        ' Example: the P/K text becomes "[bi:text;program=P;key=K;World]" inside its paragraph's
        ' text.
        Assert.Equal("Hello [bi:text;program=P;key=K;World]!", lTemplate.FirstChild.InnerText)
        Assert.Equal(4, WADsBIText.textNodesToBiText(lTemplate))
        Assert.Equal(lOriginal, lTemplate.OuterXml)
    End Sub

End Class
