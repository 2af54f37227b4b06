''' <summary>
''' Holds the token reply's fields; both start as empty strings until JSON fills them.
''' </summary>
Public Class AccessToken
    Public access_token, expires_in As String
    Public Sub New()
        access_token = ""
        expires_in = ""
    End Sub
End Class
