' The hosts' part, done once: connects the backend stand-in, translates the sample templates as the
' translation tool does, makes the designer's previews of the translated template and one App
' Studio preview, and prints each file it writes. The first argument is the output folder.

Imports System.IO
Imports System.Xml
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADServices

Module Program

    Sub Main(ByVal iArgs As String())
        Dim lBase As String = AppDomain.CurrentDomain.BaseDirectory
        Dim lOut As String = If(iArgs.Length > 0, Path.GetFullPath(iArgs(0)), Path.Combine(Path.GetTempPath(), "wadservices-example"))
        CommunicationFactory.Connect(Path.Combine(lBase, "backend.xml"))

        Dim lTranslated As String = Path.Combine(lOut, "translated")
        Dim lTask As New WADR3TextMergeTask("")
        lTask.TranslateDirectory(Path.Combine(lBase, "templates"), New String() {"*.htm"}, lTranslated)
        For Each lFile As String In Directory.GetFiles(lTranslated, "*", SearchOption.AllDirectories)
            Console.WriteLine("translated template: " & lFile)
        Next

        Dim lTemplate As New XmlDocument
        lTemplate.Load(Path.Combine(lTranslated, "report.htm"))
        WADPreviewImageGeneration.SetLayoutImages(lTemplate)
        For Each lPlaceholder As XmlElement In lTemplate.SelectNodes("//*[@SAPBWTEMP='REPL']")
            Console.WriteLine("designer preview image: " & lPlaceholder.GetAttribute("src") & lPlaceholder.GetAttribute("style"))
        Next
        Dim lPreviewFN As String = Path.Combine(lOut, "report_preview.htm")
        lTemplate.Save(lPreviewFN)
        Console.WriteLine("designer preview template: " & lPreviewFN)

        Dim lImg As New mshtml.HTMLImgElement
        lImg.width = 200
        lImg.height = 100
        lImg.setAttribute("src", "file:///templates/chart_prev.gif")
        lImg.setAttribute("text0", "CHART_2")
        WADPreviewImageGeneration.MakeLayoutImage(lImg)
        Console.WriteLine("App Studio preview image: " & CStr(lImg.getAttribute("src")))
    End Sub

End Module
