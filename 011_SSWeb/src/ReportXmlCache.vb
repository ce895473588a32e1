' Caches two DataSets describing reports, each loaded from an .xml data file and its .xsd schema
' under the site's physical config folder. It also caches name lists and a sub-report lookup
' derived from the first DataSet. Each DataSet getter checks file write times at most once every
' five minutes. It reloads when either file's time differs from the one recorded at the last load.
' A reload of the report config clears the derived values, so they rebuild lazily from the new
' DataSet on their next read, and all rebuilding happens under one shared lock.
Imports Microsoft.VisualBasic
Imports System.Data

Namespace SSWeb
Public Class ReportXmlCache
    ''' <summary>
    ''' Returns the SSReportConfig.xml file that holds all the information for all reports contained in the system.  The method checks if the cached data still
    ''' matches the physical XML file. If not, the cached data is refreshed from the XML file before returning the DataSet.
    ''' </summary>
    ''' <remarks>There is a fail safe built into the code to only check the XML file every 5 minutes.</remarks>


    Private Shared _Locker As Object = "reportitemnameslocker"
    ''' <summary>
    ''' Nothing until the first read and again after ClearReports; the getter treats Nothing as a
    ''' reason to check the files at once.
    ''' </summary>
    Private Shared _dsReportConfig As DataSet = Nothing
    Private Shared _dsReportItemConfig As DataSet = Nothing
    ''' <summary>
    ''' Write times of the files at the last successful load; starting at MinValue means the first
    ''' check sees a change.
    ''' </summary>
    Private Shared lastReportConfigXmlTimeStamp As DateTime = DateTime.MinValue
    Private Shared lastReportConfigXsdTimeStamp As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Time of the last file check for each DataSet; the five-minute throttle is measured from
    ''' these, not from the load times.
    ''' </summary>
    Private Shared lastItemFileCheckTime As DateTime = DateTime.MinValue
    Private Shared lastFileCheckTime As DateTime = DateTime.MinValue
    Private Shared lastReportItemConfigXmlTimeStamp As DateTime = DateTime.MinValue
    Private Shared lastReportItemConfigXsdTimeStamp As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Derived from _dsReportConfig and reset by ClearReports on each reload of it.
    ''' </summary>
    Private Shared _reportItemNames() As String = Nothing
    Private Shared _standardReportNames() As String = Nothing
    Private Shared _subReportNameLookup As Hashtable = Nothing
    ''' <summary>
    ''' Drops the report DataSet and everything derived from it; called only after the new DataSet
    ''' has been read successfully.
    ''' </summary>
    Private Shared Sub ClearReports()
        _dsReportConfig = Nothing
        _reportItemNames = Nothing
        _standardReportNames = Nothing
        _subReportNameLookup = Nothing
    End Sub
    ''' <summary>
    ''' The item config has no derived caches, so only the DataSet is dropped.
    ''' </summary>
    Private Shared Sub ClearReportItems()
        _dsReportItemConfig = Nothing
    End Sub
    Public Shared ReadOnly Property dsReportConfig() As DataSet
        Get
            Dim now As DateTime = DateTime.Now()
            ' With a cached DataSet, a read at 10:03 after a check at 10:00 returns the cache
            ' without touching the disk; with no cached DataSet the files are checked regardless
            ' of the time.
            If _dsReportConfig Is Nothing Or now.Subtract(lastFileCheckTime).TotalMinutes > 5 Then
                Dim xmlDataFilePath As String = Utility.WebSiteConstants.PhysicalConfigPath & "SSReportConfig.xml"
                Dim xmlSchemaFilePath As String = Utility.WebSiteConstants.PhysicalConfigPath & "SSReportConfig.xsd"
                Dim xmlDataTimeStamp As DateTime = System.IO.File.GetLastWriteTime(xmlDataFilePath)
                Dim xmlSchemaTimeStamp As DateTime = System.IO.File.GetLastWriteTime(xmlSchemaFilePath)
                ' A change to either the schema or the data file triggers a reload; matching write
                ' times keep the current DataSet.
                If xmlSchemaTimeStamp <> lastReportConfigXsdTimeStamp Or xmlDataTimeStamp <> lastReportConfigXmlTimeStamp Then
                    SyncLock _Locker
                        ' The new DataSet is built fully before the old one is cleared, so a read
                        ' or schema error leaves the previous cache and timestamps in place.
                        Dim newReportConfig As New DataSet("SSReportConfig")
                        newReportConfig.ReadXmlSchema(xmlSchemaFilePath)
                        newReportConfig.ReadXml(xmlDataFilePath)
                        ClearReports()
                        _dsReportConfig = newReportConfig
                        lastReportConfigXsdTimeStamp = xmlSchemaTimeStamp
                        lastReportConfigXmlTimeStamp = xmlDataTimeStamp
                    End SyncLock
                End If
                ' Recorded whether or not a reload happened, so the next disk check waits another
                ' five minutes; an exception while loading skips this, so the next read retries.
                lastFileCheckTime = now
            End If
            Return _dsReportConfig
        End Get
    End Property
    ''' <summary>
    ''' Same throttled reload as dsReportConfig, with its own timestamps but the same lock.
    ''' </summary>
    Public Shared ReadOnly Property dsReportItemConfig() As DataSet
        Get
            Dim now As DateTime = DateTime.Now()
            If _dsReportItemConfig Is Nothing Or now.Subtract(lastItemFileCheckTime).TotalMinutes > 5 Then
                Dim xmlDataFilePath As String = Utility.WebSiteConstants.PhysicalConfigPath & "SSReportItemConfig.xml"
                Dim xmlSchemaFilePath As String = Utility.WebSiteConstants.PhysicalConfigPath & "SSReportItemConfig.xsd"
                Dim xmlDataTimeStamp As DateTime = System.IO.File.GetLastWriteTime(xmlDataFilePath)
                Dim xmlSchemaTimeStamp As DateTime = System.IO.File.GetLastWriteTime(xmlSchemaFilePath)
                If xmlSchemaTimeStamp <> lastReportItemConfigXsdTimeStamp Or xmlDataTimeStamp <> lastReportItemConfigXmlTimeStamp Then
                    SyncLock _Locker
                        Dim newReportItemConfig As New DataSet("SSReportItemConfig")
                        newReportItemConfig.ReadXmlSchema(xmlSchemaFilePath)
                        newReportItemConfig.ReadXml(xmlDataFilePath)
                        ClearReportItems()
                        _dsReportItemConfig = newReportItemConfig
                        lastReportItemConfigXsdTimeStamp = xmlSchemaTimeStamp
                        lastReportItemConfigXmlTimeStamp = xmlDataTimeStamp
                    End SyncLock
                End If
                lastItemFileCheckTime = now
            End If
            Return _dsReportItemConfig
        End Get
    End Property

    ''' <summary>
    ''' Built once per loaded report config from ReportDefinition rows whose ReportType is
    ''' ReportItem, in the order Select returns them.
    ''' </summary>
    Public Shared ReadOnly Property ReportItems() As String()
        Get
            If _reportItemNames Is Nothing Then
                SyncLock _Locker
                    Dim ds As DataSet = ReportXmlCache.dsReportConfig
                    Dim dt As DataTable = ds.Tables("ReportDefinition")
                    Dim dr() As DataRow = dt.Select("ReportType='ReportItem'")
                    ' When no rows match, the upper bound is -1, which gives an empty array rather
                    ' than Nothing.
                    Dim names(dr.Length - 1) As String
                    For i As Integer = 0 To dr.Length - 1
                        names(i) = CStr(dr(i)("ReportName"))
                    Next
                    _reportItemNames = names

                End SyncLock
            End If
            Return _reportItemNames
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as ReportItems, for rows whose ReportType is Standard.
    ''' </summary>
    Public Shared ReadOnly Property StandardReportNames() As String()
        Get
            If _standardReportNames Is Nothing Then
                SyncLock _Locker
                    Dim ds As DataSet = ReportXmlCache.dsReportConfig
                    Dim dt As DataTable = ds.Tables("ReportDefinition")
                    Dim dr() As DataRow = dt.Select("ReportType='Standard'")
                    Dim names(dr.Length - 1) As String
                    For i As Integer = 0 To dr.Length - 1
                        names(i) = CStr(dr(i)("ReportName"))
                    Next
                    _standardReportNames = names

                End SyncLock
            End If
            Return _standardReportNames
        End Get
    End Property

    ''' <summary>
    ''' Maps each report item name to a pipe-separated list of its sub-report names, or to an empty
    ''' string when it has none.
    ''' </summary>
    Public Shared ReadOnly Property SubReportNameLookup() As Hashtable
        Get
            If _subReportNameLookup Is Nothing Then
                SyncLock _Locker
                    Dim ds As DataSet = ReportXmlCache.dsReportConfig
                    Dim dt As DataTable = ds.Tables("SubReport")
                    Dim lookup As New Hashtable()
                    ' ReportItems may take the same lock again; SyncLock is re-entrant on one
                    ' thread, so this nested call does not block.
                    For Each reportItemName As String In ReportItems()
                        ' Doubling single quotes keeps a name such as Year's End valid inside the
                        ' quoted Select filter.
                        Dim escapedReportItemName As String = reportItemName.Replace("'", "''")
                        Dim reportNameList As String = ""
                        ' parent.ReportName reaches the ReportDefinition row through the SubReport
                        ' table's parent relation, which the schema must define.
                        For Each dr As DataRow In dt.Select("parent.ReportName = '" & escapedReportItemName & "'")
                            reportNameList = reportNameList + (dr("SubReportName") + "|")
                        Next
                        ' Trims the trailing separator, so A|B| becomes A|B.
                        If reportNameList.EndsWith("|") Then reportNameList = reportNameList.Substring(0, reportNameList.Length - 1)
                        lookup(reportItemName) = reportNameList
                    Next
                    _subReportNameLookup = lookup
                End SyncLock
            End If
            Return _subReportNameLookup
        End Get
    End Property

End Class
End Namespace
