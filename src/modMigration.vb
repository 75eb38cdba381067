' Moves settings from an older client's ini file into a folder that holds one file per setting,
' and stores a machine-bound test ciphertext beside them. importOldSettings reads the old file,
' extracts three values with _GetConfigValue, writes each to its own file, then calls getKeyTest.
' getKeyTest builds a key through getMachineCode, which hashes either a registry value or the
' machine name plus the C: volume serial with SHA-256. It then encrypts a fixed phrase with
' AES_Encrypt, using that 64-digit hex hash as a 32-byte key. No state is kept between calls
' beyond the registry and the files written.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.RegularExpressions

Module modMigration
    ''' <summary>
    ''' The body stays empty because the runtime binds this declaration to the kernel32 export on
    ''' first call; SetLastError keeps the Win32 error code available after a failure.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Function GetVolumeInformation(ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As StringBuilder, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As UInteger, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As StringBuilder, ByVal nFileSystemNameSize As Integer) As Boolean
        'For more information: http://msdn.microsoft.com/library/windows/desktop/aa364993%28v=vs.85%29.aspx
    End Function

    ''' <summary>
    ''' A non-empty value from the licensing parameters, tried under three value names in order,
    ''' beats the licensing host name because its hash is assigned last; the volume-serial path runs
    ''' only when both are empty, and the result stays empty if that volume query fails.
    ''' </summary>
    Private Function getMachineCode() As [String]
        Dim ail_big As String = GetRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\Citrix\Licensing", "MFCM_LSHostName")
        Dim key_big As String = GetRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\Microsoft\MSLicensing\Parameters", "regifykey")

        If [String].IsNullOrEmpty(key_big) Then
            key_big = GetRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\Microsoft\MSLicensing\Parameters", "EnterpriseServerMulti")
        End If
        If [String].IsNullOrEmpty(key_big) Then
            key_big = GetRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\Microsoft\MSLicensing\Parameters", "DomainLicenseServerMulti")
        End If

        Dim machineCode As String = ""
        If [String].IsNullOrEmpty(ail_big) AndAlso [String].IsNullOrEmpty(key_big) Then
            Dim serialNumber As UInteger = 0
            If GetVolumeSerialNumber("C:\", serialNumber) Then
                Dim adjustedSerialNumber As UInteger = serialNumber And &HFFFFFFFFUI
                Dim final_code As String = ""


                Dim machineName As String = Environment.MachineName
                ' With the top bit set, eight F digits precede the serial, the same text a 32-bit
                ' negative value gives when sign-extended to 64-bit hex: name PC1 with serial
                ' &H8000ABCD yields PC1FFFFFFFF8000ABCD, while &H1234 yields PC11234, since {1:X}
                ' adds no leading zeros.
                If (adjustedSerialNumber And &H80000000UI) <> 0 Then
                    final_code = [String].Format("{0}FFFFFFFF{1:X}", machineName, adjustedSerialNumber)
                Else
                    final_code = [String].Format("{0}{1:X}", machineName, adjustedSerialNumber)
                End If

                machineCode = HashString(final_code, "SHA256")
            End If
        Else
            If Not [String].IsNullOrEmpty(ail_big) Then
                ' When both values exist, the later assignment replaces this hash, so only one of
                ' the two reaches the caller; the fixed suffix is appended before hashing.
                machineCode = HashString(ail_big + "SALT", "SHA256")
            End If
            If Not [String].IsNullOrEmpty(key_big) Then
                machineCode = HashString(key_big + "SALT", "SHA256")
            End If
        End If
        Return machineCode

    End Function

    ''' <summary>
    ''' Returns the Win32 success flag; the serial comes back through the ByRef argument, and the
    ''' two 256-character buffers only satisfy the call's signature.
    ''' </summary>
    Private Function GetVolumeSerialNumber(ByVal rootPath As String, ByRef serialNumber As UInteger) As Boolean
        'For more information: http://msdn.microsoft.com/library/windows/desktop/aa364993%28v=vs.85%29.aspx
        Dim volumeName As New StringBuilder(256)
        Dim fileSystemName As New StringBuilder(256)

        Dim maxComponentLength As Integer = 0
        Dim fileSystemFlags As Integer = 0

        Return GetVolumeInformation(rootPath, volumeName,
                                    volumeName.Capacity,
                                    serialNumber,
                                    maxComponentLength,
                                    fileSystemFlags,
                                    fileSystemName,
                                    fileSystemName.Capacity)

    End Function

    ''' <summary>
    ''' Opens the path under Registry.LocalMachine, which matches the hive every caller here passes;
    ''' a missing key or value gives String.Empty rather than Nothing, and Using closes the key even
    ''' on the early return.
    ''' </summary>
    Private Function GetRegistryValue(ByVal hive As Microsoft.Win32.RegistryHive, ByVal subKeyPath As String, ByVal valueName As String) As String

        Using subKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKeyPath)
            If subKey IsNot Nothing Then
                Dim value = subKey.GetValue(valueName)

                If value IsNot Nothing Then
                    Return value.ToString()
                End If
            End If
            Return [String].Empty
        End Using
    End Function

    ''' <summary>
    ''' The input is hashed as UTF-8; SHA256 yields 32 bytes, printed as 64 lowercase hex digits
    ''' without separators.
    ''' </summary>
    Private Function HashString(ByVal input As String, ByVal algorithm As String) As String

        Using hasher As HashAlgorithm = HashAlgorithm.Create(algorithm)
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hash As Byte() = hasher.ComputeHash(inputBytes)
            Return BitConverter.ToString(hash).Replace("-", "").ToLower()
        End Using
    End Function

    ''' <summary>
    ''' Turns each pair of hex digits, in either case, into one byte: "0aFF" gives {&amp;H0A,
    ''' &amp;HFF}; a pair that is not hex makes Convert.ToByte throw FormatException.
    ''' </summary>
    Public Function HexStringToByteArray(ByVal hex As String) As Byte()
        Dim arrLen As Integer = CInt(hex.Length / 2)

        Dim arr(arrLen - 1) As Byte


        For i As Integer = 0 To arrLen - 1
            arr(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next

        Return arr
    End Function


    Private Function AES_Encrypt(ByVal input As String, ByVal passHex As String) As String
        Dim encrypted As String = ""
        Dim RMCrypto As New RijndaelManaged()
        Dim strEncrypted = ""

        Try
            ' ECB with zero padding encrypts each 16-byte block independently: the 22-byte test
            ' phrase is padded to 32 bytes and yields 64 hex digits. A key that is not 16, 24 or
            ' 32 bytes makes the Key setter throw, and the Catch logs it and returns an empty
            ' string.
            RMCrypto.Mode = CipherMode.ECB
            RMCrypto.Key = HexStringToByteArray(passHex)
            RMCrypto.Padding = PaddingMode.Zeros

            Dim toEncrypt() As Byte
            Dim strTemp As String

            ' AES or Rijndael, will create a symmetric encryptor object
            Dim symmEncryption As ICryptoTransform = RMCrypto.CreateEncryptor()
            ' ASCII encoding turns any character outside 0 to 127 into '?' before encryption.
            Dim strData As Byte() = Encoding.ASCII.GetBytes(input)
            toEncrypt = symmEncryption.TransformFinalBlock(strData, 0, strData.Length)

            For i As Integer = 0 To toEncrypt.Length - 1
                strTemp = Hex(toEncrypt(i))
                ' Hex drops the leading zero, so a byte such as &H0A would print as "A"; padding
                ' keeps every byte at two digits and the output length at twice the ciphertext
                ' length.
                If Len(strTemp) = 1 Then strTemp = "0" & strTemp
                strEncrypted += strTemp
            Next

            encrypted = UCase(strEncrypted)
        Catch e As Exception
            DoLog(1, "Failed AES encrypt: " + e.ToString())
            encrypted = [String].Empty

        End Try

        Return encrypted
    End Function

    Private Function getKeyTest() As String
        Dim machinekey As String = getMachineCode()

        Dim testtext As String = "little mary had a lamb"
        ' With the same machine code, ECB and a fixed phrase, the result is identical on every run
        ' on one machine, and a different machine code gives a different text.
        Return AES_Encrypt(testtext, machinekey)
    End Function

    Public Function importOldSettings() As Boolean
        ' Returns False only when the old ini is absent; once it exists, any IO error below
        ' propagates as an exception instead of producing False.
        Dim iniPath As String = Environ("APPDATA") & "\selnemex\selnemex_client.ini"
        If Not File.Exists(iniPath) Then
            Return False
        End If

        Dim old_ini As String = File.ReadAllText(iniPath, System.Text.Encoding.UTF8)
        ' ReadAllText already drops a real UTF-8 byte order mark, so this branch runs only when
        ' the decoded text itself begins with these three characters; Mid is 1-based, so position
        ' 4 removes exactly them.
        If Left(old_ini, 3) = "ï»¿" Then
            DoLog(4, "Remove BOM from file " & iniPath)
            old_ini = Mid(old_ini, 4)
        End If


        DoLog(3, "Migrate settings from selnemex_client.ini to outlook settings")

        ' The trailing backslash makes this a folder named outlook_addin.ini, and each value below
        ' becomes a file in it; WriteAllText overwrites any earlier migration.
        Dim selnemexPath As String = Environ("APPDATA") & "\selnemex\outlook_addin.ini\"

        If Not Directory.Exists(selnemexPath) Then
            DoLog(3, "Create ini folder [" & selnemexPath & "]")
            Directory.CreateDirectory(selnemexPath)
        End If

        ' A key missing from the old file still writes its target file, with empty content,
        ' because the default passed is an empty string.
        File.WriteAllText(selnemexPath & "selnemexUser", _GetConfigValue(old_ini, "selnemexUsername", ""))
        File.WriteAllText(selnemexPath & "selnemexPass", _GetConfigValue(old_ini, "selnemexPassword", ""))
        File.WriteAllText(selnemexPath & "providerUrl", _GetConfigValue(old_ini, "selnemexServer", ""))

        Dim keyTest As [String] = getKeyTest()
        File.WriteAllText(selnemexPath & "keyTest", keyTest)

        DoLog(3, "Finished migration")
        Return True

    End Function

    ''' <summary>
    ''' Matches the key only at the start of a line, case-sensitive, and the first occurrence wins.
    ''' Trim removes the \r that $ leaves in CRLF files, so "selnemexServer = abc\r" gives "abc".
    ''' </summary>
    Private Function _GetConfigValue(configString As String, configKey As String, defaultValue As String) As String
        ' Regex.Escape makes every character of the key match literally, and since . never matches
        ' a newline the value ends at the line break; a key followed by other text, as in
        ' selnemexServerX=, does not match, and a present key with nothing after = returns an
        ' empty string, not defaultValue.
        Dim pattern As String = String.Format("^{0}\s*=(.*)$", System.Text.RegularExpressions.Regex.Escape(configKey))
        Dim regex As New Regex(pattern, RegexOptions.Multiline)
        Dim m As Match = regex.Match(configString)
        If m.Success Then
            Return m.Groups(1).Value.Trim()
        End If
        Return defaultValue
    End Function
End Module
