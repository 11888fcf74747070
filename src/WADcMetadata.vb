Imports System.Xml
Imports com.sap.bi.et.wad.wadconst

''' <summary>
''' The item, command and data provider types and their parameters, read from mime\metadata.xml.
''' </summary>
Public Class WADcMetadata

    Public Class ParamEntry
        Public ParamType As String
    End Class

    Public Class ParamChildEntry
        Public ParamName As String
    End Class

    Public Class MItemEntry
        Public ItemParam As New List(Of ParamChildEntry)
    End Class

    Friend Shared ReadOnly sMetadata As XmlDocument = LoadMetadata()

    Private Shared Function LoadMetadata() As XmlDocument
        Dim lDoc As New XmlDocument
        lDoc.Load(WADDirectories.WADMDLANGMIME_FN & "metadata.xml")
        Return lDoc
    End Function

    ''' <summary>
    ''' The first parameter of that name in any type; Nothing when there is none.
    ''' </summary>
    Public Shared Function getParameter(ByVal iName As String) As ParamEntry
        For Each lParam As XmlElement In sMetadata.SelectNodes("/metadata/*/param")
            If lParam.GetAttribute("name") = iName Then
                Return New ParamEntry With {.ParamType = lParam.GetAttribute("type")}
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The item, command or data provider type with its parameters; Nothing for an unknown type.
    ''' </summary>
    Public Shared Function getAllMItem(ByVal iType As String) As MItemEntry
        For Each lType As XmlElement In sMetadata.SelectNodes("/metadata/*")
            If lType.GetAttribute("type") = iType Then
                Dim lEntry As New MItemEntry
                For Each lParam As XmlElement In lType.SelectNodes("param")
                    lEntry.ItemParam.Add(New ParamChildEntry With {.ParamName = lParam.GetAttribute("name")})
                Next
                Return lEntry
            End If
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' Short tag names and the generic tag they stand for: each type of the metadata gives its kind
''' (item, command, data_provider), each parameter name gives param.
''' </summary>
Public Class WADShortNames

    Public Shared ReadOnly def As Dictionary(Of String, String) = CreateDef()

    Private Shared Function CreateDef() As Dictionary(Of String, String)
        Dim lDef As New Dictionary(Of String, String)
        For Each lType As XmlElement In WADcMetadata.sMetadata.SelectNodes("/metadata/*")
            lDef(lType.GetAttribute("type")) = lType.LocalName
            For Each lParam As XmlElement In lType.SelectNodes("param")
                lDef(lParam.GetAttribute("name")) = "param"
            Next
        Next
        Return lDef
    End Function

End Class
