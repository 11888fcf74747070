' Gathers candidate files under a front-end directory and runs text extraction on each through
' WADBITEXT with the shared PathPrefix. It then rewrites the files for which extraction returned
' True. FullFileList holds every matched path and FileList only the paths to rewrite.
' FrontEndDirectoryFN is the root that later maps each path into a target directory. The calls
' must run in order: CollectFiles or TranslateFile fills FullFileList, ExtractTranslationRequest
' fills FileList, and TranslateREPLACING writes the output.
Option Strict On

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication.BExTextPool
Imports com.sap.bi.et.Communication

Public Class WADR3TextMergeTask

    Public PathPrefix As String
    Private mFEDirFN As String
    Private FullFileList As ArrayList
    Private FileList As ArrayList

    Public Sub New(ByVal iPathPrefix As String)
        PathPrefix = iPathPrefix
        FullFileList = New ArrayList()
        FileList = New ArrayList()
    End Sub

    Public Function TranslateDirectory( _
            ByVal iSrcDirFN As String, _
            ByVal iFilters() As String, _
            Optional ByVal iFNTargetDir As String = Nothing) As Integer
        ' Same three steps as TranslateFile, but the file list comes from a recursive search and
        ' the output can go to another directory.
        CollectFiles(iSrcDirFN, iFilters)
        ExtractTranslationRequest()
        TranslateREPLACING(iFNTargetDir)
    End Function

    Public Function TranslateFile(ByVal iSrcFileFN As String) As Integer
        ' Fresh lists drop paths left from an earlier run; no target directory is passed on, so
        ' the file is rewritten in place and FrontEndDirectoryFN is not needed here.
        FullFileList = New ArrayList(1)
        FileList = New ArrayList(1)
        FullFileList.Add(iSrcFileFN)
        ExtractTranslationRequest()
        TranslateREPLACING()
    End Function

    Public Property FrontEndDirectoryFN() As String
        Get
            Return mFEDirFN
        End Get
        Set(ByVal Value As String)
            mFEDirFN = Value
        End Set
    End Property

    Public Function CollectFiles(ByVal iDirFN As String, ByVal iFilters() As String) As Integer
        FrontEndDirectoryFN = iDirFN
        If FullFileList IsNot Nothing Then FullFileList.Clear()
        If FileList IsNot Nothing Then FileList.Clear()
        Dim Filter As String
        For Each Filter In iFilters
            GetAllFiles(iDirFN, Filter, FullFileList)
        Next
        ' Sorting puts equal paths next to each other so a single pass can drop them; a file
        ' matched by two overlapping filters would otherwise be handled twice.
        FullFileList.Sort()

        'remove duplicates -> Original und Safekopie
        Dim line As Integer = 1
        Do Until line >= FullFileList.Count
            If CStr(FullFileList(line)) = CStr(FullFileList(line - 1)) Then
                FullFileList.RemoveAt(line)
                ' Stepping back keeps the index on the same slot after a removal; for [a, a, b]
                ' the list becomes [a, b] and b is then compared with a.
                line -= 1
            End If
            line += 1
        Loop

    End Function

    ''' <summary>
    ''' get all files of a certain directory with pattern
    ''' </summary>
    ''' <param name="iDir">Directory</param>
    ''' <param name="iPattern">pattern for file search e.g. "*.htm"</param>
    ''' <param name="iList">ArrayList where to collect files. If Nothing, a new ArrayList will be created.</param>
    ''' <remarks>recursive, will go through all subdirecetories</remarks>
    Private Sub GetAllFiles( _
    ByVal iDir As String, _
    ByVal iPattern As String, _
    ByRef iList As ArrayList)
        If iList Is Nothing Then
            iList = New ArrayList
        End If
        Dim iDirectoryInfo As New System.IO.DirectoryInfo(iDir)
        Dim iFileSystemInfo As System.IO.FileSystemInfo
        For Each iFileSystemInfo In iDirectoryInfo.GetFileSystemInfos(iPattern)
            ' GetFileSystemInfos also returns matching directories, so only entries without the
            ' Directory attribute are kept.
            If (iFileSystemInfo.Attributes And IO.FileAttributes.Directory) = 0 Then
                iList.Add(iFileSystemInfo.FullName)
            End If
        Next
        Dim iSubDirectoryInfo As System.IO.DirectoryInfo
        ' Every subdirectory is searched, whether or not its own name matches the pattern.
        For Each iSubDirectoryInfo In iDirectoryInfo.GetDirectories
            GetAllFiles(iSubDirectoryInfo.FullName, iPattern, iList)
        Next
    End Sub

    Public Sub ExtractTranslationRequest()
        Dim sFileFN As String
        For Each sFileFN In FullFileList
            If ExtractBiText(sFileFN, PathPrefix) Then
                FileList.Add(sFileFN)
            End If
        Next
    End Sub

    Private Function ExtractBiText(ByVal iFile As String, Optional ByVal iPathPrefix As String = "") As Boolean
        ExtractBiText = WADBITEXT.ExtractBITEXT(iFile, iPathPrefix)
    End Function

    Public Sub TranslateREPLACING(Optional ByVal iTargetDir As String = Nothing)
        Dim File As String
        Dim TFile As String
        For Each File In FileList
            If iTargetDir Is Nothing Then
                TFile = File
            Else
                ' Keeps the path below the front-end root: root C:\src, file C:\src\a\b.htm and
                ' target D:\out give D:\out\a\b.htm, so the root must be a prefix of every listed
                ' file.
                TFile = iTargetDir & File.Substring(FrontEndDirectoryFN.Length)
            End If

            WADBITEXT.DocumentTextReplace(File, TFile, PathPrefix)
        Next
    End Sub

End Class
