' Reads WAD XML files and turns each bi:text element into plain text looked up through
' BExTextPool, writing the result to a new file or falling back to an untranslated copy. A second
' class handles parameter elements whose text lives either in a bi:text child or in a value
' attribute, with "%NV%" marking that no value is set. A third keeps two process-wide tables:
' image-generating services by prefix and generated bitmaps by key.
Option Strict On
Option Explicit On 

Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.appl
Imports System.IO
Imports System.Xml
Imports com.sap.bi.et.communication
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common

Public Class WADBITEXT
    ''' <summary>
    ''' The search uses the shared namespace manager and looks anywhere in the document. A file that
    ''' cannot be loaded is logged and reported as False, just like a file without bi:text.
    ''' </summary>
    Public Shared Function ExtractBITEXT(ByVal iFullFN As String, Optional ByVal iPathPrefix As String = "") As Boolean
        ' True when the file is XML with at least one bi:text element to translate.
        Dim lXMLDoc As BExXMLDoc = New BExXMLDoc()
        Try
            lXMLDoc.LoadFileFN(iFullFN)
        Catch lex As Exception
            Log.Debug.Exception("Loading file " & iFullFN & " Failed : ", lex)
            Return False
        End Try
        If lXMLDoc.SelectSingleNode("//bi:text", BINamespaceManager.xmlnsmgr) Is Nothing Then
            Log.Push("$ no bi:text in " & iFullFN)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' The whole tree from the document element is rewritten in memory before anything is saved. On
    ''' success it returns True. After any failure the Catch falls through to End Function, so the
    ''' result is False even when the fallback copy succeeds. An exception thrown by the copy itself
    ''' is not caught here.
    ''' </summary>
    Public Shared Function DocumentTextReplace(ByVal iOldFN As String, ByVal iNewFN As String, Optional ByVal iPathPrefix As String = "") As Boolean
        Dim lXMLDoc As BExXMLDoc = New BExXMLDoc()
        Try
            lXMLDoc.LoadFileFN(iOldFN)
            ReplaceTexts(lXMLDoc.DocumentElement)
            lXMLDoc.Save(iNewFN)
            Return True
        Catch lex As Exception
            Log.Debug.Assert(False, "TRANSLATE FAILED! ", "")
            Log.Debug.Exception("Translating file " & iOldFN & " Failed : ", lex)
            If iOldFN <> iNewFN Then
                ' Runs only when loading, translating or saving failed, so the output ends up as
                ' an untranslated copy of the input, over any file already there. When both paths
                ' are the same the input is already in place and nothing is copied.
                File.Copy(iOldFN, iNewFN, True)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Walks the tree recursively: first child, then next sibling. Each sibling adds a nested call,
    ''' so depth grows with sibling count as well as nesting. A matching element is swapped for a
    ''' text node, and the walk resumes at that node's next sibling. So the element's own children
    ''' are never visited and never survive.
    ''' </summary>
    Private Shared Sub ReplaceTexts(ByVal iXMLNode As XmlNode)
        If iXMLNode Is Nothing Then Return

        If iXMLNode.NodeType = XmlNodeType.Element Then
            ' Matching uses the local name and the literal namespace URI, not a prefix. For
            ' example, an element with ABAPREPORTNAME="R" and key="K" and no type is looked up as
            ' BWMessage("R", "K", innerText). If either key is empty, the element's inner text is
            ' written unchanged.
            If iXMLNode.LocalName = "text" And iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp" Then
                Dim lText As String = iXMLNode.InnerText
                Dim ltextKey1 As String = getTextKey1ReportNameMsgClass(CType(iXMLNode, XmlElement))
                If ltextKey1 <> String.Empty Then
                    Dim ltextKey2 As String = getTextKey2ReportKeyMsgNo(CType(iXMLNode, XmlElement))
                    If ltextKey2 <> String.Empty Then
                        ' The three cases cover every EnumTXTType value, so each element with both
                        ' keys gets exactly one lookup.
                        Select Case GetTXTType(CType(iXMLNode, XmlElement))
                            Case EnumTXTType.REPORT
                                lText = BExTextPool.BWMessage(ltextKey1, ltextKey2, lText)
                            Case EnumTXTType.MESSAGELONG
                                lText = BExTextPool.BWMessageLongText(ltextKey1, ltextKey2, lText, Nothing)
                            Case EnumTXTType.MESSAGESHORT
                                lText = BExTextPool.BWMessage(ltextKey1, ltextKey2, lText, False, Nothing)
                        End Select
                    End If
                End If

                'replace node with text node, then go on with its following siblings
                ReplaceTexts(BExXMLShared.replaceWithTextNode(iXMLNode, lText).NextSibling)
            Else
                ' A non-matching element is not replaced, so its children are searched and then
                ' its siblings.
                ReplaceTexts(iXMLNode.FirstChild)
                ReplaceTexts(iXMLNode.NextSibling)
            End If
        Else
            ReplaceTexts(iXMLNode.FirstChild)
            ReplaceTexts(iXMLNode.NextSibling)
        End If

    End Sub


