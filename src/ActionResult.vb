''' <summary>
''' Error code and message of an API reply; test2 counts errcode "0" as success.
''' </summary>
Public Class ActionResult
    Public errcode As String
    Public errmsg As String

    Public Sub New()
        errcode = ""
        errmsg = ""
    End Sub
End Class
