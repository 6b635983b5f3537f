' Builds hashed machine identifiers for licensing from the system-drive volume serial, processor
' data plus two firmware serials, network adapter hardware addresses read through the IP Helper
' API, and adapter values read through WMI. Each MachineIdentifierBase subclass reads its raw
' value in its Values getter, hashes it with LicenseCrypto.ComputeSha256, Base64-encodes the hash
' and stores the raw-to-hash pair through ClearCache and AddToCache. HardwareIdentity reads its
' serials once, in its static constructor, and SystemInfoSource mixes them into its hash.
' NetworkAdapterRecord keeps one shared adapter list for five minutes under a lock. Most getters
' assert unmanaged-code permission only when the calling assembly is this one.
Imports System.Reflection
Imports System.Management
Imports System.Security
Imports System.Security.Permissions
Imports System.Text
Imports System.Runtime.InteropServices

'//*** DO NOT CHANGE ANY STRING CONSTANTS IN THIS FILE. ANY PREVIOUSLY RELEASED SOLUTION WILL BREAK. 

Namespace Ralnorix.MachineLicense40

    ''' <summary>
    ''' Identifies the machine by the serial number of the volume that holds the Windows system
    ''' directory.
    ''' </summary>
    Class VolumeSerialSource
        Inherits MachineIdentifierBase

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "System Drive Volume ID"
            End Get
        End Property

        ''' <summary>
        ''' Only the serial number is wanted, so each buffer pointer and size is passed as 0 and the
        ''' API fills just the ByRef serial argument.
        ''' </summary>
        Private Declare Auto Function GetVolumeInformation Lib "kernel32" (ByVal drive As String, _
            ByVal volumenamebuffer As Integer, _
            ByVal volumenamesize As Integer, _
            ByRef lpVolumeSerialNumber As Integer, _
            ByVal maxfilenamelength As Integer, _
            ByVal filesystemflags As Integer, _
            ByVal filesystemnamebuffer As Integer, _
            ByVal filesystemnamesize As Integer) As Integer

        Public Overrides ReadOnly Property Values() As String()
            <SecuritySafeCritical> _
            Get
                Dim SerialNum As Integer

                ' The assert is tried only when this assembly is the caller, and any failure is
                ' swallowed so the volume query still runs without it.
                If Assembly.GetExecutingAssembly() Is Assembly.GetCallingAssembly() Then

                    Try
                        Dim asserted As New PermissionSet(PermissionState.None)
                        Dim SecurityPerm As IPermission = asserted.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                        asserted.AddPermission(New FileIOPermission(PermissionState.Unrestricted))

                        asserted.Assert()
                    Catch ex As Exception

                    End Try
                End If

                Dim retVal As Integer
                ' GetDirectoryRoot turns a path such as C:\Windows\system32 into C:\, the
                ' root-path form that GetVolumeInformation takes.
                Dim drivename As String = System.IO.Directory.GetDirectoryRoot(Environment.SystemDirectory)

                retVal = GetVolumeInformation(drivename, 0, 0, SerialNum, 0, 0, 0, 0)

                ' A zero return means the call failed; the result is then Nothing, not an empty
                ' array.
                If retVal = 0 Then Return Nothing

                ' Hex prints the 32-bit serial in uppercase without leading zeros, and a negative
                ' value prints as its two's-complement form, so -1 becomes FFFFFFFF.
                Dim hexval As String = Hex(SerialNum)
                Dim bstr = Convert.ToBase64String(LicenseCrypto.ComputeSha256(hexval, False))

                ' The cache is emptied first so it holds only the pair from this reading.
                ClearCache()
                AddToCache(hexval, bstr)

                Dim idStrings(0) As String
                idStrings(0) = bstr
                Return idStrings

            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lists hashed hardware addresses of Ethernet-style adapters through GetAdaptersInfo; it does
    ''' not inherit MachineIdentifierBase and is reached through GetMacAddresses.
    ''' </summary>
    Class AdapterInfoSource

        ''' <summary>
        ''' These sizes set the fixed string and byte array lengths in AdapterInfo, so they must
        ''' match the native adapter record.
        ''' </summary>
        Private Const MAX_ADAPTER_DESCRIPTION_LENGTH As Integer = 128

        Private Const MAX_ADAPTER_NAME_LENGTH As Integer = 256

        Private Const MAX_ADAPTER_ADDRESS_LENGTH As Integer = 8

        Private Const DEFAULT_MINIMUM_ENTITIES As Integer = 32
        Private Const MAX_HOSTNAME_LEN As Integer = 128
        Private Const MAX_DOMAIN_NAME_LEN As Integer = 128
        Private Const MAX_SCOPE_ID_LEN As Integer = 256

        ''' <summary>
        ''' GetAdaptersInfo returns this code when the buffer passed is too small, which is the
        ''' expected reply to the sizing call.
        ''' </summary>
        Private Const ERROR_BUFFER_OVERFLOW As Integer = 111
        ''' <summary>
        ''' AddAdapter hashes only adapters whose type equals one of these three codes.
        ''' </summary>
        Private Const MIB_IF_TYPE_ETHERNET As Integer = 6
        Private Const MIB_IF_TYPE_TOKENRING As Integer = 9
        Private Const IEEE80211 As Integer = 15

        Private Const MIB_IF_TYPE_OTHER As Integer = 1
        Private Const MIB_IF_TYPE_PPP As Integer = 23
        Private Const MIB_IF_TYPE_LOOPBACK As Integer = 24
        Private Const MIB_IF_TYPE_SLIP As Integer = 28

        ''' <summary>
        ''' Managed copy of one native adapter record, read straight from the API buffer by
        ''' PtrToStructure, so field order, types and fixed sizes must follow the native layout
        ''' exactly.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
        Private Class AdapterInfo

            ' Comments from the IPHelper SDK article Platform SDK>Networking>IPHelper

            Public NextAdapter As IntPtr
            Public ComboIndex As Integer

            ''' <summary>
            ''' ByValTStr reads at most SizeConst Ansi characters and stops at the first null.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_NAME_LENGTH + 4)> _
            Public AdapterName As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_ADAPTER_DESCRIPTION_LENGTH + 4)> _
            Public Description As String

            Public AddressLength As Integer 'Size of array returned by GetPhysicalAddress. If function returns empty string. AddressLength = 0.

            ''' <summary>
            ''' The array always holds eight bytes; only the first AddressLength of them belong to
            ''' the address.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, sizeconst:=MAX_ADAPTER_ADDRESS_LENGTH)> _
            Public Address As Byte() ' Can also be retrieved by GetPhysicalAddress()

            Public Index As Integer ' That's the interface index as defined by IPHelper API

            Public AdapterType As Integer

            ' Adapter Types - MIB_IF_TYPE... from winnt.h
            '
            '
            '  MIB_IF_TYPE_OTHER      1
            '  MIB_IF_TYPE_ETHERNET   6
            '  MIB_IF_TYPE_TOKENRING  9
            '  MIB_IF_TYPE_FDDI       15
            '  MIB_IF_TYPE_PPP        23
            '  MIB_IF_TYPE_LOOPBACK   24
            '  MIB_IF_TYPE_SLIP       28

            Public DhcpEnabled As Integer

            Public CurrentIpAddress As Integer ' As per MS docs "not currently used."

            ''' <summary>
            ''' Pointer fields point into the buffer that GetAdaptersInfo filled, so they are valid
            ''' only until that buffer is freed.
            ''' </summary>
            Public IpAddressList As IntPtr 'Linked list of IPAddresses assigned to this card

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public IpAddressText As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public IpMaskText As String

            Public GatewayList As Integer
            Public GatewayMaskText As IntPtr

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public DhcpServerText As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public DhcpServerMaskText As String

            Public LeaseObtained As Integer
            Public LeaseExpires As IntPtr

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public PrimaryWinsText As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public PrimaryWinsMaskText As String

            Public ReservedFlagOne As Integer
            Public ReservedFlagTwo As Integer
            Public PrimaryWinsList As IntPtr

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public SecondaryWinsText As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public SecondaryWinsMaskText As String

            Public HaveWins As Integer
            Public SecondaryWinsList As IntPtr

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public WinsServerText As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> _
            Public WinsServerMaskText As String

            Public ReservedFlagThree As Integer
            Public ReservedFlagFour As Integer
            Public ReservedFlagFive As Integer
        End Class

        ''' <summary>
        ''' Called twice by GetMacAddresses: first with a null buffer to learn the size needed, then
        ''' with a buffer of that size.
        ''' </summary>
        <DllImport("IPHLPAPI.DLL", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
           Private Shared Function GetAdaptersInfo( _
                          ByVal AdapterInfo As IntPtr, _
                          ByRef BufferLength As Integer) As Integer
        End Function

        ''' <summary>
        ''' Formats the address as two hex digits plus a dash per byte, so bytes 00 AA 5F give
        ''' 00-AA-5F- with the trailing dash kept, then hashes that text; if ht is given it gets the
        ''' raw text as key and the hash as value, and Hashtable.Add throws if two adapters give the
        ''' same text.
        ''' </summary>
        Private Function AddAdapter(ByVal info As AdapterInfo, ByVal ht As Hashtable) As String

            Dim Val As New StringBuilder

            Select Case info.AdapterType

                Case MIB_IF_TYPE_ETHERNET, MIB_IF_TYPE_TOKENRING, IEEE80211
                    ' With AddressLength 0 the loop does not run and the empty string is still
                    ' hashed.
                    For i As Integer = 0 To info.AddressLength - 1
                        'Assuming same format as ipconfig, at least as to byte, ex. 00-AA-00-5F-B3-6E
                        Val.Append(String.Format("{0:X2}-", info.Address(i)))
                    Next
                    Dim idstring As String = Convert.ToBase64String(LicenseCrypto.ComputeSha256(Val.ToString(), False))

                    If Not ht Is Nothing Then
                        ht.Add(Val.ToString, idstring)
                    End If

                    Return idstring

                Case Else

                    ' Other adapter types give Nothing, which GetMacAddresses skips.
                    Return Nothing

            End Select

        End Function

        ''' <summary>
        ''' Returns one hashed address per accepted adapter; a non-null test table is emptied first
        ''' and then filled with raw-to-hash pairs for each of them.
        ''' </summary>
        <SecuritySafeCritical> _
        Friend Function GetMacAddresses(ByVal test As Hashtable) As String()

            If Not test Is Nothing Then
                test.Clear()
            End If

            Dim BufferLength As Integer = 0

            Dim asserted As PermissionSet = Nothing

            ' This assert is undone by RevertAssert after the buffer is freed, and only when it
            ' was made.
            If Assembly.GetExecutingAssembly() Is Assembly.GetCallingAssembly() Then
                asserted = New PermissionSet(PermissionState.None)
                asserted.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                asserted.AddPermission(New ReflectionPermission(PermissionState.Unrestricted))
                asserted.Assert()

            End If

            ' With a zero length the first call reports the size needed; any other reply, such as
            ' no adapters, returns Nothing before memory is allocated.
            Dim retVal As Integer = GetAdaptersInfo(IntPtr.Zero, BufferLength)
            If retVal <> ERROR_BUFFER_OVERFLOW Then Return Nothing

            Dim pBuffer As IntPtr = Marshal.AllocCoTaskMem(BufferLength)

            ' The new buffer is zeroed one byte at a time before the second call.
            For i As Integer = 0 To BufferLength - 1
                Marshal.WriteByte(pBuffer, i, 0)
            Next

            Dim nics As New ArrayList
            ' On success the buffer holds a linked list of adapter records that starts at the
            ' buffer's first byte.
            retVal = GetAdaptersInfo(pBuffer, BufferLength)

            If retVal = 0 Then

                Dim pEnd As IntPtr = pBuffer

                'We could check type at this location by reading.
                Dim info As AdapterInfo
                Dim macAddr As String

                ' Each record's NextAdapter points to the next record in the same buffer, and a
                ' zero pointer ends the list.
                Do

                    info = DirectCast( _
                                    Marshal.PtrToStructure(pEnd, GetType(AdapterInfo)), _
                                    AdapterInfo _
                            )

                    macAddr = AddAdapter(info, test)
                    If Not macAddr Is Nothing Then
                        nics.Add(macAddr)
                    End If

                    pEnd = info.NextAdapter

                    'Marshal next member by reference.
                Loop While (Not pEnd.ToInt32 = 0)


            End If

            ' PtrToStructure copied each record's strings and arrays into managed objects, so the
            ' addresses collected above outlive the buffer.
            Marshal.FreeCoTaskMem(pBuffer)
            If Not asserted Is Nothing Then
                CodeAccessPermission.RevertAssert()
            End If

            ' An empty list still becomes an empty array here rather than Nothing.
            If nics.Count() >= 0 Then
                Return DirectCast(nics.ToArray(GetType(String)), String())
            End If

            Return Nothing

        End Function

    End Class

    ''' <summary>
    ''' Hashes processor details from the Windows system-information call together with the two
    ''' serials that HardwareIdentity reads.
    ''' </summary>
    Class SystemInfoSource
        Inherits MachineIdentifierBase

        ''' <summary>
        ''' SystemInfo is a class, so passing it ByVal marshals a pointer, and the In and Out
        ''' attributes copy the native fields back into the object.
        ''' </summary>
        Private Declare Auto Sub GetSystemInfo Lib "kernel32" (<[In], Out> ByVal sysInfo As SystemInfo)
        Private Declare Auto Sub GetNativeSystemInfo Lib "kernel32" (<[In], Out> ByVal sysinfo As SystemInfo)

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Basic Memory Info"
            End Get
        End Property


        Public Overrides ReadOnly Property Values() As String()
            <SecuritySafeCritical> _
            Get
                Dim asserted As PermissionSet

                ' ***  A hack to get around a failure of code security when testing in VSTS. ***
                If Assembly.GetExecutingAssembly() Is Assembly.GetCallingAssembly() Then

                    Try
                        asserted = New PermissionSet(PermissionState.None)
                        Dim SecurityPerm As IPermission = asserted.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                        asserted.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                        asserted.Assert()
                    Catch ex As Exception
                    End Try
                End If

                Dim sysInfo As New SystemInfo

                ' GetNativeSystemInfo is tried first; if it throws, for example when the entry
                ' point is not exported, GetSystemInfo fills the same structure.
                Try
                    GetNativeSystemInfo(sysInfo)
                Catch ex As Exception
                    GetSystemInfo(sysInfo)
                End Try

                ' Values are joined without separators, so architecture 9, 4 processors, level 6
                ' and revision 40458 give 94640458, followed by the secondary serial and then the
                ' primary serial.
                Dim buildString As New StringBuilder

                buildString.Append(sysInfo.ProcessorArchitecture)
                buildString.Append(sysInfo.NumberOfProcessors)
                buildString.Append(sysInfo.ProcessorLevel)
                buildString.Append(sysInfo.ProcessorRevision)
                ' The first use of HardwareIdentity runs its static constructor; if that WMI query
                ' failed, both serials are empty strings.
                buildString.Append(HardwareIdentity.SecondarySerial)
                buildString.Append(HardwareIdentity.PrimarySerial)


                Dim bstr As String = Convert.ToBase64String(LicenseCrypto.ComputeSha256(buildString.ToString(), False))

                ClearCache()
                AddToCache(buildString.ToString, bstr)

                Dim idStrings(0) As String
                idStrings(0) = bstr
                Return idStrings

            End Get
        End Property


        ''' <summary>
        ''' Mirror of the native system-information structure; IntPtr keeps the pointer-sized fields
        ''' correct for both 32-bit and 64-bit processes.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Private Class SystemInfo
            Public ProcessorArchitecture As UShort
            Public Reserved As UShort
            Public PageSize As UInteger
            Public MinimumApplicationAddress As IntPtr
            Public MaximumApplicationAddress As IntPtr
            Public ActiveProcessorMask As IntPtr
            Public NumberOfProcessors As UInteger
            Public ProcessorType As UInteger
            Public AllocationGranularity As UInteger
            Public ProcessorLevel As UShort
            Public ProcessorRevision As UShort
        End Class


    End Class

    ''' <summary>
    ''' One network adapter found through WMI, with the value that QueryNetworkAdapters matches to
    ''' it from a second query.
    ''' </summary>
    Class NetworkAdapterRecord

        Public Property Name As String

        Public Property [Type] As String

        Public Property Value As String

        Public Property Index As String

        Public Property Description As String

        Public Property Suffix As String

        ''' <summary>
        ''' The Static locals form one list, one lock and one timestamp shared by all callers, so
        ''' the list is rebuilt at most once every five minutes and the lock keeps two threads from
        ''' rebuilding it together.
        ''' </summary>
        <SecuritySafeCritical> _
        Public Shared Function QueryNetworkAdapters() As ArrayList
            Static adapters As ArrayList
            Static lockObject As New StringBuilder
            Static lastQuery As DateTime

            SyncLock lockObject
                ' A list under five minutes old is returned at once, even if it is empty, so after
                ' a run that found no adapters callers get an empty list rather than Nothing until
                ' it expires.
                If adapters IsNot Nothing Then
                    If Now.Subtract(lastQuery).TotalMinutes < 5 Then
                        Return adapters
                    End If
                End If

                ' Both are set before the queries run, so if a query throws, later calls within
                ' five minutes get whatever list had been built so far.
                adapters = New ArrayList
                lastQuery = Now

                Dim scope As New ManagementScope(ManagementPath.DefaultPath)
                Dim options As New EnumerationOptions
                With options
                    ' A two-second timeout makes a slow query throw a ManagementException with
                    ' status Timedout, which WmiAdapterSource retries.
                    .Timeout = New TimeSpan(0, 0, 2)
                End With

                Dim adapterQuery As New ObjectQuery(StringTable.ajz(15141))
                Dim searcher As New ManagementObjectSearcher(scope, adapterQuery, options)
                If searcher Is Nothing Then
                    Return Nothing
                End If

                For Each mo As ManagementObject In searcher.Get()
                    Dim adapterType As String = TryCast(mo(StringTable.ajz(14982)), String)
                    Dim deviceId As String = TryCast(mo(StringTable.ajz(15024)), String)

                    ' An adapter is kept when its type equals one of two table strings and its
                    ' device ID is missing or contains both of two table strings; AndAlso binds
                    ' tighter than OrElse.
                    If adapterType IsNot Nothing Then
                        If adapterType = StringTable.ajz(15038) OrElse adapterType = StringTable.ajz(15010) Then
                            If deviceId Is Nothing OrElse deviceId.Contains(StringTable.ajz(15013)) AndAlso deviceId.Contains(StringTable.ajz(15023)) Then
                                Dim record As New NetworkAdapterRecord
                                record.Name = CStr(mo(StringTable.ajz(15061)))
                                record.Type = adapterType
                                record.Index = CStr(mo(StringTable.ajz(15071)))
                                record.Description = CStr(mo(StringTable.ajz(15046)))
                                record.Suffix = CStr(mo(StringTable.ajz(15089)))
                                adapters.Add(record)
                            End If
                        End If
                    End If
                Next

                ' No matching adapter gives Nothing, and the second query is skipped.
                If adapters.Count = 0 Then
                    Return Nothing
                End If

                Dim configQuery As New ObjectQuery(StringTable.ajz(15103))
                searcher = New ManagementObjectSearcher(scope, configQuery, options)

                If searcher IsNot Nothing Then
                    ' Each configuration object is compared with every record by index text; a
                    ' match sets the record's Value and appends Suffix when Value equals Name or
                    ' the lowercased description contains a table string.
                    For Each mo As ManagementObject In searcher.Get()
                        For Each record As NetworkAdapterRecord In adapters
                            If TryCast(mo(StringTable.ajz(14861)), String) = record.Index Then
                                record.Value = CStr(mo(StringTable.ajz(14897)))
                                If record.Name = record.Value OrElse record.Description.ToLower().Contains(StringTable.ajz(14908)) Then
                                    record.Value &= record.Suffix
                                End If
                            End If
                        Next
                    Next
                End If

                ' Records that no configuration object matched keep a Nothing Value, and
                ' WmiAdapterSource skips them.
                Return adapters
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' Produces one hashed identifier per WMI adapter record that has a Value, built from its Name
    ''' and Value.
    ''' </summary>
    Class WmiAdapterSource
        Inherits MachineIdentifierBase

        Public Overrides ReadOnly Property Name() As String
            Get
                Return StringTable.ajz(14928)
            End Get
        End Property

        Public Overrides ReadOnly Property Values() As String()
            <SecuritySafeCritical> _
            Get
                Dim asserted As PermissionSet

                If Assembly.GetExecutingAssembly() Is Assembly.GetCallingAssembly() Then

                    Try
                        asserted = New PermissionSet(PermissionState.None)
                        Dim SecurityPerm As IPermission = asserted.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                        asserted.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                        asserted.Assert()
                    Catch ex As Exception
                    End Try
                End If

                Dim adapters As ArrayList = Nothing
                Dim attempt As Integer = 0

                ' Up to six tries, with attempt going from 0 to 5; a success leaves the loop with
                ' Exit Do, and any exception that is caught, timeout or not, leads to another try
                ' until the count runs out.
                Do
                    Try
                        adapters = NetworkAdapterRecord.QueryNetworkAdapters()
                        Exit Do
                    Catch ex As ManagementException
                        If ex.ErrorCode = ManagementStatus.Timedout And attempt < 4 Then
                            'Retry after a timeout.
                        Else
                            Dim details As New StringBuilder
                            details.Append(StringTable.ajz(14937) & ex.Message & StringTable.ajz(14920) & ex.ErrorCode.ToString())
                            details.Append(StringTable.ajz(14964))
                            If ex.ErrorInformation IsNot Nothing Then
                                details.Append(StringTable.ajz(14969) & ex.ErrorInformation.ToString())
                            End If
                            If ex.InnerException IsNot Nothing Then
                                details.Append(StringTable.ajz(14964))
                                details.Append(StringTable.ajz(14949) & ex.InnerException.Message)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    attempt += 1
                Loop While attempt <= 5

                ' The cache is cleared even when no adapters are found, so it never keeps pairs
                ' from an earlier reading.
                Dim idStrings As New List(Of String)
                ClearCache()

                If adapters IsNot Nothing Then
                    For Each record As NetworkAdapterRecord In adapters
                        ' In Visual Basic, Nothing compares equal to an empty string, so records
                        ' without a matched Value are skipped here as well.
                        If record.Value <> "" Then
                            ' Name and Value are joined directly, so a Name of eth0 and a Value of
                            ' ABC hash the text eth0ABC.
                            Dim idSource As String = record.Name & record.Value
                            Dim bstr As String = Convert.ToBase64String(LicenseCrypto.ComputeSha256(idSource, False))
                            AddToCache(idSource, bstr)
                            idStrings.Add(bstr)
                        End If
                    Next
                End If

                ' With no usable record the result is Nothing instead of an empty array.
                If idStrings.Count > 0 Then
                    Return idStrings.ToArray()
                End If

                Return Nothing

            End Get
        End Property

    End Class

    ''' <summary>
    ''' Reads two firmware serial strings once per application domain and records whether either
    ''' contains a table string that marks a virtual machine.
    ''' </summary>
    Class HardwareIdentity

        ''' <summary>
        ''' Starting as empty strings means a failed query still gives SystemInfoSource a defined
        ''' value to append.
        ''' </summary>
        Private Shared m_PrimarySerial As String = ""
        Private Shared m_SecondarySerial As String = ""
        Private Shared m_VirtualMachineDetected As Boolean

        Friend Shared ReadOnly Property SecondarySerial() As String
            Get
                Return m_SecondarySerial
            End Get
        End Property

        Friend Shared ReadOnly Property PrimarySerial() As String
            Get
                Return m_PrimarySerial
            End Get
        End Property

        ''' <summary>
        ''' Runs once, before the first use of any shared member; each object the WMI query returns
        ''' overwrites the serials with its non-empty values, so with several objects the last
        ''' non-empty one wins.
        ''' </summary>
        <SecuritySafeCritical> _
        Shared Sub New()
            If Assembly.GetExecutingAssembly() Is Assembly.GetCallingAssembly() Then
                Try
                    Dim asserted As New PermissionSet(PermissionState.None)
                    asserted.AddPermission(New SecurityPermission(SecurityPermissionFlag.UnmanagedCode))
                    asserted.AddPermission(New FileIOPermission(PermissionState.Unrestricted))
                    asserted.Assert()
                Catch ex As Exception
                End Try
            End If

            ' Any WMI failure is swallowed, and the serials keep whatever was read before the
            ' failure.
            Try
                Dim serial As String
                Dim searcher As New ManagementObjectSearcher(StringTable.ajz(14750))
                Dim results As ManagementObjectCollection = searcher.Get()

                For Each mo As ManagementObject In results
                    serial = CStr(mo(StringTable.ajz(14776)))
                    ' This test also skips a Nothing serial, because Nothing equals an empty
                    ' string in Visual Basic comparisons.
                    If serial <> "" Then
                        m_PrimarySerial = serial
                        If serial.ToLower().Contains(StringTable.ajz(14752)) Then
                            m_VirtualMachineDetected = True
                        End If
                    End If

                    serial = CStr(mo(StringTable.ajz(14760)))
                    If serial <> "" Then
                        m_SecondarySerial = serial
                        If serial.ToLower().Contains(StringTable.ajz(14811)) Then
                            m_VirtualMachineDetected = True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' An instance property over the shared flag, so reading it requires a HardwareIdentity
        ''' instance even though the value is the same for every instance.
        ''' </summary>
        Friend ReadOnly Property VirtualMachineDetected() As Boolean
            Get
                Return m_VirtualMachineDetected
            End Get
        End Property

    End Class

End Namespace
