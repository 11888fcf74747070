Imports System.Xml
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class TemplateParameterTests

    <Fact>
    Public Sub NestedParametersAreCreatedReadAndRemoved()
        Dim lItem As XmlElement = TemplateXmlTests.BIElement("<bi:item type='ANALYSIS_ITEM' name='AI_1'/>")
        ' Each slash-separated step names one nested bi:param, and a bracketed predicate such as
        ' [@index='2'] becomes attributes of the node it creates.
        WADsBIXDoc.Simple.setParameter(lItem, "A/B[@index='2']", "v2")
        Assert.Equal("v2", lItem.SelectSingleNode("bi:param[@name='A']/bi:param[@name='B' and @index='2']/@value", cNS).Value)
        Assert.Equal("v2", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, "A/B[@index='2']", "none"))
        ' A path with no matching node yields the given default.
        Assert.Equal("none", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, "A/B[@index='3']", "none"))
        Assert.True(WADsBIXDoc.Simple.hasParameterValue(lItem, "A/B[@index='2']"))
        ' Only the addressed leaf is removed; its parent A stays, now without children.
        WADsBIXDoc.Simple.RemoveParameter(lItem, "A/B[@index='2']")
        Assert.False(WADsBIXDoc.Simple.hasParameterValue(lItem, "A/B[@index='2']"))
        Assert.Equal(1, lItem.SelectNodes("bi:param[@name='A' and not(*)]", cNS).Count)
    End Sub

    <Fact>
    Public Sub ParametersChangeOnlyWhenDistinctAndAreCreatedOnDemand()
        Dim lItem As XmlElement = TemplateXmlTests.BIElement("<bi:item/>")
        ' Returns True only when the value actually changes, so repeating "1" gives False.
        Assert.True(WADsBIXDoc.Simple.setParameterIfDistinct(lItem, "A/B", "1"))
        Assert.False(WADsBIXDoc.Simple.setParameterIfDistinct(lItem, "A/B", "1"))
        ' Full XPath steps address the same node as the short names do.
        Assert.True(WADsBIXDoc.Simple.setParameterIfDistinct(lItem, "bi:param[@name='A']/bi:param[@name='B']", "2"))
        Assert.Equal("2", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, "A/B", "none"))

        ' The short form L[3] sets index 3, and a second call returns the same node instead of
        ' adding another.
        Dim lCreated As XmlElement = WADsBIXDoc.Simple.getParameterNodeCreating(lItem, "L[3]")
        Assert.Equal("L|3", lCreated.GetAttribute("name") & "|" & lCreated.GetAttribute("index"))
        Assert.Same(lCreated, WADsBIXDoc.Simple.getParameterNodeCreating(lItem, "L[3]"))
        Assert.Same(lCreated, WADsBIXDoc.Simple.getParameterNode(lItem, "L[3]"))

        ' Double-quoted predicates are accepted too, and setting the same path twice leaves a
        ' single AXIS node.
        WADsBIXDoc.Simple.setParameter(lItem, "AXES/AXIS[@index=""3""]", "v")
        WADsBIXDoc.Simple.setParameter(lItem, "AXES/AXIS[@index=""3""]", "v")
        Assert.Equal(1, lItem.SelectNodes("bi:param[@name='AXES']/bi:param[@name='AXIS' and @index='3']", cNS).Count)
        Assert.Equal("v", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, "AXES/AXIS[@index=""3""]", "none"))
    End Sub

End Class
