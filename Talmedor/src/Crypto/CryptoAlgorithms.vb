' Produces hex digests of files and a fingerprint of the current machine, using the .NET hash
' class chosen by a HashAlgorithms value. GetChecksum streams a file into the chosen hash and
' returns undelimited uppercase hex. GetHardwareId gathers processor, BIOS and baseboard
' properties from WMI through GetId, adds a MAC address from GetMac, hashes the combined text as
' UTF-8 and groups the digest with ToDelimitedHex. No state is kept between calls, so every call
' re-reads the hardware.
Imports System.IO
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography

Imports Talmedor.Crypto.Enums

Namespace Crypto
    Public Class CryptoAlgorithms
        Public Shared Function GetChecksum(ByVal filePath As String, ByVal algorithm As HashAlgorithms) As String
            ' A missing file yields an empty string instead of an exception, so callers comparing
            ' checksums must treat an empty result as "no file".
            If Not File.Exists(filePath) Then
                Return String.Empty
            End If

            Using stream = File.OpenRead(filePath)
                Dim hash As Byte() = Nothing

                Select Case algorithm
                    Case HashAlgorithms.Md5
                        hash = (New MD5CryptoServiceProvider).ComputeHash(stream)
                    Case HashAlgorithms.Sha1
                        hash = (New SHA1Managed).ComputeHash(stream)
                    Case HashAlgorithms.Sha256
                        hash = (New SHA256Managed).ComputeHash(stream)
                    Case HashAlgorithms.Sha384
                        hash = (New SHA384Managed).ComputeHash(stream)
                    Case HashAlgorithms.Sha512
                        hash = (New SHA512Managed).ComputeHash(stream)
                    Case HashAlgorithms.Ripemd160
                        hash = (New RIPEMD160Managed).ComputeHash(stream)
                End Select

                ' BitConverter emits uppercase byte pairs joined by dashes, so removing the dashes
                ' gives 32 characters for MD5's 16 bytes or 64 for SHA-256's 32.
                Return BitConverter.ToString(hash).Replace("-", String.Empty)
            End Using
        End Function

        Public Shared Function GetHardwareId(Optional ByVal algorithm As HashAlgorithms = HashAlgorithms.Sha256) As String
            ' Each info string concatenates the listed property values with no separators, so the
            ' order of these arrays is part of the ID. Reordering or adding names changes every
            ' machine's ID.
            Dim cpuInfo As String = GetId("Win32_Processor", {"UniqueId", "ProcessorId", "Name", "Manufacturer", "MaxClockSpeed", "NumberOfCores", "AddressWidth"})
            Dim biosInfo As String = GetId("Win32_BIOS", {"SMBIOSBIOSVersion", "IdentificationCode", "ReleaseDate", "Manufacturer", "Version", "BuildNumber", "Name", "SerialNumber"})
            Dim motherboardInfo As String = GetId("Win32_BaseBoard", {"Model", "Manufacturer", "Name", "SerialNumber", "Version"})
            Dim mac As String = GetMac()

            ' The labelled wording is hashed too, so editing this format string changes all IDs
            ' even on unchanged hardware.
            Dim totalStr = String.Format("cpu: {0} -- bios: {1} -- motherboard: {2} -- mac: {3}", cpuInfo, biosInfo, motherboardInfo, mac)
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(totalStr)
            Dim hash As Byte() = Nothing

            Select Case algorithm
                Case HashAlgorithms.Md5
                    hash = (New MD5CryptoServiceProvider).ComputeHash(bytes)
                Case HashAlgorithms.Sha1
                    hash = (New SHA1Managed).ComputeHash(bytes)
                Case HashAlgorithms.Sha256
                    hash = (New SHA256Managed).ComputeHash(bytes)
                Case HashAlgorithms.Sha384
                    hash = (New SHA384Managed).ComputeHash(bytes)
                Case HashAlgorithms.Sha512
                    hash = (New SHA512Managed).ComputeHash(bytes)
                Case HashAlgorithms.Ripemd160
                    hash = (New RIPEMD160Managed).ComputeHash(bytes)
            End Select

            ' With SHA-256 the 32-byte digest becomes 16 groups of four hex characters joined by
            ' dashes, e.g. "A1B2-C3D4-...".
            Return ToDelimitedHex(hash, "-", 2UI)
        End Function

        ''' <summary>
        ''' Reads only the first instance WMI returns, because of the Exit For at the end of the
        ''' loop body. Properties that throw are skipped silently, and null values add nothing.
        ''' </summary>
        Private Shared Function GetId(ByVal classStr As String, ByVal properties As String()) As String
            Dim result As String = String.Empty

            Using mc As ManagementClass = New ManagementClass(classStr)
                Using instances As ManagementObjectCollection = mc.GetInstances()
                    For Each instance As ManagementBaseObject In instances
                        Using instance
                            If instance Is Nothing Then
                                Exit For
                            End If

                            For Each prop In properties
                                Try
                                    Dim value = instance(prop)

                                    If value IsNot Nothing Then
                                        result += value.ToString()
                                    End If
                                Catch ex As Exception

                                End Try
                            Next

                            Exit For
                        End Using
                    Next
                End Using
            End Using

            Return result
        End Function

        Private Shared Function GetMac() As String
            Dim interfaces = NetworkInterface.GetAllNetworkInterfaces()
            For Each nic In interfaces
                ' The MAC comes from the first interface in enumeration order that is both up and
                ' Ethernet. If the active adapter changes, the ID changes with it, and the result
                ' is empty when no adapter qualifies.
                If nic.OperationalStatus = OperationalStatus.Up AndAlso nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                    Return nic.GetPhysicalAddress().ToString()
                End If
            Next

            Return String.Empty
        End Function

        Private Shared Function ToDelimitedHex(ByVal bytes As Byte(), ByVal delimiter As String, Optional ByVal delimitCount As UInteger = 2UI) As String
            ' Falls back to plain hex when the group size is zero, odd, larger than the array, or
            ' does not divide the length. For example, 20 bytes with 2 are grouped, while 20 bytes
            ' with 6 fall back.
            If delimitCount = 0UI OrElse (bytes.Length Mod delimitCount) <> 0 OrElse (delimitCount Mod 2) <> 0 OrElse delimitCount > bytes.Length Then
                Return BitConverter.ToString(bytes).Replace("-", String.Empty)
            End If

            Dim byteCnt As Integer = 0
            Dim output As String = String.Empty

            For Each b In bytes
                output += b.ToString("X2")

                byteCnt += 1
                If byteCnt = delimitCount Then
                    output += delimiter
                    byteCnt = 0
                End If
            Next

            ' Every full group appended a delimiter, including the last one, so dash characters
            ' are trimmed from both ends.
            output = output.Trim("-"c)

            Return output
        End Function
    End Class
End Namespace
