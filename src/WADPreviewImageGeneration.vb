' Turns layout placeholders of a page template into generated preview bitmaps. It works either on
' a live mshtml element (MakeLayoutImage with an IHTMLElement) or on an XmlDocument, where
' SetLayoutImages passes each marked img and div to the XmlElement overload. Each entry point
' settles the canvas size from fixwidth/fixheight, then picks a MakeImg* routine from the type
' attribute. That routine fills BExImgSettings with five text lines, size and style, has
' WADImgTransformers.MakeImage write a file into the scratch mime directory, and points src or a
' CSS url at it. Styles, backgrounds, textures and icons come from shared Hashtable caches, with a
' separate path when info.Backend.isMinimumSP8 is true.
Option Explicit On 
Option Strict On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

''' 
''' <summary>Interface preview generation
''' </summary>
''' <remarks>
''' Function MakeLayoutImage is used by WAD for previews<br></br>
''' </remarks>
''' 
Public Class WADPreviewImageGeneration

    ''' <summary>
    ''' Shared item settings with a 160 by 100 canvas, built on the item look of sImgStyleText; used
    ''' as the template for ITEM and DATA_PROVIDER previews.
    ''' </summary>
    Private Shared sImgSettingsItem As WADImgTransformers.BExImgSettings

    ''' <summary>
    ''' Style for IFRAME previews and for unknown types in MakeImgElse; built in the constructor
    ''' from sImgStyleText while that still holds the item fonts and black border.
    ''' </summary>
    Private Shared sImgStyleIFrame As WADImgTransformers.BExImgStyle
    ''' <summary>
    ''' Once the constructor has finished, holds the text-item look (text fonts, transparent
    ''' background, cornsilk border) that MakeImgTEXT starts from.
    ''' </summary>
    Private Shared sImgStyleText As WADImgTransformers.BExImgStyle
    '' can be used for testing purposes
    Private Shared cDEFAULTBORDERCOLOR As Color = Color.Black
    ''' <summary>
    ''' Fallback picture for any background, texture or icon that cannot be loaded; it is a blank
    ''' 100 by 100 bitmap if its own file is missing.
    ''' </summary>
    Private Shared sbmpUnknown As Bitmap
    ''' <summary>
    ''' Background tile for every item on the SP8 path while the DEFAULT_BACKGROUND_IMAGES registry
    ''' flag is on, which is its default.
    ''' </summary>
    Private Shared sDefaultBackgroundForAllItems As Bitmap

    '' option to generate only the background of the preview images
    '' based on the application setting "WAD", "ONLYBACKGROUND" (default False)
    Private Shared mOnlyBackgroundOfThePreview As Boolean = False

    ''' <summary>
    ''' Values of the type attribute that select a MakeImg* routine; the string comparisons are
    ''' case-sensitive, so a value such as 'iframe' falls through to MakeImgElse.
    ''' </summary>
    Private Const cDIVIMGTYPE_IFRAME As String = "IFRAME"
    Private Const cDIVIMGTYPE_DATA_PROVIDER As String = "DATA_PROVIDER"
    Private Const cDIVIMGTYPE_TEXT As String = "TEXT"
    Private Const cDIVIMGTYPE_ITEM As String = "ITEM"
    ''' <summary>Caches of background images, textures, icons and styles</summary>
    ''' <remarks>Caching of textures avoids reloading them from disk. The entries are held statically
    ''' and are never released to the garbage collector.
    ''' </remarks>
    Private Shared sBGImages As New Hashtable()
    ''' <summary>
    ''' Textures keyed by source URL, after the SP8 renaming where that applies; on the older path a
    ''' cached Nothing means no texture and is not retried.
    ''' </summary>
    Private Shared sTextures As New Hashtable()
    ''' <summary>
    ''' Icon bitmaps keyed by source URL; the first lookup of a URL decides its entry for the rest
    ''' of the process.
    ''' </summary>
    Private Shared sIconImages As New Hashtable()
    ''' <summary>
    ''' Top icons keyed by URL; Nothing is a valid cached value here and means the item has no top
    ''' icon.
    ''' </summary>
    Private Shared sTopIconImages As New Hashtable()
    ''' <summary>
    ''' Maps a composite key (canvas, texture, style string, default style key) to a BExImgStyle;
    ''' the stored object is handed to every later settings instance with the same key, so it is
    ''' shared rather than per image.
    ''' </summary>
    Private Shared sStyles As New Hashtable()

    ''' <summary>
    ''' Runs once before any other member is used; it loads the fallback bitmaps and prepares the
    ''' three default styles that the MakeImg* routines copy from.
    ''' </summary>
    Shared Sub New()

        ' Read a single time when the class is first touched, so a later change of the registry
        ' value is not seen by this process.
        mOnlyBackgroundOfThePreview = BExRegistryServices.GetRegAppSettingBool("WAD", "ONLYBACKGROUND", False)

        Try
            ' The file lives in the language mime directory under STDIMG; if it is missing, the
            ' Bitmap constructor throws and the Catch substitutes an empty 100 by 100 bitmap.
            sbmpUnknown = New Bitmap(String.Concat(WAD.wadconst.WADDirectories.WADMDLANGMIME_FN, "STDIMG\unknown_preview.gif"))
        Catch ex1 As Exception
            Log.Debug.Exception("$NAY: Resource not found " & WAD.wadconst.WADDirectories.WADMDLANGMIME_FN & "STDIMG\unknown_preview.gif", ex1)
            sbmpUnknown = New Bitmap(100, 100)
        End Try

        ' Only SP8 backends get a dedicated default item background; older ones take a copy of the
        ' unknown bitmap, so the field is never Nothing.
        If info.Backend.isMinimumSP8 Then
            Try
                sDefaultBackgroundForAllItems = New Bitmap(String.Concat(WAD.wadconst.WADDirectories.WADMDLANGMIME_FN, "STDIMG\default_bg_item.gif"))
            Catch ex1 As Exception
                Log.Debug.Exception("$NAY: Resource not found " & WAD.wadconst.WADDirectories.WADMDLANGMIME_FN & "STDIMG\default_bg_item.gif", ex1)
                sDefaultBackgroundForAllItems = New Bitmap(sbmpUnknown)
            End Try
        Else
            sDefaultBackgroundForAllItems = New Bitmap(sbmpUnknown)
        End If

        Try
            ' Fills a shared field of WADImgTransformers; on failure the field keeps its previous
            ' value and only a debug entry is written.
            WADImgTransformers.sGradeVertical = New Bitmap(String.Concat(WAD.wadconst.WADDirectories.WADMDLANGMIME_FN, "STDIMG\gradevertical.bmp"))
        Catch ex1 As Exception
            Log.Debug.Exception("$NAY: Resource not found " & WAD.wadconst.WADDirectories.WADMDLANGMIME_FN & "STDIMG\gradevertical.bmp", ex1)
        End Try
        ' Order matters here: sImgStyleText first gets the item fonts, colors and black border,
        ' then sImgSettingsItem and sImgStyleIFrame are built from it, and only afterwards is it
        ' switched to the text look.
        sImgStyleText = New WADImgTransformers.BExImgStyle(Nothing)
        sImgStyleText.FGFonts = New Font() {WADImgTransformers.cItemFont0, WADImgTransformers.cItemFont1, _
                                            WADImgTransformers.cItemFont2, WADImgTransformers.cItemFont3}
        sImgStyleText.BackgroundColor = WADImgTransformers.cColorBackground
        sImgStyleText.FGColors = New Color() {WADImgTransformers.cTextColor0, WADImgTransformers.cTextColor1, _
                                              WADImgTransformers.cTextColor2, Color.Magenta}
        sImgStyleText.Borderwidth = 1
        sImgStyleText.BorderColor = cDEFAULTBORDERCOLOR

        sImgSettingsItem = New WADImgTransformers.BExImgSettings(sImgStyleText) 
        ' Default item canvas of 160 by 100, the same numbers extractSize falls back to.
        sImgSettingsItem.Size = New Size(160, 100)
        sImgStyleIFrame = New WADImgTransformers.BExImgStyle(sImgStyleText, "FRAME") 

        sImgSettingsItem.fStyle.TextXOffset = WADImgTransformers.cTextXOffset 'yes, that is odd and this is just to get what the user gets in the browser 

        ' From here on sImgStyleText is changed to the text-item look; sImgSettingsItem and
        ' sImgStyleIFrame were already constructed above.
        sImgStyleText.FGFonts = New Font() {WADImgTransformers.cTextFont0, WADImgTransformers.cTextFont1, _
                                            WADImgTransformers.cTextFont2, WADImgTransformers.cTextFont3}
        sImgStyleText.BackgroundColor = Color.Transparent
        sImgStyleText.Borderwidth = 1
        sImgStyleText.BorderColor = Color.Cornsilk

    End Sub

    ''' <summary>Used to be "WGP_GenLayoutImages"
    ''' Replace layout images - all must be replaced with our own generated template images (because of JS swapping background for
    ''' box and text.
    ''' </summary>
    Public Shared Sub SetLayoutImages(ByVal iXMLDoc As XmlDocument, Optional ByVal iTraceDir As String = Nothing)
        Dim lImageNodeList As System.Xml.XmlNodeList
        ' Only elements marked SAPBWTEMP='REPL' in the h namespace are regenerated, and all img
        ' elements are handled before any div.
        lImageNodeList = iXMLDoc.SelectNodes("//h:img[@SAPBWTEMP='REPL']", WAD.wadconst.BINamespaceManager.xmlnsmgr)
        ' When verbose tracing is on and the caller gave no directory, one trace directory is
        ' created per call, so every image of this document traces into the same place.
        If BExTrace.TrcApp.TraceVerbose AndAlso iTraceDir Is Nothing Then
            iTraceDir = BExFileServices.GetUniqueTraceDir("SetLayoutImages")
        End If

        For Each lLayoutNode As System.Xml.XmlElement In lImageNodeList
            WADPreviewImageGeneration.MakeLayoutImage(lLayoutNode, iTraceDir)
        Next

        ' The div list is selected only after the img loop has finished, so it sees the tree as
        ' the img pass left it.
        lImageNodeList = iXMLDoc.SelectNodes("//h:div[@SAPBWTEMP='REPL']", WAD.wadconst.BINamespaceManager.xmlnsmgr)
        For Each lLayoutNode As System.Xml.XmlElement In lImageNodeList
            WADPreviewImageGeneration.MakeLayoutImage(lLayoutNode, iTraceDir)
        Next

    End Sub

#Region "Interface Preview Generation for App Studio"

    '' used by App Studio: since the DIV is declared to be of a certain size, the canvas shall grow proportionally to this size:
    '' it is fix to the size of the HTML-replacing enclosing DIV itself
    Public Shared Function MakeLayoutImage(ByVal cImgEl As mshtml.IHTMLElement, Optional ByVal iForced As Boolean = False, Optional ByVal lInplace As Boolean = False) As Boolean

        ' The starting canvas is the rendered size: the width/height properties for img elements,
        ' client size for others; fixwidth/fixheight may override it below.
        Dim lLayoutNodeWidth As Integer = getWidth(cImgEl)
        Dim lLayoutNodeHeight As Integer = getHeight(cImgEl)
        Dim lCurrentWidthStyle As String
        Dim lCurrentHeightStyle As String
        '' set to -1 first - negative amounts to "don't override"
        Dim lFixWidth As Integer
        Dim lFixHeight As Integer

        Try
            ' The inline style strings are kept for the iwidth/iheight attributes; '-1' marks an
            ' unreadable value and parses back to -1 in extractOriginalSize.
            lCurrentWidthStyle = CStr(cImgEl.style.width)
        Catch ex As Exception
            lCurrentWidthStyle = "-1"
        End Try
        Try
            lCurrentHeightStyle = CStr(cImgEl.style.height)
        Catch ex As Exception
            lCurrentHeightStyle = "-1"
        End Try

        '' renewal of preview after VE might need an update of size paramters::: 
        Try
            ' owidth/oheight hold the size written by the previous run; when they are absent, CStr
            ' or Int32.Parse throws, and the empty outer Catch lets generation go ahead.
            Dim lLNW As String = CStr(cImgEl.getAttribute("owidth"))
            Dim lLNH As String = CStr(cImgEl.getAttribute("oheight"))
            '' size of canvas has not changed: the image is only recreated if forced or if the existing image does not match
            If Not iForced AndAlso Int32.Parse(lLNH) = lLayoutNodeHeight AndAlso Int32.Parse(lLNW) = lLayoutNodeWidth Then
                '' double check whether image exists and the sizes do not match - otherwise there is no reason to recreate image
                If BExTrace.TrcApp.TraceVerbose Then
                    Dim lAttr As String = CStr(cImgEl.getAttribute("src"))
                    Try
                        If lAttr.ToLower().StartsWith("file:///") Then
                            lAttr = lAttr.Substring("file:///".Length)
                        ElseIf lAttr.ToLower().StartsWith("file://") Then
                            lAttr = lAttr.Substring("file://".Length)
                        End If
                        lAttr = lAttr.Replace("%20", " ")
                        ' A bitmap opened from a file keeps the file locked until Dispose, so both
                        ' branches dispose it before continuing.
                        Dim lImg As Image = New Bitmap(lAttr)
                        If lImg.Width = Int32.Parse(lLNW) AndAlso lImg.Height = Int32.Parse(lLNH) Then
                            lImg.Dispose()
                            lImg = Nothing
                            Return False
                        Else
                            lImg.Dispose()
                            lImg = Nothing
                        End If
                    Catch ex As Exception
                        Log.Debug.Exception(ex)
                        Return False 'for production for any error the original image is used
                    End Try
                Else
                    Return False 'for production for any error the original image is used
                End If
            End If
        Catch ex As Exception
        End Try

        lFixWidth = -1
        lFixHeight = -1
        ' getFixValue yields -1 for an absent or unparsable value, -2 for '100%' and the number
        ' otherwise, so these calls replace the -1 presets just above.
        lFixWidth = WADPreviewImageGeneration.getFixValue("fixwidth", cImgEl)
        lFixHeight = WADPreviewImageGeneration.getFixValue("fixheight", cImgEl)

        'if lFixHeight = 0 or -1 the style property height will be respected
        If lFixHeight <> -2 AndAlso lFixHeight > 0 Then
            lLayoutNodeHeight = lFixHeight
            WADPreviewImageGeneration.setHeight(cImgEl, lLayoutNodeHeight)
        End If
        ' fixwidth '100%' follows the parent element. A positive value replaces the width, but
        ' unlike height it is not written back through setWidth here.
        If lFixWidth = -2 Then
            Try
                ' For "100%", the width is the parent's computed style width minus 2, so "402px"
                ' or "402" gives 400. Any other unit lands in the empty Catch, and the rendered
                ' width is kept.
                lLayoutNodeWidth = Int32.Parse(CStr(CType(cImgEl.parentElement, mshtml.IHTMLElement2).currentStyle.width).Replace("px", "")) - 2
                WADPreviewImageGeneration.setWidth(cImgEl, lLayoutNodeWidth)
            Catch ex As Exception
                'do nothing
            End Try
        ElseIf lFixWidth > 0 Then
            lLayoutNodeWidth = lFixWidth
        End If

        ' A DIV gets a preview only when it carries SAPBWPACK; when that attribute comes back as
        ' DBNull the call returns True without writing any attribute.
        If cImgEl.tagName = "DIV" Then
            If cImgEl.getAttribute("SAPBWPACK") Is DBNull.Value Then
                '' do not make a preview of a DIV!!!!
                Return True
            End If
        End If

        ' owidth/oheight record the canvas size for the unchanged-size check on the next call;
        ' iwidth/iheight pass the original style strings to extractOriginalSize.
        cImgEl.setAttribute("owidth", lLayoutNodeWidth.ToString(), 1)
        cImgEl.setAttribute("oheight", lLayoutNodeHeight.ToString(), 1)
        cImgEl.setAttribute("width", lLayoutNodeWidth.ToString(), 1)
        cImgEl.setAttribute("height", lLayoutNodeHeight.ToString(), 1)
        cImgEl.setAttribute("iwidth", lCurrentWidthStyle, 1)
        cImgEl.setAttribute("iheight", lCurrentHeightStyle, 1)

        ' A missing type defaults to ITEM. Only the ITEM branch forwards lInplace; DATA_PROVIDER
        ' always writes to the scratch directory.
        Dim lImgElType As String = WADPreviewImageGeneration.GetAttrSafe(cImgEl, "type", cDIVIMGTYPE_ITEM)
        If lImgElType = cDIVIMGTYPE_IFRAME Then
            WADPreviewImageGeneration.MakeImgIFRAME(cImgEl, Nothing)
        ElseIf lImgElType = cDIVIMGTYPE_TEXT Then
            WADPreviewImageGeneration.MakeImgTEXT(cImgEl, Nothing)
        ElseIf lImgElType = cDIVIMGTYPE_ITEM Then
            'ticket 8068: trace images should not be generated inside h2i export as  
            'the layout would move/change due the extra trace images inplace (in div)
            WADPreviewImageGeneration.MakeImgITEMDP(cImgEl, Nothing, lInplace)
            'following is obsolete
        ElseIf lImgElType = cDIVIMGTYPE_DATA_PROVIDER Then
            WADPreviewImageGeneration.MakeImgITEMDP(cImgEl, Nothing)
        ElseIf lImgElType = Nothing Then
            ' An empty type string equals Nothing in a VB string comparison, so it and any unknown
            ' type both end in MakeImgElse.
            WADPreviewImageGeneration.MakeImgElse(cImgEl, Nothing)
        Else
            WADPreviewImageGeneration.MakeImgElse(cImgEl, Nothing)
        End If
        ' True means a preview was generated or a plain DIV was deliberately skipped; False only
        ' comes from the unchanged-size shortcut above.
        Return True
    End Function
#End Region

#Region "Interface Preview Generation for Wad Designer"

    ''' <summary>makes preview for containers </summary>
    ''' <remarks></remarks>
    Public Shared Sub MakeLayoutImage(ByVal ln As XmlElement, ByVal iTraceDir As String)
        ' Without fixwidth/fixheight the width/height attributes are left alone, and extractSize
        ' later falls back to 160 by 100 when they are missing.
        Dim lLayoutNodeHeight As Integer
        Dim lLayoutNodeWidth As Integer
        Dim lCurrentWidthStyle As String
        Dim lCurrentHeightStyle As String

        '' This code sets the width to 800 by default
        Dim lWrapperId As String
        Dim lParentWrapperNode As Xml.XmlElement
        ' Any fixwidth starts from 800, which survives a failed parse. '100%' looks for an
        ' ancestor div whose id is this element's id plus _WRAPPER and takes its width: for id
        ' ITEM_1 and a wrapper ITEM_1_WRAPPER with width 640, the canvas is 640 wide. A missing
        ' wrapper, a wrapper width of '100%' or an empty width keeps 800.
        If ln.HasAttribute("fixwidth") Then
            lLayoutNodeWidth = 800
            If ln.GetAttribute("fixwidth") = "100%" Then
                lWrapperId = ln.GetAttribute("id") & "_WRAPPER"
                lParentWrapperNode = DirectCast(ln.SelectSingleNode("ancestor::h:div[@id='" & lWrapperId & "']", WAD.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
                Dim widthAttr As String
                If lParentWrapperNode Is Nothing Then
                    widthAttr = "100%"   'cannot find parent wrapper, this shall not happen
                Else
                    widthAttr = lParentWrapperNode.GetAttribute("width")
                End If
                If widthAttr = "100%" Then
                    lLayoutNodeWidth = 800
                Else
                    Try
                        lLayoutNodeWidth = Int32.Parse(widthAttr)
                    Catch ex As Exception
                        Log.Debug.Exception("should not happen " & widthAttr, ex)
                    End Try
                End If
            Else
                Try
                    lLayoutNodeWidth = Int32.Parse(ln.GetAttribute("fixwidth"))
                Catch ex As Exception
                    Log.Debug.Exception("should not happen " & ln.GetAttribute("fixwidth"), ex)
                End Try
            End If
            ' Written back so that extractSize in the MakeImg* routines reads the resolved number.
            ln.SetAttribute("width", lLayoutNodeWidth.ToString())
        End If


        ' Height is resolved the same way as width, reading the wrapper's height attribute, with
        ' 800 as the fallback.
        If ln.HasAttribute("fixheight") Then
            lLayoutNodeHeight = 800
            If ln.GetAttribute("fixheight") = "100%" Then
                lWrapperId = ln.GetAttribute("id") & "_WRAPPER"
                lParentWrapperNode = DirectCast(ln.SelectSingleNode("ancestor::h:div[@id='" & lWrapperId & "']", WAD.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
                Log.Debug.Assert(lParentWrapperNode IsNot Nothing, "found parent", "")
                Dim heightAttr As String
                If lParentWrapperNode Is Nothing Then
                    heightAttr = "100%"   'cannot find parent wrapper, this shall not happen
                Else
                    heightAttr = lParentWrapperNode.GetAttribute("height")
                End If
                If heightAttr = "100%" Then
                    lLayoutNodeHeight = 800
                Else
                    Try
                        lLayoutNodeHeight = Int32.Parse(heightAttr)
                    Catch ex As Exception
                        Log.Debug.Exception("should not happen " & heightAttr, ex)
                    End Try
                End If
            Else
                Try
                    lLayoutNodeHeight = Int32.Parse(ln.GetAttribute("fixheight"))
                Catch ex As Exception
                    Log.Debug.Exception("should not happen " & ln.GetAttribute("fixheight"), ex)
                End Try
            End If
            ln.SetAttribute("height", lLayoutNodeHeight.ToString())
        End If

        ' GetAttribute gives an empty string for a missing type, which equals Nothing below; so,
        ' unlike the mshtml overload, an untyped element goes to MakeImgElse instead of being
        ' treated as ITEM.
        Dim lImgElType As String = ln.GetAttribute("type")
        If lImgElType = cDIVIMGTYPE_IFRAME Then
            WADPreviewImageGeneration.MakeImgIFRAME(ln, iTraceDir)
        ElseIf lImgElType = cDIVIMGTYPE_TEXT Then
            WADPreviewImageGeneration.MakeImgTEXT(ln, iTraceDir)
        ElseIf lImgElType = cDIVIMGTYPE_ITEM Then
            'ticket 8068 "WAD: From reporting provider as host item, launch, then compare mode - no preview pages"
            WADPreviewImageGeneration.MakeImgITEMDP(ln, iTraceDir)
        ElseIf lImgElType = cDIVIMGTYPE_DATA_PROVIDER Then
            'ticket 8068 "WAD: From reporting provider as host item, launch, then compare mode - no preview pages"
            WADPreviewImageGeneration.MakeImgITEMDP(ln, iTraceDir)
        ElseIf lImgElType = Nothing Then
            WADPreviewImageGeneration.MakeImgElse(ln, iTraceDir)
        Else
            WADPreviewImageGeneration.MakeImgElse(ln, iTraceDir)
        End If

    End Sub

#End Region

#Region "helper methods for GetLayoutImage"

    ''' <summary>
    ''' Returns -1 when the attribute is missing, DBNull or not an integer (a parse failure is
    ''' logged), -2 for exactly '100%', and otherwise the integer; '250' gives 250, while '250px' or
    ''' '50%' gives -1.
    ''' </summary>
    Private Shared Function getFixValue(ByVal iPropName As String, ByVal iln As Object) As Integer
        Dim lTmp As String 'most likely "100%"
        Dim lResult As Integer = -1

        Try
            Dim lObjValue As Object = DirectCast(iln, mshtml.IHTMLElement).getAttribute(iPropName, 0)
            If Not lObjValue Is Nothing AndAlso Not lObjValue Is DBNull.Value Then
                lTmp = CStr(lObjValue)
            Else
                Return lResult
            End If

            If lTmp = "100%" Then
                lResult = -2
            Else
                lResult = Int32.Parse(lTmp)
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex)
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' True when withinTNT is present with a non-empty value; an empty value counts as not within.
    ''' </summary>
    Public Shared Function isWithinTnT(ByVal iel As mshtml.IHTMLElement) As Boolean
        Return (GetAttrSafe(iel, "withinTNT", "") <> "")
    End Function

    Public Shared Function isWithinTnT(ByVal iel As Xml.XmlElement) As Boolean
        Return (GetAttrSafe(iel, "withinTNT", "") <> "")
    End Function

    ''' <summary>
    ''' Returns the value whenever the attribute exists, even an empty one; the default is used only
    ''' for an absent attribute.
    ''' </summary>
    Private Shared Function GetAttrSafe(ByVal iel As Xml.XmlElement, ByVal iAttrName As String, ByVal idefault As String) As String
        If iel.HasAttribute(iAttrName) Then
            Return iel.GetAttribute(iAttrName)
        Else
            Return idefault
        End If

    End Function


    ''' <summary>
    ''' A missing attribute comes back as Nothing or DBNull and yields the default; an exception
    ''' from the COM call is logged and also yields the default.
    ''' </summary>
    Private Shared Function GetAttrSafe(ByVal iel As mshtml.IHTMLElement, ByVal iAttrName As String, ByVal iDefault As String) As String

        Try
            Dim lValue As Object = iel.getAttribute(iAttrName, 0)
            If Not lValue Is Nothing AndAlso Not lValue Is DBNull.Value Then
                Return CStr(lValue)
            Else
                Return iDefault
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex)
            Return iDefault
        End Try

    End Function


    ''' <summary>
    ''' Builds the iframe preview: canvas, texture and style string select a cached style, text0 to
    ''' text4 give the five lines, and the file MakeImage writes replaces src.
    ''' </summary>
    Private Shared Sub MakeImgIFRAME(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String)
        ' osrc wins over src because src is overwritten with the generated preview below; without
        ' osrc, a second run would take the preview itself as its canvas.
        Dim lCanvasSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "osrc", WADPreviewImageGeneration.GetAttrSafe(ln, "src", "")) 'original URL

        Dim lImgSettings As WADImgTransformers.BExImgSettings

        Dim lTextureSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = WADPreviewImageGeneration.GetAttrSafe(ln, "stylestring", "")
        lImgSettings = GetSettings(lCanvasSrc, lTextureSrc, lStyleString, sImgStyleIFrame)

        If WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "") <> String.Empty Then
            lImgSettings.fTexts(0) = "iframe src=" & WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
        End If
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)

        ' Iframe previews use the standard background color and a border width of 0.
        lImgSettings.fStyle.BackgroundColor = WADImgTransformers.cColorBackground
        lImgSettings.fStyle.Borderwidth = 0
        lImgSettings.fStyle.BorderColor = Color.Tomato

        ' Size comes from the element's rendered size through extractSize (negative gives 160 by
        ' 100, zero gives 1); OriginalSize comes from iwidth/iheight.
        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)

        ' MakeImage returns a file name inside the scratch directory, or an empty string, in which
        ' case src stays unchanged.
        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                           lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ln.setAttribute("src", _
                    "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename, 1)
        End If
    End Sub

    ''' <summary>
    ''' Text previews start from the shared text style with background image and texture cleared,
    ''' and never consult the style caches.
    ''' </summary>
    Private Shared Sub MakeImgTEXT(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String)

        Dim lImgSettings As WADImgTransformers.BExImgSettings = New WADImgTransformers.BExImgSettings(sImgStyleText)
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)

        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)
        ' A height of exactly 100, whether measured or the extractSize fallback, shrinks to 20;
        ' for example an element reported as 300 by 100 is drawn 300 by 20.
        If lImgSettings.Size.Height = 100 Then
            lImgSettings.Size.Height = 20
        End If
        ' The And masks Special down to the NoTextClip bit: that bit survives if it was set, and
        ' every other effect flag is cleared.
        lImgSettings.fStyle.Special = lImgSettings.fStyle.Special And WADImgTransformers.BExImgStyle.EnumImageGenEffect.NoTextClip

        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                  lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename, 1)
        End If
    End Sub

    ''' <summary>
    ''' Fallback for unknown or empty types: the iframe style with background image and texture
    ''' cleared, the five text lines and the element's size, with no cache lookups.
    ''' </summary>
    Private Shared Sub MakeImgElse(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String)

        Dim lImgSettings As WADImgTransformers.BExImgSettings = New WADImgTransformers.BExImgSettings(sImgStyleIFrame)
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)

        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)

        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                  lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename, 1)
        End If
    End Sub

    ''' <summary>
    ''' This one should be used for the ItemId trace images
    ''' </summary>
    ''' <param name="ln"></param>
    ''' <param name="iTracedir"></param>
    ''' <param name="lInplace"></param>
    ''' <remarks></remarks>
    Private Shared Sub MakeImgITEMDP(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String, Optional ByVal lInplace As Boolean = False)

        ' sImgSettingsItem serves only as the starting value; when neither osrc nor src is set,
        ' nothing is generated and the element is left unchanged.
        Dim lImgSettings As WADImgTransformers.BExImgSettings = sImgSettingsItem

        Dim lCanvasSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "osrc", WADPreviewImageGeneration.GetAttrSafe(ln, "src", ""))
        Dim lFilename As String

        If lCanvasSrc <> "" Then
            Dim lTextureSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "texturesrc", "")
            Dim lStyleString As String = WADPreviewImageGeneration.GetAttrSafe(ln, "stylestring", "")
            Dim lDynKey As String = WADPreviewImageGeneration.GetAttrSafe(ln, "dynbgimagekey", "")

            ' dynbgimagekey selects an optional tiled background from WADDynamicImageCache and
            ' also becomes part of the settings key.
            lImgSettings = GetSettings(lCanvasSrc, lTextureSrc, lStyleString, lDynKey, sImgSettingsItem)

            lImgSettings.fTexts(0) = WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
            lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
            lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
            lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
            lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
            lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)
            lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
            lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)

            Dim lDir As String = ""
            If lInplace Then
                lDir = ln.style.backgroundImage
                lDir = lDir.Substring(lDir.IndexOf("file://"))
                lDir = lDir.Substring("file://".Length)
                lDir = lDir.Substring(0, lDir.IndexOf(")"))
            Else
                lDir = BExFileServices.GetScratchMimeDirFN()
            End If
            lFilename = WADImgTransformers.MakeImage(lDir, "gen_prev", lImgSettings, iTracedir, lInplace)

            ' Both src and, for div elements, the CSS background-image are pointed at the scratch
            ' directory plus the returned name, whatever lDir was.
            If lFilename <> String.Empty Then
                ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename, 1)

                If TypeOf (ln) Is mshtml.IHTMLDivElement Then
                    ln.style.backgroundImage = "url(file://" & BExFileServices.GetScratchMimeDirFN() & lFilename & ")"
                End If
            End If
        End If

    End Sub

#Region "helper methods for GetLayoutImage WAD"

    ''' <summary>
    ''' XmlElement counterpart of the mshtml iframe routine; here text0 is read directly with
    ''' GetAttribute, which returns an empty string when it is absent.
    ''' </summary>
    Private Shared Sub MakeImgIFRAME(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)
        Dim lCanvasSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "osrc", WADPreviewImageGeneration.GetAttrSafe(ln, "src", "")) 'original URL

        Dim lImgSettings As WADImgTransformers.BExImgSettings

        Dim lTextureSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = WADPreviewImageGeneration.GetAttrSafe(ln, "stylestring", "")
        lImgSettings = GetSettings(lCanvasSrc, lTextureSrc, lStyleString, sImgStyleIFrame)

        If ln.GetAttribute("text0") <> String.Empty Then
            lImgSettings.fTexts(0) = "iframe src=" & ln.GetAttribute("text0")
        End If
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)
        lImgSettings.fStyle.BackgroundColor = WADImgTransformers.cColorBackground
        lImgSettings.fStyle.Borderwidth = 0
        lImgSettings.fStyle.BorderColor = Color.Tomato

        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)

        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                           lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ln.SetAttribute("src", _
                    "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename)
        End If
    End Sub

    ''' <summary>
    ''' XmlElement counterpart of the text routine; here 100 is also the default height for a
    ''' missing or unparsable attribute, and it likewise becomes 20.
    ''' </summary>
    Private Shared Sub MakeImgTEXT(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)

        Dim lImgSettings As WADImgTransformers.BExImgSettings = New WADImgTransformers.BExImgSettings(sImgStyleText)
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)
        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)
        If lImgSettings.Size.Height = 100 Then
            lImgSettings.Size.Height = 20
        End If
        lImgSettings.fStyle.Special = lImgSettings.fStyle.Special And WADImgTransformers.BExImgStyle.EnumImageGenEffect.NoTextClip

        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                  lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ln.SetAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename)
        End If
    End Sub

    ''' <summary>
    ''' XmlElement counterpart of MakeImgElse; sizes come from the width/height and iwidth/iheight
    ''' attributes instead of the rendered element.
    ''' </summary>
    Private Shared Sub MakeImgElse(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)

        Dim lImgSettings As WADImgTransformers.BExImgSettings = New WADImgTransformers.BExImgSettings(sImgStyleIFrame)
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)
        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)

        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                  lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ln.SetAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the mshtml version, this one generates even when osrc and src are both empty; the
    ''' empty string is then used as the canvas URL in the cache lookups.
    ''' </summary>
    Private Shared Sub MakeImgITEMDP(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)

        Dim lCanvasSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "osrc", WADPreviewImageGeneration.GetAttrSafe(ln, "src", "")) 'original URL

        Dim lImgSettings As WADImgTransformers.BExImgSettings
        Dim lTextureSrc As String = WADPreviewImageGeneration.GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = WADPreviewImageGeneration.GetAttrSafe(ln, "stylestring", "")
        Dim lDynKey As String = WADPreviewImageGeneration.GetAttrSafe(ln, "dynbgimagekey", "")

        lImgSettings = GetSettings(lCanvasSrc, lTextureSrc, lStyleString, lDynKey, sImgSettingsItem)

        lImgSettings.fTexts(0) = WADPreviewImageGeneration.GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = WADPreviewImageGeneration.GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = WADPreviewImageGeneration.GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = WADPreviewImageGeneration.GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = WADPreviewImageGeneration.GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = WADPreviewImageGeneration.isWithinTnT(ln)
        lImgSettings.Size = WADPreviewImageGeneration.extractSize(ln)
        lImgSettings.OriginalSize = WADPreviewImageGeneration.extractOriginalSize(ln)

        Dim lFilename As String = WADImgTransformers.MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", _
                                        lImgSettings, iTracedir, False)
        If lFilename <> String.Empty Then
            ' An img gets a new src; any other element keeps its markup, and only the url(...)
            ' part inside its style attribute is swapped.
            If ln.LocalName = "img" Then
                ln.SetAttribute("src", _
                    "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename)
            Else

                Dim lAttr As String = ln.GetAttribute("style")

                Dim lIndex As Integer = lAttr.IndexOf("url(")
                If lIndex > 0 Then
                    Dim lIndex2 As Integer = lAttr.IndexOf(")", lIndex)
                    If lIndex2 > 0 Then
                        lAttr = lAttr.Substring(0, lIndex + "url(".Length) & "file://" & BExFileServices.GetScratchMimeDirFN() & lFilename & lAttr.Substring(lIndex2)
                        ln.SetAttribute("style", lAttr)
                    End If
                End If

            End If
        End If
    End Sub

#End Region

#End Region

#Region "Infrastructure for Style and Texture Instances"

    ''' <summary>
    ''' Copies the default settings into a new instance, then fills in style, dynamic background and
    ''' key through GetSettingsForInstance; the result is Nothing if the older-release path catches
    ''' an exception.
    ''' </summary>
    Private Shared Function GetSettings(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, _
                                        ByVal iStyleString As String, ByVal iDynBGImageKey As String, _
                                        ByVal iDefaultSettings As WADImgTransformers.BExImgSettings) As WADImgTransformers.BExImgSettings
        ' The instance built from iDefaultSettings is the one that GetSettingsForInstance fills in
        ' and returns.
        Dim lImgSettings As WADImgTransformers.BExImgSettings = New WADImgTransformers.BExImgSettings(iDefaultSettings)

        lImgSettings = WADPreviewImageGeneration.GetSettingsForInstance(iCanvasSrc, iTextureSrc, iStyleString, iDynBGImageKey, lImgSettings)

        Return lImgSettings
    End Function

    ''' <summary>
    ''' Version without dynBG: return a copy of the settings based on the iDefaultStyle
    ''' </summary>
    ''' <param name="iCanvasSrc"></param>
    ''' <param name="iTextureSrc"></param>
    ''' <param name="iStyleString"></param>
    ''' <param name="iDefaultStyle"></param>
    ''' <returns>new settings based on iDefaultStyle</returns>
    ''' <remarks>caching of style (we are still wasting memory with multiple instances)</remarks>
    Private Shared Function GetSettings(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, _
                                        ByVal iStyleString As String, ByVal iDefaultStyle As WADImgTransformers.BExImgStyle) _
                                        As WADImgTransformers.BExImgSettings
        ' A fresh settings object is made from the given default style on each call, with an empty
        ' dynamic background key.
        Dim lImgSettings As WADImgTransformers.BExImgSettings = New WADImgTransformers.BExImgSettings(iDefaultStyle)
        lImgSettings = WADPreviewImageGeneration.GetSettingsForInstance(iCanvasSrc, iTextureSrc, iStyleString, "", lImgSettings)
        Return lImgSettings
    End Function

    ''' <summary>implementation of getsettings</summary>
    ''' <returns>iSettingsInstance whith style set accordingly</returns>
    ''' <remarks></remarks>
    Private Shared Function GetSettingsForInstance(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, _
                                       ByVal iStyleString As String, ByVal iDynBGImageKey As String, _
                                       ByVal iSettingsInstance As WADImgTransformers.BExImgSettings) As WADImgTransformers.BExImgSettings
        ' SP8 backends branch off here; the rest serves older releases and is wrapped in a Try
        ' that returns Nothing on any failure.
        If info.Backend.isMinimumSP8 Then
            Return GetSettingsForInstanceSP8(iCanvasSrc, iTextureSrc, iStyleString, iDynBGImageKey, iSettingsInstance)
        End If
        '' code for pre 8.0 releases
        Try
            Dim lImgSettings As WADImgTransformers.BExImgSettings = iSettingsInstance
            '' a bit obscure for most people: background image is still used as key because of map file name!
            Dim lStyle As WADImgTransformers.BExImgStyle 'the image style
            ' The key joins canvas, texture, style string and the default style's key with colons:
            ' canvas a_bg.gif, no texture, style string 'w:1' and style key K give
            ' 'a_bg.gif::w:1:K'.
            Dim lKey As String = iCanvasSrc & ":" & iTextureSrc & ":" & iStyleString & ":" & iSettingsInstance.fStyle.Key
            Dim lDynImage As Bitmap

            ' On a hit the cached style replaces the instance's own style; on a miss the
            ' instance's style is filled in and stored, so later calls with the same key receive
            ' that same object.
            If WADPreviewImageGeneration.sStyles.ContainsKey(lKey) Then
                lStyle = DirectCast(WADPreviewImageGeneration.sStyles(lKey), WADImgTransformers.BExImgStyle)
            Else
                lStyle = lImgSettings.fStyle
                lStyle.BGImage = WADPreviewImageGeneration.GetBGImage(iCanvasSrc)
                lStyle.IconImage = WADPreviewImageGeneration.GetIconImage(iCanvasSrc)
                ' An explicit texturesrc overrides the texture derived from the canvas URL.
                If iTextureSrc = String.Empty Then
                    lStyle.Texture = WADPreviewImageGeneration.GetTexture(iCanvasSrc)
                Else
                    lStyle.Texture = WADPreviewImageGeneration.GetTexture(iTextureSrc)
                End If
                lStyle.SetStyleString(iStyleString)
                Try
                    WADPreviewImageGeneration.sStyles.Add(lKey, lStyle)
                Catch ex As Exception
                    'If this happens there is a race condition, so more than one thread worked on the same canvas/texture combination simultaneously
                End Try
            End If

            ' The dynamic background is looked up on every call and not cached with the style, so
            ' two images sharing one style can still differ here.
            lDynImage = WADDynamicImageCache.RetrieveImage(iDynBGImageKey)
            If Not lDynImage Is Nothing Then
                lImgSettings.DynamicBGImage = New TextureBrush(lDynImage, WrapMode.Tile)
            Else
                lImgSettings.DynamicBGImage = Nothing
            End If
            ' The background key puts the dynamic key before the style key, such as 'D1:' plus the
            ' key, or just ':' plus the key when there is none.
            lImgSettings.setKeyBG(iDynBGImageKey & ":" & lKey)
            lImgSettings.fStyle = lStyle

            Return lImgSettings
        Catch ex As Exception
            Log.Trace.Exception(ex, "2")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads a tiled brush for a canvas URL once and keeps it for the life of the process; an
    ''' unreadable file is cached as a brush of the unknown bitmap and is not retried.
    ''' </summary>
    Private Shared Function GetBGImage(ByVal iFullFnURL As String) As TextureBrush
        If sBGImages.ContainsKey(iFullFnURL) Then
            Return DirectCast(sBGImages(iFullFnURL), TextureBrush)
        Else
            Dim lResult As TextureBrush 'no constructor so far
            Try
                Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                lResult = New TextureBrush(New Bitmap(BExFileServices.FullFNURLtoFullFN(lFN)), WrapMode.Tile)
            Catch ex As Exception
                Log.Debug.Exception("$ Resource not found :" + iFullFnURL, ex)
                lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End Try
            sBGImages.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

    ''' <summary>
    ''' Older-release texture: only a URL whose lower-cased path contains _prev.gif gets a texture,
    ''' taken from the sibling _bg.gif, so C:\x\Item_Prev.gif loads c:\x\item_bg.gif. Every other
    ''' case, including a missing _bg.gif, caches Nothing.
    ''' </summary>
    Private Shared Function GetTexture(ByVal iFullFnURL As String) As TextureBrush
        If sTextures.ContainsKey(iFullFnURL) Then
            Return DirectCast(sTextures(iFullFnURL), TextureBrush)
        Else
            Dim lResult As TextureBrush = Nothing
            Try
                Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                ' Lower-casing the whole path makes the _prev.gif match independent of case.
                lFN = lFN.ToLower()
                'using _bg files as preview is not correct; the _prev files contain the background as part of the image. They are not 9 squares for textures
                If lFN.IndexOf("_prev.gif") > -1 Then
                    lFN = lFN.Replace("_prev.gif", "_bg.gif")
                    If System.IO.File.Exists(lFN) Then
                        lResult = New TextureBrush(New Bitmap(lFN), WrapMode.Tile)
                    End If
                End If

            Catch ex As Exception
                Log.Debug.Exception("$ Error constructing texture:" + iFullFnURL, ex)
                lResult = Nothing
            End Try
            sTextures.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetTexture but for the sibling _icon.gif, returned as a plain Bitmap; Nothing
    ''' is cached when there is none.
    ''' </summary>
    Private Shared Function GetIconImage(ByVal iFullFnURL As String) As Bitmap
        If sIconImages.ContainsKey(iFullFnURL) Then
            Return DirectCast(sIconImages(iFullFnURL), Bitmap)
        Else
            Dim lResult As Bitmap = Nothing
            Try
                Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                lFN = lFN.ToLower()
                If lFN.IndexOf("_prev.gif") > -1 Then
                    lFN = lFN.Replace("_prev.gif", "_icon.gif")
                    If System.IO.File.Exists(lFN) Then
                        lResult = New Bitmap(lFN)
                    End If
                End If

            Catch ex As Exception
                Log.Debug.Exception("$ Error constructing texture:" + iFullFnURL, ex)
                lResult = Nothing
            End Try
            sIconImages.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

#End Region

#Region "Size Extraction"

    ''' <summary>
    ''' Parses iwidth/iheight as plain integers, so empty or non-numeric values such as '300px' give
    ''' -1; the mshtml overload strips px first.
    ''' </summary>
    Private Shared Function extractOriginalSize(ByVal iNode As Xml.XmlElement) As Size
        '' now for image manipulation we need the original size of *our* layout canvas, HOWEVER, only on img tag, otherwise the value is -1, -1
        Dim lWidth As Integer
        Dim lHeight As Integer
        If iNode.GetAttribute("iwidth") = String.Empty Then
            lWidth = -1
        Else
            Try
                lWidth = Integer.Parse(iNode.GetAttribute("iwidth"))
            Catch ex As Exception
                lWidth = -1
            End Try
        End If
        If iNode.GetAttribute("iheight") = String.Empty Then
            lHeight = -1
        Else
            Try
                lHeight = Integer.Parse(iNode.GetAttribute("iheight"))
            Catch ex As Exception
                lHeight = -1
            End Try
        End If

        Return New Size(lWidth, lHeight)
    End Function

    ''' <summary>
    ''' Reads the width/height attributes: missing or unparsable values give 160 and 100, negative
    ''' values are treated the same, and zero becomes 1 so the canvas is never empty; '0' by '-5'
    ''' yields 1 by 100.
    ''' </summary>
    Private Shared Function extractSize(ByVal iNode As Xml.XmlElement) As Size
        Dim lWidth As Integer
        Dim lHeight As Integer
        If iNode.GetAttribute("width") = String.Empty Then
            lWidth = 160
        Else
            Try
                lWidth = Integer.Parse(iNode.GetAttribute("width"))
            Catch ex As Exception
                lWidth = 160
            End Try
        End If
        If iNode.GetAttribute("height") = String.Empty Then
            lHeight = 100
        Else
            Try
                lHeight = Integer.Parse(iNode.GetAttribute("height"))
            Catch ex As Exception
                lHeight = 100
            End Try
        End If
        If lWidth < 0 Then
            lWidth = 160
        End If
        If lHeight < 0 Then
            lHeight = 100
        End If
        If lWidth = 0 Then
            lWidth = 1
        End If
        If lHeight = 0 Then
            lHeight = 1
        End If
        Return New Size(lWidth, lHeight)
    End Function

    ''' <summary>
    ''' Strips a trailing px before parsing, so '300px' gives 300, while '50%', 'auto' or the '-1'
    ''' placeholder give -1.
    ''' </summary>
    Private Shared Function extractOriginalSize(ByVal iElNode As mshtml.IHTMLElement) As Size
        '' now for image manipulation we need the original size of *our* layout canvas, HOWEVER, only on img tag, otherwise the value is -1, -1
        Dim lWidth As Integer
        Dim lHeight As Integer
        Try
            Dim lWString As String = WADPreviewImageGeneration.GetAttrSafe(iElNode, "iwidth", "-1").ToLower()
            If lWString.EndsWith("px") Then
                lWString = lWString.Substring(0, lWString.Length - 2)
            End If
            lWidth = Int32.Parse(lWString)
        Catch ex As Exception
            lWidth = -1
        End Try
        Try
            Dim lHString As String = WADPreviewImageGeneration.GetAttrSafe(iElNode, "iheight", "-1").ToLower()
            If lHString.EndsWith("px") Then
                lHString = lHString.Substring(0, lHString.Length - 2)
            End If
            lHeight = Int32.Parse(lHString)
        Catch ex As Exception
            lHeight = -1
        End Try

        Return New Size(lWidth, lHeight)
    End Function

    ''' <summary>
    ''' Measures the element again rather than reading the width/height attributes MakeLayoutImage
    ''' wrote; negative values become 160 by 100 and zero becomes 1.
    ''' </summary>
    Private Shared Function extractSize(ByVal iElNode As mshtml.IHTMLElement) As Size
        Dim lWidth As Integer
        Dim lHeight As Integer
        lWidth = WADPreviewImageGeneration.getWidth(iElNode)
        lHeight = WADPreviewImageGeneration.getHeight(iElNode)
        If lWidth < 0 Then
            lWidth = 160
        End If
        If lHeight < 0 Then
            lHeight = 100
        End If
        If lWidth = 0 Then
            lWidth = 1
        End If
        If lHeight = 0 Then
            lHeight = 1
        End If
        Return New Size(lWidth, lHeight)
    End Function

    ''' <summary>
    ''' img elements report their width property; other elements report clientWidth through
    ''' IHTMLElement2.
    ''' </summary>
    Private Shared Function getWidth(ByVal iEL As mshtml.IHTMLElement) As Integer
        Dim lResult As Integer
        If TypeOf (iEL) Is mshtml.IHTMLImgElement Then
            lResult = DirectCast(iEL, mshtml.IHTMLImgElement).width
        Else
            lResult = DirectCast(iEL, mshtml.IHTMLElement2).clientWidth
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Writes the inline style width and, for img, the width property as well, so getWidth, which
    ''' reads that property for img, sees the new value.
    ''' </summary>
    Private Shared Sub setWidth(ByVal iEL As mshtml.IHTMLElement, ByVal value As Integer)
        'Bug 4390, for tiny mce we have to set the style tag if possible
        'Ticket-3000 and img tag, too
        iEL.style.width = value
        If TypeOf (iEL) Is mshtml.IHTMLImgElement Then
            DirectCast(iEL, mshtml.IHTMLImgElement).width = value
            Return
        Else
            iEL.style.width = value
            Return
        End If
    End Sub

    ''' <summary>
    ''' img elements report their height property; other elements report clientHeight through
    ''' IHTMLElement2.
    ''' </summary>
    Private Shared Function getHeight(ByVal iEL As mshtml.IHTMLElement) As Integer
        Dim lResult As Integer
        If TypeOf (iEL) Is mshtml.IHTMLImgElement Then
            lResult = DirectCast(iEL, mshtml.IHTMLImgElement).height
        Else
            lResult = DirectCast(iEL, mshtml.IHTMLElement2).clientHeight
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Writes the inline style height and, for img, the height property, so getHeight sees the new
    ''' value.
    ''' </summary>
    Private Shared Sub setHeight(ByVal iEL As mshtml.IHTMLElement, ByVal value As Integer)
        'Bug 4390, for tiny mce we have to set the style tag if possible
        'Ticket-3000 and img tag, too
        iEL.style.height = value
        If TypeOf (iEL) Is mshtml.IHTMLImgElement Then
            DirectCast(iEL, mshtml.IHTMLImgElement).height = value
            Return
        Else
            iEL.style.height = value
            Return
        End If
    End Sub

