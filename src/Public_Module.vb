' Reports whether the update host answers and caches the local IPv4 address it returns. Reading
' LocalIP calls UpdateHostAlive while no valid address is cached. A successful request stores the
' response through the LocalIP setter and marks the host alive for five minutes.
Imports System.Text.RegularExpressions

Public Module Public_Module
	Private Const IPv4Pattern As String = "\b(?:(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.){3}(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b"
	Private _LocalIP As String = ""

	Public Property LocalIP As String
		Get
			If Not Regex.IsMatch(_LocalIP, IPv4Pattern) Then UpdateHostAlive
			Return _LocalIP
		End Get
		Set
			' The pattern is not anchored, so any text containing an IPv4 address is stored whole,
			' and other text keeps the previous value.
			If Regex.IsMatch(Value, IPv4Pattern) Then _LocalIP = Value
		End Set
	End Property

	Private Const _AliveCheckInterval As Double = 5 * 60
	Private _UpdateHostAlive As Boolean = False
	Private _UpdateHostAliveCheckTime As Date = Now
	Private Const _UpdateCheckURL As String = "http://upgrade.updatehost.example/API?IP"
	Public Const CheckTimeout As Integer = 4096

	Public Function UpdateHostAlive() As Boolean

		' A success is trusted for 300 seconds; after that the flag is cleared so the request
		' below runs again.
		If (_UpdateHostAlive AndAlso (Now.Subtract(_UpdateHostAliveCheckTime).TotalSeconds > _AliveCheckInterval)) Then _UpdateHostAlive = False

		If Not _UpdateHostAlive Then
			If My.Computer.Network.IsAvailable Then

				Dim HTTPrequest As Net.HttpWebRequest = Nothing
				' Any failure, including the 4096 ms timeout, leaves the flag False so the next
				' call retries.
				Try

					HTTPrequest = Net.WebRequest.Create(_UpdateCheckURL)
					HTTPrequest.Timeout = CheckTimeout
					Using HTTPresponse As Net.HttpWebResponse = HTTPrequest.GetResponse
						Using sr As IO.StreamReader = New IO.StreamReader(HTTPresponse.GetResponseStream)
							LocalIP = sr.ReadToEnd
							_UpdateHostAlive = True
							_UpdateHostAliveCheckTime = Now
							sr.Close
						End Using
						HTTPresponse.Close
					End Using
				Catch
				Finally
					HTTPrequest = Nothing
				End Try

			End If
		End If
		Return _UpdateHostAlive
	End Function

End Module
