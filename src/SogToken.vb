''' <summary>
''' Process-wide token and its update time, which starts one day back.
''' </summary>
Public Class SogToken
    Public Shared Token As String = ""

    Public Shared UpdateTime As DateTime = DateAdd(DateInterval.Day, -1, Now)

End Class