#Region "common Texts"

    Public Enum EnumTXTType
        MESSAGELONG
        MESSAGESHORT
        REPORT
    End Enum

    ''' <summary>
    ''' The checks run in order and attribute names are case-sensitive. type="MESSAGELONG" gives
    ''' MESSAGELONG. type="MESSAGE" or any msgclass attribute gives MESSAGESHORT. Anything else,
    ''' including an element carrying only MSGCLASS, gives REPORT.
    ''' </summary>
    Private Shared Function GetTXTType(ByVal iEL As XmlElement) As EnumTXTType
        If iEL.HasAttribute("type") AndAlso iEL.GetAttribute("type") = "MESSAGELONG" Then
            Return EnumTXTType.MESSAGELONG
        ElseIf iEL.HasAttribute("type") AndAlso iEL.GetAttribute("type") = "MESSAGE" Then
            Return EnumTXTType.MESSAGESHORT
        ElseIf iEL.HasAttribute("msgclass") Then
            Return EnumTXTType.MESSAGESHORT
        Else
            Return EnumTXTType.REPORT
        End If
    End Function

    ''' <summary>
    ''' Returns the first non-empty value of ABAPREPORTNAME, REPORTNAME, MSGCLASS. An empty result
    ''' makes ReplaceTexts skip the lookup.
    ''' </summary>
    Private Shared Function getTextKey1ReportNameMsgClass(ByVal iEL As XmlElement) As String
        If iEL.HasAttribute("ABAPREPORTNAME") AndAlso iEL.GetAttribute("ABAPREPORTNAME") <> String.Empty Then
            Return iEL.GetAttribute("ABAPREPORTNAME")
        ElseIf iEL.HasAttribute("REPORTNAME") AndAlso iEL.GetAttribute("REPORTNAME") <> String.Empty Then
            Return iEL.GetAttribute("REPORTNAME")
        ElseIf iEL.HasAttribute("MSGCLASS") AndAlso iEL.GetAttribute("MSGCLASS") <> String.Empty Then
            Return iEL.GetAttribute("MSGCLASS")
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' The first non-empty attribute in this fixed order wins, with the lowercase names tried
    ''' before the uppercase ones. For example, key="" and KEY="5" yields "5", while key="1" and
    ''' KEY="5" yields "1".
    ''' </summary>
    Private Shared Function getTextKey2ReportKeyMsgNo(ByVal iEL As XmlElement) As String

        If iEL.HasAttribute("key") AndAlso iEL.GetAttribute("key") <> String.Empty Then
            Return iEL.GetAttribute("key")
        ElseIf iEL.HasAttribute("msgid") AndAlso iEL.GetAttribute("msgid") <> String.Empty Then
            Return iEL.GetAttribute("msgid")
        ElseIf iEL.HasAttribute("msgno") AndAlso iEL.GetAttribute("msgno") <> String.Empty Then
            Return iEL.GetAttribute("msgno")
        ElseIf iEL.HasAttribute("KEY") AndAlso iEL.GetAttribute("KEY") <> String.Empty Then
            Return iEL.GetAttribute("KEY")
        ElseIf iEL.HasAttribute("MSGID") AndAlso iEL.GetAttribute("MSGID") <> String.Empty Then
            Return iEL.GetAttribute("MSGID")
        ElseIf iEL.HasAttribute("REPORTKEY") AndAlso iEL.GetAttribute("REPORTKEY") <> String.Empty Then
            Return iEL.GetAttribute("REPORTKEY")
        Else
            Return String.Empty
        End If
    End Function

