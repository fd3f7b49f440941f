Imports System.Text
Imports System.Security.Cryptography
Imports System.Globalization

''' <summary>
'''		Handles the creation of a signature from the request and secrets.
''' </summary>
Friend NotInheritable Class OAuthBase

	''' <summary>
	''' One Random is shared by every nonce. Next excludes its upper bound, so nonces range from
	''' 123400 to 9999998.
	''' </summary>
	Private Shared _Random As New Random()

	Private Sub New()
	End Sub

	''' <summary>
	'''		Encodes a URI substring using proper percent-encoding.
	''' </summary>
	''' <param name="value">The string to encode.</param>
	''' <returns>The encoded string.</returns>
	''' <remarks>As defined by RFC 3986 section 2.</remarks>
	Friend Shared Function UrlEncode(ByVal value As String) As String

		' Nothing and an empty string both encode to an empty string.
		If String.IsNullOrEmpty(value) Then Return String.Empty

		Dim result As New StringBuilder()

		' UTF-8 bytes outside the unreserved set become "%" plus the byte in uppercase hex. For
		' example, a space becomes %20, "/" becomes %2F and U+00E9 becomes %C3%A9.
		For Each c As Byte In Encoding.UTF8.GetBytes(value)
			' RFC 3986 [section 2.3]
			If "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~".IndexOf(ChrW(c)) <> -1 Then
				result.Append(ChrW(c))
			Else
				result.Append("%" _
							 & String.Format(CultureInfo.InvariantCulture, _
											"{0:X2}", c))
			End If
		Next

		Return result.ToString()
	End Function

	''' <summary>
	'''		Unencodes a URI substring using proper percent-decoding.
	''' </summary>
	''' <param name="value">The string to decode.</param>
	''' <returns>The decoded string.</returns>
	''' <remarks>As defined in RFC 3986, section 2.</remarks>
	Friend Shared Function UrlDecode(ByVal value As String) As String
		If String.IsNullOrEmpty(value) Then Return String.Empty

		' Each pass replaces the "%XX" triple at i, then searches on after the character it
		' became, so a decoded "%" is not decoded again. A "%" in the last two positions ends
		' the loop undecoded.
		Dim i As Integer = value.IndexOf("%"c)

		While i >= 0 AndAlso i < value.Length - 2
			Dim hexDigits = value.Substring(i + 1, 2)
			' Non-hex digits after "%" make Int32.Parse throw a FormatException.
			Dim code As Integer = Int32.Parse(hexDigits, System.Globalization.NumberStyles.HexNumber, CultureInfo.InvariantCulture)
			value = value.Remove(i, 3).Insert(i, Chr(code))
			i = value.IndexOf("%"c, i + 1)
		End While

		Return value
	End Function

	''' <summary>
	'''		Generates a signature using the HMAC-SHA1 algorithm
	''' </summary>
	''' <param name="url">Full URI</param>
	''' <param name="httpMethod">GET, POST, etc. (case-insensitive)</param>
	''' <param name="consumerSecret">The client application's Consumer Secret.</param>
	''' <param name="oauth_token_secret">The access token's secret (null or String.Empty for a Request Token or before authorization)</param>
	''' <param name="parameters">Any additional, non-realm, parameters</param>
	Friend Shared Function GenerateSignature(ByVal url As Uri, _
									 ByVal httpMethod As String, _
									 ByVal consumerSecret As String, _
									 ByVal oauth_token_secret As String, _
									 ByVal parameters As IEnumerable(Of KeyValuePair(Of String, String)), _
									 ByRef normalizedUrl As String, _
									 ByRef normalizedParameters As String) As String
		Dim hash As Byte()

		Dim signatureBase As String = GenerateSignatureBase(url, httpMethod, parameters, normalizedUrl, normalizedParameters)

		Using hmac = New HMACSHA1()
			' The key is always "consumerSecret&tokenSecret", with each part encoded. Without
			' a token secret it still ends in "&", for example "abc&".
			hmac.Key = Encoding.ASCII.GetBytes(String.Format(CultureInfo.InvariantCulture, _
															 "{0}&{1}", _
															 UrlEncode(consumerSecret), _
															 If(String.IsNullOrEmpty(oauth_token_secret), "", UrlEncode(oauth_token_secret))))

			hash = hmac.ComputeHash(Encoding.ASCII.GetBytes(signatureBase))
		End Using

		' HMAC-SHA1 yields 20 bytes, which encode to a 28-character Base64 string.
		Return Convert.ToBase64String(hash)
	End Function

	''' <summary>
	'''		Generates the base string from the request and parameters.  (Does NOT generate the key used in the signing.  This is handled by GenerateSignature.)
	''' </summary>
	''' <returns>Signature base string</returns>
	Private Shared Function GenerateSignatureBase(ByVal url As Uri, _
											 ByVal httpMethod As String, _
											 ByVal parameters As IEnumerable(Of KeyValuePair(Of String, String)), _
											 ByRef normalizedUrl As String, _
											 ByRef normalizedParameters As String) As String

		Dim result As New StringBuilder()

		' The query string is copied as it stands, without re-encoding, and its pairs are
		' sorted together with the supplied parameters.
		If Not String.IsNullOrEmpty(url.Query) AndAlso url.Query.Length > 1 Then
			result.Append("&")
			result.Append(url.Query.Substring(1))
		End If

		For Each kvp As KeyValuePair(Of String, String) In parameters
			' Pairs with empty values are dropped, except oauth_token, matching
			' OAuth1Parameters.Parameters.
			If Not String.IsNullOrEmpty(kvp.Value) OrElse String.Equals(kvp.Key, "oauth_token", StringComparison.OrdinalIgnoreCase) Then
				result.AppendFormat("&{0}={1}", kvp.Key, OAuthBase.UrlEncode(kvp.Value))
			End If
		Next

		' Drops the leading "&". At least one pair is required, since Remove throws on an
		' empty builder.
		result.Remove(0, 1)

		Dim pairs() = result.ToString().Split("&"c)
		' Whole "key=value" strings are sorted in byte order, so pairs that share a key are
		' ordered by value.
		System.Array.Sort(pairs, StringComparer.Ordinal)
		normalizedParameters = String.Join("&", pairs)

		normalizedUrl = GetNormalizedUrl(url)

		Dim sb As New StringBuilder()

		' For parameters a=1 and b=2 the result is "GET&" + encoded URL + "&a%3D1%26b%3D2".
		sb.AppendFormat("{0}&", httpMethod.ToUpper(CultureInfo.InvariantCulture))
		sb.AppendFormat("{0}&", UrlEncode(normalizedUrl))
		sb.AppendFormat("{0}", UrlEncode(normalizedParameters))
		Return sb.ToString()
	End Function

	''' <summary>
	'''		Normalizes the URL in attempt to form a key used consistently between both parties. [OAuth 1.0a - 9.1.2]
	''' </summary>
	''' <param name="url">Full URI</param>
	''' <returns>Normalized URL</returns>
	Private Shared Function GetNormalizedUrl(ByVal url As Uri) As String
		Dim normUrl As String = String.Format(CultureInfo.InvariantCulture, _
											   "{0}://{1}", _
											   url.Scheme, _
											   url.Host)

		If Not ((url.Scheme = "http" AndAlso url.Port = 80) OrElse _
				(url.Scheme = "https" AndAlso url.Port = 443)) Then

			normUrl &= ":" & url.Port.ToString("G", CultureInfo.InvariantCulture)
		End If

		normUrl &= url.AbsolutePath

		Return normUrl
	End Function

	''' <summary>
	'''		Generate a unix-style number of seconds since Epoch time of the current GMT time
	''' </summary>
	''' <returns>String epoch time value</returns>
	Friend Shared Function GenerateTimeStamp() As String
		' Get the total number of seconds since the Unix epoch
		Dim ts As TimeSpan = (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0))
		' Convert.ToInt64 rounds to the nearest second rather than truncating.
		Dim secondsSinceEpoc As Int64 = Convert.ToInt64(ts.TotalSeconds)

		Return secondsSinceEpoc.ToString(CultureInfo.InvariantCulture)
	End Function

	''' <summary>
	'''		Generate a random number
	''' </summary>
	''' <returns>String random number value</returns>
	Friend Shared Function GenerateNonce() As String
		' Just a simple implementation of a random number between 123400 & 9999999
		Return _Random.Next(123400, 9999999).ToString(CultureInfo.InvariantCulture)
	End Function

End Class
