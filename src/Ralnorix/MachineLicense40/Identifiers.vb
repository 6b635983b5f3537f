Namespace Ralnorix.MachineLicense40

    ''' <summary>
    ''' Base class for an identifier of this machine. It keeps the real values
    ''' together with their hashes.
    ''' </summary>
    ''' <remarks></remarks>
    Friend MustInherit Class MachineIdentifierBase
        Implements ISystemIdentifier2

        ''' <summary>
        ''' The collection of values. The key is the real value, the value is its hash.
        ''' </summary>
        ''' <remarks></remarks>
        Private _validators As Hashtable

        ''' <summary>
        ''' The name has to be available whether the collection has been filled or not.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property Name As String Implements ISystemIdentifier2.Name

        ''' <summary>
        ''' This is called to retrieve the up to this moment values and also stores them.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property Values As String() Implements ISystemIdentifier.Values

        ''' <summary> Adds a value and its hash to the collection.</summary>
        ''' <param name="val">The real value</param>
        ''' <param name="hash">The hash of the value</param>
        ''' <remarks></remarks>
        Protected Sub AddToCache(ByVal val As String, ByVal hash As String)

            ' Nothing is recorded until Validators has created the table. Values still returns
            ' hashes either way.
            If _validators Is Nothing Then Return
            ' Hashtable.Add throws on an existing key. An identical value, such as two adapters
            ' with one address, keeps its first hash.
            If _validators.ContainsKey(val) Then Return
            _validators.Add(val, hash)
        End Sub

        ''' <summary> Clears the local collection</summary>
        ''' <remarks></remarks>
        Protected Sub ClearCache()
            If _validators IsNot Nothing Then _validators.Clear()
        End Sub

        ''' <summary> The datastore.</summary>
        ''' <value> The validators.</value>
        ''' <remarks></remarks>
        Protected ReadOnly Property Cache As Hashtable
            Get
                Return _validators
            End Get
        End Property

        Public Overridable ReadOnly Property Validators As IDictionary Implements ISystemIdentifier2.Validators
            Get
                Dim _temp As Hashtable = _validators
                If _temp Is Nothing Then
                    ' The table is created before Values is read, so the AddToCache calls inside
                    ' Values can fill it. Only that side effect is used. Later reads return the
                    ' same table without reading Values again.
                    _validators = New Hashtable
                    Dim vals As String() = Values
                End If

                Return _validators
            End Get
        End Property

        ''' <summary>
        ''' Checks the hashes against the entries of a serialized dictionary.
        ''' </summary>
        ''' <param name="serialized">The serialized dictionary</param>
        ''' <param name="hashes">The hashes to check</param>
        ''' <returns>True if found. False if not.</returns>
        ''' <remarks></remarks>
        Public Shared Function MatchAny(ByVal serialized As String, ByVal hashes As String()) As Boolean
            Dim dic As IDictionary = DictionarySerializer.Deserialize(serialized)
            For Each s As String In hashes
                For Each entry As DictionaryEntry In dic
                    ' An entry counts only if its stored hash equals s and hashing its key gives s
                    ' again, so an entry whose key and hash disagree never matches.
                    If entry.Value.ToString() = s AndAlso Convert.ToBase64String(LicenseCrypto.ComputeSha256(CStr(entry.Key), False)) = s Then Return True
                Next
            Next
            ' This is also reached when hashes or the dictionary is empty.
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Validation item for the machine name
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class MachineNameIdentifier
        Inherits MachineIdentifierBase

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Machine Name"
            End Get
        End Property

        Public Overrides ReadOnly Property Values As String()
            Get
                Try
                    Dim val As String
                    Try
                        ' A failed assert is ignored. If reading the name then throws, the outer
                        ' Catch returns Nothing.
                        Dim ep As New Security.Permissions.EnvironmentPermission(Security.Permissions.PermissionState.Unrestricted)
                        ep.Assert()
                    Catch ex As Exception
                    End Try

                    val = Environment.MachineName

                    Dim hash As Byte() = LicenseCrypto.ComputeSha256(val, False)
                    Dim hs As String = Convert.ToBase64String(hash)

                    ' The cache holds only the name from this read.
                    ClearCache()
                    AddToCache(val, hs)
                    Return New String() {hs}
                Catch
                    ' Callers get Nothing rather than an empty array on failure.
                    Return Nothing
                End Try
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Validation items for the list of network adapter MAC addresses
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class NetworkAddressIdentifier
        Inherits MachineIdentifierBase
        'We use MAC address to identify a computer, but more than one network card
        '(if present like in notebook pc's) can switch off and on causing different 
        'MAC addresses to be recognized as that of the installed computer.

        ''' <summary>Lock object for the computation of Values</summary>
        Private Shared _builder As New System.Text.StringBuilder

        ''' <summary>
        ''' The list is shared by all instances and guarded by the lock on _builder. Results are
        ''' reused for 5 minutes.
        ''' </summary>
        Private Shared _lastcomputation As List(Of String)
        Private Shared _lastTime As DateTime

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Network Adapters"
            End Get
        End Property

        Public Overrides ReadOnly Property Values As String()
            <Security.SecuritySafeCritical>
            Get
                SyncLock _builder

                    If _lastcomputation IsNot Nothing _
                        AndAlso Now.Subtract(_lastTime).TotalMinutes < 5 Then
                        ' This early return skips ClearCache and AddToCache, so this instance's
                        ' cache is not filled from the saved list.
                        Return _lastcomputation.ToArray
                    End If

                    ' The assert is made only when the caller is this assembly.
                    If Reflection.Assembly.GetExecutingAssembly() Is Reflection.Assembly.GetCallingAssembly() Then
                        Try
                            'This assert is needed because SecurityCritical attribute is not used.
                            Dim pset As New Security.PermissionSet(Security.Permissions.PermissionState.None)
                            pset.AddPermission(New Security.Permissions.SecurityPermission(Security.Permissions.SecurityPermissionFlag.UnmanagedCode))
                            pset.AddPermission(New Security.Permissions.FileIOPermission(Security.Permissions.PermissionState.Unrestricted))
                            pset.Assert()
                        Catch ex As Exception
                        End Try
                    End If

                    Dim netInterfaces As Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

                    Dim hashList As New List(Of String)

                    ClearCache()
                    Try
                        For Each netInterface As System.Net.NetworkInformation.NetworkInterface In netInterfaces

                            Dim sb As New System.Text.StringBuilder

                            ' Only these adapter types count. Loopback, tunnel and other types add
                            ' no hash.
                            Select Case netInterface.NetworkInterfaceType
                                Case System.Net.NetworkInformation.NetworkInterfaceType.Ethernet, System.Net.NetworkInformation.NetworkInterfaceType.Fddi, System.Net.NetworkInformation.NetworkInterfaceType.GigabitEthernet, System.Net.NetworkInformation.NetworkInterfaceType.TokenRing, System.Net.NetworkInformation.NetworkInterfaceType.Wireless80211

                                    Dim pa As Net.NetworkInformation.PhysicalAddress = netInterface.GetPhysicalAddress

                                    'The physical address is converted to a hex string and hashed.
                                    For Each b As Byte In pa.GetAddressBytes
                                        ' Each byte becomes two upper-case hex digits, for example
                                        ' 00 1A 2B gives "001A2B". The hash is taken of that
                                        ' string.
                                        sb.Append(String.Format("{0:X2}", b))
                                    Next

                                    Dim hs As String = Convert.ToBase64String(LicenseCrypto.ComputeSha256(sb.ToString, False))
                                    hashList.Add(hs)
                                    AddToCache(sb.ToString, hs)
                            End Select

                        Next

                        ' The saved list is a copy, separate from the array returned to the
                        ' caller.
                        _lastcomputation = New List(Of String)(hashList)
                        _lastTime = Now
                        Return hashList.ToArray

                    Catch ex As Exception
                    End Try

                    'Slow but more robust access to network component info.
                    Dim acc As New AdapterInfoSource
                    ' Any exception in the loop above lands here. AdapterInfoSource receives the
                    ' cache so that it can record its own values.
                    Dim vals As String() = acc.GetMacAddresses(Cache)
                    _lastcomputation = New List(Of String)(vals)
                    _lastTime = Now
                    Return vals

                End SyncLock

            End Get
        End Property
    End Class

    ''' <summary>
    ''' Validation item for the motherboard ID
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ManagementIdentifier
        Inherits MachineIdentifierBase

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Motherboard ID"
            End Get
        End Property

        Public Overrides ReadOnly Property Values As String()
            <Security.SecuritySafeCritical>
            Get

                Dim ea As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
                Dim ca As Reflection.Assembly = Reflection.Assembly.GetCallingAssembly()
                If ea Is ca Then
                    'permissions may be isufficient so get critical permissions here
                    Try
                        'This assert is needed because SecurityCritical attribute is not used.
                        Dim pset As New Security.PermissionSet(Security.Permissions.PermissionState.None)
                        pset.AddPermission(New Security.Permissions.SecurityPermission(Security.Permissions.SecurityPermissionFlag.UnmanagedCode))
                        pset.AddPermission(New Security.Permissions.FileIOPermission(Security.Permissions.PermissionState.Unrestricted))
                        pset.Assert()
                    Catch ex As Exception
                    End Try
                End If
                Dim mbs As New Management.ManagementObjectSearcher("Select * From Win32_BaseBoard")

                ' The query waits with no time limit and returns only when all results are ready.
                mbs.Options.Timeout = Management.ManagementOptions.InfiniteTimeout
                mbs.Options.ReturnImmediately = False

                Dim icol As Management.ManagementObjectCollection = mbs.Get()
                Dim queryObj As Management.ManagementObject = Nothing

                ' Every branch returns on the first board object and the Finally disposes the
                ' collection and searcher, so no later object is read.
                For Each queryObj In icol
                    Try
                        Dim serial As Object = queryObj("SerialNumber")
                        If serial IsNot Nothing Then
                            Dim sSerialNumber As String = Convert.ToBase64String(LicenseCrypto.ComputeSha256(serial.ToString(), False))
                            ClearCache()
                            AddToCache(serial.ToString(), sSerialNumber)
                            Return New String() {sSerialNumber}
                        Else
                            ' A board without a serial number gives Nothing, not an empty array.
                            Return Nothing
                        End If
                    Catch
                        Return Nothing
                    Finally
                        icol.Dispose()
                        mbs.Dispose()
                    End Try
                Next
                Return Nothing

            End Get
        End Property
    End Class

End Namespace