#End Region

End Class

Public Class WADBiTextNodes

    ''' <summary>
    ''' Returns True whenever it wrote to the node, and False only when the node already shows the
    ''' same text. In normal mode getDisplayText gives Nothing for a node holding bi:text. VB
    ''' compares that as an empty string, so any non-empty input is written.
    ''' </summary>
    Public Function setCanonicText(ByVal iParamNode As XmlElement, ByVal iCanonicOrDirectString As String) As Boolean

        If iCanonicOrDirectString = "%NV%" Then
            BExXMLShared.removeAllChildren(iParamNode)  'biText
            iParamNode.SetAttribute("value", "%NV%")  'value
            Return True

        ElseIf isEmpty(iParamNode) Then
            'value is not set
            implSetCanonicText(iParamNode, iCanonicOrDirectString)
            Return True

        ElseIf PubSettings.AppSettings.BoolTechNameMode Then
            'no conversion to display text allowed in (technical name mode --> value attribute exists)
            implSetCanonicText(iParamNode, iCanonicOrDirectString)
            Return True

        ElseIf getDisplayText(iParamNode) <> iCanonicOrDirectString Then
            'the current biText/param String is different from intended String, store keyStrings otherwise

            implSetCanonicText(iParamNode, iCanonicOrDirectString)
            Return True

        Else
            'no change
            Return False

        End If

    End Function

    ''' <summary>
    ''' A node with no value attribute counts as empty even if it has a bi:text child. Any other
    ''' value reaches End Function and yields the default False.
    ''' </summary>
    Private Shared Function isEmpty(ByVal iparamnode As XmlElement) As Boolean

        If Not iparamnode.HasAttribute("value") OrElse _
            iparamnode.GetAttribute("value") = "%NV%" Then
            Return True
        End If

    End Function

    Private Shared Sub implSetCanonicText(ByVal iParamNode As XmlElement, ByVal iString As String)
        ' A canonic string becomes the bi:text child; any other text becomes the value.
        If isCanonicString(iString) AndAlso toBiTextNode(iParamNode, iString) Then
            Return
        End If
        ' Reached when the string is not canonic, or when toBiTextNode produced no bi:text.
        ' Removing the children here also discards the text node that toBiTextNode appended. The
        ' early Return above leaves any existing value attribute as it is.
        BExXMLShared.removeAllChildren(iParamNode)
        iParamNode.SetAttribute("value", iString)
    End Sub

    ''' <summary>
    ''' In technical-name mode this gives the canonic form. Otherwise it gives the value attribute
    ''' only for a parameter node without bi:text. Every other case falls through and returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function getDisplayText(ByVal pParentNode As XmlNode) As String

        If PubSettings.AppSettings.BoolTechNameMode Then
            Return toCanonicText(pParentNode)
        ElseIf WADsBIXDoc.isParamNode(pParentNode) AndAlso Not hasBiText(pParentNode) Then
            Return CType(pParentNode, XmlElement).GetAttribute("value")
        End If

    End Function

    ''' <summary>
    ''' A direct bi:text child takes precedence and is converted by WADsBIText. Otherwise the value
    ''' attribute is returned, which is an empty string when absent. The cast throws for a node that
    ''' is not an element.
    ''' </summary>
    Public Shared Function toCanonicText(ByVal iParamNode As XmlNode) As String
        If Not WADsBIXDoc.isParamNode(iParamNode) Then Log.Debug.Assert(False, "Not Implemented !", "")
        Dim lBiText As XmlNode = iParamNode.SelectSingleNode("bi:text", BINamespaceManager.xmlnsmgr)
        If lBiText IsNot Nothing Then
            Return WADsBIText.biTextNodeToString(CType(lBiText, XmlElement), True)
        End If
        Return CType(iParamNode, XmlElement).GetAttribute("value")
    End Function

    ''' <summary>
    ''' The Boolean result tells implSetCanonicText whether a bi:text child was actually produced,
    ''' so it can fall back to the value attribute.
    ''' </summary>
    Public Shared Function toBiTextNode(ByVal iParamNode As XmlElement, ByVal iString As String) As Boolean
        If Not WADsBIXDoc.isParamNode(iParamNode) Then Log.Debug.Assert(False, "Not Implemented !", "")
        ' The string becomes the only child, a text node that WADsBIText turns into bi:text.
        BExXMLShared.removeAllChildren(iParamNode)
        WADsBIText.textNodeToBIText(CType(iParamNode.AppendChild(iParamNode.OwnerDocument.CreateTextNode(iString)), XmlText))
        Return hasBiText(iParamNode)
    End Function

    ''' <summary>
    ''' These are case-sensitive substring tests, not parsing. "program=X key=Y" is canonic,
    ''' "program=X" alone is not, and anything containing "localkey" or "bextextkey" is.
    ''' </summary>
    Public Shared Function isCanonicString(ByVal iString As String) As Boolean
        If (iString.IndexOf("program") >= 0 And iString.IndexOf("key") >= 0) OrElse _
        iString.IndexOf("localkey") >= 0 OrElse _
        (iString.IndexOf("msgclass") >= 0 And iString.IndexOf("msgno") >= 0) OrElse _
        iString.IndexOf("bextextkey") >= 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only direct children are checked, because the XPath is relative without a descendant step.
    ''' </summary>
    Public Shared Function hasBiText(ByVal iNode As XmlNode) As Boolean
        Return iNode.SelectSingleNode("bi:text", BINamespaceManager.xmlnsmgr) IsNot Nothing
    End Function

    ''' <summary>
    ''' True only for a parameter node whose name resolves in WADcMetadata to an entry of ParamType
    ''' "TEXT". An unknown name gives False.
    ''' </summary>
    Public Shared Function isBiTextCapableNode(ByVal iNode As XmlNode) As Boolean
        If Not WADsBIXDoc.isParamNode(iNode) Then Return False
        Dim lPEntry As WADcMetadata.ParamEntry = WADcMetadata.getParameter(CType(iNode, XmlElement).GetAttribute("name"))
        If lPEntry Is Nothing Then
            Return False
        ElseIf lPEntry.ParamType = "TEXT" Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Both tables are Shared, so every caller in the process sees the same services and images. Keys
