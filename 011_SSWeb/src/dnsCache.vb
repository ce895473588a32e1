' Resolves IP addresses to host names using a shared table of address-to-ipAccessInfo entries. The
' table can be saved to and loaded from a file with binary serialization. ResolveList starts one
' thread per address, throttled by a configured maximum. Each thread checks the table before doing
' a DNS lookup and records newly resolved names in it. A separate filter thread, started through
' StartFilter, removes entries that were not read for longer than the configured number of
' minutes; reading an entry's Name refreshes its access time.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.IPAddress
Imports System.IO
Imports System.Threading
Namespace SSWeb
Public Class dnsCache
    ''' <summary>
    ''' Keyed by IP address text with ipAccessInfo values; must be assigned before use, since
    ''' nothing in this class creates it.
    ''' </summary>
    Public ipList As Hashtable
    Public savePath As String
    Public filterFrequency As TimeSpan
    ''' <summary>
    ''' Assigned from outside this class; StartFilter only names and starts it.
    ''' </summary>
    Public filterThread As System.Threading.Thread

    ''' <summary>
    ''' The table's lock is held while it is serialized, so resolver threads cannot add entries
    ''' during the write; FileMode.Create truncates any previous file.
    ''' </summary>
    Public Sub SaveInfo()
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim fs As New System.IO.FileStream(savePath, FileMode.Create, FileAccess.Write, FileShare.None)
        Try
            SyncLock ipList.SyncRoot
                bf.Serialize(fs, ipList)
            End SyncLock
        Finally
            fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the whole table with the one read from the file; the lock is taken on the old
    ''' table, so ipList must already be assigned, and subClass instances created earlier keep the
    ''' old table.
    ''' </summary>
    Public Sub GetInfo()
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        ' The binder allows only Hashtable and ipAccessInfo by type name and throws for any other
        ' type found in the file.
        bf.Binder = New CacheBinder()
        Dim fs As New System.IO.FileStream(savePath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Try
            SyncLock ipList.SyncRoot
                ipList = DirectCast(bf.Deserialize(fs), Hashtable)
            End SyncLock
        Finally
            fs.Close()
        End Try
    End Sub
    Public Sub StartFilter()
        filterThread.Name = "FilterThread"
        filterThread.Start()
    End Sub
    ''' <summary>
    ''' The loop has no exit of its own; FilterOldOnes aborts filterThread when a pass throws.
    ''' </summary>
    Public Sub FilterThreadSub()
        While True
            System.Threading.Thread.Sleep(filterFrequency)
            FilterOldOnes()
        End While
    End Sub
    Public Sub FilterOldOnes()
        Try
            Dim configSettings As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            Dim itemsToRemove As New ArrayList
            ' DefaultLengthToKeepDNSCache is in minutes; for example 30 keeps entries that were
            ' read within the past half hour.
            Dim lenToKeep As New TimeSpan(0, configSettings.DefaultLengthToKeepDNSCache, 0)
            SyncLock Me.ipList.SyncRoot
                For Each IPorName As String In Me.ipList.Keys
                    ' LastAccessTime is read as a field, not through Name, so checking an entry's
                    ' age does not refresh it.
                    Dim ts As TimeSpan = DateTime.Now - DirectCast(ipList(IPorName), ipAccessInfo).LastAccessTime
                    If ts.Ticks > lenToKeep.Ticks Then
                        itemsToRemove.Add(IPorName)
                    End If
                Next
                ' Removal waits for a second loop because a Hashtable cannot be changed while its
                ' Keys are being enumerated.
                For Each IPorName As String In itemsToRemove
                    Me.ipList.Remove(IPorName)
                Next
            End SyncLock
        Catch ex As Exception
            Me.filterThread.Abort()
        End Try
    End Sub
    Public Overloads Function ResolveList(ByVal ipList As IPAddress()) As Hashtable
        Dim oSub As New subClass(Me.ipList)
        Return oSub.ResolveList(ipList)
    End Function
    ''' <summary>
    ''' Takes a table whose values are IP strings, resolves them, and looks the results up by the
    ''' table's keys, so the keys should be the same IP text; only keys whose result differs from
    ''' the key are returned.
    ''' </summary>
    Public Overloads Function ResolveList(ByVal IPs As Hashtable, ByVal colName As String) As Hashtable
        Dim ipArr(IPs.Count - 1) As IPAddress
        Dim results As Hashtable
        Dim newResults As New Hashtable
        Dim IPKey As String
        Dim configSettings As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
        Dim i As Integer = 0
        For Each IPKey In IPs.Keys
            ' IPAddress.Parse throws on any value that is not a valid address, which ends the
            ' whole call.
            ipArr(i) = IPAddress.Parse(CStr(IPs(IPKey)))
            i += 1
        Next
        results = ResolveList(ipArr)
        For Each IPKey In IPs.Keys
            Dim newval As String = IPKey
            Dim oldVal As String = CStr(results(IPKey))
            If newval <> oldVal Then
                newResults.Item(newval) = String.Format("[{0}]<br>{1}", newval, oldVal)
            End If
        Next
        Return newResults
    End Function
    Public Overloads Function Resolve(ByVal IP As String) As IPHostEntry
        Dim oSub As New subClass(Me.ipList)
        Return oSub.Resolve(IP)
    End Function

    ''' <summary>
    ''' Limits which types GetInfo may create from the cache file.
    ''' </summary>
    Private NotInheritable Class CacheBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName = GetType(Hashtable).FullName Then Return GetType(Hashtable)
            If typeName = GetType(ipAccessInfo).FullName Then Return GetType(ipAccessInfo)
            Throw New System.Runtime.Serialization.SerializationException("Unexpected type in DNS cache file: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' A new instance is made for each ResolveList or Resolve call, so results belongs to one call
    ''' while the thread counters are shared by all calls in the process.
    ''' </summary>
    Private Class subClass
        ''' <summary>
        ''' Counts running resolver threads across all concurrent ResolveList calls;
        ''' intClosedThreadCount is only ever increased.
        ''' </summary>
        Public Shared intThreadCount As Integer
        Public Shared intClosedThreadCount As Integer
        Public ipList As Hashtable
        Private results As Hashtable
        Public Sub New(ByVal ipList As Hashtable)
            Me.ipList = ipList
        End Sub
        Public Overloads Function ResolveList(ByVal ipList As IPAddress()) As Hashtable
            Dim configSettings As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            Dim lenToKeep As New TimeSpan(0, configSettings.DefaultLengthToKeepDNSCache, 0)
            results = New Hashtable
            Dim threadList As New ArrayList
            For Each ipAdd As IPAddress In ipList
                ' The thread's name carries the IP text to doWork, which reads it back from
                ' CurrentThread.Name.
                Dim oThread As New Thread(AddressOf doWork)
                oThread.Name = ipAdd.ToString()
                ' Waits in 50 ms steps while MaxThreadsToResolveAtOnce resolvers are running; with
                ' a limit of 10, the eleventh address waits until one finishes.
                While Threading.Thread.VolatileRead(intThreadCount) >= configSettings.MaxThreadsToResolveAtOnce
                    Threading.Thread.Sleep(50)
                End While
                Interlocked.Increment(intThreadCount)
                oThread.Start()
                threadList.Add(oThread)
            Next
            Dim bComplete As Boolean = False
            ' Polls every 15 ms until no started thread is alive, restarting the scan from the
            ' first thread each time it finds one running.
            While bComplete = False
                bComplete = True
                For Each thread As System.Threading.Thread In threadList
                    If thread.IsAlive Then
                        bComplete = False
                        Threading.Thread.Sleep(15)
                        Exit For
                    End If
                Next
            End While
            Dim retList As Hashtable = New Hashtable
            For Each address As IPAddress In ipList
                ' Each address becomes NOTHING when no result was stored, a fixed failure text
                ' when resolution threw, and otherwise the host name.
                If results(address.ToString()) Is Nothing Then
                    retList.Add(address.ToString(), "NOTHING")
                Else
                    Try
                        ' The cast fails for a stored IPHostEntry, so successful lookups are
                        ' handled in the Catch branch.
                        Dim results2 As Exception = DirectCast(results(address.ToString()), Exception)
                        retList.Add(address.ToString(), "Failed while trying to resolve")
                    Catch
                        Dim hnm As String = DirectCast(results(address.ToString()), System.Net.IPHostEntry).HostName
                        If hnm = address.ToString() Then
                            retList(address.ToString()) = address.ToString()
                        Else
                            retList(address.ToString()) = DirectCast(results(address.ToString()), System.Net.IPHostEntry).HostName
                        End If
                    End Try
               End If
            Next
            Return retList
        End Function
        Protected Sub doWork()
            Dim IP As String = System.Threading.Thread.CurrentThread.Name
            SyncLock results.SyncRoot
                Try
                    ' Stores either the host entry or the exception raised, which ResolveList
                    ' later tells apart by type.
                    results.Add(IP, Me.Resolve(IP))
                Catch ex As Exception
                    results.Add(IP, ex)
                Finally
                    ' Runs whether the lookup succeeded or threw, so a failed address still frees
                    ' its throttle slot for ResolveList's wait loop.
                    Interlocked.Decrement(intThreadCount)
                    Interlocked.Increment(intClosedThreadCount)
                End Try
            End SyncLock
        End Sub

        Public Overloads Function Resolve(ByVal IP As String) As IPHostEntry
            ' A cached entry comes back as a host entry holding only the stored name and the
            ' parsed address; reading Name also refreshes the entry's access time.
            If ipList(IP) Is Nothing Then
                Return OuterResolve(IP)
            Else
                Dim hostEntry As New IPHostEntry
                hostEntry.HostName = DirectCast(ipList(IP), ipAccessInfo).Name
                hostEntry.AddressList = New IPAddress() {IPAddress.Parse(IP)}
                Return hostEntry
            End If
        End Function
        Public Function OuterResolve(ByVal IP As String) As IPHostEntry
            '' Call Dns.Resolve
            Dim ihe As IPHostEntry
            ' If Dns.Resolve throws, the exception propagates and nothing is added to the table.
            ihe = Dns.Resolve(IP)
            '' Remove any existing entry
            SyncLock Me.ipList.SyncRoot
                ' Remove before Add replaces any entry another thread stored after the cache
                ' check, avoiding a duplicate-key error from Add.
                Me.ipList.Remove(IP)
                '' And we re-add it - new name
                Me.ipList.Add(IP.ToString, New ipAccessInfo(ihe.HostName))
            End SyncLock
            Return ihe
        End Function

    End Class
End Class

''' <summary>
''' Serializable so SaveInfo can write the table; BinaryFormatter stores the fields _Name and
''' LastAccessTime.
''' </summary>
<Serializable()>
Public Class ipAccessInfo
    Public _Name As String = ""
    ''' <summary>
    ''' Each read of Name stamps LastAccessTime with the current time, which is how FilterOldOnes
    ''' tells entries in use from idle ones; setting Name does not change it.
    ''' </summary>
    Public Property Name() As String
        Get
            LastAccessTime = DateTime.Now
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Public LastAccessTime As DateTime = DateTime.Now
    Public Sub New()
    End Sub
    Public Sub New(ByVal Name As String)
        ' Assigns through the property, whose setter leaves LastAccessTime at its value from
        ' construction.
        Me.Name = Name
    End Sub
End Class
End Namespace
