' Stand-in for the backend system's connection and text pool, which can't be had here. The
' backend is a small XML data file: <backend supportpackage="8"> with <report program= key=>
' report texts and <message class= no= longtext=> message short texts.

Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Global.com.sap.bi.et.Communication

    Public Class CommunicationFactory

        Friend Shared sBackend As XmlDocument

        Public Shared ReadOnly Property Connected() As Boolean
            Get
                Return sBackend IsNot Nothing
            End Get
        End Property

        Public Shared Sub Connect(ByVal iDataFileFN As String)
            Dim lBackend As New XmlDocument
            lBackend.Load(iDataFileFN)
            sBackend = lBackend
        End Sub

        Public Shared Sub Disconnect()
            sBackend = Nothing
        End Sub

    End Class

    Public Class BExTextPool

        ''' <summary>
        ''' The first element of that name whose two key attributes hold the keys, or Nothing
        ''' without a connection.
        ''' </summary>
        Private Shared Function FindText(ByVal iName As String, ByVal iKeyAttr1 As String, ByVal iKey1 As String, ByVal iKeyAttr2 As String, ByVal iKey2 As String) As XmlElement
            If Not CommunicationFactory.Connected Then
                Return Nothing
            End If
            For Each lText As XmlElement In CommunicationFactory.sBackend.DocumentElement.SelectNodes(iName)
                If lText.GetAttribute(iKeyAttr1) = iKey1 AndAlso lText.GetAttribute(iKeyAttr2) = iKey2 Then
                    Return lText
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The report text of program iKey1 and text key iKey2; with iIsReportText False the short
        ''' text of message class iKey1, number iKey2, its &amp;N filled from iParams.
        ''' </summary>
        Public Shared Function BWMessage(ByVal iKey1 As String, ByVal iKey2 As String, ByVal iDefault As String, Optional ByVal iIsReportText As Boolean = True, Optional ByVal iParams As String() = Nothing) As String
            If iIsReportText Then
                Dim lReport As XmlElement = FindText("report", "program", iKey1, "key", iKey2)
                If lReport Is Nothing Then
                    Return iDefault
                End If
                Return lReport.InnerText
            End If
            Dim lMessage As XmlElement = FindText("message", "class", iKey1, "no", iKey2)
            If lMessage Is Nothing Then
                Return iDefault
            End If
            Return ReplaceParametersAsInMessages(lMessage.InnerText, iParams)
        End Function

        Public Shared Function BWMessageLongText(ByVal iMsgClass As String, ByVal iMsgNo As String, ByVal iDefault As String, ByVal iParams As String()) As String
            Dim lMessage As XmlElement = FindText("message", "class", iMsgClass, "no", iMsgNo)
            If lMessage Is Nothing OrElse Not lMessage.HasAttribute("longtext") Then
                Return iDefault
            End If
            Return ReplaceParametersAsInMessages(lMessage.GetAttribute("longtext"), iParams)
        End Function

        ''' <summary>
        ''' The short text with its &amp;N left in; eHasLongText tells whether a long text exists.
        ''' </summary>
        Public Shared Function BWMessageRaw(ByVal iMsgClass As String, ByVal iMsgNo As String, ByVal iDefault As String, ByRef eHasLongText As Boolean) As String
            Dim lMessage As XmlElement = FindText("message", "class", iMsgClass, "no", iMsgNo)
            If lMessage Is Nothing Then
                Return iDefault
            End If
            eHasLongText = lMessage.HasAttribute("longtext")
            Return lMessage.InnerText
        End Function

        ''' <summary>
        ''' &amp;N becomes iParams(N); an &amp;N without a value stays as it is.
        ''' </summary>
        Public Shared Function ReplaceParametersAsInMessages(ByVal iText As String, ByVal iParams As String()) As String
            If iText Is Nothing OrElse iParams Is Nothing Then
                Return iText
            End If
            Return Regex.Replace(iText, "&(\d)", Function(m As Match)
                                                     Dim lNr As Integer = CInt(m.Groups(1).Value)
                                                     If lNr < iParams.Length AndAlso iParams(lNr) IsNot Nothing Then
                                                         Return iParams(lNr)
                                                     End If
                                                     Return m.Value
                                                 End Function)
        End Function

    End Class

End Namespace
