Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports com.sap.bi.et.common.appl

Namespace Global.com.sap.bi.et.common

    Public Class BExTrace

        Public Shared TrcApp As New TraceSwitch("TrcApp", "application trace")

        Public Shared Sub Write(ByVal iText As String)
            System.Diagnostics.Trace.WriteLine(iText)
        End Sub

        ''' <summary>
        ''' The text line by line, each with its number, when TrcApp allows iLevel.
        ''' </summary>
        Public Shared Sub WriteLineNumber(ByVal iText As String, ByVal iLevel As TraceLevel)
            ' TraceLevel runs Off 0, Error 1, Warning 2, Info 3, Verbose 4, so at level Info the
            ' text is written for iLevel Error to Info and skipped for Verbose.
            If TrcApp.Level < iLevel Then
                Return
            End If
            ' vbCrLf is listed so that a Windows line break counts once and leaves no stray
            ' carriage return; empty lines are kept, so a trailing break gives a last numbered
            ' empty line.
            Dim lLines As String() = iText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            For liLine As Integer = 0 To lLines.Length - 1
                System.Diagnostics.Trace.WriteLine((liLine + 1).ToString() & ": " & lLines(liLine))
            Next
        End Sub

        Public Shared Sub WriteLineFATAL(ByVal iText As String, ByVal iDetail As String)
            System.Diagnostics.Trace.WriteLine("FATAL: " & iText & iDetail)
        End Sub

    End Class

    Public Class BExFileServices

        ''' <summary>
        ''' The encoding of an XML declaration becomes utf-8; text without one is returned as it is.
        ''' </summary>
        Public Shared Function ForceUTF8EncodingDeclarationinXML(ByVal iXML As String) As String
            ' Anchored at the start, so only a leading declaration counts, and only the quoted
            ' value is replaced: encoding="ISO-8859-1" becomes encoding="utf-8" with its quotes
            ' kept, and a declaration without an encoding attribute is left alone.
            Return Regex.Replace(iXML, "^(\s*<\?xml[^>]*?encoding\s*=\s*[""'])[^""']*", "$1utf-8")
        End Function

        ''' <summary>
        ''' The folder, ending in a separator, that generated preview images are written to.
        ''' </summary>
        Public Shared Function GetScratchMimeDirFN() As String
            Return CreatePath(Path.Combine(Path.GetTempPath(), "WADScratchMime"))
        End Function

        Public Shared Function GetUniqueTraceDir(ByVal iName As String) As String
            ' Format N gives the GUID as 32 hex digits without hyphens, so each call creates and
            ' returns a new folder.
            Return CreatePath(Path.Combine(Path.GetTempPath(), iName & "_" & Guid.NewGuid().ToString("N")))
        End Function

        ''' <summary>
        ''' A file:// URL becomes its local path with escapes decoded; a path stays as it is.
        ''' </summary>
        Public Shared Function FullFNURLtoFullFN(ByVal iURLOrFN As String) As String
            If iURLOrFN.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then
                Return New Uri(iURLOrFN).LocalPath
            End If
            Return iURLOrFN
        End Function

        ''' <summary>
        ''' Both \ and / become this platform's separator.
        ''' </summary>
        Public Shared Function ResolveFilename(ByVal iFN As String) As String
            Return iFN.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        End Function

        Public Shared Function ResolveFilenameAsURL(ByVal iFN As String) As String
            ' The name is only prefixed, not escaped, so spaces and other characters stay as they
            ' are.
            Return "file://" & ResolveFilename(iFN)
        End Function

        ''' <summary>
        ''' Creates the folder and returns it ending in a separator.
        ''' </summary>
        Public Shared Function CreatePath(ByVal iDirFN As String) As String
            Directory.CreateDirectory(iDirFN)
            ' All trailing separators are trimmed before one is added, so C:\a and C:\a\\ both
            ' give C:\a\.
            Return iDirFN.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        End Function

        Public Shared Function ExtractPath(ByVal iFN As String) As String
            Return Path.GetDirectoryName(ResolveFilename(iFN)) & Path.DirectorySeparatorChar
        End Function

    End Class

    ''' <summary>
    ''' Application settings under HKEY_CURRENT_USER\Software\WADServices\section.
    ''' </summary>
    Public Class BExRegistryServices

        Public Shared Function GetRegAppSettingBool(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
            Try
                ' OpenSubKey opens read-only and gives Nothing for a missing section, and GetValue
                ' gives Nothing for a missing value; both fall back to iDefault.
                Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\WADServices\" & iSection)
                    Dim lValue As Object = If(lKey Is Nothing, Nothing, lKey.GetValue(iKey))
                    If lValue Is Nothing Then
                        Return iDefault
                    End If
                    ' CBool takes a DWORD (0 is False) or a string such as True; a value it can't
                    ' convert throws, and the catch logs it and returns iDefault, as it also does
                    ' where the registry can't be reached.
                    Return CBool(lValue)
                End Using
            Catch ex As Exception
                Log.Debug.Exception(ex, iSection & "\" & iKey)
                Return iDefault
            End Try
        End Function

        Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As Boolean) As Boolean
            Return GetRegAppSettingBool(iSection, iKey, iDefault)
        End Function

    End Class

    Public Class BExGUID

        Private Const cDigits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        ''' <summary>
        ''' A new GUID written as 25 base-36 digits, the most needed for 128 bits.
        ''' </summary>
        Public Shared Function GetGuid25() As String
            ' The 16 bytes are read as one big number with byte 0 most significant, in
            ' ToByteArray's order, not that of the GUID's usual hex text.
            Dim lBytes As Byte() = Guid.NewGuid().ToByteArray()
            Dim lResult As String = ""
            ' Each pass divides the whole number by 36 in place, as long division does, and its
            ' remainder is the next digit from the right; once the number reaches 0, the remaining
            ' passes add leading 0 digits.
            For liDigit As Integer = 1 To 25
                Dim lRemainder As Integer = 0
                For liByte As Integer = 0 To lBytes.Length - 1
                    Dim lValue As Integer = lRemainder * 256 + lBytes(liByte)
                    ' lRemainder is at most 35, so lValue is at most 35 * 256 + 255 = 9215 and the
                    ' quotient at most 255, which fits a byte.
                    lBytes(liByte) = CByte(lValue \ 36)
                    lRemainder = lValue Mod 36
                Next
                lResult = cDigits(lRemainder) & lResult
            Next
            Return lResult
        End Function

    End Class

    Public Class PubSettings

        Public Class AppSettings
            Public Shared Property BoolTechNameMode As Boolean
            Public Shared Property ShortNameProposals As Boolean
        End Class

    End Class

    Public Class GlobalConst

        ''' <summary>
        ''' Font family names; GDI+ substitutes an installed font for a missing one.
        ''' </summary>
        Public Class Fonts
            Public Const SystemFontFamily As String = "Microsoft Sans Serif"
            Public Const StandardFontFamily As String = "Tahoma"
            Public Const StandardStrongFontFamily As String = "Arial"
            Public Const EnhancedFontFamily As String = "Verdana"
        End Class

    End Class

    Public Class BExTextServices

        ''' <summary>
        ''' TryParse uses the current culture and allows surrounding spaces and a sign; empty text,
        ''' Nothing, 12.5, or a value beyond Integer's range give iDefault.
        ''' </summary>
        Public Shared Function ParseIntSafe(ByVal iText As String, ByVal iDefault As Integer) As Integer
            Dim lResult As Integer
            If Integer.TryParse(iText, lResult) Then
                Return lResult
            End If
            Return iDefault
        End Function

    End Class

End Namespace

Namespace Global.com.sap.bi.et.common.BExSB

    ''' <summary>
    ''' A status bar message.
    ''' </summary>
    Public Class BExSBMsg

        ''' <summary>
        ''' error is bracketed because Error is a Visual Basic keyword.
        ''' </summary>
        Public Enum EnumBEXSBState
            NIO
            [error]
            ABEND
            warning
            IO
        End Enum

        Protected fState As EnumBEXSBState
        Protected fRawMsgText As String
        Public MsgClass As String
        Public MsgNo As String

        Public Sub New(ByVal iState As EnumBEXSBState, ByVal iText As String)
            fState = iState
            fRawMsgText = iText
        End Sub

        Public Overridable ReadOnly Property MsgDisplayText() As String
            Get
                Return fRawMsgText
            End Get
        End Property

        Public ReadOnly Property State() As EnumBEXSBState
            Get
                Return fState
            End Get
        End Property

    End Class

End Namespace
