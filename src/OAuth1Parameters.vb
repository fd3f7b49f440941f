''' <summary>
''' Holds the OAuth 1.0 protocol parameters for one request and turns them into name/value pairs for
''' signing. The constructor fills the nonce and timestamp from OAuthBase, so each instance has its
''' own nonce and the time it was created. The signature method and version default to HMAC-SHA1 and
''' 1.0. Parameters returns the pairs in a fixed order and leaves out unset values; the order does
''' not matter, because GenerateSignatureBase sorts the pairs.
''' </summary>
Class OAuth1Parameters

	Property oauth_consumer_key As String
	Property oauth_token As String
	Property oauth_verifier As String
	Property oauth_callback As String
	Property oauth_session_handle As String
	Property oauth_timestamp As String
	Property oauth_nonce As String
	Property oauth_signature_method As String = "HMAC-SHA1"
	Property oauth_version As String = "1.0"

	Public Sub New()
		oauth_nonce = OAuthBase.GenerateNonce()
		oauth_timestamp = OAuthBase.GenerateTimeStamp()
	End Sub

	Public ReadOnly Property Parameters As IEnumerable(Of KeyValuePair(Of String, String))
		Get
			Dim list As New List(Of KeyValuePair(Of String, String))
			If Not String.IsNullOrEmpty(oauth_consumer_key) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_consumer_key", oauth_consumer_key))
			End If
			' Only Nothing drops oauth_token; an empty token is kept. GenerateSignatureBase also
			' keeps an empty oauth_token, so it is signed as "oauth_token=".
			If oauth_token IsNot Nothing Then
				list.Add(New KeyValuePair(Of String, String)("oauth_token", oauth_token))
			End If
			If Not String.IsNullOrEmpty(oauth_verifier) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_verifier", oauth_verifier))
			End If
			If Not String.IsNullOrEmpty(oauth_callback) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_callback", oauth_callback))
			End If
			If Not String.IsNullOrEmpty(oauth_session_handle) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_session_handle", oauth_session_handle))
			End If
			If Not String.IsNullOrEmpty(oauth_timestamp) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_timestamp", oauth_timestamp))
			End If
			If Not String.IsNullOrEmpty(oauth_nonce) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_nonce", oauth_nonce))
			End If
			If Not String.IsNullOrEmpty(oauth_signature_method) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_signature_method", oauth_signature_method))
			End If
			If Not String.IsNullOrEmpty(oauth_version) Then
				list.Add(New KeyValuePair(Of String, String)("oauth_version", oauth_version))
			End If
			Return list
		End Get
	End Property

End Class
