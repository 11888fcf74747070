' Renders preview bitmaps from a style and up to six text lines, saves each as a PNG file and
' returns its file name. BExImgStyle holds the fonts, colours, brushes, icon, border and effect
' flags, and SetStyleString adjusts it from a "|"-separated option string. BExImgSettings wraps a
' private copy of a style together with the canvas size, the texts and an optional dynamic
' background, and it builds the cache key. MakeImage is the entry point: when Backend.isMinimumSP8
' is true it hands off to MakeImageSP8 and turns any failure into an unknown.gif URL; otherwise it
' draws with its own layout and caches each result in sGenImages. The shared constructor runs
' first and loads the template bitmap that both drawing paths scale to build every canvas.
Imports System
Imports System.Diagnostics
Imports System.Xml
Imports System.Xml.XPath
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization

Imports com.sap.bi.et.wad.info
Imports com.sap.bi.et.wad.model
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common
Imports System.Text.RegularExpressions

Public Class WADImgTransformers

    ''' <summary>
    ''' Fill of the header strip that both drawing paths paint from y=0 down to the style's
    ''' fPreviewImageYOffset.
    ''' </summary>
    Public Shared cColorTextHeadArea As Color = Color.WhiteSmoke
    ''' <summary>
    ''' Colour of the two-pixel separator, drawn across the full width starting one pixel above
    ''' fPreviewImageYOffset.
    ''' </summary>
    Public Shared cColorTextHeadSeparatorLine As Color = Color.DarkBlue
    Friend Shared cColorBackground As Color = Color.FromArgb(224, 234, 243)

    ''' <summary>
    ''' Read once from the registry in the shared constructor. When True, the older drawing path
    ''' skips painting the header strip and separator.
    ''' </summary>
    Private Shared mOnlyBackgroundOfThePreview As Boolean = False

    ''' <summary>
    ''' Size-1 font used for the orange "Sample" watermark that the older drawing path draws when
    ''' the Sample flag is set.
    ''' </summary>
    Friend Shared sSampleFont As Drawing.Font = New Font(GlobalConst.Fonts.SystemFontFamily, 1)

    ''' <summary>
    ''' Besides its name, it serves as the reference height for the large-font correction in both
    ''' text loops: fonts taller than 20 pixels are moved up by their height minus this value.
    ''' </summary>
    Public Const cTextXOffset As Integer = 18
    ''' <summary>
    ''' These shared read-only fonts are created once per process and shared by every caller, so
    ''' callers must not dispose them.
    ''' </summary>
    Friend Shared ReadOnly cItemFont0 As New Font(GlobalConst.Fonts.StandardFontFamily, 8, FontStyle.Bold)
    Friend Shared ReadOnly cItemFont1 As New Font(GlobalConst.Fonts.StandardFontFamily, 8, FontStyle.Bold)
    Friend Shared ReadOnly cItemFont2 As New Font(GlobalConst.Fonts.StandardStrongFontFamily, 8, FontStyle.Regular)
    Friend Shared ReadOnly cItemFont3 As New Font(GlobalConst.Fonts.EnhancedFontFamily, 8, FontStyle.Bold)

    Friend Shared ReadOnly cTextFont0 As New Font(GlobalConst.Fonts.StandardFontFamily, 6, FontStyle.Regular)
    Friend Shared ReadOnly cTextFont1 As New Font(GlobalConst.Fonts.StandardFontFamily, 6, FontStyle.Bold)
    Friend Shared ReadOnly cTextFont2 As New Font(GlobalConst.Fonts.StandardFontFamily, 6, FontStyle.Regular)
    Friend Shared ReadOnly cTextFont3 As New Font(GlobalConst.Fonts.EnhancedFontFamily, 8, FontStyle.Bold)

    Friend Shared ReadOnly Property cTextColor0() As Color
        Get
            Return Color.DarkBlue
        End Get
    End Property

    Friend Shared ReadOnly Property cTextColor0Ghost() As Color
        Get
            Return Color.DarkGray
        End Get
    End Property

    Friend Shared ReadOnly Property cTextColor1() As Color
        Get
            Return Color.SaddleBrown
        End Get
    End Property

    Friend Shared ReadOnly Property cTextColor1Ghost() As Color
        Get
            Return Color.DarkGray
        End Get
    End Property

    Friend Shared ReadOnly Property cTextColor2() As Color
        Get
            Return Color.SaddleBrown
        End Get
    End Property
    Private lNodes As XmlNodeList
    ''' <summary>
    ''' Namespace manager with the ri and BI prefixes registered, built in the shared constructor
    ''' for XPath queries that use those prefixes.
    ''' </summary>
    Private Shared sNSMgrRI As XmlNamespaceManager

    ''' <summary>
    ''' Template bitmap loaded from canvas.bmp. Each canvas is made by scaling it to the requested
    ''' size and copying its palette, so both drawing paths depend on this load.
    ''' </summary>
    Private Shared simg As Bitmap
    ''' <summary>
    ''' Loaded in the shared constructor only when Backend.isMinimumSP8 is true; otherwise, or when
    ''' loading fails, it stays Nothing.
    ''' </summary>
    Private Shared sSizeErrorImage As Bitmap
    ''' <summary>
    ''' Counter shared by both drawing paths and all threads. Interlocked.Increment gives each
    ''' generated file its own number within the process.
    ''' </summary>
    Private Shared sCNT As Integer = 0
    ''' <summary>
    ''' LineLimit format: a line that would be only partly visible in its layout rectangle is not
    ''' drawn at all. It is used for texts unless the NoTextClip flag is set.
    ''' </summary>
    Private Shared sStringFormatLA As New StringFormat(StringFormatFlags.LineLimit)
    Private Shared sFontStyle As New FontStyle
    ''' <summary>
    ''' Maps the older path's image key (target directory plus HashKey) to the generated file name.
    ''' The shared constructor replaces it with a synchronized wrapper so that concurrent calls go
    ''' through that wrapper.
    ''' </summary>
    Private Shared sGenImages As Hashtable = New Hashtable
    ''' <summary>
    ''' Optional overlay drawn over the bottom 14 pixels when the InAccurateHeight flag is set.
    ''' While it is Nothing, nothing is drawn there.
    ''' </summary>
    Friend Shared sGradeVertical As Image

    ''' <summary>
    ''' Runs once before the class is first used: it reads the registry flag, loads the bitmaps and
    ''' builds the namespace manager. A failed load is logged and leaves its bitmap Nothing, so type
    ''' initialization still succeeds.
    ''' </summary>
    Shared Sub New()
        mOnlyBackgroundOfThePreview = BExRegistryServices.GetRegAppSettingBool("WAD", "ONLYBACKGROUND", False)
        sGenImages = Hashtable.Synchronized(sGenImages)
        Try
            simg = New Bitmap(BExFileServices.ResolveFilename(WADDirectories.WADMDLANGMIME + "\STDIMG\canvas.bmp"))

        Catch ex As Exception
            appl.Log.Debug.Exception("$Failed to Load file canvas.bmp", ex)
        End Try

        If Backend.isMinimumSP8 Then
            Try
                sSizeErrorImage = New Bitmap(WADDirectories.WADMDLANGMIME_FN & "STDIMG\size_error.gif")
            Catch ex As Exception
                appl.Log.Debug.Exception("$NAY: Resource not found " & WADDirectories.WADMDLANGMIME_FN & "STDIMG\size_error.gif", ex)
                sSizeErrorImage = Nothing
            End Try
        Else
            sSizeErrorImage = Nothing
        End If


        ' The document exists only to supply a NameTable for the namespace manager.
        Dim l_xmlDoc As XmlDocument = New XmlDocument

        sNSMgrRI = New XmlNamespaceManager(l_xmlDoc.NameTable)
        sNSMgrRI.AddNamespace("ri", "http://bi.sap.com/bi/reportitem")
        sNSMgrRI.AddNamespace("BI", "http://xml.sap.com/2005/01/bi/wad/bisp")
    End Sub

    ''' <summary>
    ''' Parses the Value of the first node that matches the XPath. A missing node, a Value of
    ''' Nothing or non-numeric text all end in the Catch and give iDefault; for example "12" gives
    ''' 12, while "12px" gives iDefault.
    ''' </summary>
    Private Shared Function ParseIntVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As Integer) As Integer
        Try
            Return Integer.Parse(iNode.SelectSingleNode(iXPath, iNSMgr).Value)
        Catch ex As Exception
            Return iDefault
        End Try
    End Function
    ''' <summary>
    ''' A missing node yields iDefault. A matched element node has a Value of Nothing, and that
    ''' Nothing is returned as is, not iDefault.
    ''' </summary>
    Private Shared Function ParseStringVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As String) As String
        Try
            Return iNode.SelectSingleNode(iXPath, iNSMgr).Value
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' GetAttribute returns an empty string for a missing attribute, so Integer.Parse fails and
    ''' iDefault is returned. A node that is not an XmlElement fails the cast and returns iDefault
    ''' the same way.
    ''' </summary>
    Private Shared Function ParseAttrIntVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As Integer) As Integer
        Try
            Return Integer.Parse(CType(iNode, XmlElement).GetAttribute(iAttrName))
        Catch ex As Exception
            Return iDefault
        End Try
    End Function
    ''' <summary>
    ''' A missing attribute yields an empty string, not iDefault. iDefault comes back only when the
    ''' cast or the call throws, for example when the node is not an XmlElement.
    ''' </summary>
    Private Shared Function ParseAttrStringVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As String) As String
        Try
            Return CType(iNode, XmlElement).GetAttribute(iAttrName)
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' Drawing recipe for a preview. BExImgSettings always holds its own copy of a style, and the
    ''' key, the option string, Special and Borderwidth all go into the cache key.
    ''' </summary>
    Public Class BExImgStyle
        ''' <summary>
        ''' Values run SingleOriginal 0, Stretched 1, Centered 2 and Tiled 4, so CenteredTiled
        ''' combines to 6.
        ''' </summary>
        Enum EnumCanvasStyle
            SingleOriginal
            Stretched
            Centered
            Tiled = 4
            CenteredTiled = Centered Or Tiled
        End Enum

        ''' <summary>
        ''' The bits are combined with Or. 2 ^ n is a Double that is converted to the enum values 1,
        ''' 2, 4 and 8.
        ''' </summary>
        <Flags()>
        Enum EnumImageGenEffect
            Sample = 2 ^ 0
            InAccurateWidth = 2 ^ 1
            InAccurateHeight = 2 ^ 2
            NoTextClip = 2 ^ 3
        End Enum
        ''' <summary>
        ''' Per-instance counter behind SetKey's generated keys. It starts at 1, so the first
        ''' generated key is "2".
        ''' </summary>
        Private mKeyCnt As Integer = 1
        Friend mKey As String
        Friend mSRC As String
        Private mStyleString As String
        ''' <summary>
        ''' Default height of the header strip; the "o" option overrides it.
        ''' </summary>
        Private Const cDefaultPreviewImageYOffset As Integer = 18

        Public BackgroundColor As Color
        Public Borderwidth As Integer

        Friend BorderColor As Color
        Public FGFonts() As Font
        ''' <summary>
        ''' FGFonts and FGColors hold one font and one colour per text line, by index.
        ''' SetStyleString writes entries 0 and 1, so FGColors must have at least two entries.
        ''' </summary>
        Public FGColors() As Color
        Public TextXOffset As Integer = 0
        Public AutosizeFont As Boolean
        ''' <summary>
        ''' -1 marks an unset bound. SetStyleString writes -2 for "%" (relative to original) or the
        ''' parsed number of pixels.
        ''' </summary>
        Public MinSize As New Drawing.Size(-1, -1)
        Public MaxSize As New Drawing.Size(-1, -1)
        Friend fPreviewImageYOffset As Integer = cDefaultPreviewImageYOffset
        Friend fStretchPreviewImage As Boolean = False
        ''' <summary>
        ''' The extra icon copies are drawn only when the canvas exceeds these 199x50 limits, as the
        ''' icon blocks in both drawing paths test.
        ''' </summary>
        Friend CornerIconDisplayMinSize As New Drawing.Size(199, 50)
        ''' <summary>
        ''' The older path draws BGImage through its Image and fills the canvas with Texture as a
        ''' brush. The newer path reads the Image of BGImage, Texture and TopIcon.
        ''' </summary>
        Public BGImage As TextureBrush
        Public IconImage As Bitmap
        Public Texture As TextureBrush
        Public TopIcon As TextureBrush
        ''' <summary>
        ''' When True, the older path does not fill the canvas with the texture or the background
        ''' colour first.
        ''' </summary>
        Friend StretchPreview As Boolean = False
        Public CanvasStyle As EnumCanvasStyle
        Friend TextsOff As Boolean = False
        Public Special As EnumImageGenEffect

        Public Sub New(ByVal iKey As String)
            mKey = iKey
        End Sub

        Public Sub New(ByVal iCopyFrom As BExImgStyle, ByVal iKey As String)
            ' A non-empty iKey replaces the key that CopyFrom takes over; with "" the copy keeps
            ' iCopyFrom's key.
            CopyFrom(iCopyFrom)
            If iKey <> String.Empty Then SetKey(iKey)
        End Sub

        ''' <summary>
        ''' Nothing or an empty string gives a numeric key from mKeyCnt; any other value is used as
        ''' the key. The copying constructor calls it only with a non-empty key.
        ''' </summary>
        Private Sub SetKey(ByVal iKey As String)
            If iKey Is Nothing OrElse iKey = String.Empty Then
                mKeyCnt += 1
                mKey = mKeyCnt.ToString()
            Else
                mKey = iKey
            End If
        End Sub

        ''' <summary>
        ''' Joins key, source and the raw option string. Two styles with the same key but different
        ''' options therefore give different strings, and HashKey depends on that.
        ''' </summary>
        Friend ReadOnly Property StringKey() As String
            Get
                Return mKey & ":" & mSRC & ":" & mStyleString
            End Get
        End Property

        Friend ReadOnly Property Key() As String
            Get
                Return mKey
            End Get
        End Property

        ''' <summary>
        ''' The FGFonts and FGColors arrays are cloned shallowly, so Font objects are shared;
        ''' brushes and the icon are also shared by reference. MinSize, MaxSize,
        ''' fStretchPreviewImage and CornerIconDisplayMinSize are not copied and keep their
        ''' defaults. Throws if the source FGFonts or FGColors is Nothing.
        ''' </summary>
        Public Sub CopyFrom(ByVal iCopyFrom As BExImgStyle)
            BackgroundColor = iCopyFrom.BackgroundColor
            mKey = iCopyFrom.mKey
            mSRC = iCopyFrom.mSRC
            mStyleString = iCopyFrom.mStyleString
            Borderwidth = iCopyFrom.Borderwidth
            BorderColor = iCopyFrom.BorderColor
            FGFonts = CType(iCopyFrom.FGFonts.Clone, System.Drawing.Font())
            FGColors = CType(iCopyFrom.FGColors.Clone, System.Drawing.Color())
            AutosizeFont = iCopyFrom.AutosizeFont
            BGImage = iCopyFrom.BGImage
            CanvasStyle = iCopyFrom.CanvasStyle
            Special = iCopyFrom.Special
            TextXOffset = iCopyFrom.TextXOffset
            Texture = iCopyFrom.Texture
            TextsOff = iCopyFrom.TextsOff
            TopIcon = iCopyFrom.TopIcon
            IconImage = iCopyFrom.IconImage
            StretchPreview = iCopyFrom.StretchPreview
            fPreviewImageYOffset = iCopyFrom.fPreviewImageYOffset
        End Sub

        ''' <summary>
        ''' Parses a "|"-separated option list and picks the action by each option's first letter,
        ''' ignoring case. Colours 0 and 1 are reset first, so a "g" anywhere in the list wins. For
        ''' example, "h10-50|w%-|g" sets MinSize.Height 10, MaxSize.Height 50 and MinSize.Width -2,
        ''' and ghosts both colours.
        ''' </summary>
        Friend Sub SetStyleString(ByVal iStyleString As String)
            Dim l_Options As String() = iStyleString.Split(New [Char]() {"|"c})
            ' Group 1 is the leading letter, group 2 the minimum and group 3 the maximum after the
            ' hyphen; a minimum or maximum is digits or "%" and may be empty. An option that does
            ' not match has empty groups, so it changes nothing.
            Dim lcExpFourOptions As New Regex("^([A-Za-z])+(\d*|%)-(\d*|%)$")

            mStyleString = iStyleString
            FGColors(0) = WADImgTransformers.cTextColor0
            FGColors(1) = WADImgTransformers.cTextColor1
            mStyleString = iStyleString

            Dim l_Match As Match
            For Each l_Opt As String In l_Options
                If l_Opt.Length > 0 Then
                    With l_Opt
                        Select Case Char.ToLower(l_Opt(0))
                            ' The letters d, e, f, p, q, r, u and v, and any letter not listed,
                            ' are accepted and have no effect.
                            Case "d"c
                            Case "e"c
                            Case "f"c
                            Case "p"c
                            Case "q"c
                            Case "r"c
                            Case "u"c
                            Case "v"c
                            Case "h"c
                                '  "h=> absolute Height of image in pixel"
                                l_Match = lcExpFourOptions.Match(l_Opt)
                                If l_Match.Groups(2).Value.Length > 0 Then
                                    If l_Match.Groups(2).Value = "%" Then
                                        MinSize.Height = -2 ' -2: relative to original
                                    Else
                                        MinSize.Height = Integer.Parse(l_Match.Groups(2).Value)

                                    End If
                                End If
                                If l_Match.Groups(3).Value.Length > 0 Then
                                    If l_Match.Groups(3).Value = "%" Then
                                        MaxSize.Height = -2 ' -2: relative to original
                                    Else
                                        MaxSize.Height = Integer.Parse(l_Match.Groups(3).Value)
                                    End If
                                End If
                            Case "w"c
                                '  "w=> absolute Width of image in pixel"
                                l_Match = lcExpFourOptions.Match(l_Opt)
                                If l_Match.Groups(2).Value.Length > 0 Then
                                    If l_Match.Groups(2).Value = "%" Then
                                        MinSize.Width = -2
                                    Else
                                        MinSize.Width = Integer.Parse(l_Match.Groups(2).Value)
                                    End If
                                End If
                                If l_Match.Groups(3).Value.Length > 0 Then
                                    If l_Match.Groups(3).Value = "%" Then
                                        MaxSize.Width = -2 ' -2: relative to original
                                    Else
                                        MaxSize.Width = Integer.Parse(l_Match.Groups(3).Value)
                                    End If
                                End If
                            Case "o"c
                                '  "o=> offset position of the preview image (necessary for custom backgrounds)"
                                fPreviewImageYOffset = Integer.Parse(l_Opt.Substring(1))
                            Case "g"c
                                '  "g (ghosted colors)"
                                FGColors(0) = WADImgTransformers.cTextColor0Ghost
                                FGColors(1) = WADImgTransformers.cTextColor1Ghost
                            Case "s"c
                                '  s: fStretchPreview
                                StretchPreview = True
                            Case "i"c
                                '  i: ImagePresent
                                '  i: IconPresent
                                If l_Opt(1) = "-" Then
                                    IconImage = Nothing
                                End If
                            Case "b"c
                                '  b: BGImagePresent
                                If l_Opt(1) = "-" Then
                                    BGImage = Nothing
                                End If
                            Case "c"c
                                '  c: CornerIconPresent
                                '  c-   corner icon off
                                If l_Opt(1) = "-" Then
                                    TopIcon = Nothing
                                End If
                            Case "t"c
                                '  t: TextsOff ("t-" set texts)
                                If l_Opt(1) = "-" Then
                                    TextsOff = False
                                End If
                            Case "x"c
                                '  x: generate for image text compare method loadByCloneAndMeasure
                                If l_Opt(1) = "+" Then
                                    Special = Special Or EnumImageGenEffect.InAccurateWidth
                                End If
                            Case "y"c
                                ' "y+" adds InAccurateHeight, which makes the older drawing path
                                ' lay sGradeVertical over the bottom of the canvas.
                                If l_Opt(1) = "+" Then
                                    Special = Special Or EnumImageGenEffect.InAccurateHeight
                                End If
                        End Select
                    End With
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Input for one generation request: a private copy of the style, up to six texts, the target
    ''' size and an optional dynamic background. Because the style is copied with cloned arrays,
    ''' changes made through it, such as new colours, do not reach the source style.
    ''' </summary>
    Public Class BExImgSettings
        Friend fStyle As BExImgStyle
        ''' <summary>
        ''' Upper bound 5 gives six slots. Slots left empty are Nothing and are drawn as a single
        ''' space.
        ''' </summary>
        Friend fTexts(5) As String
        ''' <summary>
        ''' When True, the first text is drawn in brackets, and the older path also forces a 200x22
        ''' canvas.
        ''' </summary>
        Friend withinTNT As Boolean = False
        Friend Size As Size
        Friend OriginalSize As Size
        ''' <summary>
        ''' When set, both drawing paths draw it instead of the style's BGImage.
        ''' </summary>
        Friend DynamicBGImage As TextureBrush
        Private mKeyBG As String
        ''' <summary>
        ''' The style is copied with an empty key, so the copy keeps the source style's key.
        ''' </summary>
        Friend Sub New(ByVal iStyle As BExImgStyle)
            fStyle = New BExImgStyle(iStyle, "")
        End Sub

        ''' <summary>
        ''' Copies the style, Size and OriginalSize. The texts, withinTNT, DynamicBGImage and the
        ''' background key start out empty.
        ''' </summary>
        Friend Sub New(ByVal iCopyFromBExImgSettings As BExImgSettings)
            fStyle = New BExImgStyle(iCopyFromBExImgSettings.fStyle, "")
            Size = iCopyFromBExImgSettings.Size
            OriginalSize = iCopyFromBExImgSettings.OriginalSize
        End Sub

        ''' <summary>
        ''' All six texts enter the key, each after a ";", so settings that differ in any text get
        ''' their own cache entry.
        ''' </summary>
        Friend ReadOnly Property HashKey() As String
            Get
                ' Example: size 200x22, no flags, border 0 and texts "A", "B" plus four Nothing
                ' give ";{Width=200, Height=22};" & StringKey & ":0;0;A;B;;;;;" & mKeyBG, since
                ' String.Join treats Nothing as empty.
                Return ";" + Size.ToString + ";" + fStyle.StringKey + ":" & fStyle.Special.ToString & ";" & fStyle.Borderwidth.ToString & ";" & String.Join(";", fTexts) + ";" & mKeyBG
            End Get
        End Property

        ''' <summary>
        ''' Adds an identifier for the dynamic background to HashKey, because the brush itself does
        ''' not enter the key.
        ''' </summary>
        Friend Sub setKeyBG(ByVal iKey As String)
            mKeyBG = iKey

        End Sub

    End Class

