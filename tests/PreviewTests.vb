Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.WADServices
Imports Xunit

Public Class PreviewTests

    ''' <summary>The size of the PNG file a file:// URL points at.</summary>
    Private Shared Function ImageSize(ByVal iURL As String) As Size
        ' Bitmap keeps its file open while loaded, so Using releases it once the size has been
        ' read.
        Using lImage As New Bitmap(New Uri(iURL).LocalPath)
            Return lImage.Size
        End Using
    End Function

    <Fact>
    Public Sub SetLayoutImagesDrawsImgAndDivPlaceholders()
        ' Placeholders are marked by SAPBWTEMP='REPL'. An img gets a generated PNG in src, and a
        ' div gets it as the background-image url of its style in place of old.gif; both are sized
        ' from their width and height attributes.
        Dim lDoc As New XmlDocument
        lDoc.LoadXml("<html xmlns='http://www.w3.org/1999/xhtml'><body>" &
                     "<img SAPBWTEMP='REPL' type='ITEM' width='200' height='120' text0='CHART_1'/>" &
                     "<div SAPBWTEMP='REPL' type='DATA_PROVIDER' width='300' height='150' style='width:300px; background-image:url(old.gif)'/>" &
                     "</body></html>")
        WADPreviewImageGeneration.SetLayoutImages(lDoc)
        Dim lImg As XmlElement = CType(lDoc.SelectSingleNode("//h:img", cNS), XmlElement)
        Assert.Matches("^file://.*gen_prevgenbmp\d+\.png$", lImg.GetAttribute("src"))
        Assert.Equal(New Size(200, 120), ImageSize(lImg.GetAttribute("src")))
        Dim lStyle As String = CType(lDoc.SelectSingleNode("//h:div", cNS), XmlElement).GetAttribute("style")
        ' Group 1 takes everything between "url(" and the last ")" of the style.
        Dim lURL As String = System.Text.RegularExpressions.Regex.Match(lStyle, "url\((.*)\)").Groups(1).Value
        Assert.Equal(New Size(300, 150), ImageSize(lURL))
    End Sub

    ''' <summary>The designer's preview of the last placeholder: its src, or "" when none was made.</summary>
    Private Shared Function DesignerSrc(ByVal iPlaceholder As String) As String
        ' Wraps the snippet in an XHTML body, runs the generation and returns the src of the last
        ' img, so a snippet with two placeholders reports on the second one.
        Dim lDoc As New XmlDocument
        lDoc.LoadXml("<html xmlns='http://www.w3.org/1999/xhtml'><body>" & iPlaceholder & "</body></html>")
        WADPreviewImageGeneration.SetLayoutImages(lDoc)
        Return CType(lDoc.SelectSingleNode("(//h:img)[last()]", cNS), XmlElement).GetAttribute("src")
    End Function

    <Fact>
    Public Sub DesignerPreviewRules()
        ' A TEXT placeholder keeps its width, but its height becomes 20 whatever height it states.
        Assert.Equal(New Size(90, 20), ImageSize(DesignerSrc("<img SAPBWTEMP='REPL' type='TEXT' width='90' height='100' text0='T'/>")))
        ' An item with withinTNT='X' becomes 200 by 22 regardless of its own size.
        Assert.Equal(New Size(200, 22), ImageSize(DesignerSrc("<img SAPBWTEMP='REPL' type='ITEM' width='300' height='300' withinTNT='X'/>")))
        Assert.Equal(New Size(120, 40), ImageSize(DesignerSrc("<img SAPBWTEMP='REPL' type='IFRAME' width='120' height='40' text0='http://x'/>")))
        ' A height of 0 still yields an image, 1 pixel high.
        Assert.Equal(New Size(50, 1), ImageSize(DesignerSrc("<img SAPBWTEMP='REPL' width='50' height='0'/>")))
        ' fixwidth 100% takes the width from the element whose id is the placeholder id plus
        ' _WRAPPER, here 420, and fixheight 70 gives the height.
        Assert.Equal(New Size(420, 70), ImageSize(DesignerSrc("<div id='P1_WRAPPER' width='420'><img id='P1' SAPBWTEMP='REPL' type='ITEM' fixwidth='100%' fixheight='70'/></div>")))
        ' Without the backend settings used below, a width of 5001 gives no image and src stays
        ' empty.
        Assert.Equal("", DesignerSrc("<img SAPBWTEMP='REPL' type='ITEM' width='5001' height='10'/>"))
        ' Only text2 differs between the two placeholders, yet their src values differ, so text2
        ' takes part in what the preview is made from.
        Assert.NotEqual(DesignerSrc("<img SAPBWTEMP='REPL' type='ITEM' width='90' height='50' text0='A' text2='x'/>"), DesignerSrc("<img SAPBWTEMP='REPL' type='ITEM' width='90' height='50' text0='A' text2='y'/>"))
        ' An IFRAME and an ITEM share src frame.gif; the ITEM's image, the last one, must be black
        ' at its left edge on row 40.
        Using lFramed As New Bitmap(New Uri(DesignerSrc("<img SAPBWTEMP='REPL' type='IFRAME' src='frame.gif' width='100' height='60'/><img SAPBWTEMP='REPL' type='ITEM' src='frame.gif' width='100' height='60'/>")).LocalPath)
            Assert.Equal(Color.Black.ToArgb(), lFramed.GetPixel(0, 40).ToArgb())
        End Using

        ' An image stored under a generated key is drawn as the background of any placeholder
        ' naming that key in dynbgimagekey, so the 40x40 red fill shows at point (10,30).
        Dim lKey As String = WADDynamicImageCache.GenerateKey()
        Using lRed As New Bitmap(40, 40)
            Graphics.FromImage(lRed).Clear(Color.Red)
            WADDynamicImageCache.StoreImage(lKey, lRed)
            Dim lDynamic As String = "<img SAPBWTEMP='REPL' type='ITEM' width='100' height='60' dynbgimagekey='" & lKey & "'/>"
            Using lImage As New Bitmap(New Uri(DesignerSrc(lDynamic)).LocalPath)
                Assert.Equal(Color.Red.ToArgb(), lImage.GetPixel(10, 30).ToArgb())
            End Using

            ' Under the backend_sp8 settings, the width of 5001 now gives a full 5001x10 image,
            ' and the dynamic background still applies.
            CommunicationFactory.Connect(DataFN("backend_sp8.xml"))
            Try
                Assert.Equal(New Size(5001, 10), ImageSize(DesignerSrc("<img SAPBWTEMP='REPL' type='ITEM' width='5001' height='10'/>")))
                Using lImage As New Bitmap(New Uri(DesignerSrc(lDynamic)).LocalPath)
                    Assert.Equal(Color.Red.ToArgb(), lImage.GetPixel(10, 30).ToArgb())
                End Using
            Finally
                CommunicationFactory.Disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AppStudioPreviewOfImgAndDiv()
        ' MakeLayoutImage keeps the original size in owidth and oheight and the style width in
        ' iwidth. iheight is empty because no style height was set, and Convert.ToString turns
        ' Nothing into "".
        Dim lImg As New mshtml.HTMLImgElement
        lImg.width = 150
        lImg.height = 80
        lImg.style.width = "150px"
        lImg.setAttribute("src", "file:///tmp/nowhere/chart_prev.gif")
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lImg))
        Assert.Equal("150|80|150|80|150px|", lImg.getAttribute("owidth") & "|" & lImg.getAttribute("oheight") & "|" & lImg.getAttribute("width") & "|" & lImg.getAttribute("height") & "|" & lImg.getAttribute("iwidth") & "|" & Convert.ToString(lImg.getAttribute("iheight")))
        Assert.Equal(New Size(150, 80), ImageSize(CStr(lImg.getAttribute("src"))))
        ' A second call returns False once a preview exists; passing True forces a new one.
        Assert.False(WADPreviewImageGeneration.MakeLayoutImage(lImg))
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lImg, True))

        Dim lWide As New mshtml.HTMLImgElement
        ' fixwidth 100% on an img takes the parent's style width: 402px yields an image 400 wide.
        lWide.Parent = New mshtml.HTMLDivElement
        lWide.Parent.style.width = "402px"
        lWide.height = 80
        lWide.setAttribute("fixwidth", "100%")
        lWide.setAttribute("src", "file:///tmp/nowhere/chart_prev.gif")
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lWide))
        Assert.Equal(New Size(400, 80), ImageSize(CStr(lWide.getAttribute("src"))))

        ' A div is sized from ClientSize. Without SAPBWPACK the call returns True but keeps the
        ' existing background; with SAPBWPACK='X' a 120x60 image replaces it.
        Dim lDiv As New mshtml.HTMLDivElement
        lDiv.ClientSize = New Size(120, 60)
        lDiv.setAttribute("src", "file:///tmp/nowhere/chart_prev.gif")
        lDiv.style.backgroundImage = "url(file:///tmp/old.png)"
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lDiv))
        Assert.Equal("url(file:///tmp/old.png)", lDiv.style.backgroundImage)
        lDiv.setAttribute("SAPBWPACK", "X")
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lDiv))
        Dim lURL As String = lDiv.style.backgroundImage
        ' Substring(4, Length - 5) strips "url(" and the closing ")".
        Assert.Equal(New Size(120, 60), ImageSize(lURL.Substring(4, lURL.Length - 5)))

        CommunicationFactory.Connect(DataFN("backend_sp8.xml"))
        Try
            ' The background is pointed at a file in a directory that does not exist; with both
            ' flags True the call puts a new image in place of the lost reference.
            lDiv.style.backgroundImage = "url(file://" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "gen_prev_lost.png") & ")"
            Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lDiv, True, True))
            Assert.DoesNotContain("gen_prev_lost.png", lDiv.style.backgroundImage)
        Finally
            CommunicationFactory.Disconnect()
        End Try
    End Sub

End Class
