Imports System.Xml
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class MessagesTests

    ''' <summary>
    ''' The source mixes both message forms: two h:msg elements, one with a level and a par child
    ''' and one with neither, and one m:message carrying msgtype; the par text is what fills the
    ''' &amp;1 placeholder.
    ''' </summary>
    Private Const cSource As String = "<messages xmlns:m='http://xml.sap.com/2005/01/bi/wad/metadata/internal1' xmlns:h='http://www.w3.org/1999/xhtml'>" &
        "<h:msg msgclass='ZWAD' msgno='001' level='WARNING' text='old &amp;1' nodeAddress='N2'><par text='P1'/></h:msg>" &
        "<m:message msgtype='E' msgclass='ZWAD' msgno='001' text='Item &amp;1 not found' nodeAddress='N1'><m:par text='CHART_1'/></m:message>" &
        "<h:msg msgclass='ZX' msgno='9' text='plain'/></messages>"

    ''' <summary>
    ''' Joins one attribute of each child of the root, each followed by "|", so a message without
    ''' the attribute adds just "|"; for example, three messages give "N1|N2||".
    ''' </summary>
    Private Shared Function Attributes(ByVal iDoc As BExXMLDoc, ByVal iName As String) As String
        Dim lValues As String = ""
        For Each lMessage As XmlElement In iDoc.DocumentElement.ChildNodes
            lValues &= lMessage.GetAttribute(iName) & "|"
        Next
        Return lValues
    End Function

    <Fact>
    Public Sub MessagesOfBothFormsAreCollected()
        Dim lDoc As BExXMLDoc = Nothing
        ' AddMessages creates the document in the ByRef argument when it is Nothing and returns
        ' how many messages it collected. The m:message comes first, level WARNING maps to msgtype
        ' W, and a missing level gives I.
        Assert.Equal(3, WADsMessages.AddMessages(lDoc, cSource))
        Assert.Equal("messages", lDoc.DocumentElement.LocalName)
        Assert.Equal("E|W|I|", Attributes(lDoc, "msgtype"))
        Assert.Equal("Item &1 not found|old &1|plain|", Attributes(lDoc, "text"))
        Assert.Equal("N1|N2||", Attributes(lDoc, "nodeAddress"))

        ' With a backend connected, the h:msg text is replaced by the text found for its msgclass
        ' and msgno, so both ZWAD 001 messages read alike. Disconnect sits in Finally because the
        ' connection is Shared and must not reach later tests.
        CommunicationFactory.Connect(DataFN("backend.xml"))
        Try
            ' Reset so that AddMessages builds a new document instead of adding to the one filled
            ' above.
            lDoc = Nothing
            WADsMessages.AddMessages(lDoc, cSource)
            Assert.Equal("Item &1 not found|Item &1 not found|plain|", Attributes(lDoc, "text"))
        Finally
            CommunicationFactory.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub CurrentMessagesListWithParametersAndNodeAddress()
        Dim lRaised As Integer = 0
        ' Counts how often the Shared event fires; the handler is removed in Finally so it does
        ' not outlive the test.
        Dim lHandler As WADsMessages.CurrentMessagesChangedEventHandler = Sub() lRaised += 1
        AddHandler WADsMessages.CurrentMessagesChanged, lHandler
        Try
            WADsMessages.SetCurrentMessages(cSource)
        Finally
            RemoveHandler WADsMessages.CurrentMessagesChanged, lHandler
        End Try
        Assert.Equal(1, lRaised)
        Dim lList As IList = WADsMessages.CurrentMessagesAsIList
        Assert.Equal(3, lList.Count)
        Dim lFirst As BExSBMsg = CType(lList(0), BExSBMsg)
        ' The display text has the first par substituted for &1, and State follows msgtype E.
        Assert.Equal("Item CHART_1 not found", lFirst.MsgDisplayText)
        Assert.Equal(BExSBMsg.EnumBEXSBState.error, lFirst.State)
        Assert.Equal("N1", CObj(lFirst).NodeAdress)
        ' Params is read from index 1 here: the single par of the h:msg sits at index 1, and its
        ' level WARNING gives the warning state.
        Assert.Equal("P1", CObj(lList(1)).Params(1))
        Assert.Equal(BExSBMsg.EnumBEXSBState.warning, CType(lList(1), BExSBMsg).State)
    End Sub

    <Fact>
    Public Sub AnIllegalSourceGivesAnEmptyCollection()
        Dim lDoc As BExXMLDoc = Nothing
        ' A source that does not parse yields zero messages, but still a document with an empty
        ' messages root, so lDoc can be used without a Nothing check.
        Assert.Equal(0, WADsMessages.AddMessages(lDoc, "<no xml"))
        Assert.Equal("messages", lDoc.DocumentElement.LocalName)
        Assert.Equal(0, lDoc.DocumentElement.ChildNodes.Count)
        Assert.Equal(0, WADsMessages.AsIList(lDoc).Count)
    End Sub

End Class
