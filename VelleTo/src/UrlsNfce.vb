''' <summary>
''' Plain data holder pairing a state string and an integer environment code with two URL strings,
''' one for QR codes and one for lookups.
''' </summary>
Public Class UrlsNfce

    Public Property estado As String

    Public Property ambiente As Integer

    Public Property url_qrcode As String

    Public Property url_consulta As String

End Class
