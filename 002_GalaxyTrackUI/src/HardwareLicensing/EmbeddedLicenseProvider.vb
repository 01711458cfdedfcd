' Finds, checks and stores license data for this machine. IsKeyValid compares a stored hardware
' key with hardware IDs computed on this machine. It tries up to three ID builders and then a
' whole machine key, falling through to the next only while mismatches exceed the allowance. The
' load methods read encrypted LicenseData from current-user registry keys, from a config file
' beside the assembly, from lettered folders in the Personal folder and on qualifying drives, and
' from the common application data folder. Each load keeps the candidate with the highest Level,
' and SaveLicense writes one license back to all of these places. Every read and write uses the
' shared EncryptionKey and EncryptionIV fields, so those must be set before any load or save.
Imports System.ComponentModel
Imports System.IO

Namespace HardwareLicensing
    Partial Friend Class EmbeddedLicenseProvider
        Inherits LicenseProvider

        ''' <summary>
        ''' Key and IV handed to every LicenseData.ReadFromString and WriteToString call in this
        ''' class, so a license saved with one pair can only be read back with the same pair.
        ''' </summary>
        Friend Shared EncryptionKey As Byte()
        Friend Shared EncryptionIV As Byte()

        ''' <summary>
        ''' Default owner name, used as the registry subkey prefix and as the file name when no
        ''' owner is supplied.
        ''' </summary>
        Friend Shared DefaultFileName As String
        ''' <summary>
        ''' Second name, read and written only when the includeHKLM or loadKey flag asks for it.
        ''' </summary>
        Friend Shared SecondaryFileName As String

        ''' <summary>
        ''' Splits the key into six 4-character segments at offsets 0, 5, 10, 15, 20 and 25, and
        ''' counts in sims each segment that differs when its flag requires it. HardwareKey needs at
        ''' least 29 characters, or Substring throws out of this method. The Match out flags are set
        ''' from the first ID only, whether or not their segment is required. The result depends on
        ''' needSims, while AllowedMismatches only decides whether the fallback IDs are tried.
        ''' </summary>
        Friend Shared Function IsKeyValid(ByVal needSims As Integer, ByVal keyOptions As KeyCheckOptions, ByRef Card1Match As Boolean, ByRef Card2Match As Boolean, ByRef Card3Match As Boolean, ByRef Card4Match As Boolean, ByRef Card5Match As Boolean, ByRef SNMatch As Boolean) As Boolean

            ' Clear every out flag first so that an early False return still leaves them all
            ' False.
            Card1Match = False
            Card2Match = False
            Card3Match = False
            Card4Match = False
            Card5Match = False
            SNMatch = False

            'try 4 configs
            Dim HardwareID As String = GetHardwareId(keyOptions.Card1Hw, keyOptions.Card2Hw, keyOptions.Card3Hw, keyOptions.Card4Hw, keyOptions.Card5Hw, keyOptions.SystemSn, True)
            ' A valid ID is six 4-character groups with one separator between each pair (6*4+5 =
            ' 29), so any other length rejects the key at once.
            If HardwareID.Length = 29 Then

                Dim sims As Integer = 0

                ' test card 1
                If keyOptions.Card5Hw Then
                    ' The segment at offset 0 is gated by Card5Hw, not Card1Hw. Each flag guards
                    ' the offset used beneath it, whatever the nearby comment says.
                    If keyOptions.HardwareKey.Substring(0, 4) <> HardwareID.Substring(0, 4) Then
                        sims += 1
                    End If
                End If
                If keyOptions.HardwareKey.Substring(0, 4) = HardwareID.Substring(0, 4) Then
                    Card5Match = True
                End If

                ' test card 2
                If keyOptions.Card1Hw Then
                    If keyOptions.HardwareKey.Substring(5, 4) <> HardwareID.Substring(5, 4) Then
                        sims += 1
                    End If
                End If
                If keyOptions.HardwareKey.Substring(5, 4) = HardwareID.Substring(5, 4) Then
                    Card1Match = True
                End If

                ' test card 3
                If keyOptions.Card2Hw Then
                    If keyOptions.HardwareKey.Substring(10, 4) <> HardwareID.Substring(10, 4) Then
                        ' The segment at offset 10 also passes when the stored value is on the
                        ' IsMacAddressKeyListed list. That exception applies only to the first ID
                        ' and not to the fallbacks.
                        If Not IsMacAddressKeyListed(keyOptions.HardwareKey.Substring(10, 4)) Then
                            sims += 1
                        End If
                    End If
                End If
                If keyOptions.HardwareKey.Substring(10, 4) = HardwareID.Substring(10, 4) Then
                    Card2Match = True
                ElseIf IsMacAddressKeyListed(keyOptions.HardwareKey.Substring(10, 4)) Then
                    Card2Match = True
                End If

                ' test card 4
                If keyOptions.Card3Hw Then
                    If keyOptions.HardwareKey.Substring(15, 4) <> HardwareID.Substring(15, 4) Then
                        sims += 1
                    End If
                End If
                If keyOptions.HardwareKey.Substring(15, 4) = HardwareID.Substring(15, 4) Then
                    Card3Match = True
                End If

                ' test card 5
                If keyOptions.Card4Hw Then
                    If keyOptions.HardwareKey.Substring(20, 4) <> HardwareID.Substring(20, 4) Then
                        ' The segment at offset 20 likewise passes when IsDiskKeyListed accepts
                        ' the stored value. This holds in the first pass only.
                        If Not IsDiskKeyListed(keyOptions.HardwareKey.Substring(20, 4)) Then
                            sims += 1
                        End If
                    End If
                End If
                If keyOptions.HardwareKey.Substring(20, 4) = HardwareID.Substring(20, 4) Then
                    Card4Match = True
                ElseIf IsDiskKeyListed(keyOptions.HardwareKey.Substring(20, 4)) Then
                    Card4Match = True
                End If

                ' test card 6
                If keyOptions.SystemSn Then
                    If keyOptions.HardwareKey.Substring(25, 4) <> HardwareID.Substring(25, 4) Then
                        sims += 1
                    End If
                End If
                If keyOptions.HardwareKey.Substring(25, 4) = HardwareID.Substring(25, 4) Then
                    SNMatch = True
                End If

                ' Fallback runs only when mismatches exceed the allowance. For example, with
                ' AllowedMismatches = 1 and two required segments differing, 1 - 2 = -1, so the
                ' alternate ID is tried.
                If keyOptions.AllowedMismatches - sims < 0 Then

                    HardwareID = GetHardwareIdAlternate(keyOptions.Card1Hw, keyOptions.Card2Hw, keyOptions.Card3Hw, keyOptions.Card4Hw, keyOptions.Card5Hw, keyOptions.SystemSn, True)
                    ' If the alternate ID is not 29 characters long, sims keeps the count from the
                    ' first pass, and that count drives the next check.
                    If HardwareID.Length = 29 Then
                        ' Recount from zero, because the alternate ID is judged on its own
                        ' mismatches and not added to the first pass.
                        sims = 0
                        ' test card 1
                        If keyOptions.Card5Hw Then
                            If keyOptions.HardwareKey.Substring(0, 4) <> HardwareID.Substring(0, 4) Then
                                sims += 1
                            End If
                        End If

                        ' test card 2
                        If keyOptions.Card1Hw Then
                            If keyOptions.HardwareKey.Substring(5, 4) <> HardwareID.Substring(5, 4) Then
                                sims += 1
                            End If
                        End If

                        ' test card 3
                        If keyOptions.Card2Hw Then
                            If keyOptions.HardwareKey.Substring(10, 4) <> HardwareID.Substring(10, 4) Then
                                sims += 1
                            End If
                        End If

                        ' test card 4
                        If keyOptions.Card3Hw Then
                            If keyOptions.HardwareKey.Substring(15, 4) <> HardwareID.Substring(15, 4) Then
                                sims += 1
                            End If
                        End If

                        ' test card 5
                        If keyOptions.Card4Hw Then
                            If keyOptions.HardwareKey.Substring(20, 4) <> HardwareID.Substring(20, 4) Then
                                sims += 1
                            End If
                        End If

                        ' test card 6
                        If keyOptions.SystemSn Then
                            If keyOptions.HardwareKey.Substring(25, 4) <> HardwareID.Substring(25, 4) Then
                                sims += 1
                            End If
                        End If
                    End If

                    If keyOptions.AllowedMismatches - sims < 0 Then

                        ' The third attempt uses the legacy ID builder with the same segment rules
                        ' and the same reset of sims.
                        HardwareID = GetHardwareIdLegacy(keyOptions.Card1Hw, keyOptions.Card2Hw, keyOptions.Card3Hw, keyOptions.Card4Hw, keyOptions.Card5Hw, keyOptions.SystemSn, True)
                        If HardwareID.Length = 29 Then
                            sims = 0
                            ' test card 1
                            If keyOptions.Card5Hw Then
                                If keyOptions.HardwareKey.Substring(0, 4) <> HardwareID.Substring(0, 4) Then
                                    sims += 1
                                End If
                            End If

                            ' test card 2
                            If keyOptions.Card1Hw Then
                                If keyOptions.HardwareKey.Substring(5, 4) <> HardwareID.Substring(5, 4) Then
                                    sims += 1
                                End If
                            End If

                            ' test card 3
                            If keyOptions.Card2Hw Then
                                If keyOptions.HardwareKey.Substring(10, 4) <> HardwareID.Substring(10, 4) Then
                                    sims += 1
                                End If
                            End If

                            ' test card 4
                            If keyOptions.Card3Hw Then
                                If keyOptions.HardwareKey.Substring(15, 4) <> HardwareID.Substring(15, 4) Then
                                    sims += 1
                                End If
                            End If

                            ' test card 5
                            If keyOptions.Card4Hw Then
                                If keyOptions.HardwareKey.Substring(20, 4) <> HardwareID.Substring(20, 4) Then
                                    sims += 1
                                End If
                            End If

                            ' test card 6
                            If keyOptions.SystemSn Then
                                If keyOptions.HardwareKey.Substring(25, 4) <> HardwareID.Substring(25, 4) Then
                                    sims += 1
                                End If
                            End If
                        End If

                        If keyOptions.AllowedMismatches - sims < 0 Then
                            ' Last resort compares the whole stored key with the machine key. A
                            ' match clears sims, unless the machine key equals that one fixed
                            ' cipher string.
                            HardwareID = GetMachineKey()

                            If keyOptions.HardwareKey = HardwareID AndAlso HardwareID <> AppStrings.CipherFactory.GetString(10552) Then
                                sims = 0
                            End If
                        End If
                    End If
                End If

                ' Final verdict. For example, with needSims = 1, a remaining sims of 1 gives 0, so
                ' the key is accepted, and a sims of 2 gives -1, so it is rejected.
                If needSims - sims < 0 Then
                    Return False
                End If
            Else
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Both reads go to the current-user hive. The secondary name is read first, and the best
        ''' Level across both reads wins.
        ''' </summary>
        Friend Shared Sub LoadLicense(ByRef best As LicenseData, ByVal ComputerName As String, ByVal includeHKLM As Boolean)

            If includeHKLM Then
                ' PRIMARY
                ReadRegistryLicense(best, ComputerName, SecondaryFileName)
            End If

            ' SECONDARY
            ReadRegistryLicense(best, ComputerName, DefaultFileName)

        End Sub

        ''' <summary>
        ''' Merges one registry-stored license into retValue. It takes the candidate when retValue
        ''' is Nothing, or when the candidate's Level is strictly higher, so ties keep the earlier
        ''' license. Any exception, including a missing value or a failed decrypt, leaves retValue
        ''' unchanged.
        ''' </summary>
        Friend Shared Sub ReadRegistryLicense(ByRef retValue As LicenseData, ByVal computerName As String, ByVal UserKey As String)

            Try
                Dim RegLocationField As String = StorageLocations.TextEntry01
                Dim RegLocationField2 As String = StorageLocations.TextEntry03
                ' The subkey path is the location prefix, then the user key, then a fixed suffix.
                Dim str3 As String = UserKey + AppStrings.CipherFactory.GetString(10606)

                Dim regKey As Microsoft.Win32.RegistryKey = Nothing
                regKey = Microsoft.Win32.Registry.CurrentUser
                Dim subKey As Microsoft.Win32.RegistryKey = Nothing

                ' With no computer name, two prefixes are tried in turn. With a computer name,
                ' that name replaces the prefix entirely.
                If computerName Is Nothing Then
                    subKey = regKey.OpenSubKey((RegLocationField + str3), False)
                    If subKey Is Nothing Then
                        subKey = regKey.OpenSubKey((RegLocationField2 + str3), False)
                    End If
                Else
                    subKey = regKey.OpenSubKey((computerName + str3), False)
                End If
                If subKey Is Nothing Then
                    Return
                Else
                    Dim tryKey As New LicenseData
                    Dim encStr As String = DirectCast(subKey.GetValue(AppStrings.CipherFactory.GetString(10612)), String)
                    ' Decoding happens before any assignment, so a throw here cannot put a
                    ' half-read license into retValue.
                    tryKey.ReadFromString(encStr, EncryptionKey, EncryptionIV)
                    If retValue Is Nothing Then
                        retValue = tryKey
                    End If
                    If tryKey.Level > retValue.Level Then
                        retValue = tryKey
                    End If
                End If
            Catch
            End Try
        End Sub

        ' Registered owner, config file path
        Friend Shared Sub LoadLicenseFromLocations(ByRef bestKey As LicenseData, ByVal type As Type, ByVal ownerUser As String)

            ' A non-empty owner replaces the default name used for the config file and for the
            ' folder letter derivation below.
            Dim userName As String = DefaultFileName
            If ownerUser IsNot Nothing AndAlso ownerUser.Length > 0 Then
                userName = ownerUser
            End If

            ' CHECK 1:  ROOT_ACCT/<AssemblyPath>
            Try
                ' The assembly path is checked for existence before use, so the config read only
                ' runs when the assembly file is really on disk.
                If AppStrings.CipherFactory.GetAssemblyPath(type.Assembly).ToString().Length > 0 AndAlso _
                System.IO.File.Exists(AppStrings.CipherFactory.GetAssemblyPath(type.Assembly).ToString()) Then
                    Dim tryKey As New LicenseData
                    Dim configFile As String = ReadConfigFile(System.IO.Path.GetDirectoryName(AppStrings.CipherFactory.GetAssemblyPath(type.Assembly).ToString()), userName)
                    If configFile IsNot Nothing AndAlso configFile.Length > 0 Then
                        tryKey.ReadFromString(configFile, EncryptionKey, EncryptionIV)
                        If bestKey Is Nothing Then
                            bestKey = tryKey
                        End If
                        If tryKey.Level > bestKey.Level Then
                            bestKey = tryKey
                        End If
                    End If
                End If
            Catch
            End Try

            ' REGISTERED OWNER, OTHER DRIVES
            Try
                ' Derives a start letter from the first UTF-8 byte of the name. For example, "A"
                ' gives 65, which is above 26, so 65 And 15 = 1, plus 64 gives 65. The result
                ' always lies between 64 and 90. An empty name makes the indexing throw, and the
                ' Catch then skips this whole block.
                Dim OtherVal As Integer = System.Text.Encoding.UTF8.GetBytes(userName)(0)
                OtherVal = OtherVal And 255
                If OtherVal > 26 Then
                    OtherVal = OtherVal And 15
                End If
                OtherVal += 64

                ' The Personal folder is always searched before any drive.
                SearchLicenseFolder(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), userName, OtherVal, bestKey)

                ' Check other drives for an existing config file
                Dim dai As DriveInfo() = DriveInfo.GetDrives()
                For Each di As DriveInfo In dai
                    Try
                        If di.IsReady Then
                            ' Only drives that are ready and match both a fixed file-system format
                            ' and a fixed drive type are searched. A failing drive is skipped by
                            ' the inner Catch without stopping the loop.
                            If di.DriveFormat = AppStrings.CipherFactory.GetString(10618) Then
                                If di.DriveType.ToString().ToUpper() = AppStrings.CipherFactory.GetString(10630) Then
                                    SearchLicenseFolder(di.Name, userName, OtherVal, bestKey)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Walks the 26 letters starting one after OtherVal and wrapping from Z back to A. It looks
        ''' for a folder named with the letter plus a fixed suffix and reads the config from the
        ''' first folder found.
        ''' </summary>
        Private Shared Sub SearchLicenseFolder(ByVal BDriveName As String, ByVal userName As String, ByVal OtherVal As Integer, ByRef bestKey As LicenseData)
            Try
                Dim back As Byte = CByte(OtherVal)
                For k As Integer = 0 To 25
                    ' The increment comes before the wrap test, so with OtherVal 65 the order is B
                    ' through Z and then A. The most back reaches before wrapping is 91, so the
                    ' Byte cannot overflow.
                    back += 1
                    If back > 90 Then
                        back = 65
                    End If
                    Dim possDirs() As String = System.IO.Directory.GetDirectories(BDriveName, System.Text.Encoding.ASCII.GetString(New Byte() {back}) + AppStrings.CipherFactory.GetString(10644))
                    ' Only the first matching folder is used. The loop stops there whether the
                    ' read succeeds, finds an empty file or throws.
                    If possDirs IsNot Nothing AndAlso possDirs.Length > 0 Then
                        Try
                            Dim tryKey As New LicenseData
                            Dim configFile As String = ReadConfigFile(possDirs(0), userName)
                            If configFile IsNot Nothing AndAlso configFile.Length > 0 Then
                                tryKey.ReadFromString(configFile, EncryptionKey, EncryptionIV)
                                If bestKey Is Nothing Then
                                    bestKey = tryKey
                                End If
                                If tryKey.Level > bestKey.Level Then
                                    bestKey = tryKey
                                End If
                            End If
                            Exit For
                        Catch
                            Exit For
                        End Try
                    End If
                Next
            Catch
            End Try
        End Sub

#Region "Load System Configuration Settings (not Registered User Settings)"

        ''' <summary>
        ''' Reads the default-named file always, and the secondary-named file only when loadKey is
        ''' set. The best Level wins across both.
        ''' </summary>
        Friend Shared Sub LoadLicenseFromCommonData(ByRef bestKey As LicenseData, ByVal ownerUser As String, ByVal loadKey As Boolean)
            ReadLicenseFile(bestKey, ownerUser, DefaultFileName)

            If loadKey Then
                ReadLicenseFile(bestKey, ownerUser, SecondaryFileName)
            End If
        End Sub

        ''' <summary>
        ''' Here ownerUser replaces the folder part of the path, and user is the file name. This
        ''' differs from the other methods, where the owner replaces the file name.
        ''' </summary>
        Friend Shared Sub ReadLicenseFile(ByRef bestKey As LicenseData, ByVal ownerUser As String, ByVal user As String)
            Try
                Dim TmpUserCfg As String = StorageLocations.TextEntry04
                If ownerUser IsNot Nothing Then
                    TmpUserCfg = ownerUser
                End If
                ' The path is built by plain concatenation with no separator, so any separators
                ' must come from the TextEntry04 or ownerUser value.
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + TmpUserCfg + user) Then

                    Dim tryKey As New LicenseData
                    ' The file bytes are decoded as UTF-16, matching the Unicode encoding
                    ' SaveLicense uses when writing the app-data file.
                    Dim configFile As String = System.Text.Encoding.Unicode.GetString(ReadFileBytes(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + TmpUserCfg + user))
                    tryKey.ReadFromString(configFile, EncryptionKey, EncryptionIV)
                    If bestKey Is Nothing Then
                        bestKey = tryKey
                    End If
                    If tryKey.Level > bestKey.Level Then
                        bestKey = tryKey
                    End If
                End If
            Catch
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Writes the same encrypted license to every location the load methods read. Each target
        ''' sits in its own Try, so a failure at one target does not stop the rest.
        ''' </summary>
        Friend Shared Sub SaveLicense(ByRef best As LicenseData, ByVal type As Type, ByVal loadKey As Boolean, ByVal ownerUser As String)

            Dim UserName As String = DefaultFileName
            If ownerUser IsNot Nothing AndAlso ownerUser.Length > 0 Then
                UserName = ownerUser
            End If

            ' The secondary-named registry key is written only when loadKey is set, mirroring
            ' LoadLicenseFromCommonData.
            If loadKey Then

                ' CHECK 2
                Try
                    Dim RegLocationField As String = StorageLocations.TextEntry01
                    Dim str3 As String = SecondaryFileName + AppStrings.CipherFactory.GetString(10606)
                    Dim regKey As Microsoft.Win32.RegistryKey = Nothing
                    regKey = Microsoft.Win32.Registry.CurrentUser
                    Dim subKey As Microsoft.Win32.RegistryKey = Nothing
                    ' Ensures the subkey exists, then reopens it writable before setting the
                    ' value.
                    subKey = regKey.OpenSubKey((RegLocationField + str3), False)
                    If (subKey Is Nothing) Then
                        regKey = Microsoft.Win32.Registry.CurrentUser
                        subKey = regKey.CreateSubKey((RegLocationField + str3))
                    End If
                    regKey = Microsoft.Win32.Registry.CurrentUser
                    subKey = regKey.OpenSubKey((RegLocationField + str3), True)
                    If (Not (subKey) Is Nothing) Then
                        ' Add the key with a name associated with the entire user code.
                        Dim encStr As String = best.WriteToString(EncryptionKey, EncryptionIV)
                        subKey.SetValue(AppStrings.CipherFactory.GetString(10612), encStr)
                        subKey.Close()
                    End If
                Catch
                End Try
            End If

            ' CHECK 2.5
            Try
                ' The owner-named or default-named registry key is always written.
                Dim RegLocationField As String = StorageLocations.TextEntry01
                Dim str3 As String = UserName + AppStrings.CipherFactory.GetString(10606)
                Dim regKey As Microsoft.Win32.RegistryKey = Nothing
                regKey = Microsoft.Win32.Registry.CurrentUser
                Dim subKey As Microsoft.Win32.RegistryKey = Nothing
                subKey = regKey.OpenSubKey((RegLocationField + str3), False)
                If (subKey Is Nothing) Then
                    regKey = Microsoft.Win32.Registry.CurrentUser
                    subKey = regKey.CreateSubKey((RegLocationField + str3))
                End If
                regKey = Microsoft.Win32.Registry.CurrentUser
                subKey = regKey.OpenSubKey((RegLocationField + str3), True)
                If (Not (subKey) Is Nothing) Then
                    ' Add the key with a name associated with the entire user code.
                    Dim encStr As String = best.WriteToString(EncryptionKey, EncryptionIV)
                    subKey.SetValue(AppStrings.CipherFactory.GetString(10612), encStr)
                    subKey.Close()
                End If
            Catch
            End Try

            ' ROOT_ACCT/<AssemblyPath>
            Try
                ' The config file is written beside the assembly only when the assembly path
                ' resolves to an existing file, the same test the load uses.
                If AppStrings.CipherFactory.GetAssemblyPath(type.Assembly).ToString().Length > 0 AndAlso System.IO.File.Exists(AppStrings.CipherFactory.GetAssemblyPath(type.Assembly).ToString()) Then
                    WriteConfigFile(IO.Path.GetDirectoryName(AppStrings.CipherFactory.GetAssemblyPath(type.Assembly).ToString()), UserName, best.WriteToString(EncryptionKey, EncryptionIV))
                End If
            Catch
            End Try

            ' REGISTERED OWNER, OTHER DRIVES
            Try
                ' Uses the same letter derivation as LoadLicenseFromLocations, so the save walks
                ' folders in the same order the search does.
                Dim OtherVal As Integer = System.Text.Encoding.UTF8.GetBytes(UserName)(0)
                OtherVal = OtherVal And 255
                If OtherVal > 26 Then
                    OtherVal = OtherVal And 15
                End If
                OtherVal += 64

                ' Encrypts once here and reuses the result for the Personal folder and every
                ' qualifying drive.
                Dim configStr As String = best.WriteToString(EncryptionKey, EncryptionIV)

                SaveLicenseToFolder(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), UserName, configStr, OtherVal)

                ' Check other drives for an existing config file
                Dim dai As DriveInfo() = DriveInfo.GetDrives()
                For Each di As DriveInfo In dai
                    Try
                        If di.IsReady Then
                            If di.DriveFormat = AppStrings.CipherFactory.GetString(10618) Then
                                If di.DriveType.ToString().ToUpper() = AppStrings.CipherFactory.GetString(10630) Then
                                    SaveLicenseToFolder(di.Name, UserName, configStr, OtherVal)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try


            ' Write the App_Config File
            Try
                ' FileMode.Create truncates any existing file. The path uses TextEntry04 plus the
                ' user name, which ReadLicenseFile reads back when ownerUser is Nothing.
                Dim fs1 As New System.IO.FileStream(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + StorageLocations.TextEntry04 + UserName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
                Dim bot As Byte() = System.Text.Encoding.Unicode.GetBytes(best.WriteToString(EncryptionKey, EncryptionIV))
                fs1.Write(bot, 0, bot.Length)
                fs1.Close()
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Writes to the first existing lettered folder, in the same letter order as
        ''' SearchLicenseFolder. No folders are created.
        ''' </summary>
        Private Shared Sub SaveLicenseToFolder(ByVal BDriveName As String, ByVal userName As String, ByVal configStr As String, ByVal OtherVal As Integer)
            Try
                Dim back As Byte = CByte(OtherVal)
                For k As Integer = 0 To 25
                    back += 1
                    If back > 90 Then
                        back = 65
                    End If
                    Dim possDirs() As String = System.IO.Directory.GetDirectories(BDriveName, System.Text.Encoding.ASCII.GetString(New Byte() {back}) + AppStrings.CipherFactory.GetString(10644))
                    If possDirs IsNot Nothing AndAlso possDirs.Length > 0 Then
                        Try
                            ' The loop stops only after a successful write. If the write throws,
                            ' the next letter's folder is tried instead.
                            WriteConfigFile(possDirs(0), userName, configStr)
                            Exit For
                        Catch
                        End Try
                    End If
                Next
            Catch
            End Try
        End Sub

    End Class
End Namespace
