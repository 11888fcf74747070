' The library keeps Shared state (the backend connection, settings, caches): one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestData

    Friend ReadOnly cNS As System.Xml.XmlNamespaceManager = com.sap.bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr

    ''' <summary>A file of tests/data, copied beside the tests.</summary>
    Friend Function DataFN(ByVal iName As String) As String
        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", iName)
    End Function

End Module
