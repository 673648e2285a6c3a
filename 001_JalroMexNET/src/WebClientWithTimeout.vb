' Makes WebClient give up on each request after 5000 ms by setting the timeout on every WebRequest
' it creates.
Option Explicit On
Imports System.Net

Public Class WebClientWithTimeout
    Inherits WebClient

    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        request.Timeout = 5000
        Return request
    End Function
End Class
