Imports System.IO
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class TranslationTests

    ''' <summary>
    ''' {0} receives the body markup; the bi namespace is declared at the root.
    ''' </summary>
    Private Const cTemplate As String = "<html xmlns='http://www.w3.org/1999/xhtml' xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'><body>{0}</body></html>"

    Private Shared Function WriteTemplate(ByVal iDirFN As String, ByVal iName As String, ByVal iBody As String) As String
        Dim lFN As String = Path.Combine(iDirFN, iName)
        ' Creates subdirectories such as "sub" on demand.
        Directory.CreateDirectory(Path.GetDirectoryName(lFN))
        File.WriteAllText(lFN, String.Format(cTemplate, iBody))
        Return lFN
    End Function

    Private Shared Function NewDir() As String
        ' Each call gives a new GUID directory, so runs never see each other's files.
        Return Path.Combine(Path.GetTempPath(), "wadtranslate_" & Guid.NewGuid().ToString("N"))
    End Function

    <Fact>
    Public Sub TranslateDirectoryWritesTheTemplatesWithTexts()
        Dim lSrc As String = NewDir()
        Dim lTarget As String = NewDir()
        Dim lSrc2 As String = NewDir()
        Dim lTarget2 As String = NewDir()
        ' Report texts are keyed by REPORTNAME and KEY, and message texts by MSGCLASS and MSGID
        ' with type MESSAGE.
        WriteTemplate(lSrc, "a.htm", "<p><bi:text REPORTNAME='ZWAD_TEXTS' KEY='001'>Overview</bi:text></p>")
        WriteTemplate(lSrc, Path.Combine("sub", "b.htm"), "<p><bi:text MSGCLASS='ZWAD' MSGID='001' type='MESSAGE'>Missing</bi:text></p>")
        WriteTemplate(lSrc, "c.htm", "<p>no texts</p>")
        File.WriteAllText(Path.Combine(lSrc, "d.htm"), "<p>not xml")
        CommunicationFactory.Connect(DataFN("backend.xml"))
        Try
            Dim lTask As New WADR3TextMergeTask("")
            ' Each bi:text is replaced by its backend text, and templates are written under their
            ' relative paths. c.htm has no texts and d.htm does not parse, so neither is written.
            lTask.TranslateDirectory(lSrc, New String() {"*.htm"}, lTarget)
            WriteTemplate(lSrc2, "e.htm", "<p><bi:text REPORTNAME='ZWAD_TEXTS' KEY='001'>Overview</bi:text></p>")
            ' The same task is reused for a second directory; its target holds only e.htm, so
            ' nothing from the first run carries over.
            lTask.TranslateDirectory(lSrc2, New String() {"*.htm"}, lTarget2)
        Finally
            CommunicationFactory.Disconnect()
        End Try
        Assert.Contains("<p>Sales overview</p>", File.ReadAllText(Path.Combine(lTarget, "a.htm")))
        Assert.Contains("<p>Item &amp;1 not found</p>", File.ReadAllText(Path.Combine(lTarget, "sub", "b.htm")))
        Assert.False(File.Exists(Path.Combine(lTarget, "c.htm")))
        Assert.False(File.Exists(Path.Combine(lTarget, "d.htm")))
        Assert.Equal(New String() {Path.Combine(lTarget2, "e.htm")}, Directory.GetFiles(lTarget2, "*", SearchOption.AllDirectories))

        ' With a source that does not parse, its raw content is written over the target, replacing
        ' the translated a.htm.
        WADBITEXT.DocumentTextReplace(Path.Combine(lSrc, "d.htm"), Path.Combine(lTarget, "a.htm"))
        Assert.Equal("<p>not xml", File.ReadAllText(Path.Combine(lTarget, "a.htm")))
    End Sub

    <Fact>
    Public Sub TranslateFileRewritesItInPlaceByTheKeyRules()
        ' Covers key variants: REPORTKEY beside an empty ABAPREPORTNAME, lowercase msgno,
        ' MESSAGELONG reading the long text, a missing key and an unknown key.
        Dim lFN As String = WriteTemplate(NewDir(), "t.htm",
            "<p><bi:text ABAPREPORTNAME='' REPORTNAME='ZWAD_TEXTS' REPORTKEY='001'>r</bi:text></p>" &
            "<p><bi:text MSGCLASS='ZWAD' msgno='001' type='MESSAGE'>s</bi:text></p>" &
            "<p><bi:text MSGCLASS='ZWAD' MSGID='001' type='MESSAGELONG'>l</bi:text></p>" &
            "<p><bi:text REPORTNAME='ZWAD_TEXTS'>no key</bi:text> / <bi:text REPORTNAME='ZWAD_TEXTS' KEY='999'>unknown</bi:text></p>")
        CommunicationFactory.Connect(DataFN("backend.xml"))
        Try
            Dim lTask As New WADR3TextMergeTask("")
            lTask.TranslateFile(lFN)
        Finally
            CommunicationFactory.Disconnect()
        End Try
        ' Texts without a usable key keep their own content. The Replace calls remove line feeds
        ' and doubled spaces, so the match does not depend on the output's formatting.
        Assert.Contains("<p>Sales overview</p><p>Item &amp;1 not found</p><p>The item &amp;1 is not in the template.</p><p>no key / unknown</p>", File.ReadAllText(lFN).Replace(vbLf, "").Replace("  ", ""))
    End Sub

End Class