''' from GenerateKey are GUID strings, which keep stored images from colliding.
''' </summary>
Public Class WADDynamicImageCache

    ''' <summary>
    ''' Implementations render a bitmap for a key at the requested size, and may use the given
    ''' element.
    ''' </summary>
    Public Interface IGenerateDynamicImage
        Function generateDynamicImage(ByVal iKey As String, ByVal iSize As Drawing.Size, ByVal iEL As Xml.XmlElement) As Drawing.Bitmap
    End Interface

    Private Shared sHashStore As New Hashtable 'Maintains mapping of Key and Bitmap
    Private Shared sServices As New Hashtable

    ''' <summary>
    ''' Hashtable.Add throws on a duplicate prefix. That is caught and logged, so the first
    ''' registered service stays in place.
    ''' </summary>
    Public Shared Sub RegisterService(ByVal iServicePrefix As String, ByVal iService As IGenerateDynamicImage)
        Try
            sServices.Add(iServicePrefix, iService)
        Catch ex As Exception
            'already registered
            Log.Debug.Exception("Duplicate Image SErvice" + iServicePrefix, ex)
        End Try
    End Sub


    Friend Shared Function HasImage(ByVal iKey As String) As Boolean
        Return sHashStore.ContainsKey(iKey)
    End Function

    ''' <summary>
    ''' An empty or unknown key yields Nothing. Otherwise the stored Bitmap object itself is
    ''' returned and shared by all callers.
    ''' </summary>
    Friend Shared Function RetrieveImage(ByVal iKey As String) As Drawing.Bitmap
        If iKey = String.Empty OrElse Not sHashStore.ContainsKey(iKey) Then
            Return Nothing
        Else
            Return CType(sHashStore(iKey), Drawing.Bitmap)
        End If
    End Function


    Public Shared Function GenerateKey() As String
        Return BExGUID.GetGuid25
    End Function


    ''' <summary>
    ''' Hashtable.Add throws ArgumentException for a key already stored. A fresh key from
    ''' GenerateKey, or a HasImage check first, avoids that.
    ''' </summary>
    Public Shared Sub StoreImage(ByVal iKey As String, ByVal iBitmap As Drawing.Bitmap)
        sHashStore.Add(iKey, iBitmap)
    End Sub
End Class
