Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Global.com.sap.bi.et.common.BExXMLServices

    Public Class BExXMLDoc
        Inherits XmlDocument

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' A document whose root is a deep copy of iElement.
        ''' </summary>
        Public Sub New(ByVal iElement As XmlElement)
            MyBase.New()
            AppendChild(ImportNode(iElement, True))
        End Sub

        Public Sub LoadFileFN(ByVal iFileFN As String)
            Load(BExFileServices.ResolveFilename(iFileFN))
        End Sub

        ''' <summary>
        ''' Creates the file's folder when it is missing.
        ''' </summary>
        Public Overrides Sub Save(ByVal iFileFN As String)
            BExFileServices.CreatePath(BExFileServices.ExtractPath(iFileFN))
            MyBase.Save(iFileFN)
        End Sub

    End Class

    Public Class BExXMLShared

        ''' <summary>
        ''' iNewNode takes iOldNode's place and is returned.
        ''' </summary>
        Public Shared Function replaceNode(ByVal iOldNode As XmlNode, ByVal iNewNode As XmlNode) As XmlNode
            iOldNode.ParentNode.ReplaceChild(iNewNode, iOldNode)
            Return iNewNode
        End Function

        Public Shared Function replaceWithTextNode(ByVal iNode As XmlNode, ByVal iText As String) As XmlNode
            Return replaceNode(iNode, iNode.OwnerDocument.CreateTextNode(iText))
        End Function

        Public Shared Sub removeAllChildren(ByVal iNode As XmlNode)
            While iNode.HasChildNodes
                iNode.RemoveChild(iNode.FirstChild)
            End While
        End Sub

        Public Shared Sub StripNode(ByVal iNode As XmlNode)
            iNode.ParentNode.RemoveChild(iNode)
        End Sub

        ''' <summary>
        ''' Sets the attribute or the element text that iXPath selects, creating what is missing.
        ''' </summary>
        Public Shared Sub SetXPATHCreating(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String, ByVal iValue As String)
            SelectCreating(iNode, iNSMgr, iXPath).InnerText = iValue
        End Sub

        ''' <summary>
        ''' As SetXPATHCreating; True only when something changed.
        ''' </summary>
        Public Shared Function SetXPATHCreatingIfDistinct(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String, ByVal iValue As String) As Boolean
            Dim lOldValue As Object = GetXPATHValueOrDBNULL(iNode, iNSMgr, iXPath)
            If lOldValue IsNot DBNull.Value AndAlso CStr(lOldValue) = iValue Then
                Return False
            End If
            SetXPATHCreating(iNode, iNSMgr, iXPath, iValue)
            Return True
        End Function

        Public Shared Function SetXPATHCreatingElement(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As XmlElement
            Return CType(SelectCreating(iNode, iNSMgr, iXPath), XmlElement)
        End Function

        ''' <summary>
        ''' The selected attribute's value or element's text; DBNull.Value when nothing is selected.
        ''' </summary>
        Public Shared Function GetXPATHValueOrDBNULL(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As Object
            Dim lNode As XmlNode = iNode.SelectSingleNode(iXPath, iNSMgr)
            If lNode Is Nothing Then
                Return DBNull.Value
            End If
            Return lNode.InnerText
        End Function

        ''' <summary>
        ''' Follows iXPath step by step ("/" outside predicates). A step that selects nothing is
        ''' created: "@a" as an attribute, "p:e[@a='1' and @b="2"]" as an element of p's namespace
        ''' with those attributes.
        ''' </summary>
        Private Shared Function SelectCreating(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As XmlNode
            Dim lNode As XmlNode = iNode
            For Each lStep As String In Regex.Split(iXPath, "/(?![^\[]*\])")
                Dim lNext As XmlNode = lNode.SelectSingleNode(lStep, iNSMgr)
                If lNext Is Nothing AndAlso lStep.StartsWith("@") Then
                    lNext = lNode.Attributes.Append(lNode.OwnerDocument.CreateAttribute(lStep.Substring(1)))
                ElseIf lNext Is Nothing Then
                    Dim lName As Match = Regex.Match(lStep, "^(?:([^:\[]+):)?([^\[]+)")
                    Dim lPrefix As String = lName.Groups(1).Value
                    Dim lElement As XmlElement = lNode.OwnerDocument.CreateElement(lPrefix, lName.Groups(2).Value, iNSMgr.LookupNamespace(lPrefix))
                    For Each lAttribute As Match In Regex.Matches(lStep, "@([\w.-]+)\s*=\s*(['""])(.*?)\2")
                        lElement.SetAttribute(lAttribute.Groups(1).Value, lAttribute.Groups(3).Value)
                    Next
                    lNext = lNode.AppendChild(lElement)
                End If
                lNode = lNext
            Next
            Return lNode
        End Function

        ''' <summary>
        ''' A relative path from iAncestor down to iNode, by local name, namespace and position, so
        ''' that it finds the corresponding node under a copy of iAncestor.
        ''' </summary>
        Public Shared Function ConstructXPATH(ByVal iNode As XmlNode, ByVal iAncestor As XmlNode) As String
            Dim lPath As String = ""
            While iNode IsNot Nothing AndAlso iNode IsNot iAncestor
                Dim lPosition As Integer = 1
                Dim lSibling As XmlNode = iNode.PreviousSibling
                While lSibling IsNot Nothing
                    If lSibling.LocalName = iNode.LocalName AndAlso lSibling.NamespaceURI = iNode.NamespaceURI Then
                        lPosition += 1
                    End If
                    lSibling = lSibling.PreviousSibling
                End While
                lPath = "/*[local-name()='" & iNode.LocalName & "' and namespace-uri()='" & iNode.NamespaceURI & "'][" & lPosition & "]" & lPath
                iNode = iNode.ParentNode
            End While
            Return "." & lPath
        End Function

        ''' <summary>
        ''' iElement and its descendants in iNSURI take iPrefix; "" removes the prefix.
        ''' </summary>
        Public Shared Sub ForcePrefix(ByVal iElement As XmlElement, ByVal iPrefix As String, ByVal iNSURI As String)
            If iElement.NamespaceURI = iNSURI Then
                iElement.Prefix = iPrefix
            End If
            For Each lChild As XmlNode In iElement.ChildNodes
                If TypeOf lChild Is XmlElement Then
                    ForcePrefix(CType(lChild, XmlElement), iPrefix, iNSURI)
                End If
            Next
        End Sub

    End Class

End Namespace