#Region "183"

    ''' <summary>
    ''' Prefixes alpha FF and parses the string as hex, so "1A2B3C" becomes 0xFF1A2B3C, an opaque
    ''' colour. Invalid hex, or more than six digits, overflows or fails to parse and is logged as
    ''' black.
    ''' </summary>
    Private Shared Function ColorFromRGB(ByVal iStr As String) As Color
        Try
            Return Color.FromArgb(Integer.Parse("FF" + iStr, NumberStyles.HexNumber))
        Catch ex As Exception
            appl.Log.Debug.Exception("$ illegal RGB format : " + iStr, ex)
            Return Color.Black
        End Try
    End Function

    ''' <summary>
    ''' Accepts the &amp;h and 0x prefixes (in either case) or #, each followed by hex; anything
    ''' else is looked up as a known colour name.
    ''' </summary>
    Private Shared Function GetColor(ByVal iColorString As String) As Color
        If iColorString.ToLower.StartsWith("&h") Then
            Return ColorFromRGB(iColorString.Substring(2))
        ElseIf iColorString.ToLower.StartsWith("0x") Then
            Return ColorFromRGB(iColorString.Substring(2))
        ElseIf iColorString.StartsWith("#") Then
            Return ColorFromRGB(iColorString.Substring(1))
        Else
            Return Color.FromName(iColorString)
        End If
    End Function

    ''' <summary>
    ''' Each call creates a new GDI+ object, which the caller owns.
    ''' </summary>
    Private Shared Function GetSolidPen(ByVal iColorString As String) As Pen
        Return New Pen(GetColor(iColorString))
    End Function

    Private Shared Function GetSolidBrush(ByVal iColorString As String) As Brush
        Return New SolidBrush(GetColor(iColorString))
    End Function

    Private Shared Function GetSolidBrush(ByVal iColor As Color) As Brush
        Return New SolidBrush(iColor)
    End Function

    ''' <summary>
    ''' Both paths return a file name that begins at iImageFilePrefix, not a full path. The older
    ''' path reuses cached names, the newer path writes a new file on every call, and iInPlace makes
    ''' the newer path write to iTargetDirFN itself. itracedir is used only by the older path.
    ''' </summary>
    Friend Shared Function MakeImage(ByVal iTargetDirFN As String, ByVal iImageFilePrefix As String, ByVal iImgSettings As BExImgSettings, ByVal itracedir As String, Optional ByVal iInPlace As Boolean = False) As String
        If Backend.isMinimumSP8 Then
            Try
                Return MakeImageSP8(iTargetDirFN, iImageFilePrefix, iImgSettings, iInPlace)
            Catch ex As Exception
                ' Any exception that escapes MakeImageSP8 is logged and replaced by a URL to
                ' unknown.gif, so callers on this path still get an image reference.
                appl.Log.Trace.Exception(ex, "Giving empty default image back")
                Return BExFileServices.ResolveFilenameAsURL(WADDirectories.WADMDLANGMIME & "unknown.gif")
            End Try
        End If
        appl.Log.Push("$MakeImage " & iTargetDirFN & " " & itracedir)

        ' Overwrites the caller's Size in place, so the settings object stays 200x22 after the
        ' call and the cache key below includes that size.
        If (iImgSettings.withinTNT) Then
            iImgSettings.Size.Width = 200
            iImgSettings.Size.Height = 22
        End If

        ' Each side is capped at 5000 pixels: for example, 6000x10 returns Nothing without drawing
        ' or caching.
        If iImgSettings.Size.Width > 5000 OrElse iImgSettings.Size.Height > 5000 Then
            Return Nothing
        Else
            ' The same target directory and settings give the same key, so a repeated request
            ' returns the earlier file name without redrawing.
            Dim ImageKey As String = iTargetDirFN + ";" + iImgSettings.HashKey
            If sGenImages.ContainsKey(ImageKey) Then
                Return CStr(sGenImages(ImageKey))
            Else
                Dim l_StrFmt As New StringFormat
                l_StrFmt.Alignment = StringAlignment.Near
                l_StrFmt.LineAlignment = StringAlignment.Near

                Dim l_Border As Integer = iImgSettings.fStyle.Borderwidth
                Dim w As Integer = iImgSettings.Size.Width
                Dim h As Integer = iImgSettings.Size.Height

                ' create a bitmap (with background color) with dimension w*h
                Dim l_Canvas As New Bitmap(simg, New Size(iImgSettings.Size.Width, iImgSettings.Size.Height))
                l_Canvas.Palette = simg.Palette

                Dim grf As Graphics = Graphics.FromImage(l_Canvas)
                ' Base fill: the texture brush if the style has one, otherwise the background
                ' colour. The step is skipped entirely when StretchPreview is set.
                If Not iImgSettings.fStyle.StretchPreview Then
                    If Not iImgSettings.fStyle.Texture Is Nothing Then
                        grf.FillRectangle(iImgSettings.fStyle.Texture, New Rectangle(0, 0, w, h))
                    Else
                        grf.FillRectangle(GetSolidBrush(iImgSettings.fStyle.BackgroundColor), New Rectangle(0, 0, w, h))
                    End If
                End If
                ' The dynamic background takes precedence over the style's. It is drawn from
                ' fPreviewImageYOffset down, either scaled to w x h or at its natural size.
                If (iImgSettings.fStyle.BGImage IsNot Nothing) OrElse (iImgSettings.DynamicBGImage IsNot Nothing) Then
                    ' show customers background image
                    Dim l_TextureBrush As TextureBrush
                    If iImgSettings.DynamicBGImage IsNot Nothing Then
                        l_TextureBrush = iImgSettings.DynamicBGImage
                    Else
                        l_TextureBrush = iImgSettings.fStyle.BGImage
                    End If
                    If iImgSettings.fStyle.fStretchPreviewImage Then
                        grf.DrawImage(l_TextureBrush.Image, 0, iImgSettings.fStyle.fPreviewImageYOffset, w, h)
                    Else
                        grf.DrawImage(l_TextureBrush.Image, 0, iImgSettings.fStyle.fPreviewImageYOffset)
                    End If
                End If

                ' Tests the InAccurateHeight bit; the overlay spans the full width and the bottom
                ' 14 pixels.
                If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.InAccurateHeight) > 0 Then
                    If (sGradeVertical IsNot Nothing) Then
                        grf.DrawImage(sGradeVertical, New System.Drawing.Rectangle(0, h - 14, w, 14))
                    End If
                End If

                ' Painted after the background, the header strip covers its top; an offset of 0 or
                ' less skips it. The separator starts one row above the offset and is two rows
                ' high, so offset 18 gives rows 17 and 18.
                If (Not mOnlyBackgroundOfThePreview) AndAlso (iImgSettings.fStyle.fPreviewImageYOffset > 0) Then
                    ' draw house style separator line (if the text area is big enough to show the line)
                    grf.FillRectangle(GetSolidBrush(cColorTextHeadArea), 0, 0, w, iImgSettings.fStyle.fPreviewImageYOffset)
                    grf.FillRectangle(GetSolidBrush(cColorTextHeadSeparatorLine), 0, iImgSettings.fStyle.fPreviewImageYOffset - 1, w, 2)
                End If

                If iImgSettings.fStyle.Borderwidth > 0 Then
                    Dim l_Pen As New Pen(iImgSettings.fStyle.BorderColor, iImgSettings.fStyle.Borderwidth)
                    ' Pen strokes are centred on the rectangle edge, so insetting by half the pen
                    ' width keeps the border inside the canvas: width 4 on 200x22 draws at (2,2)
                    ' with size 196x18.
                    grf.DrawRectangle(l_Pen, New Rectangle(l_Border \ 2, l_Border \ 2, w - l_Border, h - l_Border))
                    l_Pen.Dispose()
                End If

                ' Icons are inset by the border width, so they sit just inside the border.
                Dim x As Integer = iImgSettings.fStyle.Borderwidth
                Dim ImgW As Integer
                Dim ImgH As Integer

                ' draw icon if present
                If iImgSettings.fStyle.IconImage IsNot Nothing Then
                    grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(x, x))
                    ImgW = iImgSettings.fStyle.IconImage.Width
                    ImgH = iImgSettings.fStyle.IconImage.Height

                    ' The bottom-right copy needs only one side larger than
                    ' CornerIconDisplayMinSize: 300x40 against 199x50 passes because 300 > 199.
                    If ((iImgSettings.Size.Width > iImgSettings.fStyle.CornerIconDisplayMinSize.Width) OrElse (iImgSettings.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height)) Then

                        grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(w - ImgW - x, h - ImgH - x))
                    End If

                    ' The top-right and bottom-left copies need both sides larger, so 300x40 gets
                    ' neither of them, while 300x60 gets all four corners.
                    If ((iImgSettings.Size.Width > iImgSettings.fStyle.CornerIconDisplayMinSize.Width) AndAlso (iImgSettings.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height)) Then
                        grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(w - ImgW - x, x))
                        grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(x, h - ImgH - x))
                    End If
                End If

                If ((iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.Sample) <> 0) Then
                    grf.DrawString("Sample", sSampleFont, Brushes.Orange, New RectangleF(l_Border, l_Border, w - l_Border, h - l_Border), l_StrFmt)
                End If

                If (Not iImgSettings.fStyle.TextsOff) Then
                    ' A narrow, tall canvas (width under 120, height over 120) stacks all texts in
                    ' one column. Any other shape puts text 0 top-left, with texts 1 onward in a
                    ' column to its right.
                    If w < 120 AndAlso h > 120 Then ' vertical text
                        Dim vert_index As Integer = 0
                        Dim vert_color As Color = Color.Black
                        Dim vert_offs As Single = 0.0F
                        Dim vert_font As Font
                        ' Fonts and colours are taken by text index. When a style has fewer
                        ' entries than there are texts, the last font and colour assigned carry
                        ' over to the remaining lines.
                        For Each l_Text As String In iImgSettings.fTexts
                            If l_Text Is Nothing Then
                                appl.Log.Push("$ NAY Empty String ")
                                l_Text = " "

                            End If
                            If vert_index = 0 Then
                                If (iImgSettings.withinTNT) Then
                                    ' Only the first text is bracketed. In this branch a missing
                                    ' first text becomes "[ ]", because the space is filled in
                                    ' before the bracketing.
                                    l_Text = "[" + l_Text + "]"
                                End If
                            End If
                            If vert_index < iImgSettings.fStyle.FGFonts.Length Then vert_font = iImgSettings.fStyle.FGFonts(vert_index)
                            If vert_index < iImgSettings.fStyle.FGColors.Length Then vert_color = iImgSettings.fStyle.FGColors(vert_index)

                            ' The measured size bounds the layout rectangle, capped at the space
                            ' inside the border, and each text moves the next one down by its
                            ' measured height.
                            Dim vert_TextSize As SizeF = grf.MeasureString(l_Text, vert_font)
                            ' With NoTextClip the plain format is used, so a line that only partly
                            ' fits is still drawn; otherwise LineLimit drops it.
                            If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                                grf.DrawString(l_Text, vert_font, New SolidBrush(vert_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset, vert_offs + l_Border, Math.Min(vert_TextSize.Width, w - l_Border), Math.Min(vert_TextSize.Height, h - l_Border)), l_StrFmt)
                            Else
                                grf.DrawString(l_Text, vert_font, New SolidBrush(vert_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset, vert_offs + l_Border, Math.Min(vert_TextSize.Width, w - l_Border), Math.Min(vert_TextSize.Height, h - l_Border)), sStringFormatLA)

                            End If
                            vert_offs += vert_TextSize.Height
                            vert_index += 1
                        Next

                    Else

                        Dim horz_index As Integer = 0
                        Dim horz_color As Color = Color.Black
                        Dim horz_offs As Single = 0.0F
                        Dim horz_Height_offs As Single = 0.0F
                        Dim horz_font As Font
                        For Each l_Text As String In iImgSettings.fTexts

                            ' Unlike the vertical branch, a missing first text becomes a plain
                            ' space and is not bracketed.
                            If l_Text Is Nothing Then
                                appl.Log.Push("$ NAY Empty String ")
                                l_Text = " "

                            Else
                                If horz_index = 0 Then
                                    If (iImgSettings.withinTNT) Then
                                        l_Text = "[" + l_Text + "]"
                                    End If
                                End If
                            End If
                            If horz_index < iImgSettings.fStyle.FGFonts.Length Then horz_font = iImgSettings.fStyle.FGFonts(horz_index)
                            If horz_index < iImgSettings.fStyle.FGColors.Length Then horz_color = iImgSettings.fStyle.FGColors(horz_index)

                            Dim horz_TextSize As SizeF = grf.MeasureString(l_Text, horz_font)

                            Dim Height_Correction As Integer = 0 'default
                            ' Large fonts are pulled up: a font 26 pixels high gives 18 - 26 = -8,
                            ' so the text is drawn 8 pixels higher.
                            If (horz_font.Height > 20) Then
                                Height_Correction = cTextXOffset - horz_font.Height
                            End If


                            If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                                grf.DrawString(l_Text, horz_font, New SolidBrush(horz_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset + horz_offs, Height_Correction + horz_Height_offs + l_Border, Math.Min(horz_TextSize.Width, w - l_Border), Math.Min(horz_TextSize.Height, h - l_Border)), l_StrFmt)
                            Else
                                grf.DrawString(l_Text, horz_font, New SolidBrush(horz_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset + horz_offs, Height_Correction + horz_Height_offs + l_Border, Math.Min(horz_TextSize.Width, w - l_Border), Math.Min(horz_TextSize.Height, h - l_Border)), sStringFormatLA)
                            End If
                            ' Only text 0 moves x, by its width plus 3 pixels; later texts move y.
                            ' A 40-pixel-wide first text therefore puts texts 1 onward at x offset
                            ' 43, stacked down from y offset 0.
                            If horz_index = 0 Then
                                horz_offs += horz_TextSize.Width + 3
                            Else
                                horz_Height_offs += horz_TextSize.Height
                            End If
                            horz_index += 1
                        Next
                    End If
                End If
                ' The counter is shared with the newer path, so names do not collide between the
                ' two; for example, prefix "p_" gives "p_genbmp7.png".
                Dim l_FinalImageFile As String = iImageFilePrefix + "genbmp" + System.Threading.Interlocked.Increment(sCNT).ToString() + ".png"
                ' During verbose tracing with a trace directory set, a second copy is saved there,
                ' after CreatePath has made its folder.
                If BExTrace.TrcApp.TraceVerbose AndAlso itracedir <> Nothing Then
                    appl.Log.Push("generating image " + l_FinalImageFile)
                    BExFileServices.CreatePath(BExFileServices.ExtractPath(itracedir + l_FinalImageFile))
                    l_Canvas.Save(BExFileServices.ResolveFilename(itracedir + l_FinalImageFile), Imaging.ImageFormat.Png)
                End If
                SyncLock l_Canvas

                    ' The file is saved under the target directory, but the returned and cached
                    ' name omits the directory.
                    l_Canvas.Save(iTargetDirFN + l_FinalImageFile, Imaging.ImageFormat.Png)
                End SyncLock
                grf.Dispose()
                l_Canvas.Dispose()
                ' Another thread may have cached the same key while this one was drawing, and Add
                ' on an existing key would throw, hence the check.
                If Not sGenImages.ContainsKey(ImageKey) Then sGenImages.Add(ImageKey, l_FinalImageFile)
                Return l_FinalImageFile
            End If

        End If
    End Function

#End Region

#Region "183 New"
    ''' <summary>
    ''' On Error Resume Next skips any failing statement and continues, so most errors do not reach
    ''' MakeImage's Catch; a failed save does. Draw order: background, header, top icon, centred
    ''' texture, texts, icons, and the border last, on top.
    ''' </summary>
    Private Shared Function MakeImageSP8(ByVal iTargetDirFN As String, ByVal iImageFilePrefix As String, ByVal iImgSettings As BExImgSettings, ByVal iInPlace As Boolean) As String
        On Error Resume Next

        ' Unlike the older path, withinTNT does not change the size here; it only brackets the
        ' first text.
        Dim l_WithinTNT As Boolean = iImgSettings.withinTNT

        ' The cap here is 20000 pixels per side, well above the older path's limit.
        If iImgSettings.Size.Width > 20000 OrElse iImgSettings.Size.Height > 20000 Then
            Return Nothing
        End If


        Dim l_Canvas As New Bitmap(simg, New Size(iImgSettings.Size.Width, iImgSettings.Size.Height))
        l_Canvas.Palette = simg.Palette

        Dim grf As Graphics = Graphics.FromImage(l_Canvas)

        Dim l_StrFmt As New StringFormat
        l_StrFmt.Alignment = StringAlignment.Near
        l_StrFmt.LineAlignment = StringAlignment.Near

        Dim l_Border As Integer = iImgSettings.fStyle.Borderwidth
        Dim w As Integer = iImgSettings.Size.Width
        Dim h As Integer = iImgSettings.Size.Height

        ' First: Show custom background image on whole canvas; a dynamic one takes its place
        If iImgSettings.DynamicBGImage IsNot Nothing Then
            ' The background is drawn 100 pixels larger than the canvas on each axis, so its right
            ' and bottom edges fall outside the canvas. The dynamic image wins when both
            ' backgrounds are set.
            grf.DrawImage(iImgSettings.DynamicBGImage.Image, 0, 0, w + 100, h + 100)
        ElseIf iImgSettings.fStyle.BGImage IsNot Nothing Then
            grf.DrawImage(iImgSettings.fStyle.BGImage.Image, 0, 0, w + 100, h + 100)
        End If

        Dim l_PreviewImageYOffset As Integer = 0
        ' With the registry default True, the header strip and separator are drawn, and the icon
        ' and texture are placed below the offset. With it False, only the separator is drawn, and
        ' only if the canvas is taller than the offset; otherwise l_PreviewImageYOffset stays 0.
        If BExRegistryServices.RegistryGetBool("WAD", "DEFAULT_BACKGROUND_IMAGES", True) Then
            grf.FillRectangle(GetSolidBrush(cColorTextHeadArea), 0, 0, w, iImgSettings.fStyle.fPreviewImageYOffset)
            grf.FillRectangle(GetSolidBrush(cColorTextHeadSeparatorLine), 0, iImgSettings.fStyle.fPreviewImageYOffset - 1, w, 2)
            l_PreviewImageYOffset = iImgSettings.fStyle.fPreviewImageYOffset
        ElseIf h > iImgSettings.fStyle.fPreviewImageYOffset Then
            grf.FillRectangle(GetSolidBrush(cColorTextHeadSeparatorLine), 0, iImgSettings.fStyle.fPreviewImageYOffset - 1, w, 2)
            l_PreviewImageYOffset = iImgSettings.fStyle.fPreviewImageYOffset

        End If

        ' Show TopIcon
        On Error Resume Next

        ' The icon must fit below offset + 2: for example, offset 18 and a 16-pixel icon need a
        ' canvas taller than 36. It is drawn at x=1, two pixels below the header line.
        If (iImgSettings.fStyle.TopIcon IsNot Nothing) AndAlso (iImgSettings.Size.Height > iImgSettings.fStyle.fPreviewImageYOffset + 2 + iImgSettings.fStyle.TopIcon.Image.Height) Then
            grf.DrawImage(iImgSettings.fStyle.TopIcon.Image, New System.Drawing.Point(1, l_PreviewImageYOffset + 2))
        End If


        ' Centres the texture: a 200x100 canvas with a 32x32 texture gives offsets 100-16=84 and
        ' 50-16=34. It is drawn only if its top lies below the header offset and its left edge is
        ' right of 0.
        Dim l_TextureH As Integer = iImgSettings.fStyle.Texture.Image.Height
        Dim l_TextureW As Integer = iImgSettings.fStyle.Texture.Image.Width

        Dim l_OffsetH As Integer = CInt(h / 2) - CInt(l_TextureH / 2)
        Dim l_OffsetW As Integer = CInt(w / 2) - CInt(l_TextureW / 2)

        BExTrace.Write("Image Center| W:" & w & " H:" & h & " PW:" & l_OffsetW & " PH:" & l_OffsetH & "")

        If iImgSettings.fStyle.Texture IsNot Nothing Then
            If (l_OffsetH > l_PreviewImageYOffset) AndAlso (l_OffsetW > 0) Then
                grf.DrawImage(iImgSettings.fStyle.Texture.Image, New System.Drawing.Point(l_OffsetW, l_OffsetH))

            End If
        End If

        On Error Resume Next

        ' Draw Text
        If (Not iImgSettings.fStyle.TextsOff) Then
            ' The text layout matches the older path, except that the vertical offset starts at 1
            ' pixel instead of 0.
            If w < 120 AndAlso h > 120 Then ' vertical text
                Dim vert_index As Integer = 0
                Dim vert_color As Color = Color.Black
                Dim vert_offs As Single = 1.0F
                Dim vert_font As Font
                For Each l_Text As String In iImgSettings.fTexts
                    If l_Text Is Nothing Then
                        appl.Log.Push("$ NAY Empty String ")
                        l_Text = " "

                    End If
                    If vert_index = 0 Then
                        If (l_WithinTNT) Then
                            l_Text = "[" + l_Text + "]"
                        End If
                    End If
                    If vert_index < iImgSettings.fStyle.FGFonts.Length Then vert_font = iImgSettings.fStyle.FGFonts(vert_index)
                    If vert_index < iImgSettings.fStyle.FGColors.Length Then vert_color = iImgSettings.fStyle.FGColors(vert_index)

                    Dim vert_TextSize As SizeF = grf.MeasureString(l_Text, vert_font)
                    If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                        grf.DrawString(l_Text, vert_font, New SolidBrush(vert_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset, vert_offs + l_Border, Math.Min(vert_TextSize.Width, w - l_Border), Math.Min(vert_TextSize.Height, h - l_Border)), l_StrFmt)
                    Else
                        grf.DrawString(l_Text, vert_font, New SolidBrush(vert_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset, vert_offs + l_Border, Math.Min(vert_TextSize.Width, w - l_Border), Math.Min(vert_TextSize.Height, h - l_Border)), sStringFormatLA)

                    End If
                    vert_offs += vert_TextSize.Height
                    vert_index += 1
                Next

            Else

                Dim horz_index As Integer = 0
                Dim horz_color As Color = Color.Black
                Dim horz_offs As Single = 1.0F
                ' In this path horz_Width_offs is the x offset and horz_offs is the y offset,
                ' which starts at 1.
                Dim horz_Width_offs As Single = 0.0F
                Dim horz_font As Font
                For Each l_Text As String In iImgSettings.fTexts

                    If l_Text Is Nothing Then
                        appl.Log.Push("$ NAY Empty String ")
                        l_Text = " "

                    Else
                        If horz_index = 0 Then
                            If (l_WithinTNT) Then
                                l_Text = "[" + l_Text + "]"
                            End If
                        End If
                    End If
                    If horz_index < iImgSettings.fStyle.FGFonts.Length Then horz_font = iImgSettings.fStyle.FGFonts(horz_index)
                    If horz_index < iImgSettings.fStyle.FGColors.Length Then horz_color = iImgSettings.fStyle.FGColors(horz_index)

                    Dim horz_TextSize As SizeF = grf.MeasureString(l_Text, horz_font)

                    Dim Height_Correction As Integer = 0 'default
                    If (horz_font.Height > 20) Then
                        Height_Correction = cTextXOffset - horz_font.Height
                    End If


                    If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                        grf.DrawString(l_Text, horz_font, New SolidBrush(horz_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset + horz_Width_offs, Height_Correction + horz_offs + l_Border, Math.Min(horz_TextSize.Width, w - l_Border), Math.Min(horz_TextSize.Height, h - l_Border)), l_StrFmt)
                    Else
                        grf.DrawString(l_Text, horz_font, New SolidBrush(horz_color), New RectangleF(l_Border + iImgSettings.fStyle.TextXOffset + horz_Width_offs, Height_Correction + horz_offs + l_Border, Math.Min(horz_TextSize.Width, w - l_Border), Math.Min(horz_TextSize.Height, h - l_Border)), sStringFormatLA)
                    End If
                    If horz_index = 0 Then
                        horz_Width_offs += horz_TextSize.Width + 3
                    Else
                        horz_offs += horz_TextSize.Height
                    End If
                    horz_index += 1
                Next
            End If
        End If
        ' Icons are drawn after the texts, so they sit on top of them. Here the bottom-right copy
        ' depends only on the height exceeding CornerIconDisplayMinSize.Height, which is 50 by
        ' default.
        Dim x As Integer = iImgSettings.fStyle.Borderwidth
        If iImgSettings.fStyle.IconImage IsNot Nothing Then
            grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(x, x))
            Dim l_ImgW As Integer = iImgSettings.fStyle.IconImage.Width
            Dim l_ImgH As Integer = iImgSettings.fStyle.IconImage.Height

            If ((iImgSettings.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height)) Then

                grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(w - l_ImgW - x, h - l_ImgH - x))
            End If

            ' The top-right and bottom-left copies need both sides larger, the same as in the
            ' older path.
            If ((iImgSettings.Size.Width > iImgSettings.fStyle.CornerIconDisplayMinSize.Width) AndAlso (iImgSettings.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height)) Then
                grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(x, h - l_ImgH - x))
                grf.DrawImage(iImgSettings.fStyle.IconImage, New System.Drawing.Point(w - l_ImgW - x, x))

            End If
        End If

        ' The border is drawn last, on top of everything else, with the same half-width inset as
        ' the older path.
        If iImgSettings.fStyle.Borderwidth > 0 Then
            Dim l_Pen As New Pen(iImgSettings.fStyle.BorderColor, iImgSettings.fStyle.Borderwidth)
            grf.DrawRectangle(l_Pen, New Rectangle(l_Border \ 2, l_Border \ 2, w - l_Border, h - l_Border))
            l_Pen.Dispose()
        End If

        ' The counter is incremented even for in-place writes, so numbers stay unique across
        ' calls.
        Dim l_Cnt As Integer = System.Threading.Interlocked.Increment(sCNT)

        Dim l_FinalImageFile As String

        ' In place, iTargetDirFN is the full output path; otherwise the path is built from the
        ' directory, the prefix and the counter.
        If iInPlace Then
            l_FinalImageFile = iTargetDirFN
        Else
            l_FinalImageFile = iTargetDirFN + iImageFilePrefix + "genbmp" + l_Cnt.ToString() + ".png"
        End If

        ' A failed save goes to MakeImage's Catch, so no name of an unwritten file is returned.
        On Error GoTo 0
        SyncLock l_Canvas

            l_Canvas.Save(l_FinalImageFile, Imaging.ImageFormat.Png)

        End SyncLock
        ' Error trapping resumes for the cleanup steps, so a failing disposal does not stop the
        ' function from returning the name.
        On Error Resume Next
        grf.Dispose()
        l_Canvas.Dispose()

        ' Returns the part from the last occurrence of iImageFilePrefix: "out\p_genbmp7.png" with
        ' prefix "p_" gives "p_genbmp7.png".
        Return l_FinalImageFile.Substring(l_FinalImageFile.LastIndexOf(iImageFilePrefix))
    End Function

#End Region


End Class
