' Shared helpers for XML trees in the bi namespace, where item, command and data_provider elements
' keep their settings in bi:param children with name, value and optional index, type and text
' attributes. A parameter is named in one of three ways: a bare name becomes a bi:param[@name=...]
' step, a string containing "bi:" is used as an XPath as is, and any other slash path is rewritten
' by CanonizeXPATH. LoadXMLForcingNamespaces repairs undeclared prefixes and reloads the text, and
' Canonize and DeCanonize swap short-named tags for generic ones and back. Shared tables for
' namespaces and short names are filled in the shared constructor and can grow at run time.
Imports System.Xml
Imports System.Text.RegularExpressions

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst

''' <summary>
''' Every member is Shared, and so are the nested classes. The only state is the static tables set
''' up in Shared Sub New, so all callers in the process see the same namespace and short-name
''' tables.
''' </summary>
Public Class WADsBIXDoc

#Region "finer grained Infrastructure Interfaces"


    Public Shared Sub SetXPATHCreating(ByVal iParentNode As XmlNode, ByVal iXPath As String, ByVal iValue As String)
        If iXPath.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
            BExXMLShared.SetXPATHCreating(iParentNode, BINamespaceManager.xmlnsmgr, "bi:param[@name='" & iXPath & "']/@value", iValue)
        ElseIf iXPath.IndexOf("bi:") <> -1 Then
            BExXMLShared.SetXPATHCreating(iParentNode, BINamespaceManager.xmlnsmgr, iXPath, iValue)
        Else
            BExXMLShared.SetXPATHCreating(iParentNode, BINamespaceManager.xmlnsmgr, CanonizeXPATH(iXPath), iValue)
        End If

    End Sub

    Private Shared Function CanonizeXPATH(ByVal iXPATH As String) As String
        Log.Debug.Assert(iXPATH.IndexOf("/") <> -1)
        ' Empty pieces come from a leading slash or a double slash. "/A" yields "" and "A", which
        ' gives "/" and then "//bi:param[@name='A']". "A//B" gives
        ' bi:param[@name='A']//bi:param[@name='B'], so descendant steps are kept.
        Dim lXPAs As String() = iXPATH.Split("/"c)
        Dim lXPA As String
        Dim lXPATH As String = ""
        Dim lXPF As String
        For Each lXPA In lXPAs
            lXPF = ""
            If lXPA = "" Then
                lXPATH &= "/"
            Else
                If lXPA.StartsWith(".") Then
                    lXPF = lXPA
                ElseIf lXPA.StartsWith("@") Then
                    lXPF = lXPA
                Else
                    ' Only the first "[" splits the step. Everything after it, including the
                    ' original closing bracket, becomes the rest of the combined predicate.
                    Dim lopindex As Integer = lXPA.IndexOf("[")
                    Dim lPredicate As String = ""
                    If lopindex > -1 Then
                        lPredicate = lXPA.Substring(lopindex + 1)
                        ' The caller's predicate still ends with its own "]". It is appended after
                        ' " and " so that the name test and the caller's test share one bracket
                        ' pair.
                        lXPF = "bi:param[@name='" & lXPA.Substring(0, lopindex) & "' and " & lPredicate
                    Else
                        lXPF = "bi:param[@name='" & lXPA & "']"
                    End If
                End If
                ' The separator is added only between steps. The first real step is not prefixed,
                ' unless an empty piece has already put a slash in front of it.
                If lXPATH <> "" Then
                    lXPATH &= "/" & lXPF
                Else
                    lXPATH = lXPF
                End If
            End If
        Next lXPA
        Return lXPATH
    End Function

    ''' <summary>
    ''' Unlike SetXPATHCreating, the path is neither expanded from a bare name nor canonized; it is
    ''' handed over exactly as given.
    ''' </summary>
    Public Shared Function GetXPATHValueorDBNull(ByVal iParentNode As XmlElement, ByVal iXPath As String) As Object

        Return BExXMLShared.GetXPATHValueOrDBNULL(iParentNode, BINamespaceManager.xmlnsmgr, iXPath)
    End Function

    ''' <summary>
    ''' Appends a new bi:param without looking for an existing one of the same name. Calling it
    ''' twice with one name leaves two siblings, and lookups by name then return the first.
    ''' </summary>
    Private Shared Sub CreateParam(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iValue As String)

        Dim lparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
        lparamnode.SetAttribute("name", iName)
        lparamnode.SetAttribute("value", iValue)
        iParentNode.AppendChild(lparamnode)
    End Sub

    ''' <summary>
    ''' Changes only the first node matched by ixpath and creates nothing when there is no match.
    ''' The match must be an element: an attribute or text match makes the CType throw
    ''' InvalidCastException.
    ''' </summary>
    Public Shared Sub CreateOverwriteAttribute(ByVal iParentNode As XmlNode, ByVal ixpath As String, ByVal iAttrName As String, ByVal iValue As String)
        Dim lparamnode As XmlNode = iParentNode.SelectSingleNode(ixpath, BINamespaceManager.xmlnsmgr)
        If Not lparamnode Is Nothing Then
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            CType(lparamnode, XmlElement).SetAttribute(iAttrName, iValue)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        End If
    End Sub

    ''' <summary>
    ''' An existing first match is returned untouched, with its value and children kept. A new param
    ''' gets only a name attribute and no value attribute, unlike CreateOverwriteParamAttribute,
    ''' which always writes value="".
    ''' </summary>
    Public Shared Function CreateEmptyParamIfMissing(ByVal iParentNode As XmlNode, ByVal iName As String) As XmlElement

#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        Dim lparamnode As XmlElement = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        If Not lparamnode Is Nothing Then
            Return lparamnode
        End If
        lparamnode = iParentNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
        lparamnode.SetAttribute("name", iName)
        iParentNode.AppendChild(lparamnode)
        Return lparamnode
    End Function

    ''' <summary>
    ''' Only the first bi:param with this name is touched. When iName has duplicates, the later ones
    ''' keep their old attribute values.
    ''' </summary>
    Public Shared Sub CreateOverwriteParamAttribute(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iAttrName As String, ByVal iValueAttr As String)

        Dim lparamnode As XmlNode = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr)
        If lparamnode Is Nothing Then

            Dim lnewparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lnewparamnode.SetAttribute("name", iName)
            ' A fresh param always carries a value attribute. When iAttrName is "value", the
            ' following SetAttribute overwrites this empty string, so the order of these two calls
            ' matters.
            lnewparamnode.SetAttribute("value", "")
            lnewparamnode.SetAttribute(iAttrName, iValueAttr)
            iParentNode.AppendChild(lnewparamnode)
        Else
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            CType(lparamnode, XmlElement).SetAttribute(iAttrName, iValueAttr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        End If
    End Sub

    ''' <summary>
    ''' Returns True exactly when the document changed. With value="A" already present, asking for
    ''' "A" returns False and "B" returns True. An absent attribute counts as different even when
    ''' iValueAttr is "", so that case creates it and returns True.
    ''' </summary>
    Public Shared Function CreateOverwriteParamAttributeIfDistinct(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iAttrName As String, ByVal iValueAttr As String) As Boolean

        Dim lparamnode As XmlNode = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr)
        If lparamnode Is Nothing Then
            Dim lnewparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lnewparamnode.SetAttribute("name", iName)
            lnewparamnode.SetAttribute("value", "")
            lnewparamnode.SetAttribute(iAttrName, iValueAttr)
            iParentNode.AppendChild(lnewparamnode)
            Return True
        Else
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            Dim lAsElement As XmlElement = lparamnode
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            ' HasAttribute is needed because GetAttribute returns "" for a missing attribute,
            ' which would otherwise look equal to an empty requested value.
            If lAsElement.HasAttribute(iAttrName) AndAlso lAsElement.GetAttribute(iAttrName) = iValueAttr Then
                Return False
            End If
            lAsElement.SetAttribute(iAttrName, iValueAttr)
            Return True
        End If
    End Function




    ''' <summary>
    ''' Creates or updates the first bi:param of this name and returns it. Omitting iText passes
    ''' Nothing to SetText, which removes any text attributes written earlier, so a caller that only
    ''' changes the value must pass the old text again to keep it.
    ''' </summary>
    Public Shared Function CreateOverwriteParam(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iValue As String, Optional ByVal iText As String = Nothing) As XmlElement
        Dim lparamnode As XmlNode = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr)
        If lparamnode Is Nothing Then
            Dim lnewparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lnewparamnode.SetAttribute("name", iName)
            lnewparamnode.SetAttribute("value", iValue)
            SetText(lnewparamnode, iText)
            iParentNode.AppendChild(lnewparamnode)
            Return lnewparamnode
        Else
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            CType(lparamnode, XmlElement).SetAttribute("value", iValue)
            ' lparamnode is declared as XmlNode and is narrowed to XmlElement implicitly for
            ' SetText; the node found by the name selector is always an element.
            SetText(lparamnode, iText)
            Return lparamnode
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        End If

    End Function

    ''' <summary>
    ''' Nothing and "" behave differently. Nothing removes both attributes, while "" writes both as
    ''' empty strings, and hasParameterValue-style checks then see them as present.
    ''' </summary>
    Public Shared Sub SetText(ByVal iNode As XmlElement, ByVal iText As String)
        If iText Is Nothing Then
            iNode.RemoveAttribute("text")
            iNode.RemoveAttribute("textlang")
        Else
            iNode.SetAttribute("text", iText)
            iNode.SetAttribute("textlang", iText)
        End If

    End Sub

    ''' <summary>
    ''' Existing children of iTo are kept, and the copies are appended after them in source order.
    ''' Nodes from the same document are deep-cloned. Nodes from another document must go through
    ''' ImportNode, because AppendChild rejects a node owned by a different document.
    ''' </summary>
    Public Shared Sub CopyChildren(ByVal iTo As XmlNode, ByVal IFrom As XmlNode)

        Dim liNode As XmlNode
        If iTo.OwnerDocument Is IFrom.OwnerDocument Then
            Dim liesnode As XmlNode
            For Each liesnode In IFrom.ChildNodes
                iTo.AppendChild(liesnode.CloneNode(True))
            Next
        Else
            For Each liNode In IFrom.ChildNodes
                Dim liicnode As XmlNode = iTo.OwnerDocument.ImportNode(liNode, True)
                iTo.AppendChild(liicnode)
            Next
        End If
    End Sub
    ' copies all children of a BI-tag into the other BI-Tag, hereby preserving existing content of the target
    Public Shared Sub CopyBIParam(ByVal iTo As XmlNode, ByVal iFrom As XmlNode)

        ' Despite the name, every kind of child is copied through CopyChildren, not just bi:param
        ' elements: text, comments and other elements too.
        CopyChildren(iTo, iFrom)
    End Sub
    Public Shared Sub CopyAttribs(ByVal iTo As XmlNode, ByVal iFrom As XmlNode)
        ' Copies child nodes exactly as CopyChildren does; the attributes of iFrom are not copied
        ' and those of iTo are left alone.
        CopyChildren(iTo, iFrom)
    End Sub

    ' removes all children and copies new children 
    Public Shared Sub CopyBIParamReplacing(ByVal iTo As XmlNode, ByVal iFrom As XmlNode)
        ' Only bi:param children of iTo are removed first, so its other children stay in place and
        ' the copies land after them.
        RemoveBIParamChildNodes(iTo)
        CopyBIParam(iTo, iFrom)
    End Sub


    ''' <summary>
    ''' Name is the only match key. Every bi:param child of iModifiedNode with a name found among
    ''' iSubtractNode's direct params is removed, whatever its index or type.
    ''' </summary>
    Public Shared Sub removeMatchingBIParamChildNodes(ByVal iModifiedNode As XmlElement, ByVal iSubtractNode As XmlElement)
        Dim liSelection As XmlNodeList = iSubtractNode.SelectNodes("./bi:param", BINamespaceManager.xmlnsmgr)
        Dim liNode As XmlNode
        For Each liNode In liSelection
            Dim lName As String = CType(liNode, XmlElement).GetAttribute("name")
            RemoveXPathNodes(iModifiedNode, "./bi:param[@name='" & lName & "']")
        Next
    End Sub
    Public Shared Sub RemoveBIParamChildNodes(ByVal iNode As XmlNode)
        RemoveXPathNodes(iNode, "./bi:param")
    End Sub
    ''' <summary>
    ''' Keeps only those bi:param children whose name appears in the metadata entry for the
    ''' element's type attribute. Any element that isMItemNode rejects, even with cmd_* names
    ''' allowed, triggers a debug failure and is left unchanged.
    ''' </summary>
    Public Shared Sub RemoveSpuriosBIParamChildNodes(ByVal iMItemNode As XmlElement)
        If iMItemNode Is Nothing OrElse Not isMItemNode(iMItemNode, True) Then
            Log.Debug.Fail("NEVER")
            Return
        End If
        ' Collect the known param names from metadata
        Dim litem As WADcMetadata.MItemEntry = WADcMetadata.getAllMItem(iMItemNode.GetAttribute("type"))
        Dim lprm As WADcMetadata.ParamChildEntry
        Dim lmodified As Boolean = True
        ' The list is selected again on each pass. A pass that removed anything causes one more
        ' pass, and that pass finds nothing left to remove, so the loop ends after at most two
        ' passes over a changed node.
        While lmodified
            Dim lNList As XmlNodeList = iMItemNode.SelectNodes("./bi:param[@name]", BINamespaceManager.xmlnsmgr)
            lmodified = False
            For Each laParamNode As XmlElement In lNList
                Dim lName As String = laParamNode.GetAttribute("name")
                Dim lfound As Boolean = False
                'iterate names of metadata until match 
                For Each lprm In litem.ItemParam
                    ' An exact match on the metadata name, with no path parsing. A param name that
                    ' contains a colon or slash is then passed to RemoveParameter, which treats it
                    ' as a path.
                    If lprm.ParamName = lName Then
                        lfound = True
                        Exit For
                    End If
                Next
                If Not lfound Then
                    lmodified = True
                    'no such param here ==> Remove
                    Simple.RemoveParameter(iMItemNode, lName)
                End If
            Next
        End While
    End Sub
    ''' <summary>
    ''' Re-queries after every removal instead of selecting once, so all matches are removed one at
    ''' a time and none are left behind by a stale list. Each match needs a ParentNode, so the path
    ''' should select child nodes, not attributes.
    ''' </summary>
    Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iXPath As String)
        Dim lXMLNode As XmlNode
        Do
            lXMLNode = iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr)
            If Not lXMLNode Is Nothing Then
                lXMLNode.ParentNode.RemoveChild(lXMLNode)
            End If
        Loop Until lXMLNode Is Nothing
    End Sub
    '#########################################################################################################################
    '#########################################################################################################################

    Public Shared Function GetUniqueAttribValueStringArray(ByVal pNode As XmlDocument, ByVal iXPath As String, ByVal iAttr As String) As String()
        ' Collects the distinct values of iAttr over all nodes selected by iXPath, in first-seen
        ' order. A matched element without the attribute adds "" once. The comparison is
        ' case-sensitive, so "a" and "A" are both kept.
        Dim lProfilesList As ArrayList = New ArrayList
        Dim lLinkNodes As XmlNodeList = pNode.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr)
        Dim lNode As XmlNode
        For Each lNode In lLinkNodes
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            Dim lProfileName As String = CType(lNode, XmlElement).GetAttribute(iAttr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            If Not lProfilesList.Contains(lProfileName) Then
                lProfilesList.Add(lProfileName)
            End If
        Next
        ' ArrayList.ToArray with a type returns an Array of String, which is converted to String()
        ' on return.
        Dim lProfiles As String() = lProfilesList.ToArray(GetType(String))
        Return lProfiles
    End Function

    Public Shared Function Clone(ByVal iXMLNode As XmlNode) As XmlNode
        Log.Debug.Fail("NIY")
    End Function


    ''' <summary>
    ''' First direct bi:param child with that name, or Nothing when there is none. Deeper params are
    ''' not searched.
    ''' </summary>
    Public Shared Function GetParamNode(ByVal ixmlnode As XmlElement, ByVal iAttrName As String) As XmlElement
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        Return ixmlnode.SelectSingleNode("bi:param[@name='" & iAttrName & "']", BINamespaceManager.xmlnsmgr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
    End Function

    ''' <summary>
    ''' Returns the value attribute of the named param, or iDefault when there is no such param. A
    ''' param that exists without a value attribute yields "", not iDefault.
    ''' </summary>
    Public Shared Function GetParamValue(ByVal ixmlnode As XmlElement, ByVal iName As String, ByVal iDefault As String) As String

        Try
            ' The node itself may already be the wanted param. Name is the qualified name, so this
            ' shortcut only applies when the prefix is literally "bi".
            If (ixmlnode.Name = "bi:param") AndAlso (ixmlnode.GetAttribute("name") = iName) Then
                Return ixmlnode.GetAttribute("value")
            Else
                Dim lSelectString As String = "bi:param[@name='" & iName & "']"
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
                ' When no child matches, GetAttribute is called on Nothing and throws. The Catch
                ' below turns that into iDefault, as it does for a Nothing ixmlnode.
                Return CType(ixmlnode.SelectSingleNode(lSelectString, BINamespaceManager.xmlnsmgr), XmlElement).GetAttribute("value")
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            End If
        Catch ex As Exception
            Return iDefault
        End Try

    End Function

    ''' <summary>
    ''' Matches on the name attribute and returns the first hit in list order. Every entry must be
    ''' an XmlElement, because the For Each cast throws on text or attribute nodes.
    ''' </summary>
    Public Shared Function FindByID(ByVal iXMLNodeset As XmlNodeList, ByVal iID As String) As XmlElement
        For Each lXMLItemElement As XmlElement In iXMLNodeset
            If (lXMLItemElement.GetAttribute("name") = iID) Then
                Return lXMLItemElement
            End If
        Next

        Return Nothing
    End Function

    '<pre>
    'xmlns:ns1="http://xml.sap.com/2005/01/bi/wad/bisp"
    '</pre>
    ' aHashTable is filled with defined namespaces, hereby key is namespace Prefix and value is Uri;
    Public Shared Sub SupersedeExtractedNamespaces(ByVal aHashTable As Hashtable, ByVal iString As String)
        ' Parses prefixed declarations with either quote style from raw text. Within iString the
        ' first declaration of a prefix wins: for xmlns:ns1 declared first with u1 and later with
        ' u2, ns1 maps to u1. Each extracted prefix then replaces any entry for that key in
        ' aHashTable. Default declarations without a prefix are not matched.
        If (iString <> String.Empty) Then
            Dim lExtractedNamespaces As Hashtable = New Hashtable
            Dim lMatchNSDef As Regex = New Regex("xmlns:([a-zA-Z0-9_]+)=[""']([^'""]+)[""']")
            Dim lNSDefmatch As Match = lMatchNSDef.Match(iString)
            Do While ((Not lNSDefmatch Is Nothing) AndAlso lNSDefmatch.Success)
                ' ns1="http://xml.sap.com/2005/01/bi/wad/bisp
                If (Not lExtractedNamespaces.ContainsKey(lNSDefmatch.Groups.Item(1).Value)) Then
                    lExtractedNamespaces.Add(lNSDefmatch.Groups.Item(1).Value, lNSDefmatch.Groups.Item(2).Value)
                End If
                lNSDefmatch = lNSDefmatch.NextMatch
            Loop

            Dim lExtractedNameSpace As DictionaryEntry
            For Each lExtractedNameSpace In lExtractedNamespaces
                If aHashTable.ContainsKey(lExtractedNameSpace.Key) Then
                    aHashTable.Remove(lExtractedNameSpace.Key)
                End If
                ' The table passed in is changed in place. When callers rely on the default table,
                ' this is the shared msNamespaceHash, so prefixes learned from one document stay
                ' for later loads.
                aHashTable.Add(lExtractedNameSpace.Key, lExtractedNameSpace.Value)
            Next lExtractedNameSpace

        End If

    End Sub


    Public Shared Function GetMatchingParamNode(ByVal iParentNode As XmlElement, ByVal iParamNode As XmlElement) As XmlElement
        Dim lName As String = iParamNode.GetAttribute("name")
        Dim lType As String = iParamNode.GetAttribute("type")
        Dim lIndex As String = iParamNode.GetAttribute("index")

        Dim lMatchingNode As XmlElement
        If (lType <> String.Empty) And (lIndex <> String.Empty) Then
            lMatchingNode = iParentNode.SelectSingleNode("bi:param[@name='" & lName & "' and @type='" & lType & "' and @index='" & lIndex & "']", BINamespaceManager.xmlnsmgr)
        ElseIf lType <> String.Empty Then
            lMatchingNode = iParentNode.SelectSingleNode("bi:param[@name='" & lName & "' and @type='" & lType & "']", BINamespaceManager.xmlnsmgr)
        ElseIf lIndex <> String.Empty Then
            lMatchingNode = iParentNode.SelectSingleNode("bi:param[@name='" & lName & "' and @index='" & lIndex & "']", BINamespaceManager.xmlnsmgr)
        Else
            lMatchingNode = iParentNode.SelectSingleNode("bi:param[@name='" & lName & "']", BINamespaceManager.xmlnsmgr)
        End If

        ' This fires only when a type was given and no index: the typed lookup failed, yet a param
        ' of the same name exists, so its type differs or is missing.
        If lMatchingNode Is Nothing AndAlso lIndex = String.Empty AndAlso Not iParentNode.SelectSingleNode("bi:param[@name='" & lName & "']", BINamespaceManager.xmlnsmgr) Is Nothing Then
            Log.Debug.Fail("Mismatch in typisation and/or index !" & iParamNode.OuterXml)
            Log.Push("$ Mismatch in Typisation or Index : " & iParentNode.InnerXml)
        End If

        If Not lMatchingNode Is Nothing Then
            ' When the source has no type or no index, the selector does not test that attribute.
            ' A target that has one set then fails these asserts even though it was returned.
            Log.Debug.Assert(lMatchingNode.GetAttribute("type") = lType)
            Log.Debug.Assert(lMatchingNode.GetAttribute("index") = lIndex)
        End If
        Return lMatchingNode
    End Function
    ''' <summary>
    ''' The clone keeps iParamNode's owner document, so iParamNode must belong to iParentNode's
    ''' document or AppendChild throws. With iCopyDeep False, CloneNode copies the attributes but no
    ''' children.
    ''' </summary>
    Public Shared Function GetOrCreateMatchingParamNode(ByVal iParentNode As XmlElement, ByVal iParamNode As XmlElement, Optional ByVal iCopyDeep As Boolean = True) As XmlElement
        Dim lMatchingNode As XmlElement = GetMatchingParamNode(iParentNode, iParamNode)
        If lMatchingNode Is Nothing Then
            Dim lNewNode As XmlNode = iParamNode.CloneNode(iCopyDeep)
            iParentNode.AppendChild(lNewNode)
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            Return lNewNode
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        Else
            ' For an existing match only the value is taken over, and only when the source value
            ' is non-empty and differs. The source's children and other attributes are ignored,
            ' and an empty source value never clears the target.
            If (iParamNode.GetAttribute("value") <> String.Empty) Then
                If (lMatchingNode.GetAttribute("value") <> iParamNode.GetAttribute("value")) Then
                    Log.Push(Log.Level.TRACE_IMPORTANT, "$ overwriting value: " & vbNewLine & lMatchingNode.OuterXml & " with value of " & vbNewLine & iParamNode.OuterXml, Nothing)
                    lMatchingNode.SetAttribute("value", iParamNode.GetAttribute("value"))
                End If
            End If
            Return lMatchingNode
        End If
    End Function


#End Region


#Region "Satz creation and manipulation"


#Region "Namespaces Evaluation"

    ''' <summary>
    ''' Default prefix-to-URI table used when callers pass no table. The same object is handed to
    ''' SupersedeExtractedNamespaces during repairs, so it can gain or change entries at run time.
    ''' </summary>
    Private Shared msNamespaceHash As Hashtable
    ''' <summary>
    ''' Maps an item type to its short name. It is seeded from sNamesMap and extended by
    ''' ConstructNewShortName, which locks on this table.
    ''' </summary>
    Private Shared sShortNames As Hashtable
    ''' <summary>
    ''' Flat pairs: an even position holds a type and the next odd position its short name. The
    ''' seven pairs give entries such as ANALYSIS_ITEM to AI.
    ''' </summary>
    Private Shared sNamesMap As String()
    Shared Sub New()
        msNamespaceHash = New Hashtable
        sNamesMap = New String() {"ANALYSIS_ITEM", "AI", "DROPDOWN_LIST_ITEM", "DD", "BUTTON_GROUP_ITEM", "BTN", "FILTER_ITEM", "FLT", "CHART_ITEM", "CHA", "MAP_ITEM", "MAP", "REPORT_ITEM", "RD"}
        msNamespaceHash.Add("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
        msNamespaceHash.Add("jsp", "http://java.sun.com/JSP/Page")
        msNamespaceHash.Add("ri", "http://bi.sap.com/bi/ri")
        sShortNames = New Hashtable(40)
        ' Length \ 2 counts pairs, so fourteen entries give indexes 0 to 6, and each pair is read
        ' at 2*i and 2*i+1.
        For liIndex As Integer = 0 To sNamesMap.Length \ 2 - 1
            Log.Debug.Assert(Not sShortNames.ContainsKey(sNamesMap(liIndex * 2 + 1)), "Duplicate key in standard items " & sNamesMap(liIndex * 2 + 1))
            ' Hashtable.Add throws on a repeated type key, so sNamesMap must not list a type
            ' twice.
            sShortNames.Add(sNamesMap(liIndex * 2), sNamesMap(liIndex * 2 + 1))
        Next
    End Sub
#End Region ' namespace EVALUATION
#Region "Advanced Satz Primitives"

#Region "generic and BIparam based access to Metadata and BIparams"

    ''' <summary>
    ''' The text itself is the sample, so on a repair any declarations already present in it are
    ''' learned first. aParsedString is ByRef, so the caller receives the encoding-adjusted and
    ''' possibly repaired string.
    ''' </summary>
    Public Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLDoc, ByRef aParsedString As String, Optional ByVal iNamespaces As Hashtable = Nothing)
        If iNamespaces Is Nothing Then
            iNamespaces = msNamespaceHash
        End If
        LoadXMLForcingNamespaces(r, aParsedString, aParsedString, iNamespaces)
    End Sub

    ''' <summary>
    ''' aParsedString is ByVal here, so the adjusted text stays local and the caller only gets the
    ''' loaded document. The document is a new BExXMLDoc each time.
    ''' </summary>
    Public Shared Function LoadXMLForcingNamespaces(ByVal aParsedString As String, Optional ByVal iNamespaces As Hashtable = Nothing) As BExXMLDoc
        If iNamespaces Is Nothing Then
            iNamespaces = msNamespaceHash
        End If
        Dim lDoc As BExXMLDoc = New BExXMLDoc
        aParsedString = BExFileServices.ForceUTF8EncodingDeclarationinXML(aParsedString)
        LoadXMLForcingNamespaces(lDoc, aParsedString, aParsedString, iNamespaces)
        Return lDoc
    End Function

    Private Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLDoc, ByRef aParsedString As String, ByVal iSample As String, ByVal iNamespaces As Hashtable)
        ' Only an undeclared-prefix error is repaired and retried. Any other XmlException is
        ' logged, unless its message contains "bi", and rethrown to the caller.
        Try
            aParsedString = BExFileServices.ForceUTF8EncodingDeclarationinXML(aParsedString)
            r.LoadXml(aParsedString)
        Catch exp As XmlException
            ' The repair depends on the wording of the exception message, "'x' is an undeclared
            ' namespace" or "'x' is an undeclared prefix". A message with other wording or in
            ' another language skips the repair and is handled like any other XmlException.
            Dim lUndeclaredMatch As Match = Regex.Match(exp.Message, "'([^']+)' is an undeclared (namespace|prefix)")
            If lUndeclaredMatch.Success Then
                ' Only on the first failed attempt is the sample non-empty. Declarations found
                ' anywhere in the text, even on nested elements, are merged into the table, so a
                ' prefix declared deeper down is reused for the root.
                SupersedeExtractedNamespaces(iNamespaces, iSample)

                ' gib dem element das namespacedingg
                Dim lUndeclaredNsp As String = lUndeclaredMatch.Groups.Item(1).Value
                Dim lNewNsp As String
                ' A prefix unknown to the table is bound to the bi namespace URI, so any stray
                ' prefix ends up loaded as bi content.
                If iNamespaces.ContainsKey(lUndeclaredNsp) Then
                    lNewNsp = CStr(iNamespaces(lUndeclaredNsp))
                Else
                    lNewNsp = "http://xml.sap.com/2005/01/bi/wad/bisp"
                End If
                Log.Push("Replacing unknown Namespace " & lUndeclaredNsp & " with " & lNewNsp)
                Dim lNewString As String
                ' The anchored pattern matches only when the first non-space text is a start tag
                ' not beginning with "<?". For a single self-closing root, "<bi:x a='1'/>" becomes
                ' "<bi:x a='1' xmlns:bi=... />"; otherwise the declaration goes just before the
                ' first ">".
                If aParsedString.EndsWith("/>") Then
                    lNewString = Regex.Replace(aParsedString, "^\s*(<[^?][^>]+)/>", "$1 xmlns:" & lUndeclaredNsp & "=""" & lNewNsp & """ />")
                Else
                    lNewString = Regex.Replace(aParsedString, "^\s*(<[^?][^>]+)>", "$1 xmlns:" & lUndeclaredNsp & "=""" & lNewNsp & """ >")
                End If
                ' An unchanged string means the declaration could not be placed, and retrying
                ' would fail the same way forever, so the original exception is rethrown.
                If lNewString = aParsedString Then
                    Log.Push("Replacement failed! " & aParsedString)
                    Throw exp
                End If
                aParsedString = lNewString
                ' The retry passes an empty sample, so later rounds skip the table merge. Each
                ' further undeclared prefix costs one more round and adds one more declaration on
                ' the root.
                LoadXMLForcingNamespaces(r, aParsedString, "", iNamespaces)
                Exit Sub
            End If
            If Not exp.Message.Contains("bi") Then
                Log.Trace.Exception(exp, Nothing)
            End If
            Throw exp
        End Try
    End Sub
    ''' <summary>
    ''' Any exception, not only XmlException, yields Nothing. eMsg is filled only when the caller
    ''' passes a non-Nothing string, so a caller wanting the message must pass, for example, ""
    ''' rather than leave the default.
    ''' </summary>
    Public Shared Function MakeBIXMLSubTreeXMLDocument(ByVal ls As String, Optional ByRef eMsg As String = Nothing) As XmlDocument
        Try
            Return LoadXMLForcingNamespaces(ls, Nothing)
        Catch Ex As Exception
            Log.Debug.Exception("$ ls is not xml " & ls, Ex)
            If eMsg IsNot Nothing Then
                eMsg = Ex.Message
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses with the default shared namespace table, which a repair during this check can extend
    ''' for later callers.
    ''' </summary>
    Public Shared Function isBIXMLSubTree(ByVal ls As String) As Boolean
        Return MakeBIXMLSubTreeXMLDocument(ls, Nothing) IsNot Nothing
    End Function

    Public Shared Function isBIXMLSnippet(ByVal iMaybeXMLSnippet As String, Optional ByRef eMsg As String = Nothing) As Boolean
        ' Wrapping in a generated root lets several top-level elements or bare text parse as one
        ' document.
        Return MakeBIXMLFragmentRootXMLDocument(iMaybeXMLSnippet) IsNot Nothing
    End Function

    'root autogenerated given a meaningful BIXMLSnippet is given (mostly suitable for usage in wad designer tag-element constructors)
    Public Shared Function MakeBIXMLFragmentRootXMLDocument(ByVal iPotentialXMLSnippet As String) As XmlDocument
        ' The caller must not wrap the snippet itself; a second bi:fragment root would end up
        ' nested inside the generated one.
        Log.Trace.Assert(Not iPotentialXMLSnippet.StartsWith("<bi:fragment"))
        ' The generated root carries BINamespaceManager's standard declarations, so prefixed tags
        ' in the snippet parse without declaring anything themselves.
        Dim liPotentialWadTreeString As String = ("<bi:fragment " & BINamespaceManager.standardnmsdeclaration & ">" & iPotentialXMLSnippet & "</bi:fragment>")
        Log.Push("$ make XMLSnippet")
        BExTrace.WriteLineNumber(iPotentialXMLSnippet, TraceLevel.Verbose)

        Return MakeBIXMLSubTreeXMLDocument(liPotentialWadTreeString)

    End Function

    ''' <summary>
    ''' Walks up from iNode to the nearest ancestor-or-self that is item, command or data_provider
    ''' in the bi namespace. AndAlso binds tighter than OrElse, so the flag only guards the two
    ''' cmd_* names. The flag is passed on to the ancestors. An XmlAttribute has no ParentNode, so
    ''' an attribute yields Nothing.
    ''' </summary>
    Public Shared Function GetBIContextElement(ByVal iNode As XmlNode, Optional ByVal iItemParameterUnAware As Boolean = False) As XmlElement
        ' The test uses the namespace URI, not the prefix, so elements bound to the bi URI under
        ' any prefix qualify.
        If (iNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") Then
            If iNode.LocalName = "item" _
                    OrElse iNode.LocalName = "command" _
                    OrElse iNode.LocalName = "data_provider" _
                    OrElse iNode.LocalName = "cmd_item_parameters" AndAlso Not iItemParameterUnAware _
                    OrElse iNode.LocalName = "cmd_data_provider_parameters" AndAlso Not iItemParameterUnAware _
            Then
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
                Return iNode
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            End If
        End If
        ' The document node has no parent, so a node with no context ancestor walks up to it and
        ' yields Nothing.
        If (iNode.ParentNode Is Nothing) Then
            Return Nothing
        End If
        Return GetBIContextElement(iNode.ParentNode, iItemParameterUnAware)
    End Function
    ''' <summary>
    ''' Returns Nothing for Nothing input or when no context element exists. A command reads
    ''' TARGET_DATA_PROVIDER_REF and every other context reads DATA_PROVIDER_REF, and "" comes back
    ''' when the param is missing. Because cmd_* elements count as context here, a node inside
    ''' cmd_item_parameters reads that element's own param, not the enclosing command's.
    ''' </summary>
    Public Shared Function getPrimaryTargetDataProviderName(ByVal iXMLNode As XmlNode) As String
        If iXMLNode Is Nothing Then
            Return Nothing
        End If
        Dim lContextElement As XmlElement = GetBIContextElement(iXMLNode)
        If lContextElement Is Nothing Then
            Return Nothing
        End If
        If lContextElement.LocalName = "command" Then
            Return Simple.getParameterValueOrDefault(lContextElement, "TARGET_DATA_PROVIDER_REF", "")
        Else
            Return Simple.getParameterValueOrDefault(lContextElement, "DATA_PROVIDER_REF", "")
        End If
    End Function

    ''' <summary>
    ''' "" and "%NV%" both count as no reference and return Nothing. The value is upper-cased before
    ''' the search, so only items whose name attribute is stored in upper case can match. The search
    ''' covers the whole owner document and returns the first hit in document order.
    ''' </summary>
    Public Shared Function dereferenceItemRefToItemNode(ByVal iXmlNode As XmlNode) As XmlElement
        Log.Debug.Assert(isParamNode(iXmlNode))
        Dim lName As String = CType(iXmlNode, XmlElement).GetAttribute("value")
        If lName = String.Empty OrElse lName = "%NV%" Then
            Return Nothing
        Else
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            Return iXmlNode.OwnerDocument.SelectSingleNode("//bi:item[@name='" & lName.ToUpper & "']", BINamespaceManager.xmlnsmgr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        End If
    End Function

    ''' <summary>
    ''' Same rules as dereferenceItemRefToItemNode, but the search looks for bi:data_provider
    ''' elements.
    ''' </summary>
    Public Shared Function dereferenceDPRefToDPNode(ByVal iXmlNode As XmlNode) As XmlElement
        Log.Debug.Assert(isParamNode(iXmlNode))
        Dim lName As String = CType(iXmlNode, XmlElement).GetAttribute("value")
        If lName = String.Empty OrElse lName = "%NV%" Then
            Return Nothing
        Else
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            Return iXmlNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" & lName.ToUpper & "']", BINamespaceManager.xmlnsmgr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        End If
    End Function

    ''' <summary>
    ''' Element test by namespace URI and local name. The cmd_item_parameters and
    ''' cmd_data_provider_parameters names count only when iItemDPParameters is True, which
    ''' RemoveSpuriosBIParamChildNodes uses.
    ''' </summary>
    Public Shared Function isMItemNode(ByVal iXMLNode As XmlNode, Optional ByVal iItemDPParameters As Boolean = False) As Boolean
        If (iXMLNode.NodeType = XmlNodeType.Element) _
            AndAlso (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") _
            AndAlso (iXMLNode.LocalName = "data_provider" _
                OrElse iXMLNode.LocalName = "item" _
                OrElse iXMLNode.LocalName = "command" _
                OrElse (iItemDPParameters AndAlso iXMLNode.LocalName = "cmd_item_parameters") _
                OrElse (iItemDPParameters AndAlso iXMLNode.LocalName = "cmd_data_provider_parameters") _
                ) _
        Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function isCommandNode(ByVal iXMLNode As XmlNode) As Boolean
        If (iXMLNode.NodeType = XmlNodeType.Element) _
                AndAlso (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") _
                AndAlso (iXMLNode.LocalName = "command") _
        Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only bi:data_provider elements count unless iItemParameters is True, in which case the two
    ''' cmd_* parameter containers count too.
    ''' </summary>
    Public Shared Function isDPNode(ByVal iXMLNode As XmlNode, Optional ByVal iItemParameters As Boolean = False) As Boolean
        Dim retvalue As Boolean
        If (iXMLNode.NodeType = XmlNodeType.Element) _
            AndAlso (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") _
            AndAlso (iXMLNode.LocalName = "data_provider" _
                    OrElse (iItemParameters AndAlso iXMLNode.LocalName = "cmd_item_parameters") _
                    OrElse (iItemParameters AndAlso iXMLNode.LocalName = "cmd_data_provider_parameters") _
                    ) _
            Then
            retvalue = True
        End If
        Return retvalue
    End Function

    ''' <summary>
    ''' Only elements named item in the bi namespace return True.
    ''' </summary>
    Public Shared Function isItemNode(ByVal iXMLNode As XmlNode, Optional ByVal iItemParameters As Boolean = False) As Boolean

        If (iXMLNode.NodeType = XmlNodeType.Element) _
                AndAlso (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") _
                AndAlso (iXMLNode.LocalName = "item") _
        Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Recognizes a bi:param element by namespace URI and local name, whatever prefix it carries.
    ''' </summary>
    Public Shared Function isParamNode(ByVal iXMLNode As XmlNode) As Boolean
        If (iXMLNode.NodeType = XmlNodeType.Element) _
                AndAlso (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") _
                AndAlso (iXMLNode.LocalName = "param") _
                Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function getParamXPath(ByVal iNode As XmlElement) As String
        If iNode Is Nothing Then
            Return "unknown"
        End If
        Dim lContextElement As XmlElement = GetBIContextElement(iNode)
        Return GetTagXPath(iNode, lContextElement)
    End Function

    ''' <summary>
    ''' Rebuilds iNode's position relative to iParentNode as a path and runs it from iTargetNode,
    ''' which finds the node at the same place in a parallel tree. Both roots are asserted to have
    ''' the same local name.
    ''' </summary>
    Public Shared Function getCorrespondingNode(ByVal iTargetNode As XmlElement, ByVal iParentNode As XmlElement, ByVal iNode As XmlElement) As XmlElement
        Log.Debug.Assert(iTargetNode.LocalName = iParentNode.LocalName)
        If iNode Is Nothing Then
            Return Nothing
        End If
        Dim lpath As String = BExXMLShared.ConstructXPATH(iNode, iParentNode)
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
        Return iTargetNode.SelectSingleNode(lpath, BINamespaceManager.xmlnsmgr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".

    End Function

    ''' <summary>
    ''' The position among the element siblings with the same qualified name and the same name
    ''' attribute: "" when none precedes, "2" when one does, "3" when two do.
    ''' </summary>
    Private Shared Function countPrecedingSiblings(ByVal iElement As XmlElement, ByVal iNameAttributeValue As String) As String
        'CountPrecedingSiblingWithName
        Dim lName As String = iElement.Name
        ' Starting at -1 makes the first matching sibling yield "2". Siblings without a name
        ' attribute never count, even when iNameAttributeValue is "", so an element lacking a name
        ' always gets "".
        Dim len As Integer = -1
        Dim sibling As XmlNode = iElement
        While Not sibling.PreviousSibling Is Nothing
            sibling = sibling.PreviousSibling
            If sibling.NodeType = XmlNodeType.Element AndAlso sibling.Name = lName AndAlso DirectCast(sibling, XmlElement).HasAttribute("name") AndAlso DirectCast(sibling, XmlElement).GetAttribute("name") = iNameAttributeValue Then
                len = len + 1
            End If
        End While
        If len >= 0 Then
            Return (len + 2).ToString
        End If
        Return ""
    End Function
    Public Shared Function GetTagXPath(ByVal iXMLNode As XmlElement, ByVal iParent As XmlElement) As String
        If iXMLNode Is Nothing Then
            Return ""
        End If
        If iXMLNode.Name = String.Empty Then
            Return ""
        End If
        Dim lXPATH As String = ""
        Dim llocval As String = ""
        Dim lIndex As String
        Dim lSibling As String

        lXPATH = iXMLNode.Name
        If iXMLNode.HasAttribute("name") Then
            llocval = iXMLNode.GetAttribute("name")
        End If
        lIndex = ""

        If iXMLNode.HasAttribute("index") Then
            lIndex = iXMLNode.GetAttribute("index")
        End If
        'double selection of siblings' names is performed 
        'multiple DSs are to be expected, and multiple instances
        lSibling = countPrecedingSiblings(iXMLNode, llocval)
        If llocval <> String.Empty OrElse lIndex <> String.Empty Then
            lXPATH &= "["
            If llocval <> String.Empty Then
                lXPATH &= "@name='" & llocval & "'"
            End If
            If llocval <> String.Empty AndAlso lIndex <> String.Empty Then
                lXPATH &= " and "
            End If
            If lIndex <> String.Empty Then
                lXPATH &= "@index='" & lIndex & "'"
            End If
            lXPATH &= "]"
        End If
        ' The index attribute already tells siblings apart, so the position is left out when an
        ' index is present.
        If lSibling <> String.Empty AndAlso lIndex = String.Empty Then
            lXPATH &= "[" & lSibling & "]"
        End If

        ' The step for iParent itself is already built before this check, so it starts the result.
        ' If iParent is not an ancestor, the walk continues to the root.
        If (iXMLNode Is iParent) OrElse (iXMLNode.Name = "") Then
            'no further concatenation
        Else
            ' At the top, the parent is the document, TryCast gives Nothing, and the recursion
            ' returns "". That leaves a leading slash and makes the path absolute.
            lXPATH = (GetTagXPath(TryCast(iXMLNode.ParentNode, XmlElement), iParent) & ("/" & lXPATH))
        End If

        Return lXPATH
    End Function
    ''' <summary>
    ''' Adds a default namespace declaration right after the root tag name and then moves the root
    ''' to iPrefix. "&lt;foo a='1'/&gt;" becomes "&lt;foo xmlns=... a='1'/&gt;" before the prefix is
    ''' forced. Returns Nothing for text not starting with "&lt;" or with a prefixed root name.
    ''' </summary>
    Public Shared Function FakeInsertNSP(ByVal iStr As String, ByVal iPrefix As String, ByVal iNSURI As String) As XmlElement
        Dim lsample As String = iStr
        If lsample.StartsWith("<") Then
            ' The first ">", "/", ":" or space ends the tag name. A colon found there means the
            ' root already has a prefix, which is rejected below.
            Dim lIndex As Integer = lsample.IndexOfAny(New Char() {">"c, "/"c, ":"c, " "c})
            If lIndex = -1 Then
                BExTrace.WriteLineFATAL("iStr not well-formed for nsp-insertion: ", iStr)
                Log.Debug.Fail("FATAL")
                Return Nothing
            End If
            If lsample(lIndex) = ":"c Then
                BExTrace.WriteLineFATAL("iStr does not start with nsp-less node(!), FATAL ", iStr)
                Log.Debug.Fail("FATAL")
                Return Nothing
            End If

            lsample = (lsample.Substring(0, lIndex) _
                            & (" xmlns=""" _
                            & (iNSURI _
                            & ("""" _
                            & (" " _
                            & lsample.Substring(lIndex)))))) 'insert xmlns
            Dim lDoc As XmlDocument = New BExXMLDoc
            ' LoadXml is not guarded, so malformed text throws XmlException to the caller. A root
            ' that already declares a default namespace gets a duplicate attribute and fails here
            ' too.
            lDoc.LoadXml(lsample)

            BExXMLShared.ForcePrefix(lDoc.DocumentElement, iPrefix, iNSURI)
            ' The element belongs to a new document, so callers must import it before inserting it
            ' elsewhere, as setParameterXMLContent does.
            Return lDoc.DocumentElement
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Any value other than "internal" is returned as text. Otherwise the first child is serialized
    ''' with its prefix cleared, which reverses the private setParameterXMLContent. In that branch
    ''' the first child must be an element, since a text first child makes the CType throw.
    ''' </summary>
    Private Shared Function getParamValueXMLContent(ByVal iParam As XmlElement, ByVal iNSURI As String) As String
        If iParam.HasAttribute("value") AndAlso iParam.GetAttribute("value") <> "internal" Then
            Return iParam.GetAttribute("value")
        Else
            Dim lDoc As BExXMLDoc = New BExXMLDoc(CType(iParam.FirstChild, XmlElement))
            BExXMLShared.ForcePrefix(lDoc.DocumentElement, "", iNSURI)
            Return lDoc.OuterXml
        End If
    End Function
    Private Shared Sub setParameterXMLContent(ByVal iParam As XmlElement, ByVal iStr As String, ByVal iPrefix As String, ByVal iNSURI As String)
        Dim lXMLElement As XmlElement = FakeInsertNSP(iStr, iPrefix, iNSURI)
        ' The children are removed before the result is checked. Text that FakeInsertNSP rejects
        ' therefore still clears the children but leaves the value attribute as it was.
        BExXMLShared.removeAllChildren(iParam)

        If Not (lXMLElement Is Nothing) Then
            lXMLElement = CType(iParam.OwnerDocument.ImportNode(lXMLElement, True), XmlElement)
            iParam.InsertBefore(lXMLElement, Nothing)
            ' The "internal" marker tells getParamValueXMLContent to read the embedded element
            ' instead of the value attribute.
            iParam.SetAttribute("value", "internal")
        End If
    End Sub
    ''' <summary>
    ''' Parsing comes first, so text that is not XML returns before the existing children are
    ''' removed. This overload does not write value="internal", so a param that keeps another value
    ''' is still read through that attribute.
    ''' </summary>
    Public Shared Sub setParameterXMLContent(ByVal iParam As XmlElement, ByVal iStr As String)
        ' this verifies but does not sanitize the xmlness of the paramterval
        Dim lDoc As BExXMLDoc = New BExXMLDoc
        Dim lXMLElement As XmlElement
        Try
            lDoc.LoadXml(iStr)
        Catch ex As Exception
            Log.Debug.Exception("Attempt to load nonxml as param value: " & iStr, ex)
            Return
        End Try
        lXMLElement = lDoc.DocumentElement
        BExXMLShared.removeAllChildren(iParam)
        lXMLElement = CType(iParam.OwnerDocument.ImportNode(lXMLElement, True), XmlElement)
        iParam.InsertBefore(lXMLElement, Nothing)
    End Sub

#End Region
#Region "Command Evaluation"

    ''' <summary>
    ''' Counts only direct bi:command children, not commands nested deeper.
    ''' </summary>
    Public Shared Function countCommandChildren(ByVal iXMLNode As XmlNode) As Integer
        Log.Debug.Assert(Not iXMLNode Is Nothing)
        Dim lrv As Integer
        For Each liNode As XmlNode In iXMLNode.ChildNodes
            If isCommandNode(liNode) Then
                lrv = lrv + 1
            End If
        Next
        Return lrv
    End Function

    Public Shared Function getFirstCommandChild(ByVal iParentNode As XmlElement) As XmlElement
        Return getNthCommandChild(iParentNode, 0)
    End Function

    ''' <summary>
    ''' Zero-based among direct bi:command children only; other children do not advance the counter.
    ''' For children param, command A and command B, index 1 gives B. Negative or too-large indexes
    ''' give Nothing.
    ''' </summary>
    Public Shared Function getNthCommandChild(ByVal iXMLNode As XmlNode, ByVal iIndex As Integer) As XmlElement
        If iIndex < 0 Then
            Return Nothing
        End If
        Log.Debug.Assert(Not iXMLNode Is Nothing)
        Dim lNode As XmlNode
        Dim liselect As Integer = 0
        For Each lNode In iXMLNode.ChildNodes
            If isCommandNode(lNode) Then
                If liselect = iIndex Then
                    Return lNode
                Else
                    liselect += 1
                End If
            End If
        Next
        Return Nothing ' not existent or deceedence
    End Function

#End Region

    ' DataProvider evaluation: getPrimaryDPName is default per item BUT not when copying items
    Public Shared Function GetDPTechName(ByVal iDPNode As XmlElement, ByVal iDefaultValue As String) As String
        ' The INITIAL_STATE value names the source kind, and a child param of INITIAL_STATE with
        ' that kind's name holds the technical name. INITIAL_STATE with value QUERY and a child
        ' QUERY whose value is Q1 yields Q1.
        Dim lDPType As String = Simple.getParameterValueOrDefault(iDPNode, "INITIAL_STATE", "%NV%")
        Dim lSatznode As XmlElement = Simple.getParameterNode(iDPNode, "INITIAL_STATE")
        ' A missing INITIAL_STATE returns the default before the kind is checked, so the "%NV%"
        ' fallback above never reaches the comparisons.
        If lSatznode Is Nothing Then
            Return iDefaultValue
        End If
        ' QUERY_VIEW and VIEW both read the child named VIEW.
        If (lDPType = "QUERY_VIEW" OrElse lDPType = "VIEW") Then
            Return Simple.getParameterValueOrDefault(lSatznode, "VIEW", iDefaultValue)
        ElseIf lDPType = "QUERY" Then
            Return Simple.getParameterValueOrDefault(lSatznode, "QUERY", iDefaultValue)
        ElseIf lDPType = "SELECTION_OBJECT" Then
            Return Simple.getParameterValueOrDefault(lSatznode, "SELECTION_OBJECT", iDefaultValue)

        ElseIf lDPType = "INFOPROVIDER" Then
            Return Simple.getParameterValueOrDefault(lSatznode, "INFOPROVIDER", iDefaultValue)
        End If
        Log.Debug.Fail("Unknown infoprovider type")
        Return iDefaultValue
    End Function


    ''' <summary>
    ''' Creates one copy of a single node, without children, and appends it to cParentNode; the
    ''' callers add the children recursively. A Nothing parent is replaced by a new BExXMLDoc,
    ''' handed back through ByRef. In VB, Nothing equals String.Empty, so a Nothing iGen takes the
    ''' ImportNode branch.
    ''' </summary>
    Private Shared Function CloneNodeGeneric(ByVal isrcXMLNode As XmlNode, ByRef cParentNode As XmlNode, ByVal iGen As String) As XmlNode
        If cParentNode Is Nothing Then
            'this is question, wether to clone unconnected subtree
            If isrcXMLNode.NodeType = XmlNodeType.Document Then
                cParentNode = New BExXMLDoc
            Else
                cParentNode = New BExXMLDoc
            End If
        End If

        Dim lOrigOwnerDoc As XmlDocument
        If cParentNode.NodeType = XmlNodeType.Document Then
            lOrigOwnerDoc = CType(cParentNode, XmlDocument)
        Else
            lOrigOwnerDoc = cParentNode.OwnerDocument
        End If
        Dim cXMLNode As XmlNode
        If iGen = String.Empty Then
            ' A shallow ImportNode of an element keeps its attributes but no children, and takes
            ' the node into the target document.
            cXMLNode = lOrigOwnerDoc.ImportNode(isrcXMLNode, False)
        Else
            ' The generic tag is always created in the bi namespace with prefix bi, named after
            ' iGen. Each source attribute is copied by its qualified name and value.
            cXMLNode = lOrigOwnerDoc.CreateElement("bi:" & iGen, "http://xml.sap.com/2005/01/bi/wad/bisp")
            'cloning the attributes here
            For Each lAttrib As XmlAttribute In isrcXMLNode.Attributes
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
                CType(cXMLNode, XmlElement).SetAttribute(lAttrib.Name, lAttrib.Value)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            Next
        End If
        cParentNode.AppendChild(cXMLNode)
        Return cXMLNode
    End Function

    ''' <summary>
    ''' Used for non-element children (text, comments and the like), copied shallow into
    ''' cParentNode's document.
    ''' </summary>
    Private Shared Sub CloneAndCopyNode(ByVal isrcXMLNode As XmlNode, ByRef cParentNode As XmlNode)
        ' Import is shallow, yet text-like nodes carry their content in their own value, so they
        ' copy completely. A Nothing parent becomes a new XmlDocument sharing the source's name
        ' table.
        If cParentNode Is Nothing Then
            'this is question, wether to clone unconnected subtree
            If isrcXMLNode.NodeType = XmlNodeType.Document Then
                cParentNode = New XmlDocument(CType(isrcXMLNode, XmlDocument).NameTable)
            Else
                cParentNode = New XmlDocument(isrcXMLNode.OwnerDocument.NameTable)
            End If
        End If

        Dim cXMLNode As XmlNode
        Dim lOrigOwnerDoc As XmlDocument
        If cParentNode.NodeType = XmlNodeType.Document Then
            lOrigOwnerDoc = CType(cParentNode, XmlDocument)
        Else
            lOrigOwnerDoc = cParentNode.OwnerDocument
        End If
        cXMLNode = lOrigOwnerDoc.ImportNode(isrcXMLNode, False)
        cParentNode.AppendChild(cXMLNode)
        Return
    End Sub

    ''' <summary>
    ''' Passing Nothing makes the first copy create a new document, which is what comes back.
    ''' </summary>
    Public Shared Overloads Function Canonize(ByVal iXMLNode As XmlNode) As XmlDocument
        Return Canonize(iXMLNode, Nothing)
    End Function

    ' Produces a deep clone of iXMLNode into iParentNode, short-named tags become generic bi tags
    ' corresponds to DeCanonize
    Public Shared Overloads Function Canonize(ByVal iXMLNode As XmlNode, ByRef iParentNode As XmlNode) As XmlNode
        ' A document is replaced by its root element; an empty document gives Nothing.
        If iXMLNode.NodeType = XmlNodeType.Document Then
            iXMLNode = CType(iXMLNode, XmlDocument).DocumentElement
            If (iXMLNode Is Nothing) Then
                Return Nothing
            End If
        End If
        Dim cXMLNode As XmlNode
        ' Elements outside the bi namespace, or whose local name is not a key of
        ' WADShortNames.def, are copied with their own name. Their children are still canonized
        ' below.
        If Not (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") OrElse Not WADShortNames.def.ContainsKey(iXMLNode.LocalName) Then
            cXMLNode = CloneNodeGeneric(iXMLNode, iParentNode, Nothing)
        Else
            ' The short tag name moves into an attribute: into name for a param and into type for
            ' command, item and data_provider. A bi:X mapped to param becomes bi:param with
            ' name="X".
            Dim lGenName As String = WADShortNames.def(iXMLNode.LocalName)
            cXMLNode = CloneNodeGeneric(iXMLNode, iParentNode, lGenName)

            Select Case lGenName
                Case "param"
                    CType(cXMLNode, XmlElement).SetAttribute("name", iXMLNode.LocalName)
                    CType(cXMLNode, XmlElement).Prefix = "bi"
                Case "command"
                    CType(cXMLNode, XmlElement).SetAttribute("type", iXMLNode.LocalName)
                    CType(cXMLNode, XmlElement).Prefix = "bi"
                Case "item"
                    CType(cXMLNode, XmlElement).SetAttribute("type", iXMLNode.LocalName)
                    CType(cXMLNode, XmlElement).Prefix = "bi"
                Case "data_provider"
                    CType(cXMLNode, XmlElement).SetAttribute("type", iXMLNode.LocalName)
                    CType(cXMLNode, XmlElement).Prefix = "bi"
                ' For any other generic name the element is created, but no attribute records its
                ' old local name, so DeCanonize cannot restore it.
                Case Else
                    Log.Trace.Fail("Unknown generic tag type : " & lGenName)
            End Select
        End If

        Dim cNode As XmlNode
        For Each cNode In iXMLNode.ChildNodes
            If TypeOf cNode Is XmlElement Then
                Canonize(cNode, cXMLNode)
            Else
                CloneAndCopyNode(cNode, cXMLNode)
            End If
        Next
        ' The parent is returned, not the new node. The outer call with Nothing receives the new
        ' document, the results of the recursive calls are ignored, and a caller that passes a
        ' parent gets that parent back.
        Return iParentNode
    End Function

    ' Produces a deep clone of iXMLNode into iParentNode, generic bi tags become short-named tags
    ' corresponds to Canonize 
    Public Shared Function DeCanonize(ByVal iXMLNode As XmlNode, Optional ByVal iParentNode As XmlNode = Nothing) As XmlNode
        ' Left uninitialized, lParamDiscrName is Nothing in the Case Else path. Nothing compares
        ' equal to String.Empty, so such nodes fall to a plain copy.
        Dim lParamDiscrName As String
        If iXMLNode.NodeType = XmlNodeType.Document Then
            iXMLNode = CType(iXMLNode, XmlDocument).DocumentElement
            If (iXMLNode Is Nothing) Then
                Return Nothing
            End If
        End If
        Dim cXMLNode As XmlNode
        If Not (iXMLNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/bisp") _
                OrElse Not ((iXMLNode.LocalName = "param") OrElse (iXMLNode.LocalName = "item") OrElse (iXMLNode.LocalName = "command") OrElse (iXMLNode.LocalName = "data_provider")) Then
            cXMLNode = CloneNodeGeneric(iXMLNode, iParentNode, Nothing)
        Else
            Select Case iXMLNode.LocalName
                Case "param"
                    lParamDiscrName = "name"
                Case "item", "command", "data_provider"
                    lParamDiscrName = "type"
                Case Else
                    Log.Trace.Fail("not implemented? ")
            End Select
            ' The attribute's value becomes the new local name only when it is a key of
            ' WADShortNames.def. A bi:param with name="X", where X is a key, becomes bi:X without
            ' a name attribute, and other values are copied unchanged.
            If (lParamDiscrName <> String.Empty) AndAlso WADShortNames.def.ContainsKey(CType(iXMLNode, XmlElement).GetAttribute(lParamDiscrName)) Then
                cXMLNode = CloneNodeGeneric(iXMLNode, iParentNode, CType(iXMLNode, XmlElement).GetAttribute(lParamDiscrName))

                CType(cXMLNode, XmlElement).RemoveAttribute(lParamDiscrName)
            Else
                cXMLNode = CloneNodeGeneric(iXMLNode, iParentNode, Nothing)

            End If
        End If

        Dim cNode As XmlNode
        For Each cNode In iXMLNode.ChildNodes
            If TypeOf cNode Is XmlElement Then
                DeCanonize(cNode, cXMLNode)

            Else
                CloneAndCopyNode(cNode, cXMLNode)
            End If
        Next cNode
        ' As in Canonize, the parent or the newly created document is returned, not the copied
        ' node.
        Return iParentNode

    End Function
    'porting of removal of prefix declaration, could be done more naturally
    Public Shared Function StripBINSPDeclaration(ByVal iString As String) As String
        ' Plain text replacement of one exact spelling, with a leading space and double quotes.
        ' Every occurrence is removed, but declarations with single quotes or other spacing stay.
        Return iString.Replace(" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""", "")
    End Function

    ''' <summary>
    '''   shall return the DPName
    '''   </summary>
    '''   <param name="ixmlnode">a dataprovider node</param>
    '''   <remarks>  </remarks>
    Public Shared Function getPrimaryDPName(ByVal ixmlnode As XmlElement) As String
        ' "%NV%" is returned when the node has no DATA_PROVIDER_REF param.
        Return Simple.getParameterValueOrDefault(ixmlnode, "DATA_PROVIDER_REF", "%NV%")
    End Function
    Enum EnumNameType As Integer
        DPName = 1
        ItemName = 2
    End Enum

    ''' <summary>
    ''' Only the local name is checked. Commands and anything else that is not data_provider count
    ''' as item names.
    ''' </summary>
    Public Shared Function GetNameType(ByVal iNode As XmlElement) As EnumNameType
        Log.Trace.Assert(Not iNode Is Nothing)
        If iNode.LocalName = "data_provider" Then
            Return EnumNameType.DPName
        Else
            Return EnumNameType.ItemName
        End If
    End Function

#Region "GenerateInitialName auxiliary functions"
    ''' <summary>
    ''' Known types are read without the lock. Unknown ones go to ConstructNewShortName, which
    ''' checks the table again under the lock.
    ''' </summary>
    Private Shared Function GetShortNameProposal(ByVal iType As String) As String
        If sShortNames.ContainsKey(iType) Then
            Return CStr(sShortNames.Item(iType))
        Else
            Return WADsBIXDoc.ConstructNewShortName(iType)
        End If
    End Function

    ''' <summary>
    ''' Builds two candidates: the first letter plus each letter after an underscore, and a longer
    ''' alias. TEXT_ELEMENT_ITEM gives TEI, or the alias TEELIT when TEI is taken. The type must
    ''' have at least two characters, or Substring(0, 2) throws.
    ''' </summary>
    Private Shared Function ConstructNewShortName(ByVal iType As String) As String
        Dim lRecommendedShortName As String = iType.Substring(0, 1)
        Dim lEmergencyAlias As String = iType.Substring(0, 2)
        Dim liTemp As Integer
        For liTemp = 1 To iType.Length - 1
            If iType(liTemp - 1) = "_"c Then
                lRecommendedShortName &= iType(liTemp)
                lEmergencyAlias &= iType(liTemp)
            Else
                ' A letter two places after an underscore goes into the alias only, which makes it
                ' longer than the recommended name.
                If liTemp > 1 AndAlso iType(liTemp - 2) = "_"c Then
                    lEmergencyAlias &= iType(liTemp)
                End If
            End If
        Next
        ' The check and the insert share one lock, so concurrent first requests for a type agree
        ' on the same short name.
        SyncLock sShortNames
            If sShortNames.ContainsKey(iType) Then
                Return CStr(sShortNames.Item(iType))
            Else
                If Not sShortNames.ContainsValue(lRecommendedShortName) Then
                    sShortNames.Add(iType, lRecommendedShortName)
                    Return lRecommendedShortName
                ElseIf Not sShortNames.ContainsValue(lEmergencyAlias) Then
                    sShortNames.Add(iType, lEmergencyAlias)
                    Return lEmergencyAlias
                End If
            End If
        End SyncLock
        ' When both candidates are taken, the full type is returned and not stored, so the same
        ' checks repeat on the next call.
        Return iType
    End Function
#End Region

    ''' <summary>
    ''' Unique Initial identifier yield, shorthandednames are used
    ''' </summary>
    ''' <param name="iNameType">DPName, ITEMName</param>
    ''' <remarks>iPrefix need not be specified, could be specified to encopass "DataAreaDP", etc</remarks>
    Public Shared Function GenerateInitialName(ByVal ixDoc As XmlDocument, ByVal iNameType As EnumNameType, Optional ByVal iPrefix As String = Nothing) As String
        ' Every data provider name gets prefix "DP", since the assignment after the Select sets it
        ' in all cases. Item names use the type's short name when proposals are enabled.
        If iNameType = EnumNameType.DPName Then
            Select Case iPrefix
                Case "DATA_AREA_DATA_PROVIDER"
                    iPrefix = "DP"
                Case "SELECTOR_DATA_PROVIDER"
                    iPrefix = "FI"
                Case Else ' "DATA_PROVIDER"
                    iPrefix = "DP"
            End Select
            iPrefix = "DP"
        Else
            ' An omitted or empty prefix gets no short name and becomes "ITEM" below.
            If PubSettings.AppSettings.ShortNameProposals AndAlso iPrefix <> String.Empty Then
                iPrefix = GetShortNameProposal(iPrefix)
            End If
        End If

        If iPrefix = String.Empty Then
            iPrefix = "ITEM"
        End If
        ' The cap applies before the "_n" suffix is added, so a long type gives at most 27
        ' characters plus the suffix.
        If iPrefix.Length > 27 Then
            iPrefix = iPrefix.Substring(0, 27)
        End If

        ' Counts up from 1 until the name is free among both items and data providers. With AI_1
        ' and AI_2 taken, ANALYSIS_ITEM yields AI_3, and an item named DP_1 also pushes data
        ' providers on to DP_2.
        Dim lcount As Integer = 1
        Dim lgenprop As String = iPrefix & "_" & lcount.ToString
        While Not WADsBIXDoc.IsUniqueName(ixDoc, iNameType, lgenprop)
            lcount = lcount + 1
            lgenprop = iPrefix & "_" & lcount.ToString
        End While

        Return lgenprop
    End Function

    Public Shared Function IsLegalName(ByVal iNameType As EnumNameType, ByVal iNameProposal As String) As Boolean
        ' Rejects an empty name and any leading or trailing underscore: "_A" and "A_" are illegal,
        ' "A_B" is legal.
        If iNameProposal = String.Empty OrElse (iNameProposal.EndsWith("_") Or iNameProposal.StartsWith("_")) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Evaluates, wether iNameproposal is still free to be used as a DP.Name or item.Name
    ''' </summary>
    ''' <param name="iNameType"></param>
    ''' <param name="iNameProposal"></param>
    ''' <param name="iCurrentNode">may be Nothing</param>
    ''' <remarks> </remarks>
    Public Shared Function IsUniqueName(ByVal ixDoc As XmlDocument, ByVal iNameType As EnumNameType, ByVal iNameProposal As String, Optional ByVal iCurrentNode As XmlElement = Nothing) As Boolean
        ' A name used by the other kind of element is always taken. For the same kind, no match
        ' means free, two or more matches mean taken, and a single match is free only when it is
        ' iCurrentNode itself, which allows renaming a node to its own name. Matching is exact and
        ' case-sensitive.
        Dim lDocumentNode As XmlDocument
        If ixDoc Is Nothing Then
            lDocumentNode = iCurrentNode.OwnerDocument
        Else
            lDocumentNode = ixDoc
        End If
        ' Empty proposals and proposals containing "?" always count as unique.
        If iNameProposal = String.Empty OrElse iNameProposal.IndexOf("?") > -1 Then
            Return True
        End If
        Dim lXNodeList1, lXNodeList2 As XmlNodeList
        Select Case iNameType
            Case EnumNameType.DPName
                lXNodeList1 = lDocumentNode.SelectNodes("//bi:data_provider[@name='" & iNameProposal & "']", BINamespaceManager.xmlnsmgr)
                lXNodeList2 = lDocumentNode.SelectNodes("//bi:item[@name='" & iNameProposal & "']", BINamespaceManager.xmlnsmgr)
                If Not lXNodeList2 Is Nothing AndAlso (lXNodeList2.Count > 0) Then
                    Return False
                End If
            Case EnumNameType.ItemName
                lXNodeList1 = lDocumentNode.SelectNodes("//bi:item[@name='" & iNameProposal & "']", BINamespaceManager.xmlnsmgr)
                lXNodeList2 = lDocumentNode.SelectNodes("//bi:data_provider[@name='" & iNameProposal & "']", BINamespaceManager.xmlnsmgr)
                If Not lXNodeList2 Is Nothing AndAlso (lXNodeList2.Count > 0) Then
                    Return False
                End If
            Case Else
                Log.Trace.Assert(False)
        End Select
        If (lXNodeList1 Is Nothing) Or (lXNodeList1.Count = 0) Then
            Return True
        ElseIf lXNodeList1.Count > 1 Then
            Return False
        ElseIf Not iCurrentNode Is Nothing AndAlso (lXNodeList1.Item(0) Is iCurrentNode) Then
            Return True
        ElseIf lXNodeList1.Count > 0 Then
            '# letzteres werde keiner je machen, ist aber korrekt
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Makes indexes unique first, then checks that the param children are in ascending index
    ''' order. Only if some index is lower than the one before it are all params moved to the start
    ''' of iNode, sorted by index: 3,1,2 becomes 1,2,3. Every param child needs an integer index,
    ''' since CInt of "" throws.
    ''' </summary>
    Public Shared Sub AlignCollectionMembersByIndex(ByVal iNode As XmlElement)
        Dim lChildNode As XmlNode
        Dim lIndexCounterCompare As Integer
        ' List of Param Elements with aggregat
        Dim lOldParams As ArrayList = New ArrayList
        Dim lParamsByAggregatkey As Hashtable = New Hashtable
        Dim lParamsNewOrder As ArrayList = New ArrayList
        Dim lNewOrderNeeded As Boolean = False
        AssureUniqueCollectionMemberIndices(iNode)
        Dim lMaxIndex As Integer
        Dim lIndexCounter As Integer
        For Each lChildNode In iNode.ChildNodes
            If isParamNode(lChildNode) Then
                lIndexCounterCompare = lIndexCounterCompare + 1
                Dim lIndex As Integer = CInt(CType(lChildNode, XmlElement).GetAttribute("index"))
                ' Hashtable.Add would throw on a repeated index; the preceding
                ' AssureUniqueCollectionMemberIndices call prevents that.
                lParamsByAggregatkey.Add(lIndex, lChildNode)
                ' The comparison is against the previous param's index, which is all the
                ' ascending-order check needs.
                If lMaxIndex > lIndex Then
                    lNewOrderNeeded = True
                End If
                lMaxIndex = lIndex
                lOldParams.Add(lChildNode)
                lParamsNewOrder.Add(lIndex)
            End If
        Next
        If lNewOrderNeeded Then
            lParamsNewOrder.Sort()
            Dim lLastMoved As XmlNode = Nothing
            For Each lIndexSpecifier As Integer In lParamsNewOrder
                Dim lNode As XmlNode = CType(lParamsByAggregatkey(lIndexSpecifier), XmlNode)
                ' InsertAfter with a Nothing reference inserts at the start, so each moved param
                ' lands right after the one before. Non-param children end up after all params.
                lLastMoved = iNode.InsertAfter(lNode, lLastMoved)
            Next lIndexSpecifier
        End If
    End Sub

    ''' <summary>
    ''' The first param with a given index keeps it, and each later duplicate gets the lowest index
    ''' not held by any param child. Indexes 1,1,3 become 1,2,3, and 2,2,1 becomes 2,3,1 because 1
    ''' is already used further on.
    ''' </summary>
    Public Shared Sub AssureUniqueCollectionMemberIndices(ByVal iNode As XmlElement)

        Dim lChildNode As XmlNode
        Dim lIndexIndexCount As ArrayList = New ArrayList
        Dim lCount As Integer

        If (Not (iNode.ChildNodes) Is Nothing) Then
            For Each lChildNode In iNode.ChildNodes
                If isParamNode(lChildNode) Then

                    lCount = lCount + 1
                    ' A param without a parseable index attribute throws here.
                    Dim lIndex As Integer = CInt(CType(lChildNode, XmlElement).GetAttribute("index"))
                    If lIndexIndexCount.Contains(lIndex) Then
                        CType(lChildNode, XmlElement).SetAttribute("index", GetNextFreeIndex(iNode).ToString)
                    Else
                        lIndexIndexCount.Add(lIndex)
                    End If
                End If
            Next

        End If

    End Sub

    ''' calculates lowest free param index
    Public Shared Function GetNextFreeIndex(ByVal iParentTagNode As XmlElement) As Integer
        ' Finds the lowest positive index from 1 to 9999 that no direct param child holds.
        ' Matching is on the attribute text, so "01" does not block 1. Past 9999 the assertion
        ' fires and the function returns Integer's default, 0.
        Log.Debug.Assert(Not iParentTagNode Is Nothing)
        Dim lCounter As Integer = 1
        While lCounter <= 9999
            Dim lNode As XmlElement = CType(iParentTagNode.SelectSingleNode("bi:param[@index='" & lCounter.ToString & "']", BINamespaceManager.xmlnsmgr), XmlElement)
            If lNode Is Nothing Then
                Return lCounter
            End If
            lCounter += 1
        End While
        Log.Debug.Assert(False, "Index > 9999, Index Space Exhausted")

    End Function

#End Region

#Region "Simple Satz creation and manipulation as virtual properties and functions"
    ''' <summary>
    ''' Named-parameter access on one element using the same three-way name dispatch as
    ''' SetXPATHCreating: bare name, "bi:" XPath, or a slash path rewritten by CanonizeXPATH.
    ''' </summary>
    Public Class Simple
#Region "generic param value accessors"

        Public Shared Sub setParameter(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                WADsBIXDoc.CreateOverwriteParamAttribute(iNode, iParamName, "value", iValue)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value", iValue)
            Else
                BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, WADsBIXDoc.CanonizeXPATH(iParamName) & "/@value", iValue)
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the stored value actually changed or had to be created, so
        ''' callers can skip marking the document dirty.
        ''' </summary>
        Public Shared Function setParameterIfDistinct(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String) As Boolean
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                Return WADsBIXDoc.CreateOverwriteParamAttributeIfDistinct(iNode, iParamName, "value", iValue)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Return BExXMLShared.SetXPATHCreatingIfDistinct(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value", iValue)
            Else
                Return BExXMLShared.SetXPATHCreatingIfDistinct(iNode, BINamespaceManager.xmlnsmgr, WADsBIXDoc.CanonizeXPATH(iParamName) & "/@value", iValue)
            End If
        End Function

        Public Shared Sub setParameter(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String, ByVal iText As String)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                ' The first call creates the param with value="" when it is missing, and the
                ' second only adds the text attribute to it.
                WADsBIXDoc.CreateOverwriteParamAttribute(iNode, iParamName, "value", iValue)
                WADsBIXDoc.CreateOverwriteParamAttribute(iNode, iParamName, "text", iText)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value", iValue)
                BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@text", iText)
            Else
                BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, WADsBIXDoc.CanonizeXPATH(iParamName) & "/@value", iValue)
                BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, WADsBIXDoc.CanonizeXPATH(iParamName) & "/@text", iText)
            End If
        End Sub

        ''' <summary>
        ''' Removes every matching node, not just the first, through RemoveXPathNodes.
        ''' </summary>
        Public Shared Sub RemoveParameter(ByVal iNode As XmlElement, ByVal iParamName As String)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                WADsBIXDoc.RemoveXPathNodes(iNode, "bi:param[@name='" & iParamName & "']")
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                WADsBIXDoc.RemoveXPathNodes(iNode, iParamName)
            Else
                WADsBIXDoc.RemoveXPathNodes(iNode, WADsBIXDoc.CanonizeXPATH(iParamName))
            End If
        End Sub

        Public Shared Function getParameterValueOrDefault(ByVal iXMLNode As XmlElement, ByVal iParamName As String, ByVal iDefaultValue As String) As String
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                Return WADsBIXDoc.GetParamValue(iXMLNode, iParamName, iDefaultValue)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Dim lValueObj As Object = BExXMLShared.GetXPATHValueOrDBNULL(iXMLNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value")
                If lValueObj Is DBNull.Value Then
                    Return iDefaultValue
                Else
                    Return CStr(lValueObj)
                End If
            Else
                iParamName = WADsBIXDoc.CanonizeXPATH(iParamName)
                Dim lValueObj As Object = BExXMLShared.GetXPATHValueOrDBNULL(iXMLNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value")
                If lValueObj Is DBNull.Value Then
                    Return iDefaultValue
                Else
                    Return CStr(lValueObj)
                End If
            End If
        End Function
#End Region

        ' expected on command tag, dp tag, item tag
        ' correct rendering order of immediate child dataproviders within the commands data_area, they must be first than the item
        ' assumed to be used in cases in which presumed immediate children DPs may possibly not be so because of manipulations in the XML-Editor
        Public Shared Function AlterDpNodePositionsIfNecessary(ByRef iBodyNode As XmlNode) As Boolean
            ' Walks from iBodyNode up through its ancestors. For each bi:data_provider met on the
            ' way, its non-param children are moved out to sit just before it, in their original
            ' order, and a params-only deep copy is appended as the last child of iBodyNode.
            ' Returns True if any data provider was handled.
            Dim lActiveNode As XmlNode = iBodyNode
            Dim lDPnodes As XmlNode()
            Dim lindex As Integer
            Dim lWasNecessary As Boolean = False
            ' The loop keeps going while a parent exists and ends through the Return below once a
            ' node without a parent is reached.
            While Not lActiveNode.ParentNode Is Nothing OrElse Not lActiveNode.ParentNode Is iBodyNode.OwnerDocument.FirstChild
                If WADsBIXDoc.isDPNode(lActiveNode) Then
                    'get all children of DP
                    Dim lMovedDPnode As XmlNode = lActiveNode.CloneNode(True)
                    Dim liNodes As XmlNodeList = lMovedDPnode.ChildNodes
                    Dim lItem As XmlNode
                    lDPnodes = New XmlNode() {}
                    lindex = 0
                    For Each lItem In liNodes
                        If Not WADsBIXDoc.isParamNode(lItem) Then
                            ReDim Preserve lDPnodes(lindex)
                            lDPnodes.SetValue(lItem, lindex)
                            lindex = lindex + 1
                        End If
                    Next lItem
                    ' move them there
                    Dim lRemovedItem As XmlNode
                    ' The nodes are collected first and removed afterwards, because removing while
                    ' enumerating the live ChildNodes list would skip nodes.
                    For Each lRemovedItem In lDPnodes
                        lMovedDPnode.RemoveChild(lRemovedItem)
                    Next lRemovedItem
                    Dim lRightSideItem As XmlNode = iBodyNode.LastChild
                    iBodyNode.InsertAfter(lMovedDPnode, lRightSideItem)
                    Dim ldone As Boolean = False
                    ' Each move changes the live child list, so the enumeration starts over after
                    ' every single move. Inserting each node before lActiveNode keeps their
                    ' original order.
                    Do
                        ' copy over all of them, one at a time, to where the DP stands
                        ldone = True
                        For Each lItem In lActiveNode.ChildNodes
                            If Not WADsBIXDoc.isParamNode(lItem) Then
                                lActiveNode.ParentNode.InsertBefore(lItem, lActiveNode)
                                ldone = False
                                Exit For
                            End If
                        Next lItem
                    Loop Until ldone
                    ' remove from the other part of DP
                    BExXMLShared.StripNode(lActiveNode)
                    lWasNecessary = True
                End If
                ' not pretty but working, to correct rendering order of immediate child dataproviders within the commands data_area
                If Not lActiveNode.ParentNode Is Nothing Then
                    lActiveNode = lActiveNode.ParentNode
                Else
                    Return lWasNecessary
                End If
            End While
            Return lWasNecessary
        End Function
        'evaluate existence of structure param AND of value param against %NV%
        Public Shared Function hasParameterValue(ByVal iNode As XmlElement, ByVal iParamName As String) As Boolean
            Dim lliResultNode As XmlElement = getExistingParameterNode(iNode, iParamName)

            If lliResultNode Is Nothing Then
                Return False
            ElseIf lliResultNode.HasAttribute("value") AndAlso (lliResultNode.GetAttribute("value") <> "%NV%") Then
                Return True
            ElseIf (Not lliResultNode.FirstChild Is Nothing) AndAlso (lliResultNode.FirstChild.LocalName <> "param" Or lliResultNode.FirstChild.NamespaceURI <> "http://xml.sap.com/2005/01/bi/wad/bisp") Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function getExistingParameterNode(ByVal iNode As XmlElement, ByVal iParamName As String) As XmlElement
            Dim lParamName As String
            Dim lIndex As Integer

            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                ' "X[2]" is turned into bi:param[@name='X' and @index='2']. That string contains
                ' "bi:", so the recursive call selects it directly.
                If isIndexedParameter(iParamName, lParamName, lIndex) Then
                    Return getExistingParameterNode(iNode, "bi:param[@name='" & lParamName & "' and @index='" & lIndex & "']")
                Else
                    Return WADsBIXDoc.GetParamNode(iNode, iParamName)
                End If
#Disable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Return iNode.SelectSingleNode(iParamName, BINamespaceManager.xmlnsmgr)
            Else
                Return iNode.SelectSingleNode(WADsBIXDoc.CanonizeXPATH(iParamName), BINamespaceManager.xmlnsmgr)
#Enable Warning BC42016 ' Konvertierung von "XmlNode" in "XmlElement".
            End If

        End Function

        Public Shared Function getParameterNode(ByVal iNode As XmlElement, ByVal iParamName As String) As XmlElement
            Return getExistingParameterNode(iNode, iParamName)
        End Function


        ''' <summary>
        ''' Needs both brackets, and sets the name only when "[" comes before "]". For "X[2]" it
        ''' gives X and 2. Text between the brackets that is not an integer fails the parse, returns
        ''' False, and the caller then treats "X[a]" as a plain name.
        ''' </summary>
        Private Shared Function isIndexedParameter(ByVal iPN As String, ByRef eParamName As String, ByRef eIndex As Integer) As Boolean
            Dim liOpBr As Integer = iPN.IndexOf("[")
            Dim liCloseBr As Integer = iPN.IndexOf("]")
            If (liOpBr = -1) OrElse (liCloseBr = -1) Then
                Return False
            End If

            If (liOpBr < liCloseBr) Then
                eParamName = iPN.Substring(0, liOpBr)
            End If
            Dim sIndex As String = iPN.Substring(liOpBr + 1, liCloseBr - liOpBr - 1)
            Try
                eIndex = Integer.Parse(sIndex)
                Return True
            Catch ex As Exception
                Log.Debug.Fail("Illegal value in bracket")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Looks first, then creates only what is missing. A plain bare name gets a param with a
        ''' name and no value attribute. An indexed bare name is rewritten to the bi:param selector
        ''' and created through the XPath branch of the recursive call.
        ''' </summary>
        Public Shared Function getParameterNodeCreating(ByVal iNode As XmlElement, ByVal iParamName As String) As XmlElement
            Dim lliResultNode As XmlElement = getExistingParameterNode(iNode, iParamName)
            Dim lIndex As Integer
            Dim lParamName As String
            If Not lliResultNode Is Nothing Then
                Return lliResultNode
            ElseIf iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                If isIndexedParameter(iParamName, lParamName, lIndex) Then
                    Return getParameterNodeCreating(iNode, "bi:param[@name='" & lParamName & "' and @index='" & lIndex & "']")
                Else
                    Return WADsBIXDoc.CreateEmptyParamIfMissing(iNode, iParamName)
                End If
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Return BExXMLShared.SetXPATHCreatingElement(iNode, BINamespaceManager.xmlnsmgr, iParamName)
            Else
                Return BExXMLShared.SetXPATHCreatingElement(iNode, BINamespaceManager.xmlnsmgr, WADsBIXDoc.CanonizeXPATH(iParamName))
            End If
        End Function

    End Class
#End Region
#End Region

#Region "copied over from specctrl"

    ''' <summary>
    ''' Builds location strings rather than XPaths. Each step has the form
    ''' name[samename|position|selector], and steps are joined by "/" from the root down.
    ''' </summary>
    Public Class WADTagLocation

        ''' <summary>
        ''' Counts earlier element siblings whose qualified name equals iName; text and comment
        ''' siblings are skipped.
        ''' </summary>
        Private Shared Function countPrecedingSiblingWithName(ByVal iNode As XmlNode, ByVal iName As String) As Integer
            Dim siblingnode As XmlNode = iNode
            If siblingnode Is Nothing Then
                Return 0
            End If
            Dim len As Integer = 0
            While Not siblingnode.PreviousSibling Is Nothing
                siblingnode = siblingnode.PreviousSibling
                If siblingnode.NodeType = XmlNodeType.Element AndAlso siblingnode.Name = iName Then
                    len = len + 1
                End If
            End While
            Return len
        End Function

        Private Shared Function CountPrecedingSiblings(ByVal iNode As XmlNode) As Integer
            Dim siblingnode As XmlNode = iNode
            If siblingnode Is Nothing Then
                Return 0
            End If
            Dim len As Integer = 0
            While Not siblingnode.PreviousSibling Is Nothing
                siblingnode = siblingnode.PreviousSibling
                If siblingnode.NodeType = XmlNodeType.Element Then
                    len = len + 1
                End If
            End While
            Return len
        End Function
        Public Shared Function GetTagLocation(ByVal iXMLNode As XmlNode) As String
            If iXMLNode Is Nothing Then
                Return ""
            End If
            If iXMLNode.Name = String.Empty Then
                Return ""
            End If
            Dim lXPATH As String = ""
            Dim lIndex As String
            Dim lSibling As String

            lXPATH = iXMLNode.Name & "["
            Dim name As String = iXMLNode.Name

            lSibling = (1 + countPrecedingSiblingWithName(iXMLNode, name)).ToString

            lIndex = (1 + CountPrecedingSiblings(iXMLNode)).ToString
            lXPATH &= (lSibling & ("|" & (lIndex & "|")))

            Dim lhValue As String = ""

            ' An id attribute with no namespace always wins. Otherwise the local name decides:
            ' data_provider and item write their name as @id, command writes @type, and param
            ' writes @name.
            If iXMLNode.NodeType = XmlNodeType.Element Then
                lhValue = CType(iXMLNode, XmlElement).GetAttribute("id", "")
                If lhValue <> String.Empty Then
                    lXPATH &= ("@id='" & (lhValue & "'"))
                Else
                    Select Case iXMLNode.LocalName
                        Case "data_provider", "item"
                            lhValue = CType(iXMLNode, XmlElement).GetAttribute("name")
                            If Not (lhValue = String.Empty) Then
                                lXPATH &= ("@id='" & (lhValue & "'"))
                            End If
                        Case "command"
                            lhValue = CType(iXMLNode, XmlElement).GetAttribute("type")
                            If lhValue <> String.Empty Then
                                lXPATH &= ("@type='" & (lhValue & "'"))
                            End If
                        Case "param"
                            lhValue = CType(iXMLNode, XmlElement).GetAttribute("name")
                            If lhValue <> String.Empty Then
                                lXPATH &= ("@name='" & (lhValue & "'"))
                            End If
                    End Select
                End If
            End If
            lXPATH = lXPATH & "]"
            ' construct nonroot tag based xpath
            If (Not iXMLNode.ParentNode Is Nothing) Then
                iXMLNode = iXMLNode.ParentNode
                ' The walk stops at the document node, so the first step is the root element.
                If iXMLNode.Name <> "" AndAlso iXMLNode.NodeType <> XmlNodeType.Document Then
                    lXPATH = (WADTagLocation.GetTagLocation(iXMLNode) & ("/" & lXPATH))
                End If
            End If

            Return lXPATH
        End Function

        ''' <summary>
        ''' MoveToParent moves the navigator passed in, so callers needing its position should pass
        ''' a clone. Without an id, the name attribute (no namespace) gives the @id.
        ''' </summary>
        Public Shared Function GetTagLocation(ByVal iXMLNode As System.Xml.XPath.XPathNavigator) As String
            If iXMLNode Is Nothing Then
                Return ""
            End If
            If iXMLNode.Name = String.Empty Then
                Return ""
            End If
            Dim lXPATH As String = ""
            Dim lIndex As String

            Dim lSibling As String

            lXPATH = iXMLNode.Name & "["
            Dim name As String = iXMLNode.Name

            ' name() compares qualified names, matching countPrecedingSiblingWithName. Evaluate
            ' returns a Double, which CInt turns into a whole number.
            lSibling = CInt(iXMLNode.Evaluate("1+count(./preceding-sibling::*[name()='" & name & "'])")).ToString
            lIndex = CInt(iXMLNode.Evaluate("1+count(./preceding-sibling::*)")).ToString

            lXPATH &= (lSibling & ("|" & (lIndex & "|")))

            ' Unlike the XmlNode overload, any element falls back to its name attribute and writes
            ' it as @id, so a param renders with @id here instead of @name.
            Dim lHvalue As String = iXMLNode.GetAttribute("id", "")
            If lHvalue = "" Then
                lHvalue = iXMLNode.GetAttribute("name", "")
            End If
            If lHvalue <> String.Empty Then
                lXPATH &= ("@id='" & (lHvalue & "'"))
            End If
            lXPATH = lXPATH & "]"
            ' construct nonroot tag based xpath
            If (iXMLNode.MoveToParent) AndAlso (iXMLNode.Name <> "") Then
                lXPATH = (WADTagLocation.GetTagLocation(iXMLNode) & ("/" & lXPATH))
            End If

            Return lXPATH
        End Function


        ''' <summary>
        ''' A plain record of one location. ToString puts TagLocation before DEPTH even though it is
        ''' declared after it: values A, B, C, depth 2 and location L give A:B:C:L:2, and Nothing
        ''' strings render as empty.
        ''' </summary>
        Friend Structure WADMDItemLocation

            Public OBJECTCAT As String
            Public MDITEMTYPE As String
            Public ID As String
            Public DEPTH As Integer
            Public TagLocation As String
            Public Overrides Function ToString() As String
                Return OBJECTCAT & ":" & MDITEMTYPE & ":" & ID & ":" & TagLocation & ":" & DEPTH.ToString
            End Function
        End Structure


    End Class

#End Region

End Class
