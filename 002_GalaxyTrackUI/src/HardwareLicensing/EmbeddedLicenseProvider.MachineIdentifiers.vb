' Collects machine identifiers from WMI, the .NET network-interface API and a native adapter-info
' call, and wraps file, named-stream and signature helpers for the license provider. Each
' identifier getter runs its query once per process, stores the result in a shared field with a
' matching loaded flag, and returns "" rather than Nothing when nothing usable was found or the
' query threw. GetMacAddress and GetVolumeKey also add two-part keys to the shared hashtables read
' by IsMacAddressKeyListed and IsDiskKeyListed, so those lookups only see keys once the matching
' getter has run. No shared state is locked.
Imports System.IO
Imports System.ComponentModel
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.NetworkInformation
Namespace HardwareLicensing
    Partial Friend Class EmbeddedLicenseProvider
        Inherits LicenseProvider

        ''' <summary>
        ''' Access-right flags passed to the native CreateFile call: WriteAlternateDataStream uses
        ''' GenericWrite and ReadAlternateDataStream uses GenericRead.
        ''' </summary>
        Private Const GenericWrite As UInteger = 1073741824UI
        Private Const GenericRead As UInteger = 2147483648UI
        ''' <summary>
        ''' Each cached value below is paired with a loaded flag, so a lookup that yields "" or
        ''' throws is still not repeated on later calls within the process.
        ''' </summary>
        Private Shared _cachedFirstSerial As String
        Private Shared _firstSerialLoaded As Boolean
        Private Shared _cachedBoardId As String
        Private Shared _boardIdLoaded As Boolean
        Private Shared _cachedNetworkId As String
        Private Shared _networkIdLoaded As Boolean
        Private Shared _cachedMacAddress As String
        Private Shared _macAddressLoaded As Boolean
        ''' <summary>
        ''' Filled only by GetMacAddress, one entry per Ethernet adapter it formats, and read by
        ''' IsMacAddressKeyListed.
        ''' </summary>
        Private Shared _macAddressKeys As Hashtable
        Private Shared _cachedCpuId As String
        Private Shared _cpuIdLoaded As Boolean
        ''' <summary>
        ''' Despite its name, GetSystemUuid does not use this pair; it caches into _cachedNetworkId
        ''' and _networkIdLoaded, while this pair belongs to GetSystemUuidValue.
        ''' </summary>
        Private Shared _cachedSystemUuid As String
        Private Shared _systemUuidLoaded As Boolean
        Private Shared _cachedDriveSerial As String
        Private Shared _driveSerialLoaded As Boolean
        ''' <summary>
        ''' Filled only by GetVolumeKey, one entry per matched drive, and read by IsDiskKeyListed.
        ''' </summary>
        Private Shared _diskKeys As Hashtable
        Private Shared _cachedVolumeKey As String
        Private Shared _volumeKeyLoaded As Boolean
        Private Shared _cachedDeviceName As String
        Private Shared _deviceNameLoaded As Boolean

        ''' <summary>
        ''' Builds a LicenseData2 from the Int32 argument, then loads its state from the XML string,
        ''' so the returned object is ready for VerifySignature.
        ''' </summary>
        Friend Shared Function CreateSignatureVerifier(ByVal e As String, ByVal p As Int32) As EmbeddedLicenseProvider.LicenseData2
            Dim r As New EmbeddedLicenseProvider.LicenseData2(p)
            r.FromXmlString(e)
            Return r
        End Function
        ''' <summary>
        ''' Passes both byte arrays, in order, to the verifier's KTc5VAgEwp and returns its result
        ''' unchanged.
        ''' </summary>
        Friend Shared Function VerifySignature(ByVal q As EmbeddedLicenseProvider.LicenseData2, ByVal p As Byte(), ByVal r As Byte()) As Boolean
            Return q.KTc5VAgEwp(p, r)
        End Function
        ''' <summary>
        ''' Reads the whole file into one array sized from the stream length; the file stays
        ''' readable by other readers while open.
        ''' </summary>
        Friend Shared Function ReadFileBytes(ByVal f As String) As Byte()
            Dim buf() As Byte
            Using fs As IO.FileStream = New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim tot As Integer = 0
                Dim l As Integer = CInt(fs.Length)
                buf = New Byte((l) - 1) {}
                ' Read may return fewer bytes than asked, so the loop advances the offset by each
                ' count until the remaining length reaches zero. For a 10-byte file read as 6 then
                ' 4, tot goes 0, 6, 10 and l goes 10, 4, 0.
                Do Until l = 0
                    Dim x As Integer = fs.Read(buf, tot, l)
                    tot += x
                    l -= x
                Loop
            End Using
            Return buf
        End Function
        Public Shared Sub SaveBytes(ByVal f As String, ByVal b() As Byte)
            ' FileMode.Create replaces any existing file, so the file ends up holding exactly the
            ' given bytes.
            Using t As IO.FileStream = New IO.FileStream(f, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                t.Write(b, 0, b.Length)
            End Using
        End Sub
        ''' <summary>
        ''' Opens a named stream whose path is the file name, a separator string and the stream
        ''' name, and decodes its whole content as ASCII. When the returned handle equals
        ''' UInt32.MaxValue the open is treated as failed and an Exception carrying the file name is
        ''' thrown.
        ''' </summary>
        Private Shared Function ReadAlternateDataStream(ByVal e As String, ByVal p As String) As String
            Dim fref As UInt32 = CreateFile(e & AppStrings.CipherFactory.f3yI5dCV2s(12266) & p, GenericRead, 1UI, IntPtr.Zero, 3UI, 0UI, IntPtr.Zero)
            If Not fref = UInt32.MaxValue Then
                Dim file_size As UInt32 = GetFileSize(fref, IntPtr.Zero)
                ' The upper bound is size minus one, so a zero-length stream gives an empty array
                ' and an empty string.
                Dim file_buffer(CLng(file_size) - 1) As Byte
                Dim bytes_out As UInt32 = 0
                ReadFile(fref, file_buffer, file_size, bytes_out, IntPtr.Zero)
                CloseHandle(fref)
                Dim s As String = Encoding.ASCII.GetString(file_buffer, 0, file_buffer.Length)
                Return s
            Else
                Throw New Exception(e)
            End If
        End Function
        ''' <summary>
        ''' Writes the string as ASCII bytes to the named stream built the same way as in
        ''' ReadAlternateDataStream and returns the byte count written, or 33 when WriteFile reports
        ''' failure.
        ''' </summary>
        Private Shared Function WriteAlternateDataStream(ByVal sc As String, ByVal e As String, ByVal p As String) As UInt32
            Dim bytes_wrote As UInt32 = 0
            Dim bb() As Byte = Encoding.ASCII.GetBytes(sc)
            Dim fr As UInt32 = CreateFile(e & AppStrings.CipherFactory.f3yI5dCV2s(12266) & p, GenericWrite, 2UI, IntPtr.Zero, 2UI, 0UI, IntPtr.Zero)
            Dim suc As Boolean = WriteFile(fr, bb, CUInt(bb.Length), bytes_wrote, IntPtr.Zero)
            CloseHandle(fr)
            Return If(Not suc, 33UI, bytes_wrote)
        End Function
        ''' <summary>
        ''' Takes the property from the first WMI instance that yields a non-empty value; instances
        ''' whose read throws, such as a Nothing value, are skipped by the inner Catch. The loaded
        ''' flag is set after the outer Try, so a failing query is also not retried.
        ''' </summary>
        Private Shared Function GetFirstSerialNumber() As String
            If Not _firstSerialLoaded Then
                Try
                    Dim x As String = String.Empty
                    Dim mc As ManagementClass = New ManagementClass(AppStrings.CipherFactory.f3yI5dCV2s(12272))
                    Dim moc As ManagementObjectCollection = mc.GetInstances()
                    For Each mo As ManagementObject In moc
                        If x = String.Empty Then
                            Try
                                x = mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(12306)).Value.ToString()
                                ' An empty value leaves x empty so the next instance is tried; any
                                ' other value ends the search.
                                If x.Length = 0 Then x = String.Empty Else Exit For
                            Catch
                            End Try
                        End If
                    Next
                    _cachedFirstSerial = x
                Catch
                End Try
                _firstSerialLoaded = True
            End If
            ' VB treats Nothing as equal to String.Empty, so this turns a never-assigned cache
            ' into "" before it is returned.
            If _cachedFirstSerial = String.Empty Then
                _cachedFirstSerial = ""
            End If
            Return _cachedFirstSerial
        End Function
        ''' <summary>
        ''' Concatenates three properties read from one WMI query result; each part comes from
        ''' GetFirstPropertyValue and contributes "" when missing. The flag is set first, so an
        ''' exception leaves the result as "" for all later calls.
        ''' </summary>
        Private Shared Function GetBoardId() As String
            If Not _boardIdLoaded Then
                _boardIdLoaded = True
                Try
                    Dim moc As ManagementObjectCollection = QueryWmiClass(AppStrings.CipherFactory.f3yI5dCV2s(12332))
                    _cachedBoardId = GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12366)) + GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12384)) + GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12412))
                Catch
                End Try
                If _cachedBoardId = String.Empty Then
                    _cachedBoardId = ""
                End If
            End If
            Return _cachedBoardId
        End Function
        ''' <summary>
        ''' Prefers the hex string from GetRawSmbiosTable; only when that is empty does it scan WMI
        ''' for the first instance whose flag property is True and whose text property is non-empty,
        ''' upper-cased and with the string at 12266 removed. The result is cached in the network-id
        ''' pair.
        ''' </summary>
        Private Shared Function GetSystemUuid() As String
            If Not _networkIdLoaded Then
                Try

                    Dim z As String = GetRawSmbiosTable()
                    If z.Length = 0 Then
                        z = String.Empty
                        Dim hdd As ManagementClass = New ManagementClass(AppStrings.CipherFactory.f3yI5dCV2s(12440))
                        Dim hddCollection As ManagementObjectCollection = hdd.GetInstances()
                        For Each m As ManagementObject In hddCollection
                            ' Once a value has been taken, the remaining instances are skipped.
                            If z <> String.Empty Then
                                Exit For
                            End If
                            Try
                                If Not m(AppStrings.CipherFactory.f3yI5dCV2s(12510)) Is Nothing AndAlso CBool(m(AppStrings.CipherFactory.f3yI5dCV2s(12510))) AndAlso Not m(AppStrings.CipherFactory.f3yI5dCV2s(12532)) Is Nothing _
             AndAlso m(AppStrings.CipherFactory.f3yI5dCV2s(12532)).ToString().Length > 0 Then
                                    z = m(AppStrings.CipherFactory.f3yI5dCV2s(12532)).ToString().ToUpper()
                                    z = z.Replace(AppStrings.CipherFactory.f3yI5dCV2s(12266), "")
                                End If
                            Catch
                            End Try
                        Next
                    End If
                    _cachedNetworkId = z
                Catch
                End Try
                _networkIdLoaded = True
            End If
            If _cachedNetworkId = String.Empty Then
                _cachedNetworkId = ""
            End If
            Return _cachedNetworkId
        End Function
        ''' <summary>
        ''' Checks whether a key built by GetMacAddress is present; it reflects only adapters seen
        ''' on that method's first run.
        ''' </summary>
        Friend Shared Function IsMacAddressKeyListed(ByVal key As String) As Boolean
            Return If(_macAddressKeys.Contains(key), True, False)
        End Function
        ''' <summary>
        ''' Picks one MAC address: WMI supplies the candidate list, and among Ethernet interfaces
        ''' that support IPv4 and appear in that list, the one with the lowest IPv4 interface index
        ''' wins. It returns that address split into byte pairs, or "" when none qualifies or
        ''' anything throws.
        ''' </summary>
        Private Shared Function GetMacAddress() As String
            If Not _macAddressLoaded Then
                Try
                    Dim vp As List(Of String) = New List(Of String)()
                    Dim mc As ManagementObjectSearcher = New ManagementObjectSearcher(AppStrings.CipherFactory.f3yI5dCV2s(12556))
                    For Each mo As ManagementObject In mc.Get()

                        Dim deviceIdString As String = mo(AppStrings.CipherFactory.f3yI5dCV2s(12784)).ToString()

                        ' Only WMI rows whose property at 12784 contains the string at 12810 add
                        ' their address to the candidates, with the string at 12266 removed before
                        ' comparison with GetPhysicalAddress text.
                        If deviceIdString.Contains(AppStrings.CipherFactory.f3yI5dCV2s(12810)) Then
                            Dim macAddress As String = mo(AppStrings.CipherFactory.f3yI5dCV2s(12822)).ToString().Replace(AppStrings.CipherFactory.f3yI5dCV2s(12266), "")
                            vp.Add(macAddress)
                        End If
                    Next
                    Dim bestMac As String = ""
                    Dim bestIndex As Int32 = Integer.MaxValue
                    Dim formatted As String = ""
                    For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                        If ni.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse ni.NetworkInterfaceType = NetworkInterfaceType.FastEthernetFx OrElse ni.NetworkInterfaceType = NetworkInterfaceType.FastEthernetT Then
                            If ni.Supports(NetworkInterfaceComponent.IPv4) Then
                                Dim macAddress As String = ni.GetPhysicalAddress().ToString()

                                If Not macAddress Is Nothing AndAlso macAddress.Length > 0 Then
                                    formatted = ""
                                    If macAddress.Length > 0 Then
                                        ' Splits the hex address into two-character pairs joined
                                        ' by the separator at 10382; a 12-character address gives
                                        ' 6 pairs and 5 separators.
                                        For i As Integer = 0 To macAddress.Length \ 2 - 1
                                            If i > 0 Then
                                                formatted &= AppStrings.CipherFactory.f3yI5dCV2s(10382)
                                            End If
                                            formatted &= macAddress.Substring(i * 2, 2)
                                        Next
                                        ' The key is the renderings of bytes 3 and 11 of the
                                        ' transformed UTF-16 bytes of the formatted address,
                                        ' concatenated. The transform's output must be at least 12
                                        ' bytes long.
                                        Dim sp() As Byte = AppStrings.CipherFactory.d1LIQHyv9H(System.Text.Encoding.Unicode.GetBytes(formatted))
                                        Dim k As String = sp(3).ToString(AppStrings.CipherFactory.f3yI5dCV2s(12048))
                                        k = k + sp(11).ToString(AppStrings.CipherFactory.f3yI5dCV2s(12048))

                                        _macAddressKeys.Add(k, k)

                                    End If
                                End If
                                ' Membership is tested on the raw, unseparated address, so the
                                ' candidate list must hold addresses in that same form.
                                If vp.Contains(macAddress) Then
                                    Dim ipv4Address As IPv4InterfaceProperties = Nothing
                                    ipv4Address = ni.GetIPProperties().GetIPv4Properties()
                                    ' Lowest index wins: with matching interfaces at indexes 7 and
                                    ' 3, bestIndex ends at 3 and that interface's address is kept.
                                    If Not ipv4Address Is Nothing AndAlso ipv4Address.Index < bestIndex Then
                                        bestIndex = ipv4Address.Index
                                        bestMac = macAddress
                                    End If
                                End If

                            End If
                        End If
                    Next
                    ' The chosen address is reformatted with the same pair-and-separator loop used
                    ' for the keys.
                    formatted = ""
                    If bestMac.Length > 0 Then
                        For i As Integer = 0 To bestMac.Length \ 2 - 1
                            If i > 0 Then
                                formatted &= AppStrings.CipherFactory.f3yI5dCV2s(10382)
                            End If
                            formatted &= bestMac.Substring(i * 2, 2)
                        Next
                        _cachedMacAddress = formatted
                    Else
                        _cachedMacAddress = ""
                    End If
                Catch
                    _cachedMacAddress = ""
                End Try
                _macAddressLoaded = True
                If _cachedMacAddress = String.Empty Then
                    _cachedMacAddress = ""
                End If
            End If
            Return _cachedMacAddress
        End Function
        ''' <summary>
        ''' Returns the property from the first instance of the named WMI class whose read succeeds;
        ''' a Nothing value throws on ToString and moves on to the next instance. Any failure of the
        ''' class query gives "".
        ''' </summary>
        Friend Shared Function GetWmiProperty(ByVal u As String, ByVal p As String) As String
            Dim t As String = ""
            Try
                Dim mc As ManagementClass = New ManagementClass(u)
                Dim moc As ManagementObjectCollection = mc.GetInstances()
                For Each mo As ManagementObject In moc
                    If t = "" Then
                        Try
                            ' The first successful read ends the loop even when the value is
                            ' empty, so a later instance with text is not consulted.
                            t = mo(p).ToString()
                            Exit For
                        Catch
                            t = ""
                        End Try
                    End If
                Next
            Catch
                t = ""
            End Try
            Return t
        End Function

        ''' <summary>
        ''' Same first-readable-instance rule as GetWmiProperty, applied to a collection the caller
        ''' already holds, so one query can serve several properties.
        ''' </summary>
        Friend Shared Function GetFirstPropertyValue(ByVal moc As ManagementObjectCollection, ByVal p As String) As String
            Dim t As String = ""
            Try
                For Each mo As ManagementObject In moc
                    If t = "" Then
                        Try
                            t = mo(p).ToString()
                            Exit For
                        Catch
                            t = ""
                        End Try
                    End If
                Next
            Catch
                t = ""
            End Try
            Return t
        End Function

        ''' <summary>
        ''' Returns every instance of the class; construction or enumeration errors propagate to the
        ''' caller, and each identifier getter catches them.
        ''' </summary>
        Friend Shared Function QueryWmiClass(ByVal sClass As String) As ManagementObjectCollection
            Dim mc As ManagementClass = New ManagementClass(sClass)
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            Return moc
        End Function
        ''' <summary>
        ''' Joins four properties from one WMI query into a single string in a fixed order; changing
        ''' that order changes the identifier.
        ''' </summary>
        Private Shared Function GetCpuId() As String
            If Not _cpuIdLoaded Then
                Try
                    _cpuIdLoaded = True
                    Dim moc As ManagementObjectCollection = QueryWmiClass(AppStrings.CipherFactory.f3yI5dCV2s(12846))
                    _cachedCpuId = GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12384)) + GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12870)) + GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12908)) + GetFirstPropertyValue(moc, AppStrings.CipherFactory.f3yI5dCV2s(12934))
                Catch
                    _cachedCpuId = ""
                End Try
            End If
            Return _cachedCpuId
        End Function
        ''' <summary>
        ''' Caches one property of one WMI class; the Catch is only a backstop, since GetWmiProperty
        ''' already returns "" on failure.
        ''' </summary>
        Private Shared Function GetSystemUuidValue() As String
            If Not _systemUuidLoaded Then
                Try
                    _systemUuidLoaded = True
                    _cachedSystemUuid = GetWmiProperty(AppStrings.CipherFactory.f3yI5dCV2s(12952), AppStrings.CipherFactory.f3yI5dCV2s(12412))
                Catch
                    _cachedSystemUuid = ""
                End Try
            End If
            Return _cachedSystemUuid
        End Function
        ''' <summary>
        ''' Returns the first usable serial whose second-query row model matches a model from the
        ''' first query. The cache is set to "" before the search, so a failed or empty search also
        ''' returns "" on later calls.
        ''' </summary>
        Private Shared Function GetDriveSerial() As String
            If _driveSerialLoaded Then Return _cachedDriveSerial
            _driveSerialLoaded = True
            _cachedDriveSerial = ""
            Try
                Dim models As New ArrayList
                Dim em As New ManagementObjectSearcher(AppStrings.CipherFactory.f3yI5dCV2s(12998))
                For Each oReturn As ManagementObject In em.Get()
                    ' A row counts only when its model property is non-null and its property at
                    ' 13080 is non-null and equal to neither of the two excluded values.
                    If Not oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13060)) Is Nothing AndAlso Not oReturn.Item(AppStrings.CipherFactory.f3yI5dCV2s(13080)) Is Nothing AndAlso oReturn.Item(AppStrings.CipherFactory.f3yI5dCV2s(13080)).ToString() <> AppStrings.CipherFactory.f3yI5dCV2s(13110) AndAlso oReturn.Item(AppStrings.CipherFactory.f3yI5dCV2s(13080)).ToString() <> AppStrings.CipherFactory.f3yI5dCV2s(13120) Then
                        models.Add(oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13060)).ToString())
                    End If
                Next
                em = New ManagementObjectSearcher(AppStrings.CipherFactory.f3yI5dCV2s(13132))
                Dim drives As ManagementObjectCollection = em.Get()
                ' Models are tried in first-query order; for each, the drives are scanned for a
                ' row whose property at 13202 equals that model.
                For Each model As String In models
                    For Each oReturn As ManagementObject In drives
                        If Not oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13202)) Is Nothing AndAlso oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13202)).ToString() = model AndAlso Not oReturn(AppStrings.CipherFactory.f3yI5dCV2s(12412)) Is Nothing Then
                            Dim serial As Object = oReturn(AppStrings.CipherFactory.f3yI5dCV2s(12412))
                            ' An empty serial, or one starting with character code 31, stops the
                            ' scan for this model only; the outer loop moves on to the next model.
                            If serial Is Nothing OrElse serial.ToString() = String.Empty OrElse serial.ToString()(0) = Convert.ToChar(31) Then
                                Exit For
                            Else
                                _cachedDriveSerial = serial.ToString().Trim()
                                Return _cachedDriveSerial
                            End If
                        End If

                    Next
                Next
            Catch
                _cachedDriveSerial = ""
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' True only when GetVolumeKey has already added this key.
        ''' </summary>
        Friend Shared Function IsDiskKeyListed(ByVal key As String) As Boolean
            If Not _diskKeys.Contains(key) Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Reuses the first query's filter but takes serials from that query's rows, keyed by
        ''' model, then adds a two-byte key to _diskKeys for every model that also has a row in the
        ''' second query. The first matching serial becomes the result.
        ''' </summary>
        Private Shared Function GetVolumeKey() As String
            If _volumeKeyLoaded Then Return _cachedVolumeKey
            _volumeKeyLoaded = True
            _cachedVolumeKey = ""
            Dim found As Boolean = False
            Try
                Dim models As New ArrayList
                Dim serialsByModel As New Generic.Dictionary(Of String, String)
                Dim em As New ManagementObjectSearcher(AppStrings.CipherFactory.f3yI5dCV2s(12998))
                For Each oReturn As ManagementObject In em.Get()
                    If Not oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13060)) Is Nothing AndAlso Not oReturn.Item(AppStrings.CipherFactory.f3yI5dCV2s(13080)) Is Nothing AndAlso oReturn.Item(AppStrings.CipherFactory.f3yI5dCV2s(13080)).ToString() <> AppStrings.CipherFactory.f3yI5dCV2s(13110) AndAlso oReturn.Item(AppStrings.CipherFactory.f3yI5dCV2s(13080)).ToString() <> AppStrings.CipherFactory.f3yI5dCV2s(13120) Then
                        models.Add(oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13060)).ToString())
                        If Not oReturn(AppStrings.CipherFactory.f3yI5dCV2s(12412)) Is Nothing AndAlso oReturn(AppStrings.CipherFactory.f3yI5dCV2s(12412)).ToString().Trim.Length > 0 Then
                            ' When two rows share a model, the later row's serial replaces the
                            ' earlier one in the dictionary.
                            serialsByModel(oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13060)).ToString()) = oReturn(AppStrings.CipherFactory.f3yI5dCV2s(12412)).ToString().Trim()
                        End If
                    End If
                Next
                em = New ManagementObjectSearcher(AppStrings.CipherFactory.f3yI5dCV2s(13132))
                Dim drives As ManagementObjectCollection = em.Get()
                For Each modelName As String In models
                    For Each oReturn As ManagementObject In drives
                        If Not oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13202)) Is Nothing Then
                            Dim model As String = oReturn(AppStrings.CipherFactory.f3yI5dCV2s(13202)).ToString()
                            ' Only models that kept a non-blank serial yield keys; other models
                            ' are skipped without stopping the loop.
                            If model = modelName AndAlso serialsByModel.ContainsKey(model) Then
                                Dim hash() As Byte = AppStrings.CipherFactory.d1LIQHyv9H(System.Text.Encoding.Unicode.GetBytes(serialsByModel(model)))
                                ' Same derivation as the MAC key: renderings of bytes 3 and 11 of
                                ' the transformed UTF-16 bytes of the serial, concatenated.
                                Dim k As String = hash(3).ToString(AppStrings.CipherFactory.f3yI5dCV2s(12048))
                                k = k + hash(11).ToString(AppStrings.CipherFactory.f3yI5dCV2s(12048))
                                _diskKeys.Add(k, k)
                                ' found records that a match occurred, so the first serial stays
                                ' the result while later matches still add keys.
                                If Not found Then
                                    found = True
                                    _cachedVolumeKey = serialsByModel(model)
                                End If
                            End If
                        End If
                    Next
                Next
            Catch
            End Try
            If found Then Return _cachedVolumeKey
            Return ""
        End Function

        ''' <summary>
        ''' Returns the text after the last backslash of the first instance property that passes the
        ''' filters below. For a value of "A\B\C" the result is "C"; a value with no backslash is
        ''' kept whole.
        ''' </summary>
        Private Shared Function GetDeviceName() As String
            If Not _deviceNameLoaded Then
                _deviceNameLoaded = True
                Try
                    Dim x As String = String.Empty
                    Dim mc As ManagementClass = New ManagementClass(AppStrings.CipherFactory.f3yI5dCV2s(13212))
                    Dim moc As ManagementObjectCollection = mc.GetInstances()
                    For Each mo As ManagementObject In moc
                        Try
                            If x = String.Empty AndAlso Not mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13246)) Is Nothing AndAlso Not mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13246)).Value Is Nothing Then
                                x = mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13246)).Value.ToString()
                                ' A value containing the string at 13272 is rejected, and so is
                                ' one whose property at 13080 equals either excluded value; either
                                ' rejection clears x so the next instance is tried.
                                If x.Length > 0 AndAlso x.IndexOf(AppStrings.CipherFactory.f3yI5dCV2s(13272)) >= 0 Then
                                    x = ""
                                End If
                                If Not mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13080)) Is Nothing AndAlso Not mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13080)).Value Is Nothing Then
                                    If mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13080)).Value.ToString() = AppStrings.CipherFactory.f3yI5dCV2s(13110) Then
                                        x = ""
                                    End If
                                    If mo.Properties(AppStrings.CipherFactory.f3yI5dCV2s(13080)).Value.ToString() = AppStrings.CipherFactory.f3yI5dCV2s(13120) Then
                                        x = ""
                                    End If
                                End If
                                If x.Length = 0 Then x = String.Empty Else Exit For
                            End If
                        Catch
                        End Try
                    Next
                    If x = String.Empty Then
                        x = ""
                    End If
                    _cachedDeviceName = x
                    If _cachedDeviceName.Length > 0 Then
                        Dim parts() As String = _cachedDeviceName.Split("\"c)
                        _cachedDeviceName = parts(parts.Length - 1)
                    End If
                Catch
                    _cachedDeviceName = ""
                End Try
            End If
            Return _cachedDeviceName
        End Function

        ''' <summary>
        ''' Calls the native GetAdaptersInfo into an unmanaged buffer the size of AdapterInfoTable
        ''' and builds a string by formatting I5YjJebBQa bytes of the first entry's jLnjGjiLN6 field
        ''' with the format at 12048. It returns "" when the call does not succeed or anything
        ''' throws.
        ''' </summary>
        Friend Shared Function GetRawSmbiosTable() As String
            Dim e As String = String.Empty
            Try
                Dim r As Int64 = Marshal.SizeOf(GetType(AdapterInfoTable))
                Dim pp As IntPtr = Marshal.AllocHGlobal(New IntPtr(r))
                Dim total As Int32 = GetAdaptersInfo(pp, r)
                ' A result of 111 from the first call causes the buffer to be reallocated to r
                ' bytes and the call retried once; any other non-zero result skips straight to
                ' freeing the buffer.
                If total = 111 Then
                    pp = Marshal.ReAllocHGlobal(pp, New IntPtr(r))
                    total = GetAdaptersInfo(pp, r)
                End If
                If total = 0 Then
                    Dim pci As IntPtr = pp
                    ' Only the first structure in the buffer is read; later entries are ignored.
                    Dim pai As AdapterInfoTable = CType(Marshal.PtrToStructure(pci, GetType(AdapterInfoTable)), AdapterInfoTable)
                    For I As Integer = 0 To CInt(pai.I5YjJebBQa) - 1
                        e = e & pai.jLnjGjiLN6(I).ToString(AppStrings.CipherFactory.f3yI5dCV2s(12048))
                    Next
                    Marshal.FreeHGlobal(pp)

                Else
                    Marshal.FreeHGlobal(pp)
                End If
            Catch
            End Try
            If e = String.Empty Then
                e = ""
            End If
            Return e
        End Function
        ''' <summary>
        ''' Instance field set to 1 on creation; nothing in this file reads it.
        ''' </summary>
        Private _formatVersion As UInt32 = 1

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns True on every call regardless of any state.
        ''' </summary>
        Friend Shared Function IsAlwaysValidFirst() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns False on every call regardless of any state.
        ''' </summary>
        Friend Shared Function IsAlwaysInvalidFirst() As Boolean
            Return False
        End Function

        Friend Shared Function IsAlwaysValidSecond() As Boolean
            Return True
        End Function

        Friend Shared Function IsAlwaysInvalidSecond() As Boolean
            Return False
        End Function

        Friend Shared Function IsAlwaysValidThird() As Boolean
            Return True
        End Function

        Friend Shared Function IsAlwaysInvalidThird() As Boolean
            Return False
        End Function

        Partial Friend Class StorageLocations
            ''' <summary>
            ''' Forty shared text fields, TextEntry01 through TextEntry40, each Nothing until
            ''' assigned.
            ''' </summary>
            Friend Shared TextEntry01 As String
            Friend Shared TextEntry02 As String
            Friend Shared TextEntry03 As String
            Friend Shared TextEntry04 As String
            Friend Shared TextEntry05 As String
            Friend Shared TextEntry06 As String
            Friend Shared TextEntry07 As String
            Friend Shared TextEntry08 As String
            Friend Shared TextEntry09 As String
            Friend Shared TextEntry10 As String
            Friend Shared TextEntry11 As String
            Friend Shared TextEntry12 As String
            Friend Shared TextEntry13 As String
            Friend Shared TextEntry14 As String
            Friend Shared TextEntry15 As String
            Friend Shared TextEntry16 As String
            Friend Shared TextEntry17 As String
            Friend Shared TextEntry18 As String
            Friend Shared TextEntry19 As String
            Friend Shared TextEntry20 As String
            Friend Shared TextEntry21 As String
            Friend Shared TextEntry22 As String
            Friend Shared TextEntry23 As String
            Friend Shared TextEntry24 As String
            Friend Shared TextEntry25 As String
            Friend Shared TextEntry26 As String
            Friend Shared TextEntry27 As String
            Friend Shared TextEntry28 As String
            Friend Shared TextEntry29 As String
            Friend Shared TextEntry30 As String
            Friend Shared TextEntry31 As String
            Friend Shared TextEntry32 As String
            Friend Shared TextEntry33 As String
            Friend Shared TextEntry34 As String
            Friend Shared TextEntry35 As String
            Friend Shared TextEntry36 As String
            Friend Shared TextEntry37 As String
            Friend Shared TextEntry38 As String
            Friend Shared TextEntry39 As String
            Friend Shared TextEntry40 As String
        End Class
    End Class
End Namespace
