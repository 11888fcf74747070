Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class TemplateXmlTests

    Private Const cBI As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

    ''' <summary>The element, in a document of its own, with the bi prefix declared.</summary>
    Friend Shared Function BIElement(ByVal iXml As String) As XmlElement
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(iXml.Insert(iXml.IndexOfAny(New Char() {" "c, ">"c, "/"c}), " xmlns:bi=""" & cBI & """"))
        Return lDoc.DocumentElement
    End Function

    <Fact>
    Public Sub SnippetsWithUndeclaredPrefixesAreRepaired()
        ' The bi prefix is declared for the snippet, so undeclared markup parses into the bi
        ' namespace.
        Dim lItem As XmlDocument = WADsBIXDoc.MakeBIXMLSubTreeXMLDocument("<bi:item name='Q'/>")
        Assert.Equal(cBI, lItem.DocumentElement.NamespaceURI)
        Assert.Equal("Q", lItem.DocumentElement.GetAttribute("name"))
        Assert.True(WADsBIXDoc.isBIXMLSubTree("<bi:item><bi:param name='A'></bi:param></bi:item>"))
        Dim lMessage As String = ""
        ' Markup that does not parse gives Nothing, and the parser's message is returned through
        ' the ByRef string.
        Assert.Null(WADsBIXDoc.MakeBIXMLSubTreeXMLDocument("<bi:item name='Q'>", lMessage))
        Assert.NotEqual("", lMessage)
        Assert.False(WADsBIXDoc.isBIXMLSubTree("<a><b></a>"))
        Assert.False(WADsBIXDoc.isBIXMLSnippet("<a><b></a>"))

        ' Several roots are wrapped in a fragment element, and other prefixes such as jsp also get
        ' their namespace.
        Dim lFragment As XmlDocument = WADsBIXDoc.MakeBIXMLFragmentRootXMLDocument("<bi:item name='A'/><jsp:include page='p'/>")
        Assert.Equal("fragment", lFragment.DocumentElement.LocalName)
        Assert.Equal("item", lFragment.DocumentElement.ChildNodes(0).LocalName)
        Assert.Equal("http://java.sun.com/JSP/Page", lFragment.DocumentElement.ChildNodes(1).NamespaceURI)
    End Sub

    <Fact>
    Public Sub CanonizeAndDeCanonizeShortNamedTags()
        Dim lShort As XmlElement = BIElement("<bi:ANALYSIS_ITEM name='AI_1'><bi:CAPTION value='Sales'/><bi:UNKNOWN_TAG/></bi:ANALYSIS_ITEM>")
        ' Canonize turns a tag named by item type into bi:item with a type attribute, and a tag
        ' named by parameter into bi:param with a name; a tag it does not know stays as it is.
        Dim lCanonic As XmlDocument = WADsBIXDoc.Canonize(lShort.OwnerDocument)
        Dim lItem As XmlElement = lCanonic.DocumentElement
        Assert.Equal("bi:item", lItem.Name)
        Assert.Equal("ANALYSIS_ITEM", lItem.GetAttribute("type"))
        Assert.Equal("AI_1", lItem.GetAttribute("name"))
        Assert.Equal("Sales", lItem.SelectSingleNode("bi:param[@name='CAPTION']/@value", cNS).Value)
        Assert.NotNull(lItem.SelectSingleNode("bi:UNKNOWN_TAG", cNS))

        ' DeCanonize reverses this: the type becomes the tag name again and the type attribute
        ' disappears.
        Dim lBack As XmlElement = CType(WADsBIXDoc.DeCanonize(lCanonic), XmlDocument).DocumentElement
        Assert.Equal("bi:ANALYSIS_ITEM", lBack.Name)
        Assert.False(lBack.HasAttribute("type"))
        Assert.Equal("Sales", lBack.SelectSingleNode("bi:CAPTION/@value", cNS).Value)
    End Sub

    <Fact>
    Public Sub InitialNamesAreShortAndUnique()
        Dim lDoc As XmlDocument = BIElement("<bi:template/>").OwnerDocument
        ' ShortNameProposals is Shared, so it is reset in Finally.
        PubSettings.AppSettings.ShortNameProposals = True
        Try
            ' Short proposals abbreviate the type (ANALYSIS_ITEM to AI, TEXT_FIELD_ITEM to TFI)
            ' and add the first unused number. Data providers get DP whatever their type, and no
            ' type gives ITEM.
            Assert.Equal("AI_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "ANALYSIS_ITEM"))
            Dim lItem As XmlElement = lDoc.CreateElement("bi", "item", cBI)
            lItem.SetAttribute("name", "AI_1")
            lDoc.DocumentElement.AppendChild(lItem)
            Assert.Equal("AI_2", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "ANALYSIS_ITEM"))
            Assert.Equal("TFI_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "TEXT_FIELD_ITEM"))
            Assert.Equal("DP_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.DPName, "SELECTOR_DATA_PROVIDER"))
            Assert.Equal("ITEM_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName))

            ' The last argument leaves that node out of the check, so an element's own name counts
            ' as unique. AI_1 is also taken as a data provider name because an item carries it.
            Assert.True(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "AI_1", lItem))
            Assert.False(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "AI_1"))
            Assert.False(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.DPName, "AI_1"))
            Assert.True(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.DPName, "DP_1"))
        Finally
            PubSettings.AppSettings.ShortNameProposals = False
        End Try
    End Sub

    <Fact>
    Public Sub CollectionMembersGetUniqueIndicesInOrder()
        ' Unique indices are kept and a duplicate gets the next free index, with members ordered
        ' by index: a keeps 1, b keeps 2, and c, a second 1, becomes 3.
        Dim lNode As XmlElement = BIElement("<bi:param name='LIST'><bi:param name='M' index='2' value='b'/><bi:param name='M' index='1' value='a'/><bi:param name='M' index='1' value='c'/></bi:param>")
        WADsBIXDoc.AlignCollectionMembersByIndex(lNode)
        Dim lOrder As String = ""
        For Each lParam As XmlElement In lNode.ChildNodes
            lOrder &= lParam.GetAttribute("index") & lParam.GetAttribute("value") & " "
        Next
        Assert.Equal("1a 2b 3c ", lOrder)
    End Sub

    <Fact>
    Public Sub ParamsUnknownToTheMetadataAreRemoved()
        Dim lItem As XmlElement = BIElement("<bi:item type='ANALYSIS_ITEM'><bi:param name='CAPTION'/><bi:param name='FOO'/><bi:param name='WIDTH'/><bi:param/></bi:item>")
        ' Of the four params, CAPTION, WIDTH and the one without a name stay; only FOO, unknown to
        ' the metadata for ANALYSIS_ITEM, is removed.
        WADsBIXDoc.RemoveSpuriosBIParamChildNodes(lItem)
        Assert.Equal(3, lItem.ChildNodes.Count)
        Assert.Null(lItem.SelectSingleNode("bi:param[@name='FOO']", cNS))
    End Sub

    <Fact>
    Public Sub LocationsOfNodes()
        Dim lItem As XmlElement = BIElement("<bi:item name='AI_1'><bi:param name='A'/><bi:param name='B'><bi:param name='C' value='1'/><bi:param name='C' value='2'/></bi:param></bi:item>")
        Dim lNode As XmlElement = CType(lItem.SelectSingleNode("bi:param[@name='B']/bi:param[2]", cNS), XmlElement)
        Dim lCopy As XmlElement = CType(lItem.CloneNode(True), XmlElement)
        ' Finds in the copy the node at the same position that lNode has in the original.
        Dim lCorresponding As XmlElement = WADsBIXDoc.getCorrespondingNode(lCopy, lItem, lNode)
        Assert.Same(lCopy.ChildNodes(1).ChildNodes(1), lCorresponding)

        ' Each step gives two positions and an identifying attribute. The element overload uses
        ' @id for the item but @name for params; the navigator overload uses @id throughout.
        Assert.Equal("bi:item[1|1|@id='AI_1']/bi:param[2|2|@name='B']/bi:param[2|2|@name='C']", WADsBIXDoc.WADTagLocation.GetTagLocation(lNode))
        Assert.Equal("bi:item[1|1|@id='AI_1']/bi:param[2|2|@id='B']/bi:param[2|2|@id='C']", WADsBIXDoc.WADTagLocation.GetTagLocation(lNode.CreateNavigator()))
        ' The XPath is relative to the item's parent and selects exactly lNode.
        Assert.Same(lNode, lItem.ParentNode.SelectSingleNode(WADsBIXDoc.getParamXPath(lNode), cNS))

        Dim lCommand As XmlElement = BIElement("<bi:command type='SET_ITEM_PARAMETERS'><bi:cmd_item_parameters><bi:param name='P'/></bi:cmd_item_parameters></bi:command>")
        ' With True, a param inside cmd_item_parameters resolves to the enclosing command.
        Assert.Same(lCommand, WADsBIXDoc.GetBIContextElement(lCommand.SelectSingleNode("*/*"), True))
    End Sub

    <Fact>
    Public Sub XmlContentOfParams()
        ' Every element is given the bi prefix and namespace; input that is already prefixed
        ' yields Nothing.
        Dim lElement As XmlElement = WADsBIXDoc.FakeInsertNSP("<chart a='1'><axis/></chart>", "bi", cBI)
        Assert.Equal("bi:chart", lElement.Name)
        Assert.Equal(cBI, lElement.NamespaceURI)
        Assert.Equal("bi:axis", lElement.FirstChild.Name)
        Assert.Null(WADsBIXDoc.FakeInsertNSP("<bi:chart/>", "bi", cBI))

        Dim lParam As XmlElement = BIElement("<bi:param name='P' value='v'><old/></bi:param>")
        ' The param's children are replaced by the parsed XML, and content that does not parse
        ' leaves them unchanged.
        WADsBIXDoc.setParameterXMLContent(lParam, "<chart><axis/></chart>")
        Assert.Equal("<chart><axis /></chart>", lParam.InnerXml)
        WADsBIXDoc.setParameterXMLContent(lParam, "no xml")
        Assert.Equal("<chart><axis /></chart>", lParam.InnerXml)
    End Sub

    <Fact>
    Public Sub TechnicalNamesOfDataProviders()
        Dim lDP As XmlElement = BIElement("<bi:data_provider><bi:param name='INITIAL_STATE' value='QUERY'><bi:param name='QUERY' value='0Q_SALES'/></bi:param></bi:data_provider>")
        ' The QUERY child's value is the technical name only while INITIAL_STATE is QUERY;
        ' otherwise the default comes back.
        Assert.Equal("0Q_SALES", WADsBIXDoc.GetDPTechName(lDP, "none"))
        lDP.FirstChild.Attributes("value").Value = "OTHER"
        Assert.Equal("none", WADsBIXDoc.GetDPTechName(lDP, "none"))

        Dim lTemplate As XmlElement = BIElement("<bi:template><bi:data_provider name='DP_1'><bi:param name='P'/><bi:item name='AI_1'/></bi:data_provider></bi:template>")
        ' A data_provider wrapping an item is turned inside out: the item moves up and the data
        ' provider, with its params, becomes its child; True reports the change.
        Assert.True(WADsBIXDoc.Simple.AlterDpNodePositionsIfNecessary(lTemplate.SelectSingleNode("*/bi:item", cNS)))
        Assert.EndsWith("><bi:item name=""AI_1""><bi:data_provider name=""DP_1""><bi:param name=""P"" /></bi:data_provider></bi:item></bi:template>", lTemplate.OuterXml)
    End Sub

End Class
