Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Namespace HardwareLicensing
    Partial Friend Class EmbeddedLicenseProvider
        Inherits LicenseProvider

        Partial Friend Class KeyCheckOptions
            ''' <summary>
            ''' Shared across all calls; it is loaded once, on the first call that finds it Nothing,
            ''' and every later call reuses it without reading the resource again.
            ''' </summary>
            Friend Shared CachedLicense As LicenseData2

            ''' <summary>
            ''' NoInlining keeps this check as its own method frame, so the JIT never folds it into
            ''' callers.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)> _
            Friend Shared Function IsValidLicense(ByVal e As Byte()) As Boolean
                Try
                    ' Errors while loading are swallowed here, so the input is still checked even
                    ' if CachedLicense was left Nothing or partly filled.
                    Try
                        If CachedLicense Is Nothing Then
                            With New BinaryReader(GetType(LicenseData2).Assembly.GetManifestResourceStream(AppStrings.CipherFactory.DecryptString(16882)))
                                .BaseStream.Position = 0
                                ' The whole resource is read in one call, since its length is
                                ' known from the stream.
                                Dim encryptedBytes As Byte() = .ReadBytes(CInt(.BaseStream.Length))
                                Dim key As Byte() = New Byte(31) {}
                                Dim iv As Byte() = New Byte(15) {}
                                Dim algorithm As SymmetricAlgorithm = AppStrings.CipherFactory.CreateCipher()
                                algorithm.Mode = CipherMode.CBC
                                Dim transform As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
                                Dim memoryStream As New MemoryStream
                                Dim cryptoStream As New CryptoStream(memoryStream, transform, CryptoStreamMode.Write)
                                cryptoStream.Write(encryptedBytes, 0, encryptedBytes.Length)
                                ' FlushFinalBlock decrypts the last block and strips its padding,
                                ' so it must run before ToArray or the tail of the key would be
                                ' missing.
                                cryptoStream.FlushFinalBlock()
                                Dim decryptedKey As Byte() = memoryStream.ToArray
                                memoryStream.Close()
                                cryptoStream.Close()
                                .Close()
                                ' Assigned before its parts are read, so a failure in a later
                                ' ReadBlock leaves this partly filled object cached for all later
                                ' calls.
                                CachedLicense = New LicenseData2(1024)
                                Dim pos As Integer = 0
                                With CachedLicense
                                    ' Every ReadBlock call gets the same pos, and the blocks are
                                    ' taken in this fixed order.
                                    .Modulus = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                    .Exponent = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                    ' The six private parts are read only when at least two bytes
                                    ' remain; with 300 bytes and pos at 299, only Modulus and
                                    ' Exponent are set.
                                    If pos < decryptedKey.Length - 1 Then
                                        .P = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                        .Q = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                        .DP = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                        .DQ = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                        .InverseQ = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                        .D = New LicenseBlob(ReadBlock(pos, decryptedKey))
                                    End If
                                End With
                            End With
                        End If
                    Catch
                    End Try
                    ' This is checked only after loading, so even a Nothing input fills the cache.
                    If e Is Nothing Then Return False
                    Dim mem As MemoryStream = New MemoryStream(e)
                    Dim reader As BinaryReader = New BinaryReader(mem)
                    mem.Position = 0
                    ' Input layout: a little-endian Int32 length, then that many key bytes, then
                    ' the license bytes; a 100-byte input with length 40 gives 40 and 56 bytes.
                    Dim keyLength As Integer = reader.ReadInt32
                    Dim keyBits As Byte() = reader.ReadBytes(keyLength)
                    ' keyBits.Length is used rather than keyLength, because ReadBytes returns
                    ' fewer bytes when the input is short.
                    Dim licenseBits As Byte() = reader.ReadBytes(CInt(mem.Length - 4 - keyBits.Length))
                    reader.Close()
                    If EmbeddedLicenseProvider.VerifySignature(CachedLicense, licenseBits, keyBits) Then Return True
                Catch
                    ' A negative length or any other read or verify error ends here as False.
                    Return False
                End Try
                Return False
            End Function
        End Class
    End Class
End Namespace
