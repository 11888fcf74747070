Imports System.Xml
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class TemplateParameterTests

    Private Shared ReadOnly cNS As XmlNamespaceManager = com.sap.bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr

    Private Shared Function NewItem() As XmlElement
        Dim lDoc As New XmlDocument
        lDoc.LoadXml("<bi:item xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" type=""ANALYSIS_ITEM"" name=""AI_1""/>")
        Return lDoc.DocumentElement
    End Function

    <Fact>
    Public Sub NestedParametersAreCreatedReadAndRemoved()
        Dim lItem As XmlElement = NewItem()
        WADsBIXDoc.Simple.setParameter(lItem, "A/B[@index='2']", "v2")
        Assert.Equal("v2", lItem.SelectSingleNode("bi:param[@name='A']/bi:param[@name='B' and @index='2']/@value", cNS).Value)
        Assert.Equal("v2", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, "A/B[@index='2']", "none"))
        Assert.Equal("none", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, "A/B[@index='3']", "none"))
        Assert.True(WADsBIXDoc.Simple.hasParameterValue(lItem, "A/B[@index='2']"))
        WADsBIXDoc.Simple.RemoveParameter(lItem, "A/B[@index='2']")
        Assert.False(WADsBIXDoc.Simple.hasParameterValue(lItem, "A/B[@index='2']"))
        Assert.Equal(1, lItem.SelectNodes("bi:param[@name='A' and not(*)]", cNS).Count)
    End Sub

End Class
