Namespace NUI

    ''' <summary>
    ''' Fetches a path from an NVR that asks for HTTP Digest authentication, doing the exchange itself:
    ''' a plain GET draws the 401 challenge, and the same GET is sent again with the MD5 response.
    ''' Errors are left to propagate as the WebException, whose message carries the status code.
    ''' </summary>
    Public Class DigestAuthFixer
        Private ReadOnly host As String
        Private ReadOnly user As String
        Private ReadOnly password As String

        Public Sub New(ByVal host As String, ByVal user As String, ByVal password As String)
            Me.host = host
            Me.user = user
            Me.password = password
        End Sub

        ''' <summary>
        ''' Sends one unauthenticated GET, and a server that answers it directly has its body
        ''' returned as is. Only a WebException that carries a 401 response is caught, to read its
        ''' challenge. Any other failure, and any failure of the second, signed GET, propagates to
        ''' the caller.
        ''' </summary>
        Public Function GrabResponse(ByVal dir As String) As String
            Dim challenge As String
            Try
                Return ReadBody(System.Net.WebRequest.Create(host + dir))
            Catch ex As System.Net.WebException When ex.Response IsNot Nothing AndAlso CType(ex.Response, System.Net.HttpWebResponse).StatusCode = System.Net.HttpStatusCode.Unauthorized
                challenge = ex.Response.Headers("WWW-Authenticate")
                ' Closes the 401 response before the second request goes out, so that its
                ' connection is released.
                ex.Response.Close()
            End Try

            ' A new request object is needed because a WebRequest can send only once, and the
            ' first one has already been used.
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(host + dir)
            request.Headers.Add("Authorization", Authorization(challenge, dir))
            Return ReadBody(request)
        End Function

        ''' <summary>
        ''' Builds the Digest header for a GET of dir. Realm, nonce and opaque come from the
        ''' challenge, and any that is absent becomes "". HA2 hashes "GET:" because GrabResponse
        ''' only ever sends GETs.
        ''' </summary>
        Private Function Authorization(ByVal challenge As String, ByVal dir As String) As String
            Dim realm As String = ChallengeValue(challenge, "realm")
            Dim nonce As String = ChallengeValue(challenge, "nonce")
            Dim opaque As String = ChallengeValue(challenge, "opaque")
            Dim ha1 As String = Md5Hex(user + ":" + realm + ":" + password)
            Dim ha2 As String = Md5Hex("GET:" + dir)
            Dim header As String = "Digest username=""" + user + """, realm=""" + realm + """, nonce=""" + nonce + """, uri=""" + dir + """"

            ' A qop of "auth,auth-int" splits into "auth" and "auth-int", so the qop form is used.
            ' With no qop at all, the split yields one "" and the older nonce-only response is
            ' used.
            If ChallengeValue(challenge, "qop").Split(","c).Any(Function(q) q.Trim() = "auth") Then
                ' Each header carries nonce count one and a new 32-hex-digit cnonce, since every
                ' call to GrabResponse signs only a single request.
                Dim nc As String = "00000001"
                Dim cnonce As String = Guid.NewGuid().ToString("N")
                header += ", qop=auth, nc=" + nc + ", cnonce=""" + cnonce + """, response=""" + Md5Hex(ha1 + ":" + nonce + ":" + nc + ":" + cnonce + ":auth:" + ha2) + """"
            Else
                header += ", response=""" + Md5Hex(ha1 + ":" + nonce + ":" + ha2) + """"
            End If
            ' Opaque is echoed only when the challenge carried one.
            If opaque <> "" Then
                header += ", opaque=""" + opaque + """"
            End If
            Return header
        End Function

        ''' <summary>
        ''' Takes the first "name=" in the challenge. Group 1 holds a quoted value and group 2 an
        ''' unquoted one ending at a comma or space, so joining the two gives whichever one matched,
        ''' or "" when nothing matched. The \b keeps "nonce" from matching inside "cnonce".
        ''' </summary>
        Private Shared Function ChallengeValue(ByVal challenge As String, ByVal name As String) As String
            Dim found As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(challenge, "\b" + name + "=(?:""([^""]*)""|([^,\s]*))", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return found.Groups(1).Value + found.Groups(2).Value
        End Function

        ''' <summary>
        ''' Hashes the UTF-8 bytes, then turns BitConverter's "AB-CD-…" form into 32 lowercase hex
        ''' digits, the form Digest compares.
        ''' </summary>
        Private Shared Function Md5Hex(ByVal text As String) As String
            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        Private Shared Function ReadBody(ByVal request As System.Net.WebRequest) As String
            Using response As System.Net.WebResponse = request.GetResponse()
                Using reader As New System.IO.StreamReader(response.GetResponseStream())
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function
    End Class

End Namespace
