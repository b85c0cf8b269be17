Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Input

Partial Public Class App


    ' Public – RSA key to validate license
    Private Const PublicKeyPem As String =
        "-----BEGIN PUBLIC KEY-----" & vbLf &
        "MIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAzCRBBoh9NKO7/AiMzMZg" & vbCrLf &
        "        t54suzLbRuZkOAw63tgshHzZ6MHh/2ZlXfXPaAQw48qrtjqJXGvkoiLd/PZjxQxi" & vbCrLf &
        "        4BtS5ZDVdi/i0Qg3Vkvycd3DMtmZnW+lCkShfdupaqaHYhpDau8AbKVnhfk38pxc" & vbCrLf &
        "        fKLVXBWkLnCCgzKESPiOm9UzUvy/Xjd9J5ekdHOeVwOfQB/zNpYD40fxAI4cUiRE" & vbCrLf &
        "        JpuvJYmSFNxrFaARD588Ic8jKVSDnIfXUr+3g4WRi8/cdLsyBhzpHevA+qbsGc49" & vbCrLf &
        "        3OOVPbrvbtmjP5VsXhi4EIZsJLf1RiOuhm2ybTHYduWh9vudG7GY1U1/thJgZXjv" & vbCrLf &
        "        UQIDAQAB" & vbLf &
        "-----END PUBLIC KEY-----"

    ' Public – convenient if other parts of app ever want it
    Public Shared ReadOnly AppDataDir As String =
        System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "ObdaVel", "DVXtract")

    ''' <summary>
    ''' The licence always lives at this fixed path, and installing copies the picked file over it.
    ''' </summary>
    Public Shared ReadOnly LicensePath As String =
        System.IO.Path.Combine(AppDataDir, "license.txt")


    ' ---- Minimal payload for this app (keep in sync with your signer) ----
    Private Shared ReadOnly CachedJsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }

    ''' <summary>
    ''' Names match JSON keys case-insensitively through CachedJsonOptions. Renaming a property
    ''' stops already-signed licences from populating it.
    ''' </summary>
    Public Class LicensePayload
        Public Property Product As String              ' "DVXtract"
        Public Property LicenseUser As String          ' licensed person
        Public Property Organisation As String         ' company
        Public Property IssuedUtc As Date
        Public Property ExpiresUtc As Date
    End Class

    ' Store the currently validated license for the session
    Public Property CurrentLicense As LicensePayload

    ' ---------- Startup hook ----------
    Private Sub OnStartupOfApp(sender As Object, e As StartupEventArgs)
        ' Block app launch if no valid license
        Dim reason As String = Nothing
        ' On failure the user gets one file pick. The second check re-reads LicensePath, so its
        ' reason describes the file now installed.
        If Not EnsureLicenseValid(reason) Then
            Dim picked = ReplaceLicenseViaDialog()
            If Not EnsureLicenseValid(reason) Then
                MessageBox.Show("DVXtract is not licensed:" & Environment.NewLine &
                        If(String.IsNullOrWhiteSpace(reason), picked, reason),
                        "License", MessageBoxButton.OK, MessageBoxImage.Error)

                Shutdown()
                Return
            End If
        End If

    End Sub

    Public Function ReplaceLicenseViaDialog() As String
        ' 1) Ask user for the license file
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {
        .Title = "Select DVXtract License",
        .Filter = "License files (*.txt;*.lic)|*.txt;*.lic|All files (*.*)|*.*",
        .CheckFileExists = True
    }
        If dlg.ShowDialog() <> True Then
            Return "License selection cancelled."
        End If

        ' 2) Install the chosen file into the app’s license path (fixed location)
        Try
            IO.Directory.CreateDirectory(AppDataDir)
            ' The file is overwritten before validation, and validation then reads it back from
            ' LicensePath.
            IO.File.Copy(dlg.FileName, LicensePath, overwrite:=True)
        Catch ex As Exception
            Return "Failed to install license: " & ex.Message
        End Try

        ' 3) Validate using your existing method
        Dim reason As String = Nothing
        ' On success CurrentLicense is set, so the message below can read it directly.
        If EnsureLicenseValid(reason) Then
            Return $"License installed for {CurrentLicense.LicenseUser} - {CurrentLicense.Organisation}, expires {CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
        Else
            Return "Installed license is invalid: " & reason
        End If
    End Function

    ' ---------- Lightweight gate (no workflow enforcement) ----------
    Private Function EnsureLicenseValid(ByRef reason As String) As Boolean
        Try
            ' Cleared first so that every failure path leaves no licence from an earlier call.
            CurrentLicense = Nothing

            ' --- 1) Read license from %AppData% ---
            ' Expected file format (UTF-8):
            '   SIG: <base64(RSA/SHA256 signature over the JSON lines below)>
            ' <JSON payload lines here>
            If Not System.IO.File.Exists(LicensePath) Then
                reason = "No license installed."
                Return False
            End If

            Dim sigBase64 As String = Nothing
            Dim jsonText As String = Nothing

            ' reason is passed as err and is filled on every False return.
            If Not TryReadDetachedLicense(LicensePath, sigBase64, jsonText, reason) Then
                Return False
            End If

            ' --- 2) Verify signature + deserialize & sanity-check payload ---
            Dim payload As LicensePayload = Nothing
            If Not VerifyAndValidate(jsonText, sigBase64, payload, reason) Then
                Return False
            End If

            ' --- 3) Success: stash for rest of app (About dialog, watermark, etc.) ---
            CurrentLicense = payload
            Return True
        Catch ex As Exception
            reason = "License error: " & ex.Message
            Return False
        End Try
    End Function

    ' ===== Local helpers =====

    Private Function TryReadDetachedLicense(path As String, ByRef sigBase64 As String, ByRef jsonText As String, ByRef err As String) As Boolean
        ' Read all lines, take first as signature header, remainder as JSON
        Dim lines = System.IO.File.ReadAllLines(path, New System.Text.UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
        ' ReadAllLines still detects and drops a byte order mark. A file ending in a newline
        ' yields no trailing empty line.
        If lines.Length = 0 Then
            err = "License file is empty."
            Return False
        End If

        Dim first = lines(0).Trim()
        If Not first.StartsWith("SIG:", StringComparison.OrdinalIgnoreCase) Then
            err = "License file missing 'SIG:' header."
            Return False
        End If

        ' Drops the four-character "SIG:" prefix, which was matched case-insensitively.
        sigBase64 = first.Substring(4).Trim()
        ' Original line endings are lost. The signed bytes are these lines joined with
        ' Environment.NewLine (CRLF on Windows), untrimmed and with no final newline, so the
        ' signer must produce exactly that text.
        jsonText = String.Join(Environment.NewLine, lines.Skip(1))  ' assume payload in remaining lines

        If String.IsNullOrWhiteSpace(jsonText) Then
            err = "License payload is empty."
            Return False
        End If

        Return True
    End Function

    Private Function LoadPublicRsa() As RSA
        ' Accepts PEM with "BEGIN PUBLIC KEY" (SubjectPublicKeyInfo) or "BEGIN CERTIFICATE" (X.509)
        Dim pem = PublicKeyPem
        If pem.Contains("BEGIN PUBLIC KEY") Then
            ' Leading spaces on the wrapped key lines survive this, but FromBase64String ignores
            ' whitespace.
            Dim b64 = pem.Replace("-----BEGIN PUBLIC KEY-----", "").
                      Replace("-----END PUBLIC KEY-----", "").
                      Replace(vbCr, "").Replace(vbLf, "")
            Dim der = Convert.FromBase64String(b64)

            Dim rsaKey As RSA = RSA.Create()
            Dim bytesRead As Integer
            rsaKey.ImportSubjectPublicKeyInfo(der, bytesRead)   ' exact SPKI import
            Return rsaKey                                        ' public key only
        ElseIf pem.Contains("BEGIN CERTIFICATE") Then
            Dim b64 = pem.Replace("-----BEGIN CERTIFICATE-----", "").
                      Replace("-----END CERTIFICATE-----", "").
                      Replace(vbCr, "").Replace(vbLf, "")
            Dim certBytes = Convert.FromBase64String(b64)
            Dim cert = New X509Certificate2(certBytes)
            Dim rsaPub = cert.GetRSAPublicKey()
            If rsaPub Is Nothing Then Throw New CryptographicException("Certificate has no RSA public key.")
            Return rsaPub                                      ' only public part from certificate
        Else
            Throw New CryptographicException("Unsupported PEM type. Use BEGIN PUBLIC KEY or BEGIN CERTIFICATE.")
        End If
    End Function


    Private Function VerifyAndValidate(
        jsonText As String,
        sigBase64 As String,
        ByRef payload As LicensePayload,
        ByRef err As String) As Boolean

        ' Verify RSA/SHA256(PKCS#1 v1.5) signature over raw JSON bytes
        Dim jsonBytes = System.Text.Encoding.UTF8.GetBytes(jsonText)
        Dim sigBytes As Byte()
        Try
            sigBytes = Convert.FromBase64String(sigBase64)
        Catch
            err = "License signature is not valid Base64."
            Return False
        End Try

        Try
            ' The key is disposed after each check and rebuilt from the PEM on every validation.
            Using rsaKey = LoadPublicRsa()
                ' VerifyData hashes with SHA-256 itself, so it takes the raw payload bytes. The
                ' signer must use PKCS#1 v1.5 padding.
                Dim ok = rsaKey.VerifyData(jsonBytes, sigBytes,
                                    System.Security.Cryptography.HashAlgorithmName.SHA256,
                                    System.Security.Cryptography.RSASignaturePadding.Pkcs1)
                If ok <> True Then
                    err = "Signature check failed."
                    Return False
                End If
            End Using
        Catch ex As Exception
            err = "Signature error: " & ex.Message
            Return False
        End Try

        ' Deserialize payload and run basic sanity checks
        Try
            ' Parsing happens only after the signature has passed.
            payload = System.Text.Json.JsonSerializer.Deserialize(Of LicensePayload)(jsonText, App.CachedJsonOptions)
        Catch ex As Exception
            err = "Invalid license JSON: " & ex.Message
            Return False
        End Try
        ' Deserialize returns Nothing for the JSON literal null.
        If payload Is Nothing Then
            err = "Invalid license payload."
            Return False
        End If

        ' Required identification fields (no clock arithmetic)
        If String.IsNullOrWhiteSpace(payload.LicenseUser) Then
            err = "License does not identify a licensed user."
            Return False
        End If
        If String.IsNullOrWhiteSpace(payload.Organisation) Then
            err = "License does not identify an organisation."
            Return False
        End If
        If Not String.Equals(payload.Product, "DVXtract", StringComparison.Ordinal) Then
            err = "License is not for DVXtract."
            Return False
        End If

        ' Expiry handling:
        ' - After +7 days past ExpiresUtc: hard block
        ' - No checks on "too early" because we don't trust the system clock
        Dim nowUtc = DateTime.UtcNow
        ' A date without "Z" or an offset deserializes with Kind Unspecified, and ToUniversalTime
        ' then treats it as local time, shifting expiry by the local offset.
        Dim exp = payload.ExpiresUtc.ToUniversalTime()

        ' Strictly after: an expiry at 00:00 on day 1 still passes at 00:00 on day 8 and fails one
        ' tick later. IssuedUtc is never checked.
        If nowUtc > exp.AddDays(7) Then
            err = "License expired (grace period exceeded)."
            Return False
        End If

        Return True
    End Function

End Class
