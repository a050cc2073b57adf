''' <summary>
''' Holds a public IP address string together with its country.
''' </summary>
Public Class PublicIpInfo
    Public Property Ip As String
    Public Property Country As String
End Class
