Namespace Global.com.sap.bi.et.common.appl

    ''' <summary>
    ''' The application log. Debug and Trace report failed asserts, failures and exceptions; Push
    ''' records a step. Each entry is one line on System.Diagnostics.Trace. Nothing here throws or
    ''' stops the program.
    ''' </summary>
    Public Class Log

        Public Enum Level
            TRACE_IMPORTANT
        End Enum

        ''' <summary>
        ''' Each channel prefixes its entries with its name, so Debug.Fail("x") writes the line
        ''' DEBUG FAIL: x followed by a space.
        ''' </summary>
        Public Shared ReadOnly Debug As New Channel("DEBUG")
        Public Shared ReadOnly Trace As New Channel("TRACE")

        Public Shared Sub Push(ByVal iText As String)
            WriteEntry("PUSH", iText, Nothing)
        End Sub

        ''' <summary>
        ''' With TRACE_IMPORTANT, the only level, the line starts with TRACE_IMPORTANT: and the
        ''' detail follows the text.
        ''' </summary>
        Public Shared Sub Push(ByVal iLevel As Level, ByVal iText As String, ByVal iDetail As Object)
            WriteEntry(iLevel.ToString(), iText, iDetail)
        End Sub

        Private Shared Sub WriteEntry(ByVal iKind As String, ByVal iText As String, ByVal iDetail As Object)
            Try
                ' Convert.ToString turns a Nothing detail into an empty string and an exception
                ' into its ToString text with message and stack trace; the line keeps its trailing
                ' space even without a detail.
                System.Diagnostics.Trace.WriteLine(iKind & ": " & iText & " " & Convert.ToString(iDetail))
            Catch
            End Try
        End Sub

        Public Class Channel

            Private mName As String

            Friend Sub New(ByVal iName As String)
                mName = iName
            End Sub

            Public Sub Assert(ByVal iCondition As Boolean, Optional ByVal iText As String = "", Optional ByVal iDetail As String = "")
                ' Only a false condition is written; a true one writes nothing.
                If Not iCondition Then
                    WriteEntry(mName & " ASSERT", iText, iDetail)
                End If
            End Sub

            Public Sub Fail(ByVal iText As String, Optional ByVal iDetail As String = "")
                WriteEntry(mName & " FAIL", iText, iDetail)
            End Sub

            Public Sub Exception(ByVal iText As String, ByVal iException As System.Exception)
                WriteEntry(mName & " EXCEPTION", iText, iException)
            End Sub

            ''' <summary>
            ''' The exception's text comes first and iDetail, such as a registry section and key,
            ''' after it; the other overload puts the exception second.
            ''' </summary>
            Public Sub Exception(ByVal iException As System.Exception, Optional ByVal iDetail As Object = Nothing)
                WriteEntry(mName & " EXCEPTION", Convert.ToString(iException), iDetail)
            End Sub

        End Class

    End Class

End Namespace
