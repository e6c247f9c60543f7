Imports System.Security.Cryptography
Imports System.Net
Imports System.IO
Imports System.Management
Imports Microsoft.Win32
Imports System.Xml
Imports System.Text
Imports System.Globalization

Public Module xlviking
    ''' <summary>
    ''' Salt shared by three uses: the PBKDF2 salt in Encrypt and Decrypt, the suffix appended to
    ''' each hardware string before hashing, and the suffix appended to the license when checking
    ''' the server's signed value. Changing it therefore invalidates stored expiry values, stored
    ''' hashes and server signatures together.
    ''' </summary>
    Private _s As String = "<SALT-VALUE>"
    ''' <summary>
    ''' Password fed to Rfc2898DeriveBytes in both Encrypt and Decrypt. Both must derive the same
    ''' key and IV, so it has to match whatever wrote the stored expiry.
    ''' </summary>
    Private _p As String = "<PASSWORD>"
    ''' <summary>
    ''' One MD5 instance is created for the module and reused by every GetMd5Hash call.
    ''' </summary>
    Private ReadOnly _md5 As MD5 = MD5.Create()
    ''' <summary>
    ''' Cached activation state: 0 means not yet decided, 1 means validated and -1 means invalid or
    ''' expired. Once it is nonzero, isActivated returns straight from it, so a session keeps its
    ''' verdict until activate sets it to 1.
    ''' </summary>
    Private _activated As Integer = 0
    ''' <summary>
    ''' Hashes of the BIOS, disk and baseboard strings as stored in the registry by a successful
    ''' activation. Init loads them and isActivated compares them with freshly computed hashes.
    ''' </summary>
    Private _h1 As String
    Private _h2 As String
    Private _h3 As String
    Private _u1 As String
    ''' <summary>
    ''' Expiry date as the encrypted Base64 string stored in the registry; it is only decrypted on
    ''' demand.
    ''' </summary>
    Private _expiry As String
    ''' <summary>
    ''' License string loaded from the registry or generated by activate; isActivated requires it to
    ''' be longer than 4 characters.
    ''' </summary>
    Private _lic As String

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the source and writes each of the 16 digest bytes as two uppercase
    ''' hex digits, giving a 32-character string; a byte of 10 becomes "0A". The server's signed
    ''' value is compared case-insensitively, but the stored hardware hashes use plain equality, so
    ''' they rely on this uppercase form.
    ''' </summary>
    Private Function xlviking_GetMd5Hash(source As String) As String
        Dim data As Byte() = _md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(source))

        Dim sBuilder As New System.Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Array.ForEach(data, Sub(x) sBuilder.Append(x.ToString("X2")))

        ' Return the hexadecimal string.
        Return sBuilder.ToString()

    End Function

    ''' <summary>
    ''' Decrypts the stored expiry, parses it with en-US rules (month before day) and reformats it
    ''' as year-month-day. Init must first have loaded a decryptable expiry. Decrypt returns an
    ''' empty string on any failure, and Date.Parse throws FormatException on an empty string.
    ''' </summary>
    Function xlviking_GetDisplayExpiry() As String
        Dim y As Date
        y = Date.Parse(xlviking_Decrypt(_expiry), (System.Globalization.CultureInfo.GetCultureInfo("en-US")))
        xlviking_GetDisplayExpiry = y.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Builds a fingerprint string from the BIOS. For each Win32_BIOS instance, every listed
    ''' property that is not null is appended after a single space, in list order, so the result
    ''' starts with a space and a missing property shifts the rest. A WMI failure is shown in a
    ''' message box, and whatever was gathered so far is returned, possibly an empty string.
    ''' </summary>
    Private Function xlviking_GetBiosID() As String
        Dim searcher = New ManagementObjectSearcher("Select * from Win32_BIOS")
        Dim wmi_HD As ManagementObject
        Dim sBIOS As String = ""
        Dim propList As New ArrayList
        propList.Add("Manufacturer")
        propList.Add("SMBIOSBIOSVersion")
        propList.Add("IdentificationCode")
        propList.Add("SerialNumber")
        propList.Add("ReleaseDate")
        propList.Add("Version")

        Try
            For Each wmi_HD In searcher.Get
                For Each objProp As Object In propList
                    ' VB evaluates this as (value Is Nothing) = False, so only properties that
                    ' hold a value are appended.
                    If wmi_HD.GetPropertyValue(CStr(objProp)) Is Nothing = False Then
                        sBIOS &= " " & wmi_HD.GetPropertyValue(CStr(objProp)).ToString
                    End If
                Next
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        xlviking_GetBiosID = sBIOS 'Final output

    End Function

    ''' <summary>
    ''' Same pattern as the BIOS fingerprint, over Win32_Processor instances and the processor
    ''' properties listed below.
    ''' </summary>
    Private Function xlviking_GetCPUID() As String
        Dim searcher = New ManagementObjectSearcher("Select * from Win32_Processor")
        Dim wmi_HD As ManagementBaseObject
        Dim sCPU As String = ""

        'Include additional items in the string
        Dim propList As New ArrayList
        propList.Add("UniqueId")
        propList.Add("ProcessorId")
        propList.Add("Name")
        propList.Add("Manufacturer")
        propList.Add("MaxClockSpeed")

        Try
            For Each wmi_HD In searcher.Get
                For Each objProp As Object In propList
                    If wmi_HD.GetPropertyValue(CStr(objProp)) Is Nothing = False Then
                        sCPU &= " " & wmi_HD.GetPropertyValue(CStr(objProp)).ToString
                    End If
                Next
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        xlviking_GetCPUID = sCPU 'Final output
    End Function


    ''' <summary>
    ''' Fingerprints the physical disk holding the Windows system folder. The drive of that folder
    ''' selects a Win32_LogicalDisk, and WMI associations lead from it to its partitions and then to
    ''' the physical drives. The listed properties of each drive are appended space-separated.
    ''' Errors go to a message box and the partial string is returned.
    ''' </summary>
    Private Function xlviking_GetDiskID() As String
        'Mod function to include physical device info and logical info
        Dim sDisk As String = ""
        Dim driveId As String

        driveId = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System)
        ' Keeps the drive letter and colon, so a system folder such as C:\Windows\system32 yields
        ' "C:", the form WMI uses for DeviceID.
        driveId = Left(driveId, 2)

        Dim driveName As ManagementObjectSearcher
        Dim item As ManagementObject
        Dim moDevice As ManagementObject
        Dim drive As ManagementObject
        driveName = New ManagementObjectSearcher("SELECT * FROM Win32_LogicalDisk WHERE DeviceID='" + driveId + "'")

        Dim propList As New ArrayList
        propList.Add("Model")
        propList.Add("Manufacturer")
        propList.Add("Name")
        propList.Add("SerialNumber")

        Try
            For Each item In driveName.Get()
                ' GetRelated walks the associations from the logical disk to its partitions, then
                ' from each partition to its physical drive. A logical disk over several
                ' partitions contributes each drive's properties once per partition.
                For Each moDevice In item.GetRelated("Win32_DiskPartition")
                    For Each drive In moDevice.GetRelated("Win32_DiskDrive")
                        For Each objProperty As Object In propList
                            If drive.GetPropertyValue(CStr(objProperty)) Is Nothing = False Then
                                sDisk &= " " & drive.GetPropertyValue(CStr(objProperty)).ToString
                            End If
                        Next

                    Next
                Next
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        xlviking_GetDiskID = sDisk 'Final output
    End Function

    ''' <summary>
    ''' Same pattern again, over Win32_BaseBoard, the motherboard record.
    ''' </summary>
    Private Function xlviking_GetMBoardID() As String
        Dim searcher = New ManagementObjectSearcher("Select * from Win32_BaseBoard")
        Dim wmi_HD As ManagementBaseObject
        Dim sBoard As String = ""
        Dim propList As New ArrayList
        propList.Add("Model")
        propList.Add("Manufacturer")
        propList.Add("Name")
        propList.Add("SerialNumber")

        Try
            For Each wmi_HD In searcher.Get
                For Each objProp As Object In propList
                    If wmi_HD.GetPropertyValue(CStr(objProp)) Is Nothing = False Then
                        sBoard &= " " & wmi_HD.GetPropertyValue(CStr(objProp)).ToString
                    End If
                Next
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        xlviking_GetMBoardID = sBoard 'Final output

    End Function

    ''' <summary>
    ''' Reverses Encrypt. Rfc2898DeriveBytes stretches the password with the salt; the first 16
    ''' derived bytes become the AES-128 key and the next 16 the IV. The Base64 input is then run
    ''' through a decrypting CryptoStream. Any failure, including bad Base64, a null input or a
    ''' padding error from the wrong key, returns an empty string, which isActivated treats as
    ''' "could not decrypt".
    ''' </summary>
    Private Function xlviking_Decrypt(s As String) As String
        ' Decrypt with key _p
        ' The salt must match the one used to encrypt

        Dim clearTextBytes As Byte()
        Dim cipherBytes As Byte()
        Dim AESEncryption As New RijndaelManaged
        ' Encoding.Default is the system ANSI code page on .NET Framework, so for a non-ASCII salt
        ' the salt bytes, and thus the key, follow that code page. Encrypt uses the same
        ' conversion.
        Dim SaltBytes As Byte() = Encoding.Default.GetBytes(_s)
        Dim derivedPassword As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(_p, SaltBytes)

        Dim KeyBytes As Byte() = derivedPassword.GetBytes(16)
        ' Successive GetBytes calls continue the same derived stream, so the key must be taken
        ' before the IV exactly as in Encrypt; otherwise the two would swap.
        Dim IVBytes As Byte() = derivedPassword.GetBytes(16)
        Dim aesEncryptor As ICryptoTransform = AESEncryption.CreateDecryptor(KeyBytes, IVBytes)
        Dim ms As New MemoryStream
        Dim cs As New CryptoStream(ms, aesEncryptor, CryptoStreamMode.Write)

        Try
            cipherBytes = Convert.FromBase64String(s)
            cs.Write(cipherBytes, 0, cipherBytes.Length)
            ' FlushFinalBlock processes the last block and strips the padding; a wrong key usually
            ' surfaces here as a CryptographicException and lands in the catch.
            cs.FlushFinalBlock()
            clearTextBytes = ms.ToArray()
            cs.Close()
            ms.Close()
            Return Encoding.Default.GetString(clearTextBytes)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Encrypts with the same derived key and IV as Decrypt and returns Base64. Because the IV is
    ''' derived rather than random, equal plaintexts always give equal ciphertexts. Input is padded
    ''' to whole 16-byte blocks, so a 10-byte string becomes one block and 24 Base64 characters.
    ''' Unlike Decrypt, errors here are not caught.
    ''' </summary>
    Function xlviking_Encrypt(s As String) As String
        ' Encrypt with key defined in _p
        ' The salt must match the one used to encrypt

        Dim clearTextBytes As Byte()
        Dim cipherBytes As Byte()
        Dim AESEncryption As New RijndaelManaged
        Dim SaltBytes As Byte() = Encoding.Default.GetBytes(_s)
        Dim derivedPassword As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(_p, SaltBytes)

        Dim KeyBytes As Byte() = derivedPassword.GetBytes(16)
        Dim IVBytes As Byte() = derivedPassword.GetBytes(16)
        Dim aesEncryptor As ICryptoTransform = AESEncryption.CreateEncryptor(KeyBytes, IVBytes)
        Dim ms As New MemoryStream
        Dim cs As New CryptoStream(ms, aesEncryptor, CryptoStreamMode.Write)

        clearTextBytes = Encoding.Default.GetBytes(s)
        cs.Write(clearTextBytes, 0, clearTextBytes.Length)
        cs.FlushFinalBlock()
        cipherBytes = ms.ToArray()
        cs.Close()
        ms.Close()
        Return Convert.ToBase64String(cipherBytes, 0, cipherBytes.Length)

    End Function

    ''' <summary>
    ''' Sends the three hardware hashes and the license to the activation server and checks its XML
    ''' answer. On success it stores the license, hashes and encrypted expiry in the registry and
    ''' launches a helper program. Returns 1 on success; -1 if hashing the hardware threw; -2 for
    ''' any later exception; -3 for a rejected result or bad signature; -4 when result is present
    ''' but expires or signed is missing; and 0 when the license length is outside 5 to 50 or the
    ''' response has no result element.
    ''' </summary>
    Private Function xlviking_httpActivate(license As String) As Integer
        ' make request instead of reading internet file
        Dim h1, h2, h3 As String
        h1 = Nothing
        h2 = Nothing
        h3 = Nothing

        Dim s As String
        Try
            ' And evaluates both sides, so a null license throws here and is reported as -1.
            ' Outside the length range the hashes stay Nothing and the request is skipped.
            If license.Length > 4 And license.Length <= 50 Then
                s = _s
                ' Each hash is MD5 over the hardware string with the salt appended, the same
                ' recipe isActivated uses when it recomputes and compares.
                h1 = xlviking_GetMd5Hash(xlviking_GetBiosID() & s)
                h2 = xlviking_GetMd5Hash(xlviking_GetDiskID() & s)
                h3 = xlviking_GetMd5Hash(xlviking_GetMBoardID() & s)
            End If
        Catch ex As Exception
            ' silent fail
            Return -1
        End Try

        Try
            If h1 IsNot Nothing And h2 IsNot Nothing And h3 IsNot Nothing Then

                ' Determine an appropriate security protocol needed for the request
                ' The activation site uses tls1.2, which does not exist in early versions of .NET;
                ' hence, fall back step by step to the protocols that are supported
                System.Net.ServicePointManager.Expect100Continue = False
                Try
                    ' Each assignment the runtime rejects with NotSupportedException falls through
                    ' to the next, smaller set of TLS versions, ending at Tls alone. This setting
                    ' is process-wide and affects every later request in the process.
                    System.Net.ServicePointManager.SecurityProtocol = CType(16320, SecurityProtocolType)
                Catch ex As NotSupportedException
                    Try
                        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                    Catch ex2 As NotSupportedException
                        Try
                            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11
                        Catch ex3 As NotSupportedException
                            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
                        End Try
                    End Try
                End Try

                ' generate a unique activation request id
                Dim r As String = If(Environment.GetEnvironmentVariable("ACTIVATION_URL"), "https://activation.example/activate_trial.php") & "?" & "c=" & System.Uri.EscapeDataString(Guid.NewGuid.ToString)
                Dim postData As String
                ' h1 to h3 are hex digits and need no escaping; only the license is
                ' percent-encoded, so a license of "a b&c" is sent as l=a%20b%26c.
                postData = "v=" & "<APP_KEY>" & "&" _
                    & "h1=" & h1 & "&" _
                    & "h2=" & h2 & "&" _
                    & "h3=" & h3 & "&" _
                    & "l=" & System.Uri.EscapeDataString(license)
                Dim request As HttpWebRequest = WebRequest.Create(r)
                request.Method = "POST"
                request.UserAgent = "XL-Viking 1.0"
                Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(postData)
                request.ContentType = "application/x-www-form-urlencoded"
                request.ContentLength = byteArray.Length
                ' The timeout covers getting the request stream and the response. Hitting it
                ' raises a WebException, which the outer catch turns into -2.
                request.Timeout = 5000  ' quicker so as not to bog down spreadsheet
                Dim dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()
                ' GetResponse also throws WebException for an error status code, which likewise
                ' ends in -2.
                Dim response As HttpWebResponse = request.GetResponse()       ' cloudflare / apache actually returns after activation is completed
                Dim content As String
                Dim reader As New StreamReader(response.GetResponseStream())
                content = reader.ReadToEnd()
                ' cloudflare / apache will reject the request if it's formatted badly
                Dim x As New XmlDocument
                ' With no resolver, the parser will not fetch external DTDs or entities named in
                ' the response.
                x.XmlResolver = Nothing
                x.LoadXml(content)
                Dim r1 As XmlNode
                Dim t, result, signed, license_tmp As String
                t = Nothing
                result = Nothing
                signed = Nothing
                license_tmp = Nothing
                ' Expects a root element named activation whose children are expires, result,
                ' signed and, optionally, license. Unknown children are ignored, and a repeated
                ' child keeps its last value. A different root makes Item(0) Nothing, so reading
                ' ChildNodes throws and the call returns -2.
                r1 = x.SelectNodes("activation").Item(0)
                For Each node As XmlNode In r1.ChildNodes
                    Select Case node.Name()
                        Case "expires"
                            t = node.InnerText
                        Case "result"
                            result = node.InnerText
                        Case "signed"
                            signed = node.InnerText
                        Case "license" 'optionally returned when valid but old license is provided
                            license_tmp = node.InnerText
                    End Select
                Next

                ' A missing result element leaves the function with 0; a result without both
                ' expires and signed gives -4.
                If result Is Nothing = False Then
                    If t IsNot Nothing And signed IsNot Nothing Then
                        ' result "1": newly activated
                        ' result "2": subsequent activation (e.g. user replaced OS hard-drive)
                        If (result = "1" Or result = "2") And signed.ToLower = xlviking_GetMd5Hash(license & _s).ToLower Then
                            ' write to registry
                            Dim _regKey As RegistryKey
                            ' Opening for write needs the key to exist and write access to HKLM.
                            ' If it returns Nothing, SetValue throws and the result is -2.
                            _regKey = Registry.LocalMachine.OpenSubKey("Software\xl-viking", True)
                            ' The expiry is stored encrypted, so isActivated and GetDisplayExpiry
                            ' can decrypt it with the same password and salt.
                            t = xlviking_Encrypt(t)
                            ' In a single-line If, both statements after the colon are
                            ' conditional, so the cached license changes only when the server sent
                            ' a replacement.
                            If license_tmp IsNot Nothing Then license = license_tmp : _lic = license
                            _regKey.SetValue("tlic", CStr(license))
                            _regKey.SetValue("th1", CStr(h1))
                            _regKey.SetValue("th2", CStr(h2))
                            _regKey.SetValue("th3", CStr(h3))
                            _regKey.SetValue("texpiry", CStr(t))
                            Dim _installpath As String = Nothing
                            ' A missing installpath value yields Nothing; the helper is then not
                            ' launched, but activation still succeeds.
                            _installpath = CStr(_regKey.GetValue("installpath"))

                            If _installpath IsNot Nothing Then
                                Dim argString As String
                                ' Arguments are positional: fixed key, license, the three hashes,
                                ' then the encrypted expiry. The license goes through QuoteArg
                                ' because it may hold spaces or quotes; the hashes and Base64 text
                                ' contain no spaces.
                                argString = "<APP_KEY> " & xlviking_QuoteArg(license) & " " & h1 & " " & h2 & " " & h3 & " " & t & """"
                                ' The registry values are already written at this point, so if
                                ' starting the helper throws, the function returns -2 while the
                                ' stored activation remains.
                                System.Diagnostics.Process.Start(_installpath & "\activateXLViking64.exe", argString)
                            End If
                            Return 1
                        Else
                            Return -3
                        End If
                    Else
                        Return -4
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -2
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Quotes one argument so that the standard Windows command-line parser gives it back
    ''' unchanged. Non-empty text with no whitespace or quote is returned as is; anything else is
    ''' wrapped in quotes. For example, my dir\ becomes "my dir\\", a "b becomes "a \"b", and an
    ''' empty string becomes "".
    ''' </summary>
    Private Function xlviking_QuoteArg(arg As String) As String
        ' quote a single command-line argument using the Windows argument parsing rules
        If arg.Length > 0 AndAlso arg.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, ControlChars.VerticalTab, ControlChars.Quote}) < 0 Then Return arg
        Dim sb As New StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each ch As Char In arg
            If ch = "\"c Then
                ' Backslashes are only counted here, because how many must be written depends on
                ' what follows them.
                backslashes += 1
            ElseIf ch = """"c Then
                ' Before a quote, each pending backslash is doubled and one more escapes the quote
                ' itself, so a\" becomes a\\\".
                sb.Append("\"c, backslashes * 2 + 1).Append(""""c)
                backslashes = 0
            Else
                ' Backslashes not followed by a quote are literal to the parser, so they are
                ' written once.
                sb.Append("\"c, backslashes).Append(ch)
                backslashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so the last one does not escape the closing quote.
        sb.Append("\"c, backslashes * 2).Append(""""c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Entry point for activation. It reads the license from the writable registry key, creating
    ''' and storing a new GUID license the first time, then delegates to httpActivate and caches
    ''' success. Its result is httpActivate's code; a missing registry key gives a message and 0.
    ''' </summary>
    Function xlviking_activate(license As String) As Integer

        Dim _regKey As RegistryKey
        _regKey = Registry.LocalMachine.OpenSubKey("Software\xl-viking", True)
        If _regKey IsNot Nothing Then
            Try
                _lic = CStr(_regKey.GetValue("tlic"))

                If _lic Is Nothing Then
                    ' A GUID string is 36 characters, inside the 5 to 50 range httpActivate
                    ' accepts.
                    _lic = Guid.NewGuid.ToString()
                    _regKey.SetValue("tlic", CStr(_lic))
                End If
                Dim r As Integer

                r = xlviking_httpActivate(_lic)

                If r = 1 Then
                    ' Only success is cached; every other code leaves the cache as it was.
                    _activated = 1
                End If

                Return r
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        Else
            MsgBox("The installation of XL-Viking has been corrupted.  Please re-install XL-Viking to repair this installation.")
            Return 0 'fail
        End If

        Return 1
    End Function

    ''' <summary>
    ''' Decides whether this machine holds a valid activation. It checks, in order: the cached
    ''' verdict, presence of all five values from init, a decryptable expiry, an expiry not yet
    ''' passed, and all three hardware hashes matching the current machine. Returns 1 when valid and
    ''' -1 when not. It returns -2 only on the call that first finds the expiry passed; after that
    ''' the cache gives -1. Callers treat any value of 0 or less as not activated.
    ''' </summary>
    Function xlviking_isActivated() As Integer
        Dim match As Integer
        Dim h1, h2, h3 As String
        match = 0

        If _activated = 1 Then
            Return 1 'return from cache
        ElseIf _activated = -1 Then
            Return -1 'return from cache
        End If

        Try
            ' If init has not loaded every value, -1 is returned without caching, so each later
            ' call repeats this test.
            If _lic IsNot Nothing And _expiry IsNot Nothing And _h1 IsNot Nothing And _h2 IsNot Nothing And _h3 IsNot Nothing Then
                Dim y As String
                y = xlviking_Decrypt(_expiry)
                If y = "" Then
                    Return -1 'could not decrypt
                Else
                    ' A parsed date with no time part means midnight, so validity ends at the
                    ' start of the expiry day in local time.
                    If Date.Parse(y, (CultureInfo.GetCultureInfo("en-US"))) < Date.Now Then
                        ' cache result for performance
                        _activated = -1
                        Return -2 'expired
                    End If
                End If
                ' A license of 4 characters or fewer falls through to -1 without caching.
                If _lic.Length > 4 Then
                    Dim s As String
                    s = _s
                    ' Recomputed exactly as httpActivate computed them, so any change in these WMI
                    ' strings changes the hash, even a property that was null becoming set.
                    h1 = xlviking_GetMd5Hash(xlviking_GetBiosID() & s)
                    h2 = xlviking_GetMd5Hash(xlviking_GetDiskID() & s)
                    h3 = xlviking_GetMd5Hash(xlviking_GetMBoardID() & s)


                    If h1 = _h1 Then match = match + 1
                    If h2 = _h2 Then match = match + 1
                    If h3 = _h3 Then match = match + 1

                    ' Three is the maximum, so all three must match; replacing any one of BIOS,
                    ' system disk or baseboard fails validation.
                    If match >= 3 Then
                        'cache result for performance
                        _activated = 1
                        Return 1 ' license validated
                    Else
                        ' cache result for performance
                        _activated = -1
                        Return -1 ' license validation failure
                    End If


                End If
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Return -1 'unknown state indicates not activated

    End Function
    ''' <summary>
    ''' Loads the stored license, encrypted expiry and three hashes into the module fields, which
    ''' isActivated depends on. If the key is absent, the fields keep their values and validation
    ''' returns -1. An exception while reading marks the cache as not activated. Registry key names
    ''' are case-insensitive, so this read-only open reaches the same key activate writes.
    ''' </summary>
    Sub xlviking_init()
        Dim _regKey As RegistryKey
        _regKey = Registry.LocalMachine.OpenSubKey("Software\XL-Viking")
        Try
            If _regKey IsNot Nothing Then
                _lic = CStr(_regKey.GetValue("tlic"))
                _expiry = CStr(_regKey.GetValue("texpiry"))
                _h1 = CStr(_regKey.GetValue("th1"))
                _h2 = CStr(_regKey.GetValue("th2"))
                _h3 = CStr(_regKey.GetValue("th3"))
            End If
        Catch ex As Exception
            _activated = -1
        End Try
    End Sub

    ''' <summary>
    ''' Ordered substitution table for slup; each entry is a pair of search text and replacement.
    ''' </summary>
    Private _upReplace As List(Of String())

    ''' <summary>
    ''' Checked by slup; while it is False, slup builds the table before using it.
    ''' </summary>
    Private _upReplaceInited As Boolean = False

    ''' <summary>
    ''' Fills the table. Order matters, because each replacement runs over the output of all earlier
    ''' ones. PI() becomes π first, and π is expanded to superscript digits only after the plain
    ''' digits were processed, so the inserted digits are not touched again. As a trace, -1.5
    ''' becomes -¹.⁵, then -¹·⁵, then ⁻¹·⁵.
    ''' </summary>
    Private Sub xlviking_slupInit()
        _upReplace = New List(Of String())
        ' the following substitutions allow for Unicode up/down superscripts to be used in Excel cells
        _upReplace.Add(New String() {"PI()", "π"})
        _upReplace.Add(New String() {"1", "¹"})
        _upReplace.Add(New String() {"2", "²"})
        _upReplace.Add(New String() {"3", "³"})
        _upReplace.Add(New String() {"4", "⁴"})
        _upReplace.Add(New String() {"5", "⁵"})
        _upReplace.Add(New String() {"6", "⁶"})
        _upReplace.Add(New String() {"7", "⁷"})
        _upReplace.Add(New String() {"8", "⁸"})
        _upReplace.Add(New String() {"9", "⁹"})
        _upReplace.Add(New String() {"0", "⁰"})
        _upReplace.Add(New String() {".", "·"})
        _upReplace.Add(New String() {"(", "⁽"})
        _upReplace.Add(New String() {"( ", "⁽"})
        _upReplace.Add(New String() {")", "⁾"})
        _upReplace.Add(New String() {"=", "⁼"})

        _upReplace.Add(New String() {"<", "  ᷾"})
        _upReplace.Add(New String() {">", "  ͐"})

        _upReplace.Add(New String() {":", "˸"}) '' hack for formula (xn:x1)

        ' These two characters stand for plus and minus inside exponents; sScientific writes them,
        ' and here they become the same superscripts as + and -.
        _upReplace.Add(New String() {"~", "⁺"}) '' hack for formula
        _upReplace.Add(New String() {"`", "⁻"}) '' hack for formula

        _upReplace.Add(New String() {"π", "³·¹⁴"})  '' this must come before p&i processing
        _upReplace.Add(New String() {"×", "ˣ"})
        _upReplace.Add(New String() {"+", "⁺"})
        _upReplace.Add(New String() {"-", "⁻"})
        _upReplace.Add(New String() {"/", "′"})
        _upReplace.Add(New String() {"a", "ᵃ"})
        _upReplace.Add(New String() {"b", "ᵇ"})
        _upReplace.Add(New String() {"c", "ᶜ"})
        _upReplace.Add(New String() {"d", "ᵈ"})
        _upReplace.Add(New String() {"e", "ᵉ"})
        _upReplace.Add(New String() {"f", "ᶠ"})
        _upReplace.Add(New String() {"g", "ᵍ"})
        _upReplace.Add(New String() {"h", "ʰ"})
        _upReplace.Add(New String() {"i", "ⁱ"})
        _upReplace.Add(New String() {"j", "ʲ"})
        _upReplace.Add(New String() {"k", "ᵏ"})
        _upReplace.Add(New String() {"l", "ˡ"})
        _upReplace.Add(New String() {"m", "ᵐ"})
        _upReplace.Add(New String() {"n", "ⁿ"})
        _upReplace.Add(New String() {"o", "ᵒ"})
        _upReplace.Add(New String() {"p", "ᵖ"})
        _upReplace.Add(New String() {"r", "ʳ"})
        _upReplace.Add(New String() {"s", "ˢ"})
        _upReplace.Add(New String() {"t", "ᵗ"})
        _upReplace.Add(New String() {"u", "ᶸ"})
        _upReplace.Add(New String() {"v", "ᵛ"})
        _upReplace.Add(New String() {"w", "ʷ"})
        _upReplace.Add(New String() {"x", "ˣ"})
        _upReplace.Add(New String() {"y", "ʸ"})
        _upReplace.Add(New String() {"z", "ᶻ"})
        _upReplace.Add(New String() {"QRT", "̛ᴼᴿᵀ"})
        _upReplace.Add(New String() {"A", "ᵃ"})
        _upReplace.Add(New String() {"B", "ᵇ"})
        _upReplace.Add(New String() {"C", "ᶜ"})
        _upReplace.Add(New String() {"D", "ᵈ"})
        _upReplace.Add(New String() {"E", "ᵉ"})
        _upReplace.Add(New String() {"F", "ᶠ"})
        _upReplace.Add(New String() {"G", "ᵍ"})
        _upReplace.Add(New String() {"H", "ʰ"})
        _upReplace.Add(New String() {"I", "ⁱ"})
        _upReplace.Add(New String() {"J", "ʲ"})
        _upReplace.Add(New String() {"K", "ᵏ"})
        _upReplace.Add(New String() {"L", "ˡ"})
        _upReplace.Add(New String() {"M", "ᵐ"})
        _upReplace.Add(New String() {"N", "ⁿ"})
        _upReplace.Add(New String() {"O", "ᵒ"})
        _upReplace.Add(New String() {"P", "ᵖ"})
        _upReplace.Add(New String() {"R", "ʳ"})
        _upReplace.Add(New String() {"S", "ˢ"})
        _upReplace.Add(New String() {"T", "ᵗ"})
        _upReplace.Add(New String() {"U", "ᶸ"})
        _upReplace.Add(New String() {"V", "ᵛ"})
        _upReplace.Add(New String() {"W", "ʷ"})
        _upReplace.Add(New String() {"X", "ˣ"})
        _upReplace.Add(New String() {"Y", "ʸ"})
        _upReplace.Add(New String() {"Z", "ᶻ"})
        _upReplace.Add(New String() {",", "·"})
        _upReplace.Add(New String() {"‚", "̛  "})
        ' sScientific places this marker between mantissa and exponent; here it becomes a
        ' superscript E.
        _upReplace.Add(New String() {"҈", "ᴱ"}) '' exponent handling marker 

    End Sub
    ''' <summary>
    ''' Returns a superscript form of the input by applying every table pair, in table order, with
    ''' StringBuilder.Replace, which replaces all occurrences.
    ''' </summary>
    Private Function xlviking_slup(sToUp As String) As String
        ''' finds superscripts using unicode but avoids problems with function and cell refs

        Dim stmp As New StringBuilder


        If Not _upReplaceInited Then xlviking_slupInit()


        stmp.Append(sToUp)

        For Each item In _upReplace
            stmp.Replace(item(0), item(1))
        Next

        Return stmp.ToString

    End Function
    ''' <summary>
    ''' Parses a cell formula into the pieces listed above. After the activation check it strips $
    ''' signs and outer = and spaces, and copies a sheet prefix onto the second half of a range. It
    ''' then hides delimiters inside quoted sheet or file names behind placeholders and counts
    ''' trailing closing brackets. Finally it splits on operators and commas, rejects an unbalanced
    ''' quote, and turns the pieces into full sheet-qualified references through getSheetRefs.
    ''' </summary>
    Function xlviking_getCellRefs(s As String, sAddress As String, sSheetName As String) As Object()
        ''' this function returns reference arrays for objExcel and other user functions
        ''' 
        ' details of array contents:
        ' (0) error type (set to error code using -1 for unknown)
        ' (1) level of brackets at end of input formular
        ' (2) cellrefs array - cell references or ranged references
        ' (3) refined input string (following above processing
        ' (4) cellrefarray with sheetname included

        ' this function does all the heavy analytic work and returns the details through 
        ' the reference arrays

        Dim results(4) As Object
        results(0) = 0
        results(1) = 0

        '' set up splitter array for processing
        Dim sDelim As String() = Split("+,-,&,^,(,),>,<,=,:", ",")  '' this is the array of delimeters
        ' Placeholders are paired by index with sDelim, so sChar(n) stands for sDelim(n) inside a
        ' quoted name; a comma uses \0\ separately. Both arrays must keep the same length and
        ' order.
        Dim sChar As String() = Split("\1\,\2\,\3\,\4\,\5\,\6\,\7\,\8\,\9\,\\00\\", ",")  '' the following array supports any , in file of sheet names (not ranges)
        ' ensure that the following matches with usage in main
        'used for range processing & updating
        Dim sDelimR As String() = Split("+,/,-,*,&,^,(,),>,<,=,:", ",")  '' this is the array of delimeters to be replaced

        ' When not activated, the caller gets code -2 with empty arrays instead of a parse.
        If xlviking_isActivated() <= 0 Then
            results(0) = -2 ' flag deactivated
            results(1) = 0  ' levels of brackets
            results(2) = New String() {} ' ref abilities array
            results(3) = "0" ' clean formula in cell name
            results(4) = New String() {} ' array to transform for XLViking (for chart series formulas modified with sheet name)
            Return results
        End If

        '' main logic
        ' remove art of formula from name reference
        s = s.Replace("$", "").Trim("="c, " "c)
        '' search to filter out any ":" bar \\:\\
        Dim stmp As String
        Dim sBuild As New StringBuilder

        ' A colon followed by a backslash, as in a drive path, is hidden so that only range colons
        ' split below. s is rebuilt, and the colon restored, only when a prefix was added.
        stmp = s.Replace(":\", "\\")
        Dim i As Integer
        Dim n As Integer
        Dim sTemp As String

        If stmp.IndexOf(":"c) >= 0 Then
            Dim sRef As New StringBuilder
            Dim bModif As Boolean = False

            Dim sArr() As String
            ' Copies a sheet prefix to the end of a range. SUM(Sheet2!A1:B2) splits into
            ' SUM(Sheet2!A1 and B2, and the name between the ( and the ! is Sheet2. Since B2 does
            ' not start with it, the result is SUM(Sheet2!A1:Sheet2!B2). The name is found only
            ' when a ( or a comma precedes it.
            sArr = Split(stmp, ":")
            If sArr.Length > 1 Then
                sRef.Append(sArr(0))
            End If

            For i = 0 To sArr.Length - 2
                stmp = sArr(i)
                n = stmp.LastIndexOf("!"c)

                If n >= 0 Then
                    Dim p As Integer = stmp.LastIndexOf("("c, n)
                    If p < 0 Then
                        p = stmp.LastIndexOf(","c, n)
                    End If

                    ' p < n - 1 requires at least one character between the opening bracket or
                    ' comma and the !.
                    If p >= 0 And p < n - 1 Then
                        p = p + 1
                        sTemp = stmp.Substring(p, n - p)

                        If i + 1 <= sArr.Length - 1 Then
                            stmp = sArr(i + 1)

                            If stmp.StartsWith(sTemp) Then
                                sRef.Append(":" & stmp)
                            Else
                                sRef.Append(":" & sTemp & "!" & stmp)
                                bModif = True
                            End If

                        End If


                    End If
                End If

            Next

            If bModif Then
                s = sRef.ToString
                s = s.Replace("\\", ":\")
            End If

        End If
        ' Holds the formula after prefix copying but before the placeholder encoding below.
        results(3) = s ' cleaned up cell formula receives a primitive parse to assist with formula updating for XLViking

        ' In each !-separated piece that holds a quote, doubled quotes become \\ and everything
        ' after the first quote has its delimiters swapped for placeholders. So 'a-b'!A1 becomes
        ' 'a\2\b'!A1, and the split below does not cut the name. Text before the quote keeps its
        ' real operators.
        If s.IndexOf("'") >= 0 Then
            Dim sArr() As String
            sArr = Split(s, "!") '' replace , with special character
            Dim sRef As New StringBuilder
            For Each item In sArr
                sTemp = item
                If sTemp.IndexOf("'") >= 0 Then
                    sTemp = sTemp.Replace("''", "\\")
                    stmp = sTemp.Substring(0, sTemp.IndexOf("'") + 1)
                    sRef.Length = 0 : sRef.Append(sTemp.Substring(sTemp.IndexOf("'") + 1))
                    sRef.Replace(",", "\0\")  '' the following array supports any , in file of sheet names (not ranges)
                    For n = 0 To sDelim.GetUpperBound(0)
                        sRef.Replace(sDelim(n), sChar(n))
                    Next n
                    sTemp = stmp & sRef.ToString
                End If
                sBuild.Append(sTemp).Append("!")
            Next
            ' Drops the ! appended after the final piece.
            sBuild.Remove(sBuild.Length - 1, 1)
            s = sBuild.ToString
        End If

        i = 0
        n = 0
        stmp = ""

        '  find number of closing brackets
        Do Until n < 0
            stmp = s.Substring(s.Length - (n + 1), 1)
            If n > 0 And (stmp = ")" Or stmp = " ") Then
                n = n + 1
            ElseIf n = 0 And stmp = ")" Then
                n = n + 1
            Else
                i = n
                n = -1
            End If
        Loop

        ' If the run stopped on an opening bracket or a space, one more is counted, so F() gives
        ' 2.
        If i > 0 And (stmp = "(" Or stmp = " ") Then i = i + 1
        results(1) = i

        sBuild.Length = 0
        ' Every comma and operator becomes the word splitter, including / and *, which the
        ' quoted-name placeholders do not cover.
        sBuild.Append(s).Replace(",", "splitter")

        For Each item In sDelimR
            sBuild.Replace(item, "splitter")
        Next

        s = sBuild.ToString

        ' Placeholders exist only where a sheet reference was encoded, so they are restored only
        ' when a ! is present; doubled quotes come back as ''.
        If s.IndexOf("!") >= 0 Then
            sBuild.Length = 0
            sBuild.Append(s)
            For n = 0 To sDelim.GetUpperBound(0) '' replace original delimiters
                sBuild.Replace(sChar(n), sDelim(n))
            Next n
            sBuild.Replace("\0\", ",")
            sBuild.Replace("\\", "''")
        End If

        s = sBuild.ToString


        ' SUM(Sheet2!A1:Sheet2!B2) yields the pieces SUM, Sheet2!A1, Sheet2!B2 and an empty tail,
        ' which is dropped below.
        Dim sA() As String = Split(s, "splitter")

        For Each item In sA
            ' enclosing quote imbalance check
            i = item.IndexOf("'")
            If i >= 0 Then
                If Not item.IndexOf("'", i + 1) >= 0 Then
                    MsgBox("XL Message: invalid character in file or sheet name")
                    results(0) = -1 ' formatting error
                    Return results
                End If
            End If
        Next

        Dim list As New List(Of String)

        For Each item In sA
            item = item.Trim
            If item.Length > 0 Then
                list.Add(item)
            End If
        Next
        results(2) = list.ToArray

        ''  get array refs cleaned, with sheetnames - version 2
        results(4) = xlviking_getSheetRefs(CType(results(2), String()), sAddress, sSheetName)

        Return results


    End Function
    ''' <summary>
    ''' Turns each reference into a full external form by prefixing the workbook taken from sAddress
    ''' and, when absent, the sheet name. For sAddress '[wb]Sheet1'!$A$1 the workbook part is [wb].
    ''' Numbers and references that already hold ] are kept as they are. Sheet2!A1 becomes
    ''' '[wb]Sheet2'!A1, and a bare B2 becomes '[wb]Sheet1'!B2 when sSheetName is Sheet1.
    ''' </summary>
    Private Function xlviking_getSheetRefs(arrS() As String, sAddress As String, sSheetName As String) As String()
        '' copy cellrefs to new array checks if number: if so, they are ignored; if no "!" addressing present, it is added in 
        '' now gives complete address A1 format
        Dim cellrefs As New List(Of String)

        '' ditch when ! exists original sheetname sits between "'" and "!" chars
        ' assume document & sheet are same
        ' so compute address & parse out sheetname
        Dim sAdd As String = sAddress.Split("]"c)(0)
        ' With no quote in the address, IndexOf gives -1, so the whole text before ] is kept.
        sAdd = sAdd.Substring(sAdd.IndexOf("'") + 1) & "]"
        ' Quotes inside a sheet name are doubled, as quoted names in formulas require.
        sSheetName = sSheetName.Replace("'", "''")
        For Each item In arrS
            If IsNumeric(item) Then
                cellrefs.Add(item)
            ElseIf item.IndexOf("]") >= 0 Then
                cellrefs.Add(item)
            ElseIf item.IndexOf("!") >= 0 Then
                ' Single quotes are removed while doubled ones are kept by parking them as \\; the
                ' closing quote is then put back before the !.
                item = item.Replace("''", "\\")
                item = item.Replace("'", "")
                item = item.Replace("\\", "''")
                item = item.Replace("!", "'!")
                '' testing to ensure that external sheets doc & sheet match 
                cellrefs.Add("'" & sAdd & item)
            Else
                ' need to add sheet name
                cellrefs.Add("'" & sAdd & sSheetName & "'!" & item)
            End If
        Next

        Return cellrefs.ToArray

    End Function

    ''' <summary>
    ''' Rewrites every exponent after a ^ as superscript text. The text before the first ^ is copied
    ''' unchanged. For each later piece, leading signs are skipped, the extent of the exponent is
    ''' found, that part goes through slup, and the rest is appended as is; the ^ itself is dropped.
    ''' So x^2+1 becomes x²+1 and x^-2 becomes x⁻². Returns "0" when not activated.
    ''' </summary>
    Function xlviking_sExponents(s As String) As String
        '' takes raw string and returns it with exponents written as superscripts

        Dim stmp As New StringBuilder
        Dim c As Char
        Dim sNew As String
        '' modification for ranges and function calls

        Dim srngDelim As String = "+,/,-,&,/,×"

        Dim rngDelim As New ArrayList
        rngDelim.AddRange(srngDelim.Split(","c))

        If xlviking_isActivated() <= 0 Then
            Return "0"
        End If


        If s.IndexOf("^") >= 0 Then  '' exponent processing
            Dim exparr() As String
            exparr = Split(s, "^")

            stmp.Append(exparr(0)) '' put the top of the formula on the build sheet
            '' handle + or - , / or & or ^ or  
            Dim i, j, k, l As Integer
            Dim s2 As String
            Dim bFC As Boolean = True
            Dim b As Boolean
            ' bFC marks the first piece, which is the base rather than an exponent.
            For Each item In exparr
                If bFC = False Then
                    s2 = item.Trim
                    i = 0
                    For Each c In s2
                        If c = "+" Or c = "-" Then
                            i = i + 1
                        Else
                            Exit For
                        End If
                    Next
                    b = False
                    Select Case s2.Substring(i, 1)
                        ' For a bracketed exponent the matching loop below takes everything up to
                        ' the matching ), so x^(a+b)*2 gives the exponent (a+b) followed by *2.
                        Case "(" ' bracketed (coded so as to encompass functions and simple range processing)
                            ' range and function processing
                            b = True '' !!! will also catch simple bracketed values (cell refs and especially numbers) as with range case, but will not catch ((x)+x)
                            j = i
                        Case Else ' not bracketed
                            ' A plain exponent ends at a range delimiter or ). If the loop runs to
                            ' the end, j equals the length and the whole piece is the exponent.
                            For j = i To s2.Length - 1
                                c = s2(j)
                                If rngDelim.IndexOf(c.ToString) >= 0 Or c = ")" Then Exit For
                                If c = "(" Then
                                    ' A ( inside the token means a function call, so j is moved
                                    ' back and the matching loop starts at the name; x^f(a)+1
                                    ' takes f(a) as the exponent.
                                    b = True : j = j - 1 : Exit For
                                End If
                            Next
                    End Select
                    If b Then
                        k = 0 : l = 0  '' count brackets
                        ' k and l count opening and closing brackets. The exponent ends after the
                        ' bracket that balances them, or before a delimiter met at depth zero, as
                        ' can happen after a function name with no bracket yet.
                        For i = j To s2.Length - 1
                            c = s2(i)
                            j = j + 1
                            If c = "(" Then k = k + 1
                            If c = ")" Then l = l + 1
                            If k > 0 And k - l = 0 Then
                                Exit For
                            End If
                            If k - l = 0 And rngDelim.IndexOf(c.ToString) >= 0 Then
                                j = j - 1 : Exit For
                            End If
                        Next

                    End If
                    sNew = s2.Substring(0, j)
                    sNew = sNew.Replace("q", "xlviking")
                    stmp.Append(xlviking_slup(sNew))
                    If j < s2.Length Then stmp.Append(s2.Substring(j))

                Else
                    bFC = False
                End If
            Next
            s = stmp.ToString
        End If

        Return s

    End Function

    Function xlviking_sXlvFormat(s As String) As String
        Return "XL-Viking Pro Version"
    End Function

    ''' <summary>
    ''' Rebuilds s with each reference replaced by its value. For each pair in order it finds
    ''' refs(q) at or after the current position, then appends the text before it with spaces
    ''' removed, followed by the trimmed value. With s = A1 + B2, refs A1 and B2 and values 3 and 4,
    ''' the result is 3+4. Refs must occur in s in array order. Only pairs up to the smallest upper
    ''' bound of the three arrays are used, and with empty arrays s is returned with spaces removed.
    ''' </summary>
    Function xlviking_sTransform(s As String, refs As Object(), values As Object(), sci As Object()) As String
        Dim ref As String
        Dim val As String
        Dim q As Integer
        Dim i As Integer
        Dim j As Integer

        Dim stmp As New StringBuilder

        Dim n As Integer = {refs.GetUpperBound(0), values.GetUpperBound(0), sci.GetUpperBound(0)}.Min

        q = 0
        j = 0

        Do While q <= n And j < s.Length 'incremental loop
            ref = refs(q).ToString
            val = values(q).ToString
            i = s.IndexOf(ref, j)
            stmp.Append(s.Substring(j, i - j).Replace(" ", "") & val.Trim)
            j = i + ref.Length
            q = q + 1
        Loop
        '' bugfix for cell reference amongst parameters
        If j < s.Length Then stmp.Append(s.Substring(j).Replace(" ", ""))

        Return stmp.ToString

    End Function

    ''' <summary>
    ''' Marks function calls by turning their brackets into [ and ], then spaces out operators and
    ''' restores placeholder characters. The bracket pass runs before any Replace, so indexes in s
    ''' and stmp still line up. In SUM(A1)+2 the M before ( is neither a digit nor a delimiter, so
    ''' that ( and its matching ) become brackets, giving SUM[A1] + 2. Returns "0" when not
    ''' activated.
    ''' </summary>
    Function xlviking_sXlnFormat(s As String) As String
        '' converts XL format to XLN format (wherein each function or range argument is encompassed by []; 
        '' exponents coded with ^; assumes real lightly edited xl formula passed to it 
        Dim c As Char
        Dim stmp As New StringBuilder
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer

        ' the following string serves as a valid delimeter when wrong char in tests
        Dim sd As String = "+./.(.[.-.=.<.>. .:.,.×.‚&"
        Dim Delim As ArrayList

        If xlviking_isActivated() <= 0 Then
            Return "0"
        End If

        Delim = New ArrayList
        Delim.AddRange(sd.Split("."c))

        stmp.Append(s)

        Try
            ' The character at position 0 is never tested, and the last position cannot be
            ' followed by a (.
            For i = 1 To s.Length - 2 Step 1  '' more robust ruleset to add required brackets
                If s.Substring(i + 1, 1) = "(" Then 'function 
                    c = s.Chars(i)
                    ' A digit or delimiter before ( means a plain grouping bracket, which is left
                    ' as it is.
                    If Not IsNumeric(c) And Delim.IndexOf(c.ToString) < 0 Then
                        stmp(i + 1) = "["c
                        k = 1 : l = 0
                        j = 2
                        ' k starts at 1 for the function's own bracket; when openings and closings
                        ' balance, that ) is the match, and j = -1 ends the loop.
                        Do While (j > 0 And i + j <= s.Length - 1)
                            c = s.Chars(i + j)
                            If c = "(" Then
                                k = k + 1
                            ElseIf c = ")" Then
                                l = l + 1
                            End If
                            If k - l = 0 Then
                                stmp(i + j) = "]"c
                                j = -1
                            Else
                                j = j + 1
                            End If
                        Loop
                    End If
                End If
            Next

            '' process clean output from initial stage above
            sd = "+,/,-"                '' now string out unwanted single range delimiters
            Delim.Clear()
            Delim.AddRange(sd.Split(","c))

            '' clean up of simple range errors
            stmp.Replace("&", "")
            ' When a drive path marker is present, + / - and × are left unpadded.
            If stmp.ToString.IndexOf(":\") < 0 Then
                For Each itm In Delim
                    stmp.Replace(itm, " " & itm & " ")
                Next
                stmp.Replace("×", " " & "×" & " ")
            End If
            stmp.Replace(">=", " " & ">=" & " ")
            stmp.Replace("<=", " " & "<=" & " ")

            ' Padding turns a leading unary minus inside a bracket into "( - ", which is joined
            ' back here.
            stmp.Replace("( - ", "(-")  '' clean up for unitary minus at start of formula

            '' code to replace exponent with ^ and \ (invisible)
            '' ensures that chaining of exponents will be protected against Excel processing
            stmp.Replace("\", "^")
            '' code to replace ~ and ` with + and - 
            '' ensures that chaining of exponents will be protected again Excel processing
            stmp.Replace("~", "+")
            stmp.Replace("`", "-")

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        s = stmp.ToString
        Return s

    End Function

    ''' <summary>
    ''' Formats a number for display with about three significant digits. Zero gives 0. Magnitudes
    ''' above 9999999.99 or at most 0.001 give (mantissa marker exponent) with a two-digit exponent.
    ''' Magnitudes of 100 and above are rounded to whole numbers, and the rest keep three
    ''' significant digits; these plain results are wrapped in brackets when negative. Text that
    ''' does not parse is returned unchanged, and "0" when not activated. Parsing and ToString use
    ''' the current culture.
    ''' </summary>
    Function xlviking_sScientific(sV As String) As String


        Dim eN As Integer
        Dim dN As Integer
        Dim dV As Double
        Dim sE As String
        If xlviking_isActivated() <= 0 Then
            Return "0"
        End If

        'javascript checked upstream
        If Double.TryParse(sV, dV) Then  'only parses for valid values

            If Math.Abs(dV) = 0D Then
                sV = "0"
            ElseIf Math.Abs(dV) > 9999999.99 Then
                ' For 12345678, Int(log10) is 7 and the mantissa 1.2345678 rounds to 2 decimals,
                ' 1.23. The result is (1.23҈~07), where ~ is the plus sign later turned into a
                ' superscript.
                eN = Int(Math.Log10(Math.Abs(dV)))
                dV = dV / 10.0 ^ eN
                dN = 3 - (Int(Math.Log10(Math.Abs(dV)) + 1))
                dV = Math.Round(dV, dN)
                sE = "҈~"
                If eN < 10 Then
                    sV = "(" & dV.ToString & sE & "0" & eN.ToString & ")"
                Else
                    sV = "(" & dV.ToString & sE & eN.ToString & ")"
                End If
            ElseIf Math.Abs(dV) <= 0.001 Then
                ' For 0.000123, log10 is about -3.91, so dN = 3 - Int(-2.91) = 6 and eN =
                ' Int(-3.91) = -4, because Int rounds down. The mantissa is 1.23 and the exponent
                ' becomes `04, giving (1.23҈`04).
                dN = 3 - (Int(Math.Log10(Math.Abs(dV)) + 1))
                dV = Math.Round(dV, dN)
                eN = Int(Math.Log10(Math.Abs(dV)))
                dV = dV / 10.0 ^ eN
                sE = "҈"
                sV = dV.ToString
                ' ` stands for minus and is later turned into a superscript or a plain minus.
                sV = sV.Replace("-", "`")
                Dim sa As String
                If eN > -9 Then
                    sa = eN.ToString.Replace("-", "`0")
                Else
                    sa = eN.ToString.Replace("-", "`")
                End If

                sV = "(" & sV & sE & sa & ")"
            ElseIf Math.Abs(dV) >= 100 Then
                ' 123.6 becomes 124 and -250.4 becomes (-250).
                dV = Math.Round(dV, 0)
                sV = dV.ToString
                If dV < 0 Then sV = "(" & sV & ")"
            Else
                ' For 3.14159, dN = 3 - Int(0.497 + 1) = 2, giving 3.14; 0.0456 gives dN = 4 and
                ' stays 0.0456.
                dN = 3 - (Int(Math.Log10(Math.Abs(dV)) + 1))
                dV = Math.Round(dV, dN)
                sV = dV.ToString
                If dV < 0 Then sV = "(" & sV & ")"
            End If


        End If


        Return sV
    End Function
End Module