#End Region

#Region "Versions for SP8"

    ''' <summary>Version for SP8 ::: from now on, more images are supported is-behind-style-attribute-urls and effects like png transparency need to be supported</summary>
    ''' <remarks></remarks>
    Private Shared Function GetSettingsForInstanceSP8(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, _
                                                    ByVal iStyleString As String, ByVal iDynBGImageKey As String, _
                                                    ByVal iSettingsInstance As WADImgTransformers.BExImgSettings) As WADImgTransformers.BExImgSettings

        ' SP8 variant: same style cache and key as the older path, but without the surrounding
        ' Try. Background, icon, texture and top icon are all derived from the canvas URL, and
        ' iTextureSrc only affects the key.
        Dim lImgSettings As WADImgTransformers.BExImgSettings = iSettingsInstance
        'a bit obscure: background image is still used as key because of map file name!
        Dim lStyle As WADImgTransformers.BExImgStyle 'the image style
        Dim lKey As String = iCanvasSrc & ":" & iTextureSrc & ":" & iStyleString & ":" & iSettingsInstance.fStyle.Key

        If WADPreviewImageGeneration.sStyles.ContainsKey(lKey) Then
            lStyle = DirectCast(WADPreviewImageGeneration.sStyles(lKey), WADImgTransformers.BExImgStyle)
        Else
            lStyle = lImgSettings.fStyle
            lStyle.BGImage = WADPreviewImageGeneration.GetBackgroundSP8(iCanvasSrc)
            lStyle.IconImage = WADPreviewImageGeneration.GetIconSP8(iCanvasSrc)
            lStyle.Texture = WADPreviewImageGeneration.GetTextureSP8(iCanvasSrc)
            lStyle.TopIcon = WADPreviewImageGeneration.GetTopIconSP8(iCanvasSrc)
            lStyle.SetStyleString(iStyleString)
            Try 'another thread may already have added the same style
                WADPreviewImageGeneration.sStyles.Add(lKey, lStyle)
            Catch ex As Exception
                'do nothing
            End Try
        End If

        ' When the dynamic image cache holds an image for the key, it becomes a tiled brush;
        ' otherwise there is no dynamic background.
        If Not WADDynamicImageCache.RetrieveImage(iDynBGImageKey) Is Nothing Then
            lImgSettings.DynamicBGImage = New TextureBrush(WADDynamicImageCache.RetrieveImage(iDynBGImageKey), WrapMode.Tile)
        Else
            lImgSettings.DynamicBGImage = Nothing
        End If
        lImgSettings.setKeyBG(iDynBGImageKey & ":" & lKey)
        lImgSettings.fStyle = lStyle
  
        Return lImgSettings
    End Function


    ''' <summary>
    ''' Cached per canvas URL. While DEFAULT_BACKGROUND_IMAGES is on (the default) every item gets
    ''' the shared default background and the URL is not read. When it is off the file is loaded,
    ''' and a missing or unreadable file gives the unknown bitmap. A cached Nothing is logged and
    ''' replaced on return but not written back.
    ''' </summary>
    Private Shared Function GetBackgroundSP8(ByVal iFullFnURL As String) As TextureBrush
        If sBGImages.ContainsKey(iFullFnURL) Then
            Dim lBGImage As TextureBrush = DirectCast(sBGImages(iFullFnURL), TextureBrush)
            If lBGImage Is Nothing Then
                common.appl.Log.Trace.Fail("Image exists and is Nothing?!", "")
                lBGImage = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End If
            Return lBGImage
        Else
            Dim lResult As TextureBrush 'no constructor so far
            If BExRegistryServices.RegistryGetBool("WAD", "DEFAULT_BACKGROUND_IMAGES", True) Then
                lResult = New TextureBrush(sDefaultBackgroundForAllItems, WrapMode.Tile)
            Else
                Try
                    Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                    If File.Exists(lFN) Then
                        lResult = New TextureBrush(New Bitmap(BExFileServices.FullFNURLtoFullFN(lFN)), WrapMode.Tile)
                    Else
                        common.appl.Log.Debug.Fail("not exist", "")
                        lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                    End If
                Catch ex As Exception
                    common.appl.Log.Trace.Exception(ex, "$ Resource not found :" & iFullFnURL)
                    lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                End Try
            End If
            sBGImages.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

    Private Shared Function GetTextureSP8(ByVal iFullFnURL As String) As TextureBrush
        ' Maps the canvas file to its preview texture: A_bg.gif becomes A_prev.gif and A_BG.gif
        ' becomes A_PREV.gif. Replace is case-sensitive, so mixed case such as _Bg.gif is not
        ' renamed; URLs ending in iframe_preview.gif are used as given.
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            '' [since 3.5/7.2] the preview texture is the _prev.gif file
            iFullFnURL = iFullFnURL.Replace("_bg.gif", "_prev.gif")
            iFullFnURL = iFullFnURL.Replace("_BG.gif", "_PREV.gif") 'ticket-5101
        End If

        ' Cached under the renamed URL; missing or unreadable files are cached as the
        ' unknown-bitmap brush, so this lookup never yields Nothing for a new URL.
        If sTextures.ContainsKey(iFullFnURL) Then
            Dim lTexture As TextureBrush = DirectCast(sTextures(iFullFnURL), TextureBrush)
            If lTexture Is Nothing Then
                common.appl.Log.Trace.Fail("Image exists and is Nothing?!", "")
                lTexture = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End If
            Return lTexture
        Else
            Dim lResult As TextureBrush = Nothing
            Try
                Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                If File.Exists(lFN) Then
                    lResult = New TextureBrush(New Bitmap(lFN), WrapMode.Tile)
                Else
                    '' Should not happen prospective user experience is not preview but "Unknown Image"
                    common.appl.Log.Debug.Fail("not exist", "")
                    lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                End If
            Catch ex As Exception
                common.appl.Log.Trace.Exception(ex, "$ Error constructing texture:" & iFullFnURL)
                lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End Try
            sTextures.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

    ''' <summary>
    ''' The icon is the _icon.gif sibling of the canvas file (A_bg.gif to A_icon.gif); a missing or
    ''' unreadable file yields the shared unknown bitmap itself, which is cached and returned as is.
    ''' </summary>
    Private Shared Function GetIconSP8(ByVal iFullFnURL As String) As Bitmap
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            '' [since 3.5/7.2] the icon is the _icon.gif file
            iFullFnURL = iFullFnURL.Replace("_bg.gif", "_icon.gif")
            iFullFnURL = iFullFnURL.Replace("_BG.gif", "_ICON.gif") 'ticket-5101
        End If

        If sIconImages.ContainsKey(iFullFnURL) Then
            Dim lResult As Bitmap = DirectCast(sIconImages(iFullFnURL), Bitmap)
            If lResult Is Nothing Then
                common.appl.Log.Trace.Fail("Image exists and is Nothing?!", "")
                lResult = sbmpUnknown
            End If
            Return lResult
        Else
            Dim lResult As Bitmap = Nothing
            Try
                Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)

                If File.Exists(lFN) Then
                    lResult = New Bitmap(lFN)
                Else
                    '' Should not happen prospective user experience is not preview but "Unknown Image"
                    common.appl.Log.Debug.Fail("not exist", "")
                    lResult = sbmpUnknown
                End If
            Catch ex As Exception
                common.appl.Log.Trace.Exception(ex, "$ Error constructing texture:" & iFullFnURL)
                lResult = sbmpUnknown
            End Try
            sIconImages.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

    ''' <summary>
    ''' The top icon is the _top.gif sibling. Unlike the other lookups, a missing file normally
    ''' yields Nothing, which is cached and means no top icon; only URLs containing CONTAINER_ITEM
    ''' fall back to the unknown bitmap.
    ''' </summary>
    Private Shared Function GetTopIconSP8(ByVal iFullFnURL As String) As TextureBrush
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            '''' * * P L E A S E D O N O T * * C H A N G E this to prev_top.gif in case there is never an iframe
            iFullFnURL = iFullFnURL.Replace("_bg.gif", "_top.gif")
            iFullFnURL = iFullFnURL.Replace("_BG.gif", "_TOP.gif") 'ticket-5101
        End If

        If sTopIconImages.ContainsKey(iFullFnURL) Then
            Dim lTopIcon As TextureBrush = DirectCast(sTopIconImages(iFullFnURL), TextureBrush)
            Return lTopIcon 'nulls are valid here
        Else
            Dim lResult As TextureBrush = Nothing
            Try
                Dim lFN As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                If File.Exists(lFN) Then
                    lResult = New TextureBrush(New Bitmap(lFN))
                ElseIf iFullFnURL.IndexOf("CONTAINER_ITEM") > -1 Then
                    common.appl.Log.Trace.Fail("Container item w/o top icon?: " & iFullFnURL, "")
                    lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                End If
            Catch ex As Exception
                common.appl.Log.Trace.Exception(ex, "$ Error constructing texture:" & iFullFnURL)
                lResult = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End Try
            sTopIconImages.Add(iFullFnURL, lResult)
            Return lResult
        End If
    End Function

#End Region

End Class
