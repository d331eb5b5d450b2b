' Stands in for the .NET Framework's System.Management (the WMI client) where there is no WMI:
' the program's WMI queries and method calls on a Hyper-V failover cluster and its hosts are
' answered from a cluster simulated in one XML lab file (environment variable HYPERV_LAB, else
' lab.xml beside this assembly). Only the members the program calls are here.
Namespace System.Management

    Public Enum ImpersonationLevel
        Impersonate = 3
    End Enum

    Public Enum AuthenticationLevel
        PacketPrivacy = 6
    End Enum

    Public Class ConnectionOptions
        Public Property Impersonation As ImpersonationLevel
        Public Property Authentication As AuthenticationLevel
        Public Property EnablePrivileges As Boolean
        Public Property Timeout As TimeSpan
    End Class

    Public Class ManagementPath
        Public Property Path As String
    End Class

    Public Class ObjectQuery
        Public Property QueryString As String
        Public Sub New(query As String)
            QueryString = query
        End Sub
    End Class

    Public Class ManagementScope
        Friend Host, Ns As String
        Public ReadOnly Property IsConnected As Boolean

        Public Sub New(path As String)
            Me.New(path, Nothing)
        End Sub

        ''' <summary>
        ''' The options are ignored here, unlike System.Management, which uses them for
        ''' impersonation, authentication and timeout when connecting.
        ''' </summary>
        Public Sub New(path As String, options As ConnectionOptions)
            Dim m = Regex.Match(path, "^\\\\([^\\]+)\\(.+)$")
            Host = m.Groups(1).Value : Ns = m.Groups(2).Value
        End Sub

        Public Sub Connect()
            Open()
        End Sub

        Friend Function Open() As Lab.View
            Dim v = Lab.Resolve(Me)
            _IsConnected = True
            Return v
        End Function
    End Class

    Public Class ManagementBaseObject
        Friend ReadOnly Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(propertyName As String) As Object
            Get
                Dim v As Object = Nothing
                ' A missing property throws a COMException here, whereas System.Management throws
                ' a ManagementException with code NotFound.
                If Not Props.TryGetValue(propertyName, v) Then Throw New COMException("Not found ", &H80041002)
                Return v
            End Get
            Set(value As Object)
                Props(propertyName) = value
            End Set
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject
        Friend Scope As ManagementScope, ClassName, Key As String
        Public Property Path As ManagementPath

        Public Function GetMethodParameters(methodName As String) As ManagementBaseObject
            ' Any method name gets an empty object here, whereas System.Management returns the
            ' method's in-parameter object and fails on an unknown method.
            Return New ManagementBaseObject()
        End Function

        Public Function InvokeMethod(methodName As String, args As Object()) As Object
            ' The positional args are ignored here, unlike System.Management, which passes them as
            ' the method's in-parameters.
            Return InvokeMethod(methodName, Nothing, Nothing)("ReturnValue")
        End Function

        Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As Object) As ManagementBaseObject
            Dim r As New ManagementBaseObject()
            r("ReturnValue") = CUInt(Lab.Invoke(Me, methodName, If(inParameters, New ManagementBaseObject())))
            Return r
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable
        Private ReadOnly _items As List(Of ManagementObject)

        Friend Sub New(items As List(Of ManagementObject))
            _items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable
        Private ReadOnly _scope As ManagementScope, _query As ObjectQuery

        Public Sub New(scope As ManagementScope, query As ObjectQuery)
            _scope = scope : _query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementObjectCollection(Lab.Query(_scope, _query.QueryString))
        End Function

        ''' <summary>
        ''' Does nothing here, whereas the real searcher releases its underlying resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class ManagementDateTimeConverter
        ''' <summary>DMTF "yyyyMMddHHmmss.ffffff+UUU" (UUU = minutes from UTC) to local time.</summary>
        Public Shared Function ToDateTime(dmtfDate As String) As DateTime
            Dim t = DateTime.ParseExact(dmtfDate.Substring(0, 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            If dmtfDate.Length >= 21 Then t = t.AddTicks(CLng(dmtfDate.Substring(15, 6)) * 10)
            If dmtfDate.Length < 25 Then Return t
            Return DateTime.SpecifyKind(t.AddMinutes(-CInt(dmtfDate.Substring(21, 4))), DateTimeKind.Utc).ToLocalTime()
        End Function
    End Class

    ''' <summary>The simulated cluster: each WMI class is a view of the lab file for the scope's host and namespace.</summary>
    Friend Module Lab
        Private ReadOnly Gate As New Object()
        Private ReadOnly Namespaces As String() = {"root\cimv2", "root\MSCluster", "root\virtualization\v2"}
        Private ReadOnly NodeStates As String() = {"Up", "Down", "Paused", "Joining"}
        Private ReadOnly CsvStates As String() = {"", "Online", "Offline", "Failed", "Redirected"}

        Friend Class View
            Public Doc As XDocument, Cluster, Node As XElement
        End Class

        Private Function LabPath() As String
            Dim p = Environment.GetEnvironmentVariable("HYPERV_LAB")
            If String.IsNullOrEmpty(p) Then p = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Lab).Assembly.Location), "lab.xml")
            Return p
        End Function

        Private Function Same(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function Num(e As XElement, name As String) As Double
            Return Double.Parse(e.Attribute(name).Value, CultureInfo.InvariantCulture)
        End Function

        Private Function Fqdn(c As XElement, n As XElement) As String
            Return n.@Name & "." & c.@Fqdn.Split({"."c}, 2).Last()
        End Function

        ' Running and paused VMs hold their memory; only running ones load the CPU.
        Private Function Holds(vm As XElement) As Boolean
            Return {2, 9, 32768}.Contains(CInt(vm.@EnabledState))
        End Function

        Private Function FreeMB(n As XElement) As Double
            Return Num(n, "MemoryMB") - Num(n, "MemoryUsedMB") - n.<VM>.Where(AddressOf Holds).Sum(Function(x) Num(x, "MemoryMB"))
        End Function

        Private Function Dmtf(iso As String) As String
            Return DateTime.Parse(iso, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal).ToString("yyyyMMddHHmmss.ffffff") & "+000"
        End Function

        ''' <summary>
        ''' Reads the lab and finds the host: a node by name or FQDN, or the cluster by name or FQDN
        ''' (answered by its first node that is not Down). Unknown or Down hosts fail as WMI does.
        ''' </summary>
        Friend Function Resolve(scope As ManagementScope) As View
            Dim doc As XDocument
            SyncLock Gate
                doc = XDocument.Load(LabPath())
            End SyncLock
            For Each c In doc.Root.<Cluster>
                Dim isCluster = Same(scope.Host, c.@Name) OrElse Same(scope.Host, c.@Fqdn)
                Dim n = c.<Node>.FirstOrDefault(Function(x) If(isCluster, x.@State <> "Down", Same(scope.Host, x.@Name) OrElse Same(scope.Host, Fqdn(c, x))))
                If n IsNot Nothing AndAlso n.@State <> "Down" Then
                    ' An unknown namespace fails with a COMException here, whereas
                    ' System.Management reports it as a ManagementException with code
                    ' InvalidNamespace.
                    If Not Namespaces.Contains(scope.Ns, StringComparer.OrdinalIgnoreCase) Then Throw New COMException("Invalid namespace ", &H8004100E)
                    Return New View With {.Doc = doc, .Cluster = c, .Node = n}
                End If
            Next
            Throw New COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", &H800706BA)
        End Function

        ''' <summary>WQL: SELECT cols|* FROM class [WHERE prop = value|prop LIKE 'pattern' joined by AND/OR].</summary>
        Friend Function Query(scope As ManagementScope, wql As String) As List(Of ManagementObject)
            Dim m = Regex.Match(wql, "^\s*SELECT\s+(.+?)\s+FROM\s+(\w+)(?:\s+WHERE\s+(.*?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' A malformed query fails with a COMException here, whereas System.Management raises a
            ' ManagementException with code InvalidQuery.
            If Not m.Success Then Throw New COMException("Invalid query ", &H80041017)
            Dim v = scope.Open()
            Dim cols = m.Groups(1).Value.Split(","c).Select(Function(s) s.Trim()).ToList()
            Dim result As New List(Of ManagementObject)
            For Each o In Instances(v, scope, m.Groups(2).Value)
                If Not Matches(o, m.Groups(3).Value) Then Continue For
                If cols(0) <> "*" Then
                    For Each k In o.Props.Keys.Where(Function(p) Not cols.Contains(p, StringComparer.OrdinalIgnoreCase)).ToList()
                        o.Props.Remove(k)
                    Next
                End If
                result.Add(o)
            Next
            Return result
        End Function

        Private Function Matches(o As ManagementObject, where As String) As Boolean
            If where = "" Then Return True
            Dim anyTrue = False, allTrue = True, used = 0
            ' Only = and LIKE comparisons joined by AND or OR are understood, with AND binding
            ' tighter and no parentheses or NOT, so other WQL operators fail as an invalid query.
            ' In LIKE, % and _ are the only wildcards, unlike WQL, which also accepts [] character
            ' ranges.
            For Each t As Match In Regex.Matches(where, "\s*(\w+)\s*(=|LIKE\s)\s*('(?:\\.|[^'\\])*'|[-\w.]+)\s*(AND\s|OR\s|$)", RegexOptions.IgnoreCase)
                used += t.Length
                Dim lit = t.Groups(3).Value
                If lit.StartsWith("'") Then lit = Regex.Replace(lit.Substring(1, lit.Length - 2), "\\(.)", "$1")
                Dim pv As Object = Nothing
                o.Props.TryGetValue(t.Groups(1).Value, pv)
                Dim s = Convert.ToString(pv, CultureInfo.InvariantCulture)
                Dim pattern = "^" & String.Join(".*", lit.Split("%"c).Select(Function(x) Regex.Escape(x).Replace("_", "."))) & "$"
                allTrue = allTrue AndAlso pv IsNot Nothing AndAlso
                    If(t.Groups(2).Value.Trim().ToUpper() = "LIKE", Regex.IsMatch(s, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline), Same(s, lit))
                If t.Groups(4).Value.Trim().ToUpper() <> "AND" Then anyTrue = anyTrue OrElse allTrue : allTrue = True
            Next
            If used <> where.Length Then Throw New COMException("Invalid query ", &H80041017)
            Return anyTrue
        End Function

        Private Function Make(v As View, scope As ManagementScope, cls As String, key As String, keyProp As String, ParamArray kv() As Object) As ManagementObject
            Dim o As New ManagementObject With {.Scope = scope, .ClassName = cls, .Key = key,
                .Path = New ManagementPath With {.Path = $"\\{v.Node.@Name}\{scope.Ns}:{cls}.{keyProp}=""{key.Replace("\", "\\")}"""}}
            For i = 0 To kv.Length - 1 Step 2
                o.Props(CStr(kv(i))) = kv(i + 1)
            Next
            Return o
        End Function

        Private Function Instances(v As View, scope As ManagementScope, cls As String) As List(Of ManagementObject)
            Dim c = v.Cluster, n = v.Node, r As New List(Of ManagementObject)
            Const MsvmKey = "CreationClassName=""Msvm_ComputerSystem"",Name"
            Select Case (scope.Ns & ":" & cls).ToLowerInvariant()
                Case "root\mscluster:mscluster_cluster"
                    r.Add(Make(v, scope, "MSCluster_Cluster", c.@Name, "Name", "Name", c.@Name, "Fqdn", c.@Fqdn))
                Case "root\mscluster:mscluster_node"
                    For Each x In c.<Node>
                        r.Add(Make(v, scope, "MSCluster_Node", x.@Name, "Name", "Name", x.@Name, "State", CUInt(Array.IndexOf(NodeStates, x.@State))))
                    Next
                Case "root\mscluster:mscluster_clustersharedvolume"
                    For Each s In c.<Volume>
                        r.Add(Make(v, scope, "MSCluster_ClusterSharedVolume", s.@Path, "Name", "Name", s.@Path, "VolumeName", s.@Path,
                                   "VolumeFriendlyName", s.@FriendlyName, "State", CUInt(Array.IndexOf(CsvStates, s.@State))))
                    Next
                Case "root\mscluster:mscluster_resource"
                    For Each x In c.<Node>.<VM>
                        r.Add(Make(v, scope, "MSCluster_Resource", "Virtual Machine " & x.@Name, "Name", "Name", "Virtual Machine " & x.@Name, "Type", "Virtual Machine",
                                   "OwnerGroup", x.@Name, "OwnerNode", x.Parent.@Name, "State", CUInt(If(Holds(x), 2, 3))))
                    Next
                Case "root\mscluster:mscluster_resourcegroup"
                    For Each x In c.<Node>.<VM>
                        r.Add(Make(v, scope, "MSCluster_ResourceGroup", x.@Name, "Name", "Name", x.@Name, "OwnerNode", x.Parent.@Name, "State", CUInt(If(Holds(x), 0, 1))))
                    Next
                Case "root\cimv2:win32_computersystem"
                    r.Add(Make(v, scope, "Win32_ComputerSystem", n.@Name, "Name", "Name", n.@Name, "Domain", c.@Fqdn.Split({"."c}, 2).Last(),
                               "NumberOfLogicalProcessors", CUInt(Num(n, "Cores")), "TotalPhysicalMemory", CULng(Num(n, "MemoryMB") * 1048576)))
                Case "root\cimv2:win32_processor"
                    Dim load = Num(n, "CpuLoad") + n.<VM>.Where(Function(x) x.@EnabledState = "2").Sum(Function(x) Num(x, "Load") * Num(x, "VCPUs")) / Num(n, "Cores")
                    r.Add(Make(v, scope, "Win32_Processor", "CPU0", "DeviceID", "DeviceID", "CPU0", "LoadPercentage", CUShort(Math.Min(100, Math.Round(load)))))
                Case "root\cimv2:win32_operatingsystem"
                    r.Add(Make(v, scope, "Win32_OperatingSystem", n.@OSVersion, "Name", "Version", n.@OSVersion, "OSArchitecture", "64-bit",
                               "TotalVisibleMemorySize", CULng(Num(n, "MemoryMB") * 1024), "FreePhysicalMemory", CULng(Math.Max(0, FreeMB(n)) * 1024),
                               "LastBootUpTime", Dmtf(n.@BootTime)))
                Case "root\cimv2:win32_volume"
                    For Each s In c.<Volume>.Where(Function(x) x.@State = "Online" OrElse x.@State = "Redirected")
                        r.Add(Make(v, scope, "Win32_Volume", s.@Path & "\", "Name", "Name", s.@Path & "\", "Label", s.@FriendlyName,
                                   "Capacity", CULng(Num(s, "CapacityGB") * 1073741824), "FreeSpace", CULng(Num(s, "FreeGB") * 1073741824)))
                    Next
                Case "root\virtualization\v2:msvm_computersystem"
                    r.Add(Make(v, scope, "Msvm_ComputerSystem", n.@Name, MsvmKey, "Caption", "Hosting Computer System", "Name", n.@Name, "ElementName", n.@Name, "EnabledState", CUShort(2)))
                    For Each x In n.<VM>
                        r.Add(Make(v, scope, "Msvm_ComputerSystem", x.@Id, MsvmKey, "Caption", "Virtual Machine", "Name", x.@Id, "ElementName", x.@Name, "EnabledState", CUShort(x.@EnabledState)))
                    Next
                Case "root\virtualization\v2:msvm_processor"
                    For Each x In n.<VM>.Where(Function(y) y.@EnabledState = "2")
                        For i = 0 To CInt(Num(x, "VCPUs")) - 1
                            r.Add(Make(v, scope, "Msvm_Processor", $"Microsoft:{x.@Id}\{i}", "DeviceID", "DeviceID", $"Microsoft:{x.@Id}\{i}", "SystemName", x.@Id, "LoadPercentage", CUShort(x.@Load)))
                        Next
                    Next
                Case "root\virtualization\v2:msvm_memorysettingdata"
                    For Each x In n.<VM>
                        Dim id = $"Microsoft:{x.@Id}\4764334D-E001-4176-82EE-5594EC9B530E"
                        r.Add(Make(v, scope, "Msvm_MemorySettingData", id, "InstanceID", "InstanceID", id, "VirtualQuantity", CULng(x.@MemoryMB)))
                    Next
                Case "root\virtualization\v2:msvm_virtualsystemsettingdata"
                    For Each x In n.<VM>
                        r.Add(Make(v, scope, "Msvm_VirtualSystemSettingData", "Microsoft:" & x.@Id, "InstanceID", "InstanceID", "Microsoft:" & x.@Id,
                                   "VirtualSystemType", "Microsoft:Hyper-V:System:Realized", "ElementName", x.@Name, "VirtualSystemIdentifier", x.@Id))
                        For Each s In x.<Checkpoint>
                            r.Add(Make(v, scope, "Msvm_VirtualSystemSettingData", "Microsoft:" & s.@Id, "InstanceID", "InstanceID", "Microsoft:" & s.@Id,
                                       "VirtualSystemType", "Microsoft:Hyper-V:Snapshot:Realized", "ElementName", s.@Name, "VirtualSystemIdentifier", x.@Id,
                                       "CreationTime", Dmtf(s.@Created)))
                        Next
                    Next
                Case "root\virtualization\v2:msvm_virtualsystemsnapshotservice"
                    r.Add(Make(v, scope, "Msvm_VirtualSystemSnapshotService", "vssnapsvc", "Name", "Name", "vssnapsvc"))
                Case "root\virtualization\v2:msvm_shutdowncomponent"
                    ' The guest's shutdown integration component is there while the VM runs or
                    ' is paused.
                    For Each x In n.<VM>.Where(AddressOf Holds)
                        r.Add(Make(v, scope, "Msvm_ShutdownComponent", x.@Id, "SystemName", "SystemName", x.@Id))
                    Next
                Case "root\virtualization\v2:msvm_virtualsystemmigrationservice"
                    r.Add(Make(v, scope, "Msvm_VirtualSystemMigrationService", "vsmigrationsvc", "Name", "Name", "vsmigrationsvc"))
                Case Else
                    ' An unknown class fails with a COMException here, whereas System.Management
                    ' raises a ManagementException with code InvalidClass.
                    Throw New COMException("Invalid class ", &H80041010)
            End Select
            Return r
        End Function

        ''' <summary>Runs a method on the lab and saves it; returns the method's ReturnValue (0 = done).</summary>
        Friend Function Invoke(o As ManagementObject, method As String, p As ManagementBaseObject) As Integer
            SyncLock Gate
                Dim v = o.Scope.Open(), c = v.Cluster, rc = 0
                Dim vmById = Function(id As String) c.<Node>.<VM>.FirstOrDefault(Function(x) Same(x.@Id, id))
                Dim keyOf = Function(path As Object, k As String) Regex.Match(CStr(path), "\b" & k & "=""([^""]*)""").Groups(1).Value
                Dim snap = Function(path As Object) c.<Node>.<VM>.<Checkpoint>.FirstOrDefault(Function(x) Same("Microsoft:" & x.@Id, keyOf(path, "InstanceID")))
                Select Case o.ClassName & "." & method
                    Case "MSCluster_Node.Pause", "MSCluster_Node.Resume"
                        Dim n = c.<Node>.First(Function(x) Same(x.@Name, o.Key))
                        Dim pause = method = "Pause"
                        If n.@State <> If(pause, "Up", "Paused") Then rc = 5023 Else n.@State = If(pause, "Paused", "Up")
                    Case "Msvm_ComputerSystem.RequestStateChange"
                        rc = ChangeState(vmById(o.Key), CInt(p("RequestedState")))
                    Case "Msvm_ShutdownComponent.InitiateShutdown"
                        ' The guest shuts itself down, so the VM ends off; 32775 = not running.
                        Dim x = vmById(o.Key)
                        If x Is Nothing OrElse x.@EnabledState <> "2" Then rc = 32775 Else x.@EnabledState = "3"
                    Case "Msvm_VirtualSystemSnapshotService.CreateSnapshot"
                        Dim x = vmById(keyOf(p("AffectedSystem"), "Name"))
                        If x Is Nothing Then
                            rc = 32773
                        ElseIf x.<Checkpoint>.Count() >= 50 Then
                            ' Hyper-V keeps at most 50 checkpoints of a VM (32768 = failed).
                            rc = 32768
                        Else
                            x.Add(<Checkpoint Id=<%= Guid.NewGuid().ToString().ToUpper() %>
                                      Name=<%= x.@Name & " - (" & DateTime.Now.ToString("M/d/yyyy - h:mm:ss tt", CultureInfo.InvariantCulture) & ")" %>
                                      Created=<%= DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") %>
                                      EnabledState=<%= x.@EnabledState %> MemoryMB=<%= x.@MemoryMB %>/>)
                        End If
                    Case "Msvm_VirtualSystemSnapshotService.ApplySnapshot"
                        ' A running or paused VM cannot be reverted; the VM comes back saved if the
                        ' checkpoint was taken while it ran, else off.
                        Dim s = snap(p("Snapshot"))
                        If s Is Nothing Then
                            rc = 32773
                        ElseIf Holds(s.Parent) Then
                            rc = 32775
                        Else
                            s.Parent.@EnabledState = If(Holds(s), "32769", "3") : s.Parent.@MemoryMB = s.@MemoryMB
                        End If
                    Case "Msvm_VirtualSystemSnapshotService.DestroySnapshot"
                        Dim s = snap(p("AffectedSnapshot"))
                        If s Is Nothing Then rc = 32773 Else s.Remove()
                    Case "MSCluster_ResourceGroup.MoveToNewNodeEx"
                        rc = Move(c.<Node>.<VM>.FirstOrDefault(Function(x) Same(x.@Name, o.Key)), CStr(p("NodeName")))
                    Case "Msvm_VirtualSystemMigrationService.MigrateVirtualSystemToHost"
                        ' Hyper-V needs a destination host: none is an invalid parameter (32773).
                        Dim dest = CStr(p("DestinationHost"))
                        rc = If(String.IsNullOrEmpty(dest), 32773, Move(vmById(keyOf(p("ComputerSystem"), "Name")), dest))
                    Case Else
                        Throw New COMException("Invalid method ", &H8004102E)
                End Select
                If rc = 0 Then v.Doc.Save(LabPath())
                Return rc
            End SyncLock
        End Function

        ' Requested states the program sends: 2 start/resume, 3 turn off, 9 pause, 32769 save.
        ' 32775 = invalid state for this operation.
        Private Function ChangeState(vm As XElement, req As Integer) As Integer
            If vm Is Nothing Then Return 32773
            Dim cur = CInt(vm.@EnabledState), ok As Boolean
            Select Case req
                Case 2 : ok = cur <> 2
                Case 3 : ok = cur <> 3
                Case 9 : ok = cur = 2
                Case 32769 : ok = cur = 2 OrElse cur = 9
            End Select
            If Not ok Then Return 32775
            vm.@EnabledState = req.ToString()
            Return 0
        End Function

        ' Moves a VM (with its checkpoints) to another Up node: the one named, or with no name the
        ' Up node with the most free memory. 5050 = no such node is up.
        Private Function Move(vm As XElement, dest As String) As Integer
            If vm Is Nothing Then Return 32773
            Dim c = vm.Parent.Parent
            Dim nodes = c.<Node>.Where(Function(x) x.@State = "Up" AndAlso x IsNot vm.Parent)
            Dim n = If(String.IsNullOrEmpty(dest), nodes.OrderByDescending(AddressOf FreeMB).FirstOrDefault(),
                       nodes.FirstOrDefault(Function(x) Same(x.@Name, dest) OrElse Same(Fqdn(c, x), dest)))
            If n Is Nothing Then Return 5050
            vm.Remove() : n.Add(vm)
            Return 0
        End Function
    End Module

End Namespace
