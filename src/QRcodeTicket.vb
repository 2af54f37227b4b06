''' <summary>
''' Carries the ticket from a QR-code reply, from which test2 builds the image URL.
''' </summary>
Public Class QRcodeTicket
    Public ticket As String
    Public Sub New()
        ticket = ""
    End Sub
End Class
