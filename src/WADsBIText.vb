' Converts between two forms of the same label inside an XML document: bi:text elements in the WAD
' bisp namespace, and inline "[bi:text;name=value;...text]" markers in plain text nodes.
' biTextNodesToString walks a subtree and swaps each bi:text element for a text node holding its
' marker string. textNodesToBiText walks the other way: it splits each text node around its
' markers and puts rebuilt elements in their place. The shared regex sTextMap and the bracket
' escaping have to agree for a string written by one direction to parse in the other.
Imports System.Xml
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.appl
Imports System.Text.RegularExpressions

Public Class WADsBIText
    ''' <summary>
    ''' VB does not process backslash escapes, so this is the literal six-character sequence that
    ''' stands in for "]" inside marker text.
    ''' </summary>
    Private Const cBracketUC As String = "\u002C"
    ''' <summary>
    ''' Group 1/2 is the required first attribute name and value, group 4/5 an optional second pair,
    ''' and group 6 the text up to the first "]".
    ''' </summary>
    Private Shared sTextMap As New Regex("\[bi:text;([^=]+)=([a-z0-9A-Z_]+);(([^=\]]+)=([a-z0-9A-Z_]+);)?([^\]]*)]")

    Public Shared Function hasBWText(ByVal iNode As System.Xml.XmlElement) As Boolean

    End Function

    ''' <summary>
    ''' Matches on local name and namespace URI only, so any prefix bound to that namespace counts.
    ''' </summary>
    Private Shared Function isBiTextNode(ByVal iXMLNode As XmlNode) As Boolean
        If iXMLNode.NodeType <> XmlNodeType.Element Then
            Return False
        End If

        Return iXMLNode.LocalName = "text" _
                AndAlso iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp"
    End Function
    ''' <summary>
    ''' Depth-first over the node, its following siblings and their descendants, returning how many
    ''' bi:text elements were replaced; a Nothing node ends a branch with 0.
    ''' </summary>
    Public Shared Function biTextNodesToString(ByVal iXMLNode As XmlNode, Optional ByVal iTechMode As Boolean = False) As Integer
        If iXMLNode Is Nothing Then
            Return 0
        End If
        ' Sibling and child are read before the node may be replaced, so the walk keeps going from
        ' the original neighbours.
        Dim NextSibling As XmlNode = iXMLNode.NextSibling
        Dim FirstChild As XmlNode = iXMLNode.FirstChild
        Dim lNumNodes As Integer = 0
        If iXMLNode.NodeType = XmlNodeType.Element AndAlso isBiTextNode(iXMLNode) Then
            biTextNodeToTextNode(iXMLNode, iTechMode)
            lNumNodes += 1
        End If
        lNumNodes += biTextNodesToString(NextSibling, iTechMode)
        lNumNodes += biTextNodesToString(FirstChild, iTechMode)
        Return lNumNodes
    End Function

    ''' <summary>
    ''' Returns the number of text nodes visited, including those that held no marker and were left
    ''' as they were.
    ''' </summary>
    Public Shared Function textNodesToBiText(ByVal iXMLNode As XmlNode) As Integer
        If iXMLNode Is Nothing Then
            Return 0
        End If
        Dim NextSibling As XmlNode = iXMLNode.NextSibling
        Dim FirstChild As XmlNode = iXMLNode.FirstChild
        Dim lNumNodes As Integer = 0
        If iXMLNode.NodeType = XmlNodeType.Text Then
            textNodeToBIText(iXMLNode)
            lNumNodes += 1
        End If
        lNumNodes += textNodesToBiText(NextSibling)
        lNumNodes += textNodesToBiText(FirstChild)
        Return lNumNodes
    End Function

    Public Shared Function replaceBWTextString(ByVal iNode As System.Xml.XmlNode, ByVal iRecurse As Boolean, ByVal cHashMap As System.Collections.Hashtable) As Boolean

    End Function
    Public Shared Function biTextNodeToString(ByVal ibiTextNode As XmlElement, ByVal iTechMode As Boolean) As String
        Dim textValue As String = escapeBracket(ibiTextNode.InnerText)
        Dim newValue As String = "[bi:text;"
        Dim item As XmlAttribute
        For Each item In ibiTextNode.Attributes
            newValue &= item.Name & "=" & item.Value & ";"
        Next
        newValue &= textValue & "]"
        Return newValue
    End Function
    ''' <summary>
    ''' Only the first match in the string is used; Nothing comes back when there is none.
    ''' </summary>
    Private Shared Function texttoBINode(ByVal iString As String, ByVal iAnyNode As XmlNode) As XmlElement
        Dim match As Match = sTextMap.Match(iString)
        If match Is Nothing Or Not match.Success Then
            Return Nothing
        End If
        Dim groups As GroupCollection = match.Groups
        Dim uid As String = groups(1).Value
        Dim uidValue As String = groups(2).Value
        Dim text As String = groups(4).Value
        Dim textValue As String = groups(5).Value
        Dim textContent As String = groups(6).Value
        textContent = unEscapeBracket(textContent)
        ' The element is created through the owner document but not inserted; the caller places
        ' it.
        Dim oNode As XmlElement = iAnyNode.OwnerDocument.CreateElement("bi", "text", "http://xml.sap.com/2005/01/bi/wad/bisp")
        oNode.SetAttribute(uid, uidValue)
        If text <> String.Empty Then
            oNode.SetAttribute(text, textValue)
        End If
        If textContent <> String.Empty Then
            oNode.InnerText = textContent
        End If
        Return oNode
    End Function
    ''' <summary>
    ''' Example: "ab[bi:text;id=X;t]cd" yields {"ab", element, "cd"}, keeping the original order.
    ''' </summary>
    Private Shared Function texttoObjectList(ByVal iString As String, ByVal iAnyDocumentNode As XmlNode) As Object()
        Dim lOldIndex As Integer = 0
        Dim match As Match = sTextMap.Match(iString, lOldIndex)
        Dim liste As New ArrayList()
        While Not match Is Nothing AndAlso match.Success
            If match.Index > lOldIndex Then
                liste.Add(iString.Substring(lOldIndex, match.Index - lOldIndex))
            End If
            Dim oNode As XmlNode = texttoBINode(match.Value, iAnyDocumentNode)
            liste.Add(oNode)
            lOldIndex = match.Index + match.Length
            match = match.NextMatch()
        End While
        ' Every match has non-zero length, so lOldIndex > 0 holds exactly when at least one marker
        ' was found.
        If lOldIndex > 0 Then
            If lOldIndex < iString.Length Then
                liste.Add(iString.Substring(lOldIndex))
            End If
        Else
            Return New Object() {}
        End If
        Return DirectCast(liste.ToArray(GetType(Object)), Object())
    End Function
    ''' <summary>
    ''' A raw "]" would end the regex's group 6 too early, so it is hidden here and restored by
    ''' unEscapeBracket.
    ''' </summary>
    Private Shared Function escapeBracket(ByVal iStr As String) As String
        Return iStr.Replace("]", cBracketUC)
    End Function
    Private Shared Function unEscapeBracket(ByVal iStr As String) As String
        Return iStr.Replace(cBracketUC, "]")
    End Function

    Public Shared Function textNodeToBIText(ByVal iTextNode As XmlText, ByVal iNode As XmlElement) As XmlNode
        Log.Debug.Fail("NIY", "")
        Dim newNode As XmlElement = texttoBINode(iTextNode.InnerText, iTextNode)
        If Not newNode Is Nothing Then
            BExXMLShared.replaceNode(iTextNode, newNode)
        End If

    End Function
    ''' <summary>
    ''' If the text holds no marker, the list is empty, the node stays untouched and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function textNodeToBIText(ByVal iTextNode As XmlText) As XmlNode
        Dim liste As Object() = texttoObjectList(iTextNode.InnerText, iTextNode)
        Dim retValue As XmlNode = Nothing
        Dim item As Object
        Dim lastNode, newNode As XmlNode
        For Each item In liste
            If TypeOf item Is String Then
                newNode = iTextNode.OwnerDocument.CreateTextNode(item)
            Else
                Log.Debug.Assert(TypeOf item Is XmlNode AndAlso DirectCast(item, XmlNode).NodeType = XmlNodeType.Element, "No information provided", "")
                newNode = item
            End If
            If retValue Is Nothing Then
                ' The first piece replaces the original node, and each later piece is inserted
                ' right after the previous one to keep the pieces in order.
                retValue = BExXMLShared.replaceNode(iTextNode, newNode)
                lastNode = retValue
            Else
                lastNode.ParentNode.InsertAfter(newNode, lastNode)
                lastNode = newNode
            End If
        Next
        Return retValue
    End Function

    ''' <summary>
    ''' Inverse of textNodeToBIText for a single element.
    ''' </summary>
    Public Shared Function biTextNodeToTextNode(ByVal inode As XmlElement, ByVal iTechMode As Boolean) As XmlNode
        Dim textString As String = biTextNodeToString(inode, iTechMode)
        Return BExXMLShared.replaceWithTextNode(inode, textString)
    End Function


End Class
