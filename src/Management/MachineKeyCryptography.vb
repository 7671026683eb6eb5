Imports FSystem = System
Imports FSecurity = System.Web.Security
Imports FWeb = System.Web

Namespace Management
	''' <summary>
	''' Any protection other than None applies MachineKeyProtection.All, meaning encryption plus
	''' validation. Values are UTF-8 bytes under the server's machine key.
	''' </summary>
	Friend NotInheritable Class MachineKeyCryptography

		''' <summary>
		''' Encode a given string value. 
		''' An empty or null string value is returned as is.
		''' </summary>
		Public Shared Function Encode(ByVal text As String, ByVal cookieProtect As FSecurity.CookieProtection) As String
			If String.IsNullOrEmpty(text) OrElse cookieProtect = FSecurity.CookieProtection.None Then
				Return text
			End If
			Dim valueBytes As Byte() = FSystem.Text.Encoding.UTF8.GetBytes(text)
			' MachineKey.Encode returns a hex string, so the cookie value grows to more than twice
			' the byte length.
			Return FSecurity.MachineKey.Encode(valueBytes, FSecurity.MachineKeyProtection.All)
		End Function

		''' <summary>
		''' Decode a given string value, assuming that it is encoded, presumably, 
		''' within one or more layers of MachineKey protection.
		''' An empty or null string value is simply returned as null.
		''' </summary>        
		Public Shared Function Decode(ByVal text As String, ByVal cookieProtection As FSecurity.CookieProtection) As String

			Dim textResult As String = Nothing

			If String.IsNullOrEmpty(text) Then
				Return Nothing
			End If

			Dim decodedBytes As Byte() = Nothing
			Try
				' Tampered text, or text protected under a different machine key, fails here. The
				' caller gets a plain Exception without the inner exception.
				decodedBytes = FSecurity.MachineKey.Decode(text, FSecurity.MachineKeyProtection.All)
			Catch ex As FSystem.Exception
				Throw New FSystem.Exception("Unable to decode the cookie: " + text)
			End Try

			Try

				' Decoded values should be in byte[] form, so convert to string using Encoding.UTF8.
				If decodedBytes IsNot Nothing AndAlso decodedBytes.Length > 0 Then
					textResult = FSystem.Text.Encoding.UTF8.GetString(decodedBytes, 0, decodedBytes.Length)
				End If
			Catch ex As FSystem.Exception
				Throw New FSystem.Exception("Unable to decode the text from bytes")
			End Try

			Return textResult

		End Function
	End Class

	''' <summary>
	''' Every operation here works on a copy. The cookie passed in is never modified.
	''' </summary>
	Public NotInheritable Class HttpSecureCookie

		''' <summary>
		''' Encode/Protect the given cookie.  
		''' This returns an encoded/protected copy of the cookie.
		''' </summary>        
		Public Shared Function Encode(ByVal cookie As FWeb.HttpCookie) As FWeb.HttpCookie
			' Always applies full protection.
			Return Encode(cookie, FSecurity.CookieProtection.All)
		End Function

		''' <summary>
		''' Encode/Protect the given cookie.  
		''' This creates and returns a duplicate and encoded/protected cookie while leaving 
		''' the original cookie unchanged.
		''' </summary>        
		Private Shared Function Encode(ByVal cookie As FWeb.HttpCookie, ByVal cookieProtection As FSecurity.CookieProtection) As FWeb.HttpCookie
			' The value is set on the clone, so the original cookie keeps its plain value.
			Dim secureCookie As FWeb.HttpCookie = CloneCookie(cookie)
			secureCookie.Value = MachineKeyCryptography.Encode(cookie.Value, cookieProtection)
			Return secureCookie
		End Function

		''' <summary>
		''' Decode/Unprotect the given cookie.  
		''' This returns a decoded/unprotected copy of the cookie.
		''' </summary>
		Public Shared Function Decode(ByVal cookie As FWeb.HttpCookie) As FWeb.HttpCookie
			Return Decode(cookie, FSecurity.CookieProtection.All)
		End Function

		''' <summary>
		''' Decode the given cookie.  
		''' This creates and returns a duplicate and decoded/unprotected cookie while leaving 
		''' the original cookie unchanged.
		''' </summary>        
		Private Shared Function Decode(ByVal cookie As FWeb.HttpCookie, ByVal cookieProtection As FSecurity.CookieProtection) As FWeb.HttpCookie
			Dim UnprotectedCookie As FWeb.HttpCookie = CloneCookie(cookie)
			UnprotectedCookie.Value = MachineKeyCryptography.Decode(cookie.Value, cookieProtection)
			Return UnprotectedCookie
		End Function

		''' <summary>
		''' Clone the given cookie.
		''' </summary>        
		Public Shared Function CloneCookie(ByVal cookie As FWeb.HttpCookie) As FWeb.HttpCookie
			' Only these properties carry over. Anything else set on the source has its default
			' value on the clone.
			Dim clone As FWeb.HttpCookie = New FWeb.HttpCookie(cookie.Name, cookie.Value)
			clone.Domain = cookie.Domain
			clone.Expires = cookie.Expires
			clone.HttpOnly = cookie.HttpOnly
			clone.Path = cookie.Path
			clone.Secure = cookie.Secure
			Return clone
		End Function
	End Class
End Namespace
