Imports System.IO
Imports System.Xml

Namespace Global.com.sap.bi.et.wad.wadconst

    Public Class BINamespaceManager

        ''' <summary>
        ''' bi: template tags, h: XHTML, m: internal metadata messages.
        ''' </summary>
        Public Shared ReadOnly xmlnsmgr As XmlNamespaceManager = CreateNamespaceManager()

        Public Const standardnmsdeclaration As String = "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:h=""http://www.w3.org/1999/xhtml"" xmlns:m=""http://xml.sap.com/2005/01/bi/wad/metadata/internal1"""

        Private Shared Function CreateNamespaceManager() As XmlNamespaceManager
            Dim lMgr As New XmlNamespaceManager(New NameTable)
            lMgr.AddNamespace("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
            lMgr.AddNamespace("h", "http://www.w3.org/1999/xhtml")
            lMgr.AddNamespace("m", "http://xml.sap.com/2005/01/bi/wad/metadata/internal1")
            Return lMgr
        End Function

    End Class

    Public Class WADDirectories

        ''' <summary>
        ''' The mime folder beside the program: the images previews start from (STDIMG) and the
        ''' metadata.
        ''' </summary>
        Public Shared ReadOnly WADMDLANGMIME As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mime")
        Public Shared ReadOnly WADMDLANGMIME_FN As String = WADMDLANGMIME & Path.DirectorySeparatorChar

    End Class

End Namespace
