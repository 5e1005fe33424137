''' <summary>
''' WebClient that gives every request a timeout in milliseconds, 60000 (one minute) by default.
''' GetWebRequest copies the current value onto each request as it is created, so SetTimeout affects
''' only later requests.
''' </summary>
Public NotInheritable Class TimeoutWebClient
	Inherits System.Net.WebClient
	Private _Timeout As Integer

	Public Sub New(Optional ByVal Timeout As Integer = 60000)
		MyBase.New()
		Me.SetTimeout(Timeout)
	End Sub

	Public Function GetTimeout() As Integer
		Return Me._Timeout
	End Function

	Public Sub SetTimeout(ByVal value As Integer)
		Me._Timeout = value
	End Sub

	Protected Overrides Function GetWebRequest(ByVal address As Uri) As System.Net.WebRequest
		Dim objWebRequest As System.Net.WebRequest = MyBase.GetWebRequest(address)

		objWebRequest.Timeout = Me.GetTimeout()
		Return objWebRequest
	End Function
End Class
