' Builds OAuth 1.0 HMAC-SHA1 signatures for web requests, and is compiled only when NoExcel is not
' defined. SetRequestAuth signs an existing HttpWebRequest using a consumer key and secret with an
' empty token, then adds an Authorization header that carries the realm, the signature, and the
' timestamp and nonce that were signed. GetAuthContent signs a POST for a token exchange and sends
' the normalized parameters plus the signature as a form body through GetResponse. GetRealm and
' GetResponse support these two paths.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

#If Not NoExcel Then

''' <summary>Provides static services to access Yahoo Two Phase
''' Oauth1 APIs</summary>
Public NotInheritable Class YahooTwoPhaseOAuth1
    Private Sub New()
    End Sub

#Region "Public definitions"

    ''' <summary>Generates the Oath authentication string to be
    ''' added to the request header and returns true if successful.</summary>
    ''' <param name="request">Web request to access Yahoo services</param>
    ''' <param name="clientID">ID assigned to client at Yahoo developer 
    ''' console</param>
    ''' <param name="clientSecret">Secret assigned to client at Yahoo developer 
    ''' console</param>
    ''' <returns>True if successful</returns>
    Public Shared Function SetRequestAuth(
  ByVal request As HttpWebRequest,
  ByVal clientID As String,
  ByVal clientSecret As String) As Boolean
        ' A missing request returns False with nothing changed. Every other path adds the header
        ' and returns True.
        If request Is Nothing Then Return False

        Dim normalizedUrl As String = Nothing
        Dim normalizedParameters As String = Nothing
        Dim realm As String = Nothing

        ' The access token and its secret are currently always empty
        Dim accessToken As String = ""
        Dim accessTokenSecret As String = Nothing

        ' Get parameters from the request
        Dim parameters = New OAuth1Parameters
        ' This one parameters object supplies both the signed values and the timestamp and nonce
        ' written to the header below. The header values must equal the signed ones, or the
        ' signature will not verify.
        parameters.oauth_consumer_key = clientID
        parameters.oauth_token = accessToken

        ' Generate hash
        Dim sig As String = OAuthBase.GenerateSignature(
          request.RequestUri, request.Method, clientSecret, accessTokenSecret, parameters.Parameters, normalizedUrl, normalizedParameters)

        ' Add parameters expected by oauth
        realm = GetRealm(request.RequestUri)

        'form up the request parameters
        Dim sb As New StringBuilder

        ' Authorization="OAuth realm="",oauth_consumer_key="",oauth_token="",oauth_signature_method="HMAC-SHA1",oauth_signature="",oauth_timestamp="",oauth_nonce="",oauth_version="1.0""

        ' Form the header content
        sb.AppendFormat("OAuth realm=""{0}""", realm)
        sb.AppendFormat(",oauth_consumer_key=""{0}""", clientID)
        sb.AppendFormat(",oauth_token=""{0}""", OAuthBase.UrlEncode(accessToken))
        sb.AppendFormat(",oauth_signature_method=""{0}""", "HMAC-SHA1")
        ' The signature is percent-encoded with Uri.EscapeDataString, as OAuth requires for
        ' parameter values placed in the header.
        sb.AppendFormat(",oauth_signature=""{0}""", Uri.EscapeDataString(sig))
        sb.AppendFormat(",oauth_timestamp=""{0}""", parameters.oauth_timestamp)
        sb.AppendFormat(",oauth_nonce=""{0}""", parameters.oauth_nonce)
        sb.AppendFormat(",oauth_version=""{0}""", "1.0")

        ' Add the authentication to the header
        request.Headers.Add("Authorization", sb.ToString())
        Return True

    End Function

    Private Shared Function GetAuthContent(
        ByVal url As String,
        ByVal clientID As String,
        ByVal clientSecret As String,
        ByVal requestToken As String,
        ByVal requestTokenSecret As String,
        ByVal verifier As String,
        ByVal redirectUrl As String,
        ByVal oauthSessionHandle As String) As String
        Dim normalizedUrl As String = Nothing
        Dim parameters = New OAuth1Parameters
        Dim normalizedRequestParameters As String = Nothing
        parameters.oauth_consumer_key = clientID
        parameters.oauth_token = requestToken
        parameters.oauth_callback = redirectUrl
        parameters.oauth_verifier = verifier
        parameters.oauth_session_handle = oauthSessionHandle

        ' "POST" is signed here because GetResponse always sends a POST, and the signed method
        ' must match the one used. The normalized URL and parameter string used below are filled
        ' in by GenerateSignature.
        Dim sig As String = OAuthBase.GenerateSignature(
          New Uri(url), "POST", clientSecret, requestTokenSecret, parameters.Parameters, normalizedUrl, normalizedRequestParameters)

        ' The signature is appended as the last form field, after the parameters that it covers.
        normalizedRequestParameters = normalizedRequestParameters & _
            "&oauth_signature=" & System.Uri.EscapeDataString(sig)
        Return GetResponse(normalizedUrl, normalizedRequestParameters)

    End Function
#End Region

#Region "Private utilities"
    Private Shared Function GetRealm(ByVal uri As Uri) As String
        Dim ret As String = String.Format(CultureInfo.InvariantCulture,
          "{0}://{1}", uri.Scheme, uri.Host)
        ' VB's And binds tighter than Or, so this reads as (http and 80) or (https and 443).
        If Not (uri.Scheme = "http" And uri.Port = 80 Or
            uri.Scheme = "https" And uri.Port = 443) Then
            ret = ret & ":" & uri.Port.ToString("G", CultureInfo.InvariantCulture)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the text after the first case-insensitive match of term, cut at the next '&amp;', or
    ''' Nothing when term is absent.
    ''' </summary>
    Private Shared Function ParseTerm(
        ByVal data As String,
        ByRef term As String) As String

        Dim strBegin As Integer = data.IndexOf(term, StringComparison.OrdinalIgnoreCase)
        If strBegin >= 0 Then
            Dim strNeeded As String = data.Substring(strBegin + term.Length)
            If strNeeded.IndexOf("&"c) > 0 Then
                strNeeded = strNeeded.Substring(0, strNeeded.IndexOf("&"c))
            End If
            Return strNeeded
        Else
            Return Nothing
        End If

    End Function

    Private Shared Function GetResponse(
        ByVal url As String,
        ByVal queryString As String) As String
        ' Sends queryString as an ASCII form body in a POST and returns the response text.
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(queryString)
        ' ContentLength must be set before the request stream is opened and written.
        request.ContentLength = bytes.Length
        Dim response As HttpWebResponse
        Using requestStream = request.GetRequestStream
            requestStream.Write(bytes, 0, bytes.Length)
        End Using
        Try
            response = CType(request.GetResponse, HttpWebResponse)
        Catch ex As WebException
            ' An HTTP error status still carries a response body, so that body is returned to the
            ' caller. Other failures, such as connection errors, are rethrown.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = CType(ex.Response, HttpWebResponse)
            Else
                Throw
            End If
        End Try

        ' The whole response body is read and returned as one string.
        Using reader = New StreamReader(response.GetResponseStream)
            Return reader.ReadToEnd
        End Using
    End Function
#End Region

End Class

#End If
