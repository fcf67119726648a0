' Stand-in for the Azure AD (Microsoft identity platform) token endpoint at login.microsoftonline.com: the sign-in service MSAL calls, not rebuilt.
' Usage: LoginEndpoint.exe <pfx> [port]. POST /{tenant}/oauth2/v2.0/token with grant_type=client_credentials gives a fresh bearer token; all else 404.
Module LoginEndpoint

    Sub Main(args As String())
        Dim Zert As New X509Certificate2(args(0), "")
        Dim Lauscher As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 443))
        Lauscher.Start()
        Do
            Bediene(Lauscher.AcceptTcpClient(), Zert)
        Loop
    End Sub

    Private Sub Bediene(Client As TcpClient, Zert As X509Certificate2)
        Try
            Using Ssl As New SslStream(Client.GetStream())
                Ssl.ReadTimeout = 10000
                Ssl.AuthenticateAsServer(Zert)
                Dim Leser As New StreamReader(Ssl, Encoding.ASCII)
                Dim Anfrage = Leser.ReadLine(), Zeile As String, Laenge = 0
                Do
                    Zeile = Leser.ReadLine()
                    If String.IsNullOrEmpty(Zeile) Then Exit Do
                    If Zeile.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then Laenge = CInt(Zeile.Substring(15).Trim())
                Loop
                Dim Inhalt(Math.Max(Laenge, 1) - 1) As Char
                Leser.ReadBlock(Inhalt, 0, Laenge)
                Dim Teile = Anfrage.Split(" "c), Status = "404 Not Found", Antwort = "{""error"":""not_found""}"
                If Teile(0) = "POST" AndAlso Regex.IsMatch(Teile(1), "^/[^/?]+/oauth2/v2\.0/token(\?|$)") AndAlso ("&" & New String(Inhalt, 0, Laenge) & "&").Contains("&grant_type=client_credentials&") Then
                    Status = "200 OK"
                    ' The token is two random GUIDs in hex, not a signed JWT as the Microsoft
                    ' identity platform issues, and no client id, secret or certificate is
                    ' checked.
                    Antwort = "{""token_type"":""Bearer"",""expires_in"":3599,""ext_expires_in"":3599,""access_token"":""" & Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N") & """}"
                End If
                Console.WriteLine(Anfrage & " -> " & Status)
                Dim Daten = Encoding.UTF8.GetBytes(Antwort)
                Dim Kopf = Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf & "Content-Length: " & Daten.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Ssl.Write(Kopf, 0, Kopf.Length)
                Ssl.Write(Daten, 0, Daten.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine("Fehler: " & ex.Message)
        End Try
        Client.Close()
    End Sub

End Module
