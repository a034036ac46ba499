' Checks a server for a newer build of the running program, fetches and verifies an installer,
' zips the program folder as a backup, then starts the installer and ends the process.
' ThreadUpdate drives this flow: it probes the network, calls Http_Request for a
' semicolon-separated key=value reply, checks the program name and update flag, reuses or
' downloads the installer in the temp folder, and compares its MD5 with the server value.
' Http_Request sends GET, form POST or multipart requests over one shared cookie container, and
' registers ValidateRemoteCertificate as the process-wide certificate callback before each
' attempt. Callers share state through bUpdating and bManual: every return from ThreadUpdate
' clears bUpdating, and bManual only decides whether a "no update" message appears.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq
Imports System.Security.Authentication
Imports System.Text

Module modUpdate

    ''' <summary>
    ''' Sent as the p query parameter of the update query, so it must be set before ThreadUpdate
    ''' runs.
    ''' </summary>
    Public Program_id As Integer
    ''' <summary>
    ''' Passing True means disposing this client also disposes the handler it was built with.
    ''' </summary>
    Public ReadOnly GeneralClient As New Net.Http.HttpClient(New SocketsHttpHandler(), True)

    ''' <summary>
    ''' Both the update query path and the server-supplied download path are appended to this, so it
    ''' has to end with a slash.
    ''' </summary>
    Public Const CompanyUrl As String = "https://www.updates.example/"
    ''' <summary>
    ''' ValidateRemoteCertificate searches for this text anywhere in the certificate's issuer name.
    ''' </summary>
    Private Const trustedIssuer_zendedor As String = "Let's Encrypt"
    ''' <summary>
    ''' ValidateRemoteCertificate searches for this text anywhere in the certificate's subject.
    ''' </summary>
    Private Const trustedDomain_zendedor As String = "CN=updates.example"
    ''' <summary>
    ''' ThreadUpdate sets this to False on every path that returns; it never sets it to True itself.
    ''' </summary>
    Public bUpdating As Boolean = False
    ''' <summary>
    ''' Read only when the server says no update is needed, and cleared only on that path.
    ''' </summary>
    Public bManual As Boolean = False

    ''' <summary>
    ''' Held at module level, so every call to Http_Request resets and increments the same counter.
    ''' </summary>
    Private HttpLoopCounter As Integer
    ''' <summary>
    ''' Shared by every Http_Request call; cookies from 200 and 302 replies are added so later
    ''' requests send them back.
    ''' </summary>
    Private ReadOnly tempCookies As System.Net.CookieContainer = New CookieContainer()
    Private ReadOnly textEncoding As UTF8Encoding = New UTF8Encoding()
    ''' <summary>
    ''' Records the final URI of the last accepted response; nothing here reads it.
    ''' </summary>
    Private sResponseUrl As String = ""

#Region "Update"

    ''' <summary>
    ''' Ends in one of three ways: a silent return, a return after a message box, or termination of
    ''' the whole process right after the installer starts.
    ''' </summary>
    Public Sub ThreadUpdate()
        Dim cJson As String
        'Check internet
        If My.Computer.Network.IsAvailable = False Then
            bUpdating = False
            MessageBox.Show("CHK: No network available", "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' A ping that completes with a non-success status returns silently, while an exception
        ' from Send shows a message first.
        Try
            Dim ping = New System.Net.NetworkInformation.Ping
            Dim result = ping.Send("updates.example")
            If result.Status <> Net.NetworkInformation.IPStatus.Success Then
                ping.Dispose()
                bUpdating = False
                Exit Sub
            End If
            ping.Dispose()
            ping = Nothing

        Catch ex As Exception
            bUpdating = False
            MessageBox.Show("CHK::Ping problem: " & ex.Message, "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' Only spaces in the version are escaped; for example, id 7 and version "1.2 beta" give
        ' prg_update.php?p=7&RAW&v=1.2%20beta.
        cJson = Http_Request(CompanyUrl & "prg_update.php?p=" & Program_id & "&RAW&v=" & VersionX(True).Replace(" ", "%20"))
        ' Any "ERR" inside the reply counts as an error, which covers Http_Request's own "ERR: "
        ' answers; Substring(5) removes those five prefix characters before display.
        If cJson.IndexOf("ERR") > -1 Then
            Logging.DumpStringTofile(New Exception, cJson, "")
            bUpdating = False
            MessageBox.Show(cJson.Substring(5), "ZENDEDOR Updater: website error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Catches replies that are not errors but do not start with a brace, for example the bare
        ' message Http_Request returns after three timeouts.
        If Not cJson.IndexOf("{") = 0 Then
            Logging.DumpStringTofile(New Exception, cJson, "")
            bUpdating = False
            MessageBox.Show("No valid response, check logbook", "ZENDEDOR Updater: No JSON", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim program_name As String = ""
        Dim program_version As String = ""
        Dim program_date As String = ""
        Dim program_url As String = ""
        Dim program_downurl As String = ""
        Dim program_md5 As String = ""
        Dim program_beta As Boolean = False
        Dim update_needed As Boolean = False

        ' The brace is only a marker; the reply is split on semicolons, and each piece that
        ' contains a key yields the text after its first "=". For example
        ' "{program_name=TrayStreamer" yields "TrayStreamer". A key seen twice keeps its last
        ' value.
        Dim aMyargs() As String = cJson.Split(";"c)
        Try
            For i = 0 To aMyargs.Length - 1
                If aMyargs(i).IndexOf("program_name") > -1 Then program_name = aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1)
                If aMyargs(i).IndexOf("program_version") > -1 Then program_version = aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1)
                If aMyargs(i).IndexOf("program_date") > -1 Then program_date = aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1)
                If aMyargs(i).IndexOf("program_url") > -1 Then program_url = aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1)
                If aMyargs(i).IndexOf("program_downurl") > -1 Then program_downurl = aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1)
                If aMyargs(i).IndexOf("program_md5") > -1 Then program_md5 = aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1)
                ' CType accepts text such as "True" or "False"; text it cannot convert throws into
                ' the catch below, which stops the update.
                If aMyargs(i).IndexOf("program_beta") > -1 Then program_beta = CType(aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1), Boolean)
                If aMyargs(i).IndexOf("update_needed") > -1 Then update_needed = CType(aMyargs(i).Substring(aMyargs(i).IndexOf("=") + 1), Boolean)
            Next
            aMyargs = Nothing

        Catch ex As Exception
            'error reading arguments
            bUpdating = False
            MessageBox.Show("No valid arguments", "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        ' Compared case-insensitively with the application title; a reply without program_name
        ' leaves an empty name and stops here.
        If Not program_name.ToLower = My.Application.Info.Title.ToLower Then
            'wrong program
            MessageBox.Show("CHK: Program names aren't correct", "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            bUpdating = False
            Exit Sub
        End If

        If update_needed = False Then
            'no update needed
            If bManual = True Then
                MessageBox.Show("No update needed", "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            bUpdating = False
            bManual = False
            Exit Sub
        End If

        ' Cancel aborts; a beta build adds a warning line to the prompt.
        If MessageBox.Show("Updating to " & program_version & If(program_beta, Environment.NewLine & "!!!This is a beta version, it can be funky!!!", ""), "ZENDEDOR Updater", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Cancel Then
            bUpdating = False
            Exit Sub
        End If

        Try
            'get update
            Dim MD5Check = False

            ' The installer is cached in the temp folder as <Title>.exe and reused only if its
            ' hash equals the server value exactly, case-sensitive; a mismatching file is deleted
            ' so a fresh download replaces it.
            If IO.File.Exists(IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe")) Then
                'check hash
                Try
                    Using fs As New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
                        If GetMD5FileHash(fs) = program_md5 Then
                            'ok
                            MD5Check = True
                        Else
                            'do not continue
                            MD5Check = False
                            System.IO.File.Delete(IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe"))
                        End If
                    End Using
                Catch ex As Exception
                    ' Any failure while opening or hashing the cached file is treated as a
                    ' mismatch, which forces a download.
                    MD5Check = False
                End Try
            End If

            If MD5Check = False Then
                Try
                    ' Arguments are: no user name or password, a progress dialog shown, a
                    ' connection timeout of 100000 ms, and overwrite allowed. This download also
                    ' goes through the ServicePointManager settings and certificate callback
                    ' Http_Request set earlier.
                    My.Computer.Network.DownloadFile(CompanyUrl & program_downurl, IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe"), "", "", True, 100000, True)
                    ' Polls every 500 ms until the file appears on disk.
                    Do While Not IO.File.Exists(IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe"))
                        Threading.Thread.Sleep(500)
                    Loop
                Catch ex As Exception
                    MessageBox.Show("Error when getting the update:" & Environment.NewLine & ex.Message, "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    bUpdating = False
                    Exit Sub
                End Try

                ' A downloaded file that fails this check stays in the temp folder; the
                ' cached-file check above deletes it on the next run.
                Using fs As New IO.FileStream(IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
                    If GetMD5FileHash(fs) = program_md5 Then
                        'ok
                        MD5Check = True
                    Else
                        MessageBox.Show("UPD_MD5: hashing not the same", "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        MD5Check = False
                    End If
                End Using
            End If

            ' On a hash mismatch nothing more happens here, and control reaches the final reset of
            ' bUpdating.
            If MD5Check = False Then
                'do not continue
            Else
                ' The tray icon is hidden before the process ends; the catch falls back to
                ' searching the form's controls for a NotifyIcon.
                Try
                    'disable tray icon
                    FrmMain.NotifyIcon1.Visible = False
                Catch ex As Exception
                    For Each ctrl In FrmMain.Controls
                        If TypeOf ctrl Is NotifyIcon Then
                            ctrl.Visible = False
                            Exit For
                        End If
                    Next
                End Try

                'backup all files in zip next to filepath
                Try
                    ' Makes the backup by copying top-level files (GetFiles does not recurse) into
                    ' a _zip staging folder, zipping it, then removing it. An existing staging
                    ' folder is emptied first so stale files do not end up in the archive.
                    Dim OrigPath = IO.Path.Combine(Application.StartupPath, "_zip")
                    If Not IO.Directory.Exists(OrigPath) Then
                        IO.Directory.CreateDirectory(OrigPath)
                    Else
                        My.Computer.FileSystem.DeleteDirectory(OrigPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Application.DoEvents()
                        IO.Directory.CreateDirectory(OrigPath)
                    End If

                    For Each strfile In System.IO.Directory.GetFiles(Application.StartupPath)
                        ' The name is the text after the last backslash. The extension test
                        ' compares the text after the last dot, case-sensitive, so "a.ZIP" is
                        ' still copied, and a name with no dot is compared whole.
                        Dim strfilename As String = strfile.Substring(strfile.LastIndexOf("\") + 1)

                        If Not strfilename.Substring(strfilename.LastIndexOf(".") + 1) = "zip" Then
                            'if not zip
                            IO.File.Copy(strfile, IO.Path.Combine(OrigPath, strfilename))
                        End If
                    Next

                    ' The old archive is sent to the recycle bin first because CreateFromDirectory
                    ' throws when the target file already exists.
                    If System.IO.File.Exists(IO.Path.Combine(Application.StartupPath, "TrayStreamer_backup.zip")) Then
                        'delete backup first
                        My.Computer.FileSystem.DeleteFile(IO.Path.Combine(Application.StartupPath, "TrayStreamer_backup.zip"), FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    End If

                    'backup zip
                    Application.DoEvents()
                    ' False for includeBaseDirectory puts the files at the archive root instead of
                    ' under a _zip folder.
                    IO.Compression.ZipFile.CreateFromDirectory(OrigPath, IO.Path.Combine(Application.StartupPath, "TrayStreamer_backup.zip"), IO.Compression.CompressionLevel.Optimal, False)

                    If IO.Directory.Exists(OrigPath) Then
                        My.Computer.FileSystem.DeleteDirectory(OrigPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    End If

                Catch ex As Exception
                    ' A failed backup is only reported; the installer is still started below.
                    MessageBox.Show("ERR:" & ex.Message, "ZENDEDOR Updater:: zip backup", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End Try

                ' The log is closed before handing over, because the process ends right after the
                ' installer starts.
                Logging.Close()

                ' Dispose only releases this Process object and leaves the installer running; the
                ' End statement after the With block then stops this application at once.
                Dim p As New Process
                With p
                    .StartInfo.UseShellExecute = True
                    ' Asks the installer to run silently, close and restart applications, and
                    ' install into the current startup folder; the path is quoted so spaces
                    ' survive.
                    .StartInfo.Arguments = "/FORCECLOSEAPPLICATIONS /RESTARTAPPLICATIONS /SILENT /DIR=""" & Application.StartupPath & """ /SILENT"
                    .StartInfo.FileName = IO.Path.Combine(IO.Path.GetTempPath, My.Application.Info.Title & ".exe")
                    .Start()
                    .Dispose()

                End With
                End
            End If

        Catch ex As Exception
            ' Catches unexpected failures in the download, hash or hand-off stage; bUpdating is
            ' reset below.
            MessageBox.Show("ERR:" & ex.Message, "ZENDEDOR Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        bUpdating = False

    End Sub

#End Region

#Region "HTTP REQ"

    ''' <summary>
    ''' Returns the response body, or a message for a failure, most of them starting with "ERR:".
    ''' Parameters go into the query string for a plain call, into a form body when UseForm is set,
    ''' or into multipart fields next to a file when aFile is given. An attempt is repeated only
    ''' after an IOException or a timeout, up to three attempts in all, and the last failure message
    ''' is returned.
    ''' </summary>
    Public Function Http_Request(ByVal Uri As String, Optional Parameters As String = "", Optional ByVal UseForm As Boolean = False, Optional ByVal aFile As String = "") As String
        Dim ans As String = ""

        HttpLoopCounter = 1
        Try
            If UseForm = False Then
                If aFile.Length = 0 Then
                    'normal call
                    If Parameters.Length > 0 Then
                        ' For example "x.php?a=1" plus "b=2" gives "x.php?a=1&b=2", and "x.php"
                        ' plus "b=2" gives "x.php?b=2".
                        Uri += If(Uri.LastIndexOf("?") > 0, "&", "?") & Parameters
                    End If
                End If
            End If

            Do
                Try
                    ' These ServicePointManager settings apply to the whole process, so they also
                    ' govern other WebRequest and WebClient traffic, such as the installer
                    ' download. They are set again on every attempt and allow only TLS 1.2, with
                    ' revocation checking on.
                    ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
                    ServicePointManager.UseNagleAlgorithm = True
                    ServicePointManager.Expect100Continue = True
                    ServicePointManager.CheckCertificateRevocationList = True
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    If Environment.OSVersion.Platform = PlatformID.Win32NT Then ServicePointManager.ReusePort = True
                    ServicePointManager.DefaultConnectionLimit = 2

                    Dim httpRequest As HttpWebRequest = DirectCast(WebRequest.Create(Uri), HttpWebRequest)
                    With httpRequest
                        ' A 15000 ms timeout gives a 20000 ms connection lease and a 15000 ms idle
                        ' limit on the service point.
                        .Timeout = 15000
                        .ServicePoint.ConnectionLeaseTimeout = .Timeout + (1000 * 5)
                        .ServicePoint.MaxIdleTime = .Timeout
                        .CookieContainer = tempCookies
                        .Referer = ""
                        .UserAgent = "Mozilla/5.0 (Windows; U; " + Environment.OSVersion.ToString() + "; ru; rv:1.9.2.3)"
                        .Accept = "text/plain, text/html"
                        .ProtocolVersion = HttpVersion.Version11
                        ' Redirects are not followed, so a 302 comes back as-is and its body is
                        ' accepted as the answer below.
                        .AllowAutoRedirect = False
                        .KeepAlive = False

                        If String.IsNullOrEmpty(aFile) = True Then
                            'no file, normal call
                            .Method = "GET"

                            'If postData is set, use the setting on the method
                            If (UseForm) Then
                                If Parameters.Length > 0 Then
                                    ' Length and content type are set before GetRequestStream,
                                    ' because the headers go out before the body is written.
                                    .ContentLength = Parameters.Length
                                    .ContentType = "application/x-www-form-urlencoded"
                                    .Method = "POST"

                                    ' Write data
                                    Using postStreamWriter As New IO.StreamWriter(httpRequest.GetRequestStream())
                                        postStreamWriter.Write(Parameters)
                                    End Using
                                End If
                            End If
                        Else
                            'file
                            Dim boundary As String = "----------------------------" + DateTime.Now.Ticks.ToString("x")

                            ' The boundary is the current tick count in hex, so it differs from
                            ' one call to the next.
                            .ContentType = "multipart/form-data; boundary=" + boundary
                            .Method = "POST"
                            .Credentials = CredentialCache.DefaultCredentials

                            Using form As IO.Stream = New IO.MemoryStream()
                                ' This separator (newline, "--boundary", newline) is written
                                ' before the first part and again after each field.
                                Dim formData As Byte() = textEncoding.GetBytes(Environment.NewLine & "--" & boundary & Environment.NewLine)
                                form.Write(formData, 0, formData.Length)

                                Dim nvc As New Specialized.NameValueCollection()
                                Dim aNv() As String

                                ' Each "&" piece must contain "="; a piece without one throws and
                                ' comes back as an "ERR: " answer. Text after a second "=" is
                                ' dropped, and duplicate keys are joined with commas by the
                                ' NameValueCollection, so "a=1&a=2" sends a as "1,2".
                                aNv = Parameters.Split("&"c)

                                For i = 0 To aNv.Length - 1
                                    Dim aNv2 As String() = aNv(i).Split("="c)
                                    nvc.Add(aNv2(0), aNv2(1))
                                Next

                                Dim formItemTemplate As String = "Content-Disposition: form-data; name=""{0}""" & Environment.NewLine & Environment.NewLine & "{1}"
                                For Each key As String In nvc.Keys
                                    Dim formItem As String = String.Format(formItemTemplate, key, nvc(key))
                                    Dim formItemBytes As Byte() = textEncoding.GetBytes(formItem)
                                    form.Write(formItemBytes, 0, formItemBytes.Length)
                                    form.Write(formData, 0, formData.Length)
                                Next

                                ' A path that does not exist sends only the fields; an existing
                                ' file goes in the "upfile" part under its bare name.
                                If System.IO.File.Exists(aFile) = True Then
                                    'write file
                                    Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & Environment.NewLine & "Content-Type: application/octet-stream" & Environment.NewLine & Environment.NewLine
                                    Dim header As String = String.Format(headerTemplate, "upfile", aFile.Substring(aFile.LastIndexOf("\") + 1))
                                    Dim headerbytes As Byte() = textEncoding.GetBytes(header)

                                    form.Write(headerbytes, 0, headerbytes.Length)

                                    Using fileStream As New IO.FileStream(aFile, IO.FileMode.Open, IO.FileAccess.Read)
                                        ' VB array bounds are inclusive, so this buffer holds 1025
                                        ' bytes.
                                        Dim buffer As Byte() = New Byte(1024) {}
                                        Dim bytesRead As Long = fileStream.Read(buffer, 0, buffer.Length)

                                        Do While bytesRead <> 0
                                            form.Write(buffer, 0, CInt(bytesRead))
                                            bytesRead = fileStream.Read(buffer, 0, buffer.Length)
                                        Loop
                                    End Using
                                End If

                                ' The closing boundary ends with "--" to mark the end of the
                                ' multipart body.
                                formData = textEncoding.GetBytes(Environment.NewLine & "--" & boundary & "--" & Environment.NewLine)
                                form.Write(formData, 0, formData.Length)

                                ' Taken from the finished memory stream, so it counts the encoded
                                ' bytes exactly.
                                .ContentLength = form.Length

                                Using requestStream As IO.Stream = httpRequest.GetRequestStream()
                                    form.Position = 0
                                    ' The array has one spare byte because of the inclusive bound,
                                    ' but only form.Length bytes are read and written.
                                    Dim tempBuffer As Byte() = New Byte(CInt(form.Length)) {}
                                    form.Read(tempBuffer, 0, CInt(form.Length))
                                    requestStream.Write(tempBuffer, 0, CInt(form.Length))
                                End Using
                            End Using
                        End If
                    End With

                    'start call
                    Using response As HttpWebResponse = DirectCast(httpRequest.GetResponse(), HttpWebResponse)
                        Dim statuscode = response.StatusCode

                        ' Only 200 and 302 are accepted. GetResponse raises WebException for most
                        ' error statuses, so those usually reach the WebException catch instead.
                        If statuscode <> HttpStatusCode.OK AndAlso statuscode <> HttpStatusCode.Found Then
                            ans = "ERR: HTTP Error: " & response.StatusCode & Environment.NewLine & response.StatusDescription
                        Else
                            'Store cookies
                            tempCookies.Add(response.Cookies)

                            Using stream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream())
                                ans = stream.ReadToEnd()
                            End Using

                            'Get response uri to check if it's the same
                            sResponseUrl = response.ResponseUri.ToString()
                        End If
                    End Using

                    httpRequest = Nothing
                    Exit Do

                Catch ioEx As IO.IOException
                    ' No Exit Do here, so an IOException leads to another attempt while the
                    ' counter allows one.
                    ans = "ERR: IO ERROR" & Environment.NewLine & ioEx.Message
                Catch securityEx As System.Security.SecurityException
                    ans = "ERR: SECURITY ERROR" & Environment.NewLine & securityEx.Message
                    Exit Do
                Catch authEx As AuthenticationException
                    ans = "ERR: SSL ERROR" & Environment.NewLine & authEx.Message
                    Exit Do
                Catch webEx As System.Net.WebException
                    ' A timeout also leads to another attempt, and its message has no "ERR"
                    ' prefix.
                    If webEx.Status = System.Net.WebExceptionStatus.Timeout Then
                        ans = webEx.Message
                    ElseIf webEx.Status = Net.WebExceptionStatus.TrustFailure Then
                        ans = "ERR: SSL ERROR " & Environment.NewLine & webEx.Message
                        Exit Do
                    Else
                        ans = "ERR: " & webEx.Message
                        Exit Do
                    End If
                Catch Ex As Exception
                    ans = "ERR: " & Ex.Message
                    Exit Do
                End Try
                ' Counting from 1 with the check at the bottom allows at most three attempts.
                HttpLoopCounter += 1

            Loop While HttpLoopCounter <= 3
            Http_Request = ans

        Catch ex As Exception
            ' This outer catch returns the full exception text, stack trace included.
            Http_Request = "ERR: " & ex.ToString()
        End Try

    End Function

    ''' <summary>
    ''' Returns True only if the chain and policy checks pass and the subject and issuer contain the
    ''' configured texts; any failure rejects the connection.
    ''' </summary>
    Public Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
        ' Any chain status other than NoError rejects, even when the policy check alone would
        ' pass.
        For Each status As X509ChainStatus In chain.ChainStatus
            If status.Status <> X509ChainStatusFlags.NoError Then
                Return False
            End If
        Next

        If policyErrors <> SslPolicyErrors.None Then
            Return False
        End If

        Dim dtNow As DateTime = DateTime.Now

        If DateTime.Parse(certificate.GetEffectiveDateString()) > dtNow And DateTime.Parse(certificate.GetExpirationDateString()) < dtNow Then
            Return False
        End If

        ' Or means that if either text is missing, the certificate is rejected.
        If certificate.Subject.IndexOf(trustedDomain_zendedor) = -1 Or certificate.Issuer.IndexOf(trustedIssuer_zendedor) = -1 Then
            Return False
        End If

        Return True

    End Function

#End Region

End Module
