Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Module modCommon

    ''' <summary>
    ''' Besides serving as the message box caption, this value is the application name under which
    ''' GetSetting and SaveSetting store DebugLevel and lastUpdateCheck, so changing it makes
    ''' earlier stored settings invisible.
    ''' </summary>
    Public Const APPNAME = "selnemex Outlook AddIn"

    ''' <summary>
    ''' Reduces the current culture to one of DE, FR, EN or CN and falls back to EN for anything
    ''' else. For example, "de-AT" gives DE, "pt-BR" gives EN and an empty culture name also gives
    ''' EN.
    ''' </summary>
    Function GetOSLanguage() As String

        'CurrentCulture currently kept for functional compatibility until we know who required it.
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' Static, so it keeps its value across calls. Because the function never returns an empty
        ' string, every call after the first returns the cached code, even if the culture changes
        ' later.
        Static lastLanguage As String = ""

        Dim twoLetterCode As String, fourLetterCode As String

        If lastLanguage <> "" Then
            Return lastLanguage
        End If

        DoLog(LogLevels.DEBUG, "OS language code: [" & culture.Name & "]")
        twoLetterCode = UCase(Left(culture.Name, 2))
        ' Takes up to four characters after the "xx-" prefix. "zh-Hant-TW" yields "HANT", "zh-TW"
        ' yields "TW" and "zh-Hans-CN" yields "HANS", which falls to the CN branch.
        fourLetterCode = UCase(Mid(culture.Name, 4, 4))

        'Special treatment for chinese
        'Taiwan and Hong Kong (Hans or Hant)
        If twoLetterCode = "ZH" Then
            If fourLetterCode = "HANT" Or fourLetterCode = "CHT" Or fourLetterCode = "TW" Or fourLetterCode = "HK" Or fourLetterCode = "MO" Then
                twoLetterCode = "EN" ' Taken out per request
            Else
                twoLetterCode = "CN"
            End If
        End If

        If twoLetterCode <> "DE" And
           twoLetterCode <> "FR" And
           twoLetterCode <> "EN" And
           twoLetterCode <> "CN" Then
            twoLetterCode = "EN"
        End If

        DoLog(LogLevels.DEBUG, "Chosen language: '" & twoLetterCode & "'")

        lastLanguage = twoLetterCode
        Return twoLetterCode
    End Function

    ''' <summary>
    ''' Returns False if the context cannot be created or yields no login URL. Otherwise it opens
    ''' the invite page with the shell's default handler.
    ''' </summary>
    Function RunSelnemexInvite() As Boolean
        Dim loginUrl As String

        If Not SelnemexTkHelper.createSelnemexContext(True, True) Then
            'Error on login. Show a message to treat it the same
            ' as with the regular selnemex button...
            DoLog(LogLevels.ERR, "Failed to login. Stop invitation process...")
            Return False
        End If

        loginUrl = SelnemexTkHelper.tkContextGet(SelnemexTkHelper.ctx, ralteRel.SelnemexToolkit.rtkCtxOpt.RTK_LOGIN_URL, "")
        If loginUrl = "" Then
            Return False
        End If

        ' If the URL does not contain "overview.php?", Replace leaves it unchanged and the login
        ' URL itself is opened.
        loginUrl = loginUrl.Replace("overview.php?", "invite.php?")
        Process.Start(loginUrl)

        Return True
    End Function

    ''' <summary>
    ''' GetTempPath ends with a directory separator, so the plain concatenation forms a valid
    ''' subfolder path. GetLogfilePath builds the same folder.
    ''' </summary>
    Function GetTempDirectory() As String
        Dim strPath As String
        strPath = IO.Path.GetTempPath
        strPath = strPath & "selnemex\"
        If IO.Directory.Exists(strPath) = False Then
            IO.Directory.CreateDirectory(strPath)
        End If
        Return strPath
    End Function

    ''' <summary>
    ''' For each position there is an even chance of a letter or a digit, and each letter has an
    ''' even chance of being upper or lower case. A Length of zero or less returns an empty string.
    ''' </summary>
    Public Function GenerateCode(Length As Integer) As String
        Dim cnt As Integer
        Dim strCD As String
        Dim strStr As String
        strStr = ""
        Randomize()
        For cnt = 1 To Length
            If Rnd() > 0.5 Then
                ' Int(Rnd()*26) gives 0 to 25, so adding 65 maps onto the character codes for A to
                ' Z.
                strCD = Chr(CInt(Int(Rnd() * 26)) + 65)
                If Rnd() > 0.5 Then
                    strStr = strStr & strCD
                Else
                    strStr = strStr & LCase(strCD)
                End If
            Else
                ' CInt rounds Rnd()*9 to the range 0 to 9, where 0 and 9 each cover only half as
                ' wide a range as the other digits.
                strStr = strStr & CStr(CInt(Rnd() * 9))
            End If
        Next
        Return strStr
    End Function

    ''' <summary>
    ''' Dashes become dots, so "3.2.7-1" is compared as Version 3.2.7.1. Components compare
    ''' numerically, so "1.10.0" ranks above "1.9.0". The Version constructor throws on input with
    ''' fewer than two parts or non-numeric parts, and that exception propagates to the caller.
    ''' </summary>
    Function CompareVersions(ByVal version1 As String, ByVal version2 As String) As Integer 'Returns 1 if version1 > version2, 0 if equal, -1 if version1 < version2

        version1 = Replace(version1, "-", ".")
        version2 = Replace(version2, "-", ".")

        Dim v1 As New System.Version(version1)
        Dim v2 As New System.Version(version2)

        Return v1.CompareTo(v2)

    End Function

    Function PartOf(input As String, separator As Char, n As Integer) As String
        Dim parts = input.Split(separator)
        If n > 0 AndAlso n <= parts.Length Then Return parts(n - 1)
        Return ""
    End Function

    Function Say(ByVal Caption As String, Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK) As DialogResult
        Return MessageBox.Show(Caption, APPNAME, Buttons, MessageBoxIcon.Information)
    End Function

    Function SayWarn(ByVal Caption As String, Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK) As DialogResult
        DoLog(LogLevels.WARN, "WARNING MESSAGE: " & Caption)
        Return MessageBox.Show(Caption, APPNAME, Buttons, MessageBoxIcon.Exclamation)
    End Function

    ''' <summary>
    ''' Unlike Say and SayWarn, the caption here comes from LG instead of APPNAME.
    ''' </summary>
    Function SayError(ByVal Caption As String, Optional Buttons As MessageBoxButtons = MessageBoxButtons.OK) As DialogResult
        DoLog(LogLevels.ERR, "ERROR MESSAGE: " & Caption)
        Return MessageBox.Show(Caption, LG(8, "", "", "", "", "", ""), Buttons, MessageBoxIcon.Error)
    End Function

    ''' <summary>
    ''' Only computes the path and makes sure the folder exists; the log file itself is not created
    ''' here.
    ''' </summary>
    Function GetLogfilePath() As String
        Dim strFile As String
        strFile = IO.Path.GetTempPath
        strFile = strFile & "selnemex\"
        If IO.Directory.Exists(strFile) = False Then
            IO.Directory.CreateDirectory(strFile)
        End If
        strFile = strFile & "ralteRel.log"
        Return strFile
    End Function

    Sub SwitchDebug()
        Dim lResponse As Integer
        Dim lDebug As Integer

        ' The value is read from VB's per-user settings store. A missing value yields 0, and any
        ' non-zero level counts as on, so the next call turns it off.
        lDebug = Val(GetSetting(APPNAME, "Settings", "DebugLevel", Trim$(Str$(0))))
        If lDebug = 0 Then 'Debug aus
            lResponse = MessageBox.Show("Do you want to turn on verbose selnemex AddIn debugging now?", "Debugging", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If lResponse = vbYes Then
                SaveSetting(APPNAME, "Settings", "DebugLevel", Trim$(Str$(5)))
                Dim strLogfile As String
                strLogfile = GetLogfilePath()
                Say("selnemex AddIn debugging activated!" & vbCr & vbCr & "Logfile location: " & strLogfile)
            End If
        Else 'Debug an
            SaveSetting(APPNAME, "Settings", "DebugLevel", Trim$(Str$(0)))
            Say("selnemex AddIn debug-logging is turned off!")
        End If

    End Sub

    Function CleanMail(ByVal strOriginal As String) As String
        On Error GoTo L0

        Dim posA As Integer, posE As Integer
        Dim strMail As String
        strMail = Trim(strOriginal)

        'Extract eMail from Outlook style string (with brackets)
        posA = InStr(1, strOriginal, "[")
        If posA > 0 Then
            posE = InStr(posA, strOriginal, "]")
            If posE > 0 Then
                strMail = Trim(Mid(strOriginal, posA + 1, posE - posA - 1))
            End If
        End If

        'Translate eMail from Exchange style string (XML-Tags without exactly one @)
        posA = InStr(1, strOriginal, "<")
        If posA > 0 Then
            posE = InStr(posA, strOriginal, ">")
            If posE > 0 Then
                strMail = Trim(Mid(strOriginal, posA + 1, posE - posA - 1))
            End If
        End If

        'Strip if eMail is within round brackets
        posA = InStr(1, strOriginal, "(")
        If posA > 0 Then
            posE = InStr(posA, strOriginal, ")")
            If posE > 0 AndAlso InStr(Mid(strOriginal, posA + 1, posE - posA - 1), "@") > 0 Then
                strMail = Trim(Mid(strOriginal, posA + 1, posE - posA - 1))
            End If
        End If
        Return strMail
' Reached only through On Error. Retry re-runs the failing statement, while Cancel returns
' whatever strMail held at that point.
L0:
        Dim resp As DialogResult
        resp = SayError(Err.Description & vbCr & vbCr &
                                   "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod.Name & vbCr & vbCr &
                                   "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If resp = DialogResult.Retry Then
            Resume
        Else
            CleanMail = strMail
        End If
    End Function

    Public Function IsValidMailaddress(s As String) As Boolean
        If IsNothing(s) Then
            Return False
        Else
            s = Trim(LCase(s))
            Return System.Text.RegularExpressions.Regex.IsMatch(s, "\A[a-z0-9!#$%&'*+/=?^_`{|}~-]+(?:\.[a-z0-9!#$%&'*+/=?^_`{|}~-]+)*@(?:[a-z0-9](?:[a-z0-9-]*[a-z0-9])?\.)+[a-z0-9](?:[a-z0-9-]*[a-z0-9])?\z")
        End If
    End Function

    Function getCNEntry(LDAPString As String) As String 'extracts email address from AD Strings
        Dim LDAP() As String
        Dim i As Integer
        Dim cn As String

        getCNEntry = ""
        LDAP = Split(LDAPString, "/")
        For i = LBound(LDAP) To UBound(LDAP)
            If LCase(Left(LDAP(i), 3)) = "cn=" Then
                cn = Trim(Mid(LDAP(i), 4))

                'Extract eMail
                If InStr(1, cn, "@") > 0 Then
                    getCNEntry = cn
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Characters above code 127 become decimal entities, for example "é" becomes "&amp;#233;".
    ''' ASCII characters, including markup characters, pass through unchanged.
    ''' </summary>
    Function HTMLEntityEncode(sVal As String) As String
        Dim i As Integer
        Dim sChar As String, result As String, lastSegment As String
        result = ""
        lastSegment = ""

        For i = 1 To Len(sVal)
            sChar = Mid(sVal, i, 1)
            ' The index passed is zero-based (i - 1) while Mid is one-based. A lone surrogate
            ' fails this test and is encoded by the branch below as its own value.
            If Char.IsSurrogatePair(sVal, i - 1) Then
                ' A character beyond U+FFFF is one entity of its full code point.
                sChar = "&#" & Char.ConvertToUtf32(sVal, i - 1) & ";"
                ' Skips the low surrogate that ConvertToUtf32 has already consumed, so U+1F600 is
                ' written once as "&#128512;".
                i = i + 1
            ElseIf AscW(sChar) > 127 Then
                sChar = "&#" & AscW(sChar) & ";"
            End If
            lastSegment = lastSegment & sChar
            ' Output is the same as appending each character straight to result. The 50-character
            ' buffer only reduces how often the long result string is rebuilt.
            If Len(lastSegment) > 50 Then
                result = result & lastSegment
                lastSegment = ""
            End If
        Next

        result = result & lastSegment
        HTMLEntityEncode = result
    End Function

    Function FixImageLink(ByVal OriginalHTML As String) As String
        Dim posA As Integer
        Dim posAt As Integer
        Dim posQM As Integer

        posA = InStr(1, OriginalHTML, "src=""cid:", CompareMethod.Text)
        Do While posA > 0
            posAt = InStr(posA + 6, OriginalHTML, "@")
            posQM = InStr(posA + 6, OriginalHTML, Chr(34))
            ' Both positions are searched from the same start. The cut happens only when an "@"
            ' appears before the closing quote, so an "@" in a later attribute is left alone.
            If posAt > 0 And posAt < posQM And posQM > 0 Then
                OriginalHTML = Left(OriginalHTML, posAt - 1) & Mid(OriginalHTML, posQM)
            End If
            ' Searching from posA+5 starts past this occurrence's "s", so the same match is not
            ' found again. Also, the string may have shrunk.
            posA = InStr(posA + 5, OriginalHTML, "src=""cid:", CompareMethod.Text)
        Loop
        Return OriginalHTML
    End Function

    Function ConvertUTCtoSystem(ByVal OriginalDateTime As Date) As DateTime
        ' SpecifyKind replaces whatever Kind the input had, so a value already marked Local is
        ' still treated as UTC. ConvertSystemtoUTC mirrors this.
        Return DateTime.SpecifyKind(OriginalDateTime, DateTimeKind.Utc).ToLocalTime
    End Function

    Function ConvertSystemtoUTC(ByVal OriginalDateTime As Date) As DateTime
        Return DateTime.SpecifyKind(OriginalDateTime, DateTimeKind.Local).ToUniversalTime
    End Function

    Function base64_encode(ByVal sText As String) As String
        Dim textBytes As Byte()
        textBytes = System.Text.Encoding.UTF8.GetBytes(sText)
        Return System.Convert.ToBase64String(textBytes)
    End Function

    Function base64_decode(ByVal sText As String) As String
        Dim decbuff As Byte()
        ' Invalid Base64 input makes FromBase64String throw, and the exception is not caught here.
        decbuff = System.Convert.FromBase64String(sText)
        Return System.Text.Encoding.UTF8.GetString(decbuff)
    End Function

    ''' <summary>
    ''' Input is ASCII-encoded, so non-ASCII characters are replaced by "?" before hashing. The
    ''' result is 40 lowercase hex characters, and each byte is zero-padded, so 0x0A becomes "0a".
    ''' </summary>
    Function SHA1(ByVal strString As String) As String
        Dim c As New SHA1CryptoServiceProvider
        Dim bytHash() As Byte
        Dim bytValue() As Byte
        Dim strReturn As String = "", strTemp As String
        Dim iLoop As Integer

        bytValue = System.Text.Encoding.ASCII.GetBytes(strString)
        bytHash = c.ComputeHash(bytValue)

        For iLoop = 0 To bytHash.Length - 1
            strTemp = Conversion.Hex(bytHash(iLoop))
            If Len(strTemp) = 1 Then
                strTemp = "0" & strTemp
            End If
            strReturn &= strTemp
        Next

        Return LCase(strReturn)
    End Function

    Function IsHex(ByVal strInput As String) As Boolean
        'Returns True if String contents only hex chars. 
        'In VB 6 Len(null)=0 --> False, there is no need to check against Vbnullstring

        Dim i As Long
        IsHex = False     'default to not hex
        If Len(strInput) = 0 Then
        Else
            For i = 1 To Len(strInput)
                ' A single non-hex character exits early and leaves the default False. "1aF"
                ' returns True, "1g" returns False.
                If Not Mid(strInput, i, 1) Like "[0-9a-fA-F]" Then
                    Exit Function
                End If
            Next
            IsHex = True
        End If
    End Function

    Public Sub Sleep(ByVal Milliseconds As Integer)
        ' Blocks the calling thread, so a call on the UI thread freezes the host for that time.
        Threading.Thread.Sleep(Milliseconds)
    End Sub

    ''' <summary>
    ''' For each non-Nothing argument, releases the COM reference if it is a COM object and clears
    ''' the caller's variable through ByRef. Non-COM objects only have the variable cleared.
    ''' </summary>
    Sub CleanupObject(ByRef o As Object, Optional ByRef p As Object = Nothing, Optional ByRef q As Object = Nothing)
        Dim strType As String
        Dim lRetVal As Integer

        If Not IsNothing(o) Then
            strType = o.ToString
            If System.Runtime.InteropServices.Marshal.IsComObject(o) Then lRetVal = System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
            o = Nothing
            If lRetVal > 1 Then
            End If
        End If
        If Not IsNothing(p) Then
            strType = p.ToString
            If System.Runtime.InteropServices.Marshal.IsComObject(p) Then lRetVal = System.Runtime.InteropServices.Marshal.ReleaseComObject(p)
            p = Nothing
            If lRetVal > 1 Then
            End If
        End If
        If Not IsNothing(q) Then
            strType = q.ToString
            If System.Runtime.InteropServices.Marshal.IsComObject(q) Then lRetVal = System.Runtime.InteropServices.Marshal.ReleaseComObject(q)
            q = Nothing
            If lRetVal > 1 Then
            End If
        End If
    End Sub

    Function getMyVersion() As String 'Build Version Info from Assembly
        Dim strVersion As String
        strVersion = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & "-" & My.Application.Info.Version.Build
        Return strVersion
    End Function

    Function readRegistrySetting(Key As String, Optional ByVal someDefault As String = "") As String
        Dim regPath As String = String.Concat("HKEY_LOCAL_MACHINE\SOFTWARE\selnemex\Settings")
        ' Registry.GetValue returns someDefault when the value name is missing but Nothing when
        ' the key itself is absent, so callers can receive Nothing.
        Dim val As String = Microsoft.Win32.Registry.GetValue(regPath, Key, someDefault)

        Return val
    End Function

    ''' <summary>
    ''' Compares the two lists as sets: Except ignores order and duplicates, so "a,a,b" matches
    ''' "b,a". Comparison is case-sensitive and does not trim, so "a, b" does not match "a,b".
    ''' </summary>
    Function recipientsTheSame(ByVal List1 As String, ByVal List2 As String) As Boolean
        'e.g. "a@a.com,b@b.com" "b@b.com,a@a.com" are same

        Dim Items1() As String
        Dim Items2() As String

        Dim rs As String
        Dim nr As String

        rs = "Compare [" & List1 & "] with [" & List2 & "]"
        DoLog(LogLevels.DEBUG, rs)

        If List1 = List2 Then
            DoLog(LogLevels.DEBUG, "-> Fine (identical)")
            recipientsTheSame = True
            Exit Function
        End If

        Items1 = Split(List1, ",")
        Items2 = Split(List2, ",")

        ' rs holds entries only in List1, and nr holds entries only in List2. The lists match only
        ' when both are empty.
        rs = String.Join(",", Items1.Except(Items2))
        nr = String.Join(",", Items2.Except(Items1))

        If rs <> "" Or nr <> "" Then
            DoLog(LogLevels.WARN, "The given mailadresses are not the same. Missing or switched: [" & rs & "-" & nr & "]")
            recipientsTheSame = False
        Else
            DoLog(LogLevels.DEBUG, "-> Fine (same content)")
            recipientsTheSame = True
        End If

    End Function

    Function NewAddInVersionAvailable() As String
        'Retrieves the last version number from the update JSON file
        'Sets result to the version number AND the URL, delimited by |, if higher is available
        'Sets result to "" if no higher is available or an error occured

        Dim jsonURL As String
        jsonURL = "https://pkgs.updates.example/update.json"

        Dim currentVersion As String
        Dim last_version As String

        currentVersion = getMyVersion()

        ' Selects which build entry of the feed applies to the current process.
        Dim bitness As String = "32"
        If System.Environment.Is64BitProcess Then
            bitness = "64"
        End If

        DoLog(LogLevels.DEBUG, "Start checking for available updates...")

        Try
            Using Client As New WebClient
                DoLog(LogLevels.DEBUG, "Do web request to [" & jsonURL & "]...")
                System.Net.ServicePointManager.Expect100Continue = True
                ' ServicePointManager settings are process-wide, so this also affects every later
                ' request made through it by any code in the host process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Ssl3
                Dim jsonStr = Client.DownloadString(jsonURL)
                DoLog(LogLevels.DEBUG, "Retrieved JSON: " & jsonStr)

                Dim jss As New JavaScriptSerializer
                Dim update_json = jss.Deserialize(Of Dictionary(Of String, Object))(jsonStr)
                ' The expected shape is OLClassicAddIn, then windows, then "32" or "64", then an
                ' array whose first element holds version and url. A missing key, an empty array
                ' or an unparsable version throws and ends in the Catch, giving "".
                Dim outlook_classic = CType(update_json("OLClassicAddIn"), Dictionary(Of String, Object))
                Dim windows = CType(outlook_classic("windows"), Dictionary(Of String, Object))
                ' JavaScriptSerializer returns arrays and objects as collections and dictionaries,
                ' so this chain resolves through late binding at runtime.
                Dim version = CStr(windows(bitness)(0)("version"))
                Dim url = CStr(windows(bitness)(0)("url"))
                DoLog(LogLevels.DEBUG, "Available version for " & bitness & " bit: " & version & " (url=" & url & ")")

                If CompareVersions(version, currentVersion) = 1 Then
                    DoLog(LogLevels.DEBUG, "Higher version available!")
                    last_version = version & "|" & url
                Else
                    DoLog(LogLevels.DEBUG, "No higher version available.")
                    last_version = ""
                End If
            End Using
        Catch ex As Exception
            DoLog(LogLevels.WARN, "Error requesting or parsing update.json [" & ex.Message & "]")
            last_version = ""
        End Try

        NewAddInVersionAvailable = last_version
    End Function

    Sub InstallUpdate(link As String)
        Dim downloadFileName As String
        ' The local file name is taken from the last path segment of the URL, so an existing file
        ' of that name in the temp folder is overwritten.
        downloadFileName = GetTempDirectory() & IO.Path.GetFileName(link)

        DoLog(LogLevels.DEBUG, "Downloading [" & link & "] to [" & downloadFileName & "]...")

        Try
            Dim Client As New WebClient
            Client.DownloadFile(link, downloadFileName)

            DoLog(LogLevels.DEBUG, "Checking signature of downloaded file...")
            Dim signer As X509Certificate2
            Dim subj As String

            ' Loading a signed executable this way reads its signer certificate. An unsigned file
            ' throws here and is handled by the Catch.
            signer = New X509Certificate2(downloadFileName)
            subj = signer.Subject
            DoLog(LogLevels.DEBUG, "File signature subject: [" & subj & "]")

            ' Verify checks the signer's certificate chain up to a trusted root.
            If (subj.Contains("CN=selnemex GmbH,") Or subj.Contains("CN=selnemex,")) AndAlso signer.Verify() Then
                DoLog(LogLevels.DEBUG, "Executing setup file [" & downloadFileName & "]")
                Process.Start(downloadFileName)
            Else
                DoLog(LogLevels.WARN, "Verifying signature failed (not selnemex signed)!")
                SayError(LG(84, "", "", "", "", "", ""))
            End If

        Catch ex As Exception
            DoLog(LogLevels.WARN, "InstallUpdate: Error downloading/checking/starting the file [" & downloadFileName & "]: " & ex.Message)
            SayError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub means callers cannot await this method. The delay defers the check by a minute
    ''' without blocking the thread that started it.
    ''' </summary>
    Public Async Sub CheckForUpdate()

        Await Task.Delay(60000)

        ' The default is eight days in the past, so the first run is always due. The date is
        ' stored and parsed as a short date string in the current culture.
        Dim sLastUpdateCheck = GetSetting(APPNAME, "Update", "lastUpdateCheck", DateTime.Now.AddDays(-8).ToShortDateString)
        Dim dtLastUpdateCheck As DateTime
        Dim dayDiff As Long
        Dim last_version As String

        dtLastUpdateCheck = DateTime.Parse(sLastUpdateCheck)
        ' Counts calendar-day boundaries, so a check late on one day and early the next gives 1.
        dayDiff = DateDiff(DateInterval.Day, dtLastUpdateCheck, DateTime.Now)

        If dayDiff < 7 Then
            DoLog(LogLevels.INFO, "Update check is not yet due (already did " & dayDiff & " days before)")
            Return
        End If

        DoLog(LogLevels.INFO, "Update check is due!")
        ' The timestamp is saved before the request, so a failed or declined check still waits
        ' another seven days.
        SaveSetting(APPNAME, "Update", "lastUpdateCheck", DateTime.Now.ToShortDateString)

        last_version = NewAddInVersionAvailable()
        If last_version <> "" Then

            Dim versionStr As String = PartOf(last_version, "|"c, 1)
            Dim urlStr As String = PartOf(last_version, "|"c, 2)
            Dim res As DialogResult
            ' The version string is passed to LG together with the "%v" token, and only a Yes
            ' answer leads to download and install.
            res = MessageBox.Show(LG(83, "%v", versionStr, "", "", "", ""), APPNAME, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If res = DialogResult.Yes Then
                InstallUpdate(urlStr)
            End If
        End If

    End Sub

End Module
