' Turns BI message XML into objects and back, and keeps a shared set of current messages.
' AddMessages parses a message string and converts each m:message and h:msg element through
' XMLMsg.CreateMsg. AddMessage then appends the resulting bi:message element to a target document
' under a bi:messages root. XMLMsg carries one message's type, class, number, text and up to four
' parameters, and builds its bi:message element lazily. SetCurrentMessages stores such a document
' in shared state and raises CurrentMessagesChanged, while CurrentMessagesAsIList and AsIList read
' bi:message elements back as MessagePreExecution objects derived from BExSBMsg.
Option Strict On
Option Explicit On

Imports System.Xml

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.BExTextPool
Imports com.sap.bi.et.common.BExTextServices


Public Class WADsMessages

    ''' <summary>
    ''' Message read from a bi:message element of the message collection; msgtype decides the
    ''' state and the parameters come from its bi:par children.
    ''' </summary>
    Private Class MessagePreExecution
        Inherits com.sap.bi.et.common.BExSB.BExSBMsg

        ''' <summary>
        ''' Konstruktor bei Erstellung aus Strukturdatei (Struktur) <bi:message msgclass ... >
        ''' </summary>
        Public Sub New(ByVal iNode As XmlElement)
            ' The base starts as NIO with empty text; every field below is then filled from the
            ' element's attributes.
            MyBase.New(com.sap.bi.et.common.BExSB.BExSBMsg.EnumBEXSBState.NIO, "")
            MsgClass = iNode.GetAttribute("msgclass")
            MsgNo = iNode.GetAttribute("msgno")
            Select Case iNode.GetAttribute("msgtype")
                Case "ERROR", "E"
                    Me.fState = com.sap.bi.et.common.BExSB.BExSBMsg.EnumBEXSBState.error
                Case "ABEND", "A"
                    Me.fState = com.sap.bi.et.common.BExSB.BExSBMsg.EnumBEXSBState.ABEND
                Case "WARNING", "W"
                    Me.fState = com.sap.bi.et.common.BExSB.BExSBMsg.EnumBEXSBState.warning
                Case "SUCCESS", "S"
                    Me.fState = com.sap.bi.et.common.BExSB.BExSBMsg.EnumBEXSBState.IO
                Case Else
                    Me.fState = com.sap.bi.et.common.BExSB.BExSBMsg.EnumBEXSBState.NIO
            End Select
            Longtext = iNode.GetAttribute("longtext")
            Me.fRawMsgText = iNode.GetAttribute("text")
            Me.NodeAdress = iNode.GetAttribute("nodeAddress")

            Dim ParameterTextAsArrayList As New ArrayList
            Dim ParameterAdressAsArraylist As New ArrayList
            Dim ParameterNode As XmlElement
            ' The nr attribute is used as the index itself, not shifted by one, and missing
            ' positions stay Nothing: par elements with nr 1 and 3 give Params {Nothing, a,
            ' Nothing, c}, and NodeAdresses gets the same layout.
            For Each ParameterNode In iNode.SelectNodes("./bi:par", wadconst.BINamespaceManager.xmlnsmgr)
                Log.Debug.Assert(Not ParameterNode.HasAttribute("value"), "No information provided")
                Log.Debug.Assert(ParameterNode.HasAttribute("nr"), "No information provided")
                Dim iNr As Integer = BExTextServices.ParseIntSafe(ParameterNode.GetAttribute("nr"), -1)
                AssureArrayListSize(ParameterTextAsArrayList, iNr)
                ParameterTextAsArrayList(iNr) = ParameterNode.GetAttribute("text")
                AssureArrayListSize(ParameterAdressAsArraylist, iNr)
                ParameterAdressAsArraylist(iNr) = ParameterNode.GetAttribute("nodeAddress")
            Next

            Me.NodeAdresses = CType(ParameterAdressAsArraylist.ToArray(GetType(String)), String())
            Me.Params = CType(ParameterTextAsArrayList.ToArray(GetType(String)), String())

            ' Only with a live connection is the text replaced by what BWMessage returns for this
            ' class, number, current text and parameters; offline the stored text attribute is
            ' used.
            If CommunicationFactory.Connected Then
                Me.fRawMsgText = BWMessage(MsgClass, MsgNo, Me.fRawMsgText, False, Params)
            End If
        End Sub

        Private Shared Sub AssureArrayListSize(ByVal iArray As ArrayList, ByVal iNr As Integer)
            ' Pads with Nothing until index iNr exists: an empty list and iNr 2 get three entries,
            ' indices 0 to 2.
            Do While iArray.Count <= iNr
                iArray.Add(Nothing)
            Loop
        End Sub

        Public Overrides ReadOnly Property MsgDisplayText() As String
            Get
                ' Worked out again on each read from the stored text and Params, so it follows any
                ' change to either.
                MsgDisplayText = ReplaceParametersAsInMessages(Me.fRawMsgText, Me.Params)
            End Get
        End Property

        Public ArgB As String
        Public Longtext As String

        ''' <summary>
        ''' Knoten, dem die Meldung zugeordnet ist; hat Priorität gegenüber IOBName
        ''' </summary>
        Public NodeAdress As String

        ''' <summary>
        ''' Parameter der Meldung; zugeordnete Adresse
        ''' </summary>
        Public NodeAdresses() As String

        ''' <summary>
        ''' Parameter der Meldung; Wert
        ''' </summary>
        Public Params() As String

    End Class

    Public Shared Event CurrentMessagesChanged()
    ''' <summary>
    ''' Shared by every caller; replaced as a whole by SetCurrentMessages and read by
    ''' CurrentMessagesAsIList.
    ''' </summary>
    Private Shared sCurrentMessages As BExXMLDoc

    Public Shared Sub SetCurrentMessages(ByVal iStr As String)
        Dim BExXml As New BExXMLDoc
        ' The string goes through AddMessages into a new document, so empty or unparsable input
        ' still yields an empty bi:messages root, and the event still fires.
        AddMessages(BExXml, iStr)
        SetCurrentMessages(BExXml)
    End Sub


    Public Shared Sub SetCurrentMessages(ByVal iTgtDoc As BExXMLDoc)
        sCurrentMessages = iTgtDoc
        ' Raised on every call, even when the same document is set again.
        RaiseEvent CurrentMessagesChanged()
    End Sub

    Public Shared ReadOnly Property CurrentMessagesAsIList() As IList
        Get
            ' New MessagePreExecution objects are built on each read, one per child of the root,
            ' and the result is an array; with no messages set it is empty.
            Dim currentmessagelist As New ArrayList
            If sCurrentMessages IsNot Nothing Then
                Dim onemessagenode As XmlElement
                For Each onemessagenode In sCurrentMessages.DocumentElement.ChildNodes
                    currentmessagelist.Add(New MessagePreExecution(onemessagenode))
                Next
            End If
            Return currentmessagelist.ToArray
        End Get
    End Property

    ''' <summary>
    ''' One message in either input format, normalised so ToNode can write it as a bi:message
    ''' element; Params has six slots but only indices 0 to 3 are read or written, and ParamAdresses
    ''' is filled only from the msg format.
    ''' </summary>
    Public Class XMLMsg

        Private msgtype As String
        Private msgclass As String
        Private msgno As String
        Private rawtext As String

        Private hasLongText As Boolean = False

        Private msgnodeAddress As String

        Private Params(5) As String
        Private ParamAdresses(5) As String

        Private mDoc As XmlElement

        ''' <summary>
        ''' Used only by CreateMsg, which sets text, address and parameters itself.
        ''' </summary>
        Private Sub New(ByVal iMsgType As String, ByVal iMsgClass As String, ByVal iMsgNo As String)
            msgtype = iMsgType
            msgclass = iMsgClass
            msgno = iMsgNo
        End Sub

        Public Sub New( _
                ByVal iMsgType As String, _
                ByVal iMsgClass As String, _
                ByVal iMsgNo As String, _
                ByVal ParamArray Args() As String)
            msgtype = iMsgType
            msgclass = iMsgClass
            msgno = iMsgNo
            ' Copies at most four arguments and drops any extra ones; with no arguments Math.Min
            ' gives -1, so the loop body never runs.
            For i As Integer = 0 To Math.Min(3, Args.Length - 1)
                Params(i) = Args(i)
            Next
        End Sub

        Friend Sub RetrieveText()
            ' Without both class and number the stored text is kept. Otherwise BWMessageRaw is
            ' called with the current text and a local flag, and the flag's value afterwards
            ' becomes hasLongText. This must run before Node is first read, because Node caches
            ' the element built from rawtext.
            If msgclass <> String.Empty _
            AndAlso msgno <> String.Empty Then
                Dim hasLongText As Boolean = False
                rawtext = BWMessageRaw(msgclass, msgno, rawtext, hasLongText)
                Me.hasLongText = hasLongText
            End If
        End Sub


        Friend Shared Function CreateMsg(ByVal iNode As XmlElement, Optional ByVal iDefaultTagLocation As String = Nothing) As XMLMsg
            Dim msgtype, msgclass, msgno, rawtext As String
            ' The metadata-internal message format is recognised by name and namespace, while msg
            ' elements are accepted in any namespace; any other element falls through, so the
            ' function yields Nothing.
            If iNode.LocalName = "message" And iNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/metadata/internal1" Then
                msgtype = iNode.GetAttribute("msgtype")
                msgclass = iNode.GetAttribute("msgclass")
                msgno = iNode.GetAttribute("msgno")
                Dim returnvalue As New XMLMsg(msgtype, msgclass, msgno)
                returnvalue.rawtext = iNode.GetAttribute("text")
                returnvalue.msgnodeAddress = iNode.GetAttribute("nodeAddress")
                ' An empty nodeAddress falls back to the caller's default location, which may
                ' itself be Nothing.
                If returnvalue.msgnodeAddress = String.Empty Then returnvalue.msgnodeAddress = iDefaultTagLocation
                Dim iParamNode As XmlElement
                Dim paramCounter As Integer = 0
                For Each iParamNode In iNode.ChildNodes
                    Log.Debug.Assert(iParamNode.LocalName = "par", "No information provided")
                    If iParamNode.LocalName = "par" Then
                        paramCounter += 1
                        ' nr "1" to "4" maps to index 0 to 3; any other nr falls back to the
                        ' running position, so a third par with an unknown nr goes to
                        ' Params(2).
                        Select Case iParamNode.GetAttribute("nr")
                            Case "1"
                                returnvalue.Params(0) = iParamNode.GetAttribute("text")
                            Case "2"
                                returnvalue.Params(1) = iParamNode.GetAttribute("text")
                            Case "3"
                                returnvalue.Params(2) = iParamNode.GetAttribute("text")
                            Case "4"
                                returnvalue.Params(3) = iParamNode.GetAttribute("text")
                            Case Else
                                Log.Debug.Fail("strange Parameter index " + iNode.OuterXml)
                                If paramCounter < 5 Then returnvalue.Params(paramCounter - 1) = iParamNode.GetAttribute("text")
                        End Select
                    End If
                Next
                Return returnvalue
            End If
            If iNode.LocalName = "msg" Then
                msgclass = iNode.GetAttribute("msgclass")
                msgno = iNode.GetAttribute("msgno")
                rawtext = iNode.GetAttribute("text")
                ' Level text maps to one-letter types; a missing or unknown level becomes I.
                Select Case iNode.GetAttribute("level")
                    Case "ERROR"
                        msgtype = "E"
                    Case "ABEND"
                        msgtype = "A"
                    Case "WARNING"
                        msgtype = "W"
                    Case Else
                        msgtype = "I"
                End Select
                Dim returnvalue As New XMLMsg(msgtype, msgclass, msgno)
                returnvalue.msgnodeAddress = iNode.GetAttribute("nodeAddress")
                returnvalue.rawtext = rawtext
                Dim iParamNode As XmlElement
                Dim paramCounter As Integer = 0
                ' The unprefixed XPath matches only par children in no namespace; only the first
                ' four are stored, while the counter keeps running past them.
                For Each iParamNode In iNode.SelectNodes("./par")
                    If paramCounter < 4 Then
                        returnvalue.Params(paramCounter) = iParamNode.GetAttribute("text")
                        returnvalue.ParamAdresses(paramCounter) = iParamNode.GetAttribute("nodeAddress")
                    End If
                    paramCounter += 1
                Next
                ' Unlike the message branch, this branch looks up the text here; AddMessage calls
                ' RetrieveText again anyway.
                returnvalue.RetrieveText()
                Return returnvalue
            End If
        End Function

        Public Overrides Function ToString() As String
            ' Serialises the cached element from Node, so it shows the fields as they were when
            ' Node was first read.
            ToString = Me.Node.OuterXml
        End Function

        Private Function ToNode() As XmlElement
            ' Builds a standalone element in its own document; a caller that needs it elsewhere
            ' must import it, as AddMessage does.
            Dim returnvalue As New BExXMLDoc
            returnvalue.LoadXml("<bi:message xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" />")
            returnvalue.DocumentElement.SetAttribute("msgno", msgno)
            returnvalue.DocumentElement.SetAttribute("msgclass", msgclass)
            returnvalue.DocumentElement.SetAttribute("msgtype", msgtype)
            returnvalue.DocumentElement.SetAttribute("text", rawtext)
            ' nodeAddress is written only when set, while the other attributes are always written,
            ' even if empty.
            If msgnodeAddress <> String.Empty Then returnvalue.DocumentElement.SetAttribute("nodeAddress", msgnodeAddress)
            Dim counter As Integer = 0
            Do
                ' Only non-empty parameters among indices 0 to 3 are written, each with nr one
                ' above its index, so Params(2) = x becomes par nr 3 and gaps in the numbering
                ' survive.
                If Params(counter) <> String.Empty Then
                    Dim iParamNode As XmlElement = returnvalue.CreateElement("bi", "par", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    iParamNode.SetAttribute("nr", (counter + 1).ToString)
                    iParamNode.SetAttribute("text", Params(counter))
                    If ParamAdresses.Length > counter And ParamAdresses(counter) <> String.Empty Then
                        iParamNode.SetAttribute("nodeAddress", ParamAdresses(counter))
                    End If
                    returnvalue.DocumentElement.AppendChild(iParamNode)
                End If
                counter += 1
            Loop While counter < 4

            Return returnvalue.DocumentElement
        End Function

        Public ReadOnly Property Node() As XmlElement
            Get
                ' Built once and kept; later changes to the fields, such as by RetrieveText, do
                ' not reach an element that is already built.
                If mDoc Is Nothing Then
                    mDoc = ToNode()
                End If
                Return mDoc
            End Get
        End Property
    End Class


    Public Shared Function AddMessage(ByRef iTgtDoc As BExXMLDoc, ByVal iMsg As XMLMsg) As Integer

        ' The target is created or given a root first; the node is imported because it belongs to
        ' the document ToNode made, and the result is always 1.
        AssureTgtDocExists(iTgtDoc)

        iMsg.RetrieveText()
        Dim toadd As XmlElement = CType(iTgtDoc.ImportNode(iMsg.Node, True), XmlElement)
        iTgtDoc.DocumentElement.AppendChild(toadd)
        Return 1
    End Function

    Private Shared Sub AssureTgtDocExists(ByRef iTgtDoc As BExXMLDoc)
        ' ByRef lets a caller's Nothing variable receive the new document; a document with no
        ' content gets an empty bi:messages root with the standard namespace declarations.
        If iTgtDoc Is Nothing Then
            iTgtDoc = New BExXMLDoc
        End If
        If iTgtDoc.OuterXml = "" Then
            iTgtDoc.LoadXml("<bi:messages " + wadconst.BINamespaceManager.standardnmsdeclaration + "/>")
        End If
    End Sub

    ''' <summary>
    ''' akzeptere sowohl 2005 als auch 2015
    ''' </summary>
    ''' <param name="iSrc">message collection</param>
    ''' <returns>counter (bei fehler 0)</returns>
    Public Shared Function AddMessages(ByRef iTgtDoc As BExXMLDoc, ByVal iSrc As String, Optional ByVal iDefaultTagLocation As String = Nothing) As Integer
        AssureTgtDocExists(iTgtDoc)
        ' The target is prepared before the early exits, so an empty or unparsable source still
        ' leaves the caller with a rooted document; both cases return 0.
        If iSrc = String.Empty Then
            Return 0
        End If
        Dim msgdoc As New BExXMLDoc
        Try
            WADsBIXDoc.LoadXMLForcingNamespaces(msgdoc, iSrc, Nothing)
        Catch ex As Exception
            Log.Debug.Fail("Illegal Message Format " & iSrc & "Ex:" & ex.Message)
            Log.Debug.Exception("Illegal Message Format " & iSrc, ex)
            Return 0
        End Try

        Dim counter As Integer = 0

        ' All m:message elements anywhere in the source are appended first, then all h:msg
        ' elements; the prefixes come from the shared namespace manager, and the count rises by
        ' one per appended element.
        Dim messagenodes As XmlNodeList = msgdoc.SelectNodes("//m:message", wadconst.BINamespaceManager.xmlnsmgr)
        Dim iMsgNode As XmlElement
        For Each iMsgNode In messagenodes
            Dim ciMsg As XMLMsg = XMLMsg.CreateMsg(iMsgNode, iDefaultTagLocation)
            AddMessage(iTgtDoc, ciMsg)
            counter += 1
        Next

        Dim oldMessageNodes As XmlNodeList = msgdoc.SelectNodes("//h:msg", wadconst.BINamespaceManager.xmlnsmgr)
        For Each iMsgNode In oldMessageNodes
            Dim ciMsg As XMLMsg = XMLMsg.CreateMsg(iMsgNode, iDefaultTagLocation)
            AddMessage(iTgtDoc, ciMsg)
            counter += 1
        Next

        AddMessages = counter
    End Function

    ''' <summary>
    ''' Konvertiert XML-Dokument mit bi:message-Knoten in IList
    ''' </summary>
    Public Shared Function AsIList(ByVal iMsgDoc As BExXMLServices.BExXMLDoc) As IList
        ' Matches bi:message at any depth, unlike CurrentMessagesAsIList, which takes only the
        ' root's children; the ArrayList itself is returned, empty when nothing matches.
        Dim iMsgNodes As XmlNodeList = iMsgDoc.SelectNodes("//bi:message", wadconst.BINamespaceManager.xmlnsmgr)
        Dim i1MsgNode As XmlElement
        Dim oMsg As New ArrayList
        For Each i1MsgNode In iMsgNodes
            oMsg.Add(New MessagePreExecution(i1MsgNode))
        Next
        Return oMsg
    End Function

End Class
