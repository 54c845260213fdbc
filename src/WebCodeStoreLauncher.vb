' Keeps a per-user settings file for a store launcher, logs in to the store over HTTP, and
' supplies hashing, browser-launch and OS-detection helpers. InitSettingsFile must run before
' SaveSettingsData, because only it creates the folder under the roaming application-data path;
' GetSettingsData then reads the file back over empty defaults. The password is kept encrypted
' with the Windows data protection API for the current user and decrypted on read.
' GetSystemSerialKey derives a machine and user fingerprint that GetLoginTokenFromStore posts with
' the credentials, returning either the whitespace-stripped reply or an error string. WRequest is
' a separate HTTP helper that changes process-wide TLS settings each time it runs.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions


Public Class WebCodeStoreLauncher

    '<!-- STORE OWNER CONFIGURATION SECTION - COPY THIS SECTION for each web store you may own.   --!>

    '*********************************************************
    ' FOR THIS VERSION, THE STORE MUST ALREADY HAVE INSTALLED ON THE SERVER THE REQUIRED SCRIPTLET 
    ' FOR LAUNCHER WebCode FEATURES.
    '*********************************************************

    Public Const STORE_NAME As String = "RoadParts"            ' Store name.... set as anything you want 
    ''' <summary>
    ''' Settings file name, joined to GetSettingsFileFolder by InitSettingsFile, GetSettingsData and
    ''' SaveSettingsData alike.
    ''' </summary>
    Public Const SETTINGS_FILE As String = "settings.xml"   ' the name of the settings file in the settings folder on the PC of the client
    ''' <summary>
    ''' Sent to the store as the "v" form field through GetLauncherVersion.
    ''' </summary>
    Public Const LAUNCHER_VERSION As String = "v7"  '  do not touch this version id.

    ' <!-- STORE OWNER URLS SECTION -->

    Public Const URL_ESTOREHOME As String = "https://www.roadparts.example/roadparts/"
    ''' <summary>
    ''' Its character count, 63 here, is also hashed into the LauncherInit header, so editing this
    ''' text changes that header even when an alternate URL is in use.
    ''' </summary>
    Public Const URL_ESTORELOGIN As String = "https://www.roadparts.example/roadparts/login/LoginExternal.jsp"
    Public Const URL_ESTORETERMSCONDITIONS As String = "https://www.roadparts.example/roadparts/pages/?id=User-Agreement"

    '  URL OF THE UPDATE DATAFILE WITH NEWEST LAUNCHER VERSION SETTINGS
    Public Const URL_ESTORECONFIGINFODATAFILE As String = "https://roadparts-launcher.launchhost.example/launcherinfo.dat"
    '  LOCATION OF ALTERNATE LOGIN.JSP COMPATIBLE WITH THIS QUERY SET FROM BASE WebcodeStoreLauncher.RED
    '  THIS IS A DEV. FEATURE NOT FOR STORE USAGE.
    Public StoreLoginURL_Alternate As String = ""


    ''' <summary>
    ''' Concatenates user name, OS version text and machine name with no separators and returns
    ''' their 40-character SHA-1 hex, so the key changes if any of the three changes.
    ''' </summary>
    Public Function GetSystemSerialKey() As String
        Dim str As New StringBuilder

        str.Append(System.Environment.UserName)
        str.Append(System.Environment.OSVersion.ToString())
        str.Append(System.Environment.MachineName)

        Return GetSHA1Hash(str.ToString())

    End Function

    ''' <summary>
    ''' Creates the settings folder and an empty userdata document only when missing, leaving any
    ''' existing file untouched.
    ''' </summary>
    Public Sub InitSettingsFile()

        Dim settingsfolder As String = GetSettingsFileFolder()

        If Not Directory.Exists(settingsfolder) Then
            Directory.CreateDirectory(settingsfolder)
        End If

        Dim settingsfile As String = settingsfolder + "/" + SETTINGS_FILE

        If Not File.Exists(settingsfile) Then
            File.WriteAllText(settingsfile, "<userdata><username></username><password></password><agreed></agreed></userdata>")
        End If


    End Sub

    ''' <summary>
    ''' Every key starts present with an empty value and the serial is always filled in, so callers
    ''' can index the table without checking for missing keys.
    ''' </summary>
    Public Function GetSettingsData() As Hashtable

        Dim SettingsData As New Hashtable

        SettingsData.Add("username", "")
        SettingsData.Add("password", "")
        SettingsData.Add("agreed", "")

        SettingsData.Add("serial", GetSystemSerialKey())

        Dim settingsfile As String = GetSettingsFileFolder() + "/" + SETTINGS_FILE

        If File.Exists(settingsfile) Then

            ' Opening the file throws if it is not well-formed XML; nothing here catches that.
            Dim xmlDoc As XPathDocument = New XPathDocument(settingsfile)
            Dim navigator As XPathNavigator = xmlDoc.CreateNavigator()

            Dim iterator As XPathNodeIterator = navigator.Select("/userdata/username")
            If iterator.MoveNext Then
                Dim s As String = iterator.Current.Value
                If Not String.IsNullOrEmpty(s) Then
                    ' Hashtable.Add throws on an existing key, so the default entry is removed
                    ' before the read value is added.
                    SettingsData.Remove("username")
                    SettingsData.Add("username", s)
                End If
            End If

            iterator = navigator.Select("/userdata/password")
            If iterator.MoveNext Then
                Dim s As String = iterator.Current.Value
                If Not String.IsNullOrEmpty(s) Then
                    SettingsData.Remove("password")
                    ' Decrypts the stored value; a value that cannot be decrypted is returned as
                    ' stored, see UnprotectSettingValue.
                    SettingsData.Add("password", UnprotectSettingValue(s))
                End If
            End If

            iterator = navigator.Select("/userdata/agreed")
            If iterator.MoveNext Then
                Dim s As String = iterator.Current.Value
                If Not String.IsNullOrEmpty(s) Then
                    SettingsData.Remove("agreed")
                    SettingsData.Add("agreed", s)
                End If
            End If

        End If


        Return SettingsData

    End Function

    ''' <summary>
    ''' Rebuilds the whole file from the three values; the folder must already exist, otherwise the
    ''' write throws.
    ''' </summary>
    Public Sub SaveSettingsData(ByVal u As String, ByVal p As String, ByVal agreed As String)

        Dim strdata As String = "<userdata>"

        strdata = strdata & "<username>" & System.Security.SecurityElement.Escape(u) & "</username>"
        ' The password is encrypted and Base64-encoded first, then escaped like the other fields
        ' so that characters such as & or < keep the XML valid.
        strdata = strdata & "<password>" & System.Security.SecurityElement.Escape(ProtectSettingValue(p)) & "</password>"
        strdata = strdata & "<agreed>" & System.Security.SecurityElement.Escape(agreed) & "</agreed>"

        strdata = strdata & "</userdata>"

        Dim settingsfile As String = GetSettingsFileFolder() + "/" + SETTINGS_FILE


        ' Sobreescubre el archivo si existe
        File.Delete(settingsfile)

        ' File.Delete above does not fail when the file is absent, so this also covers the first
        ' save.
        File.WriteAllText(settingsfile, strdata)

    End Sub


    Private Function GetSettingsFileFolder() As String
        ' Roaming application-data folder plus a fixed subfolder, for example
        ' C:\Users\name\AppData\Roaming/StoreLauncher; Windows accepts the mixed separators.
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "/" + "StoreLauncher"
    End Function

    ''' <summary>
    ''' Empty or Nothing passes through unchanged, so an empty password is stored as an empty
    ''' element rather than as ciphertext.
    ''' </summary>
    Private Shared Function ProtectSettingValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        Dim data As Byte() = Encoding.UTF8.GetBytes(value)
        ' Only the same Windows user can decrypt this; another account or machine gets a
        ' CryptographicException on read.
        Return Convert.ToBase64String(ProtectedData.Protect(data, Nothing, DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Either failure returns the input unchanged, so plain text survives; for example "abcd" is
    ''' valid Base64, decodes to three bytes, fails to decrypt and comes back as "abcd".
    ''' </summary>
    Private Shared Function UnprotectSettingValue(ByVal value As String) As String
        Try
            Dim data As Byte() = ProtectedData.Unprotect(Convert.FromBase64String(value), Nothing, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(data)
        Catch ex As FormatException
            ' settings written by earlier versions hold the value as is
            Return value
        Catch ex As CryptographicException
            Return value
        End Try
    End Function

    Public Function GetLauncherVersion() As String

        Return LAUNCHER_VERSION

    End Function

    '  WRONLY USED BY DEV. THIS SUB INIT THE URL OF THE LOGIN JSP USED IN DEV. (not used with the store)
    Public Sub SetLoginURLForStoreAlternate(lurl As String)
        '  if a lurl is informed, we keep this value.
        If Not String.IsNullOrEmpty(lurl) Then
            ' Once set, every later login posts to this URL instead of URL_ESTORELOGIN.
            StoreLoginURL_Alternate = lurl
        End If

    End Sub

    Private Function GetLoginURLForStore()
        If Not String.IsNullOrEmpty(StoreLoginURL_Alternate) Then
            ' IN DEV- returns an alternate url it can be in DEV "user's PC" for development and tests purposes
            Return StoreLoginURL_Alternate
        Else
            ' USED ON PRODUCTION -  returns the one store URL id the login URL (DO NOT CHANGE)
            Return URL_ESTORELOGIN
        End If
    End Function

    ''' <summary>
    ''' Returns the whitespace-stripped response body, an empty string when the body is empty, or
    ''' text starting with "Communication error: ", so callers must tell a token from an error by
    ''' its content.
    ''' </summary>
    Public Function GetLoginTokenFromStore(ByVal loginusername As String, ByVal loginpassword As String,
                                           ByVal userserialkey As String) As String

        Dim response As String = ""

        Try

            Using cli = New WebClient()

                Dim paramlist = New Specialized.NameValueCollection

                paramlist.Add("do", "login")
                ' ASCII encoding turns every non-ASCII character of the user name into '?', while
                ' the password below is encoded as UTF-8 and keeps such characters.
                paramlist.Add("u", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(loginusername)))
                paramlist.Add("p", Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(loginpassword)))
                paramlist.Add("s", userserialkey)
                paramlist.Add("v", GetLauncherVersion())

                ' Always hashes the length of the production login URL, the text "63", even when
                ' posting to the alternate URL.
                cli.Headers.Add("LauncherInit", GetSHA1Hash(CStr(URL_ESTORELOGIN.Length)))

                ' UploadValues sends the collection as a form-encoded POST; an HTTP error status
                ' raises an exception, which lands in the Catch below.
                Dim responsebytes As Byte() = cli.UploadValues(GetLoginURLForStore(), "POST", paramlist)

                Dim responsestr As String = (New UTF8Encoding).GetString(responsebytes)

                If Not String.IsNullOrEmpty(responsestr) Then
                    'We remove white space in the string that has a webcodeserialkey to evade any noise in the transmission
                    response = RemoveWhitespace(responsestr)
                End If

            End Using

        Catch ex As Exception

            response = "Communication error: " + ex.Message

        End Try


        Return response

    End Function

    Public Shared Function RemoveWhitespace(ByVal fullString As String) As String
        ' Drops every character that Char.IsWhiteSpace reports, including spaces, tabs, carriage
        ' returns and line feeds, anywhere in the string.
        Return New String(fullString.Where(Function(x) Not Char.IsWhiteSpace(x)).ToArray())
    End Function

    Public Sub OpenLinkInBrowser(url As String)

        ' Before Windows 8 the URL is started directly, and any failure goes to the caller; from
        ' Windows 8 on, a failed start is retried with Internet Explorer.
        If (IsLowerThanWindows8()) Then
            System.Diagnostics.Process.Start(url)
        Else
            Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo(url)
            Try
                System.Diagnostics.Process.Start(psi)
            Catch ex As Exception
                System.Diagnostics.Process.Start("iexplore.exe", psi.FileName)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Decides by platform, then by major and minor version; a Win32NT version that matches no
    ''' case, such as 6.3 or 5.3, leaves the function without a Return and yields False.
    ''' </summary>
    Public Function IsLowerThanWindows8() As Boolean
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S  'Windows 3.1
                Return True
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0  '95
                        Return True
                    Case 10  '98
                        Return True
                    Case 90  'Millennium Edtion
                        Return True
                    Case Else
                        ' Every Win32Windows minor version counts as older than Windows 8.
                        Return True
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3  'Windows NT 3.51
                        Return True
                    Case 4  'Windows NT 4.0
                        Return True
                    Case 5  'Windows 2000, XP or Server 2003
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0  '2000
                                Return True
                            Case 1  'XP & XP x64
                                Return True
                            Case 2  '2003 or XP x64
                                Return True
                        End Select
                    Case 6  'Vista, Windows 7, Windows 8, Windows 8.1, Windows Server 2008, Windows Server 2008 R2, Windows Server 2012 & Windows Server 2012 R2
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0  'Vista
                                Return True
                            Case 1  'Windows 7
                                Return True
                            Case 2  'Windows 8 & onwards
                                Return False
                        End Select
                    Case Else
                        Return False
                End Select
            Case PlatformID.WinCE 'Windows CE, Windows Mobile,  Windows Phone 7, 7.5, 8 & 8.1
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' True when no character outside ASCII letters and digits appears; an empty string also
    ''' returns True.
    ''' </summary>
    Public Function IsAlphaNumeric(ByVal strToCheck As String) As Boolean
        Dim objAlphaNumericPattern As Regex =
             New Regex("[^a-zA-Z0-9]")
        Return Not objAlphaNumericPattern.IsMatch(strToCheck)
    End Function


    Public Function GetSHA1Hash(ByVal strToHash As String) As String
        Dim sha1Obj As New  _
           System.Security.Cryptography.SHA1CryptoServiceProvider
        ' Non-ASCII characters hash as '?', so two inputs differing only in such characters give
        ' the same hash.
        Dim bytesToHash() As Byte =
            System.Text.Encoding.ASCII.GetBytes(strToHash)
        bytesToHash = sha1Obj.ComputeHash(bytesToHash)
        Dim strResult As String = ""

        For Each b As Byte In bytesToHash
            ' Two lowercase hex digits per byte, so byte 10 becomes "0a" and the 20-byte digest
            ' gives 40 characters.
            strResult += b.ToString("x2")
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Returns the body only for status 200; any other success status gives an empty string, and
    ''' exceptions, including error statuses raised by GetResponse, give "Error: " plus the message.
    ''' </summary>
    Public Shared Function WRequest(ByVal URL As String, ByVal method As String, ByVal POSTdata As String) As String
        Dim responseData As String = ""
        Try
            ' Both settings are process-wide, so after the first call every later HTTPS request in
            ' the process uses TLS 1.2 and this validation callback.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf WReq_AcceptValidCertificates
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim hwrequest As HttpWebRequest = HttpWebRequest.Create(URL)
            hwrequest.Accept = "*/*"
            hwrequest.AllowAutoRedirect = True
            hwrequest.MaximumAutomaticRedirections = 4
            hwrequest.UserAgent = "taldelor/launcherv7"
            hwrequest.Timeout = 60000
            hwrequest.Method = method
            If hwrequest.Method = "POST" Then
                hwrequest.ContentType = "application/x-www-form-urlencoded"
                ' The body is sent as ASCII form data, so the caller must URL-encode POSTdata
                ' beforehand.
                Dim bytes As Byte() = New ASCIIEncoding().GetBytes(POSTdata)
                hwrequest.ContentLength = bytes.Length
                Dim newStream As Stream = hwrequest.GetRequestStream()
                newStream.Write(bytes, 0, bytes.Length)
                newStream.Close()
            End If
            Using hwresponse As HttpWebResponse = hwrequest.GetResponse()
                If hwresponse.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As StreamReader =
                      New StreamReader(hwresponse.GetResponseStream())
                    responseData = responseStream.ReadToEnd()
                End If
            End Using
        Catch e As Exception
            responseData = "Error: " + e.Message
        End Try
        Return responseData
    End Function

    Public Shared Function WReq_AcceptValidCertificates(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a certificate only when the chain, name and availability checks raised no
        ' errors.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

End Class
