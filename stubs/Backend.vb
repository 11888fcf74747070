' Stand-in for the backend's release information: the support package level of the backend
' stand-in that CommunicationFactory connected.

Imports com.sap.bi.et.Communication

Namespace Global.com.sap.bi.et.wad.info

    Public Class Backend

        ''' <summary>
        ''' True when the connected backend's support package is 8 or more; False without a
        ''' connection.
        ''' </summary>
        Public Shared ReadOnly Property isMinimumSP8() As Boolean
            Get
                If Not CommunicationFactory.Connected Then
                    Return False
                End If
                Dim lSP As Integer
                Integer.TryParse(CommunicationFactory.sBackend.DocumentElement.GetAttribute("supportpackage"), lSP)
                Return lSP >= 8
            End Get
        End Property

    End Class

End Namespace
