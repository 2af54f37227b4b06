''' <summary>
''' Subscriber profile fields filled from a JSON reply, all strings that start empty. test2 sets
''' subscribe_time_format itself from subscribe_time after deserializing, and lists only entries
''' whose subscribe is "1".
''' </summary>
Public Class UserInfo
    Public subscribe As String
    Public openid As String
    Public nickname As String
    Public sex As String
    Public language As String
    Public city As String
    Public province As String
    Public country As String
    Public headimgurl As String
    Public subscribe_time As String
    Public subscribe_time_format As String

    Public Sub New()
        subscribe = ""
        openid = ""
        nickname = ""
        sex = ""
        language = ""
        city = ""
        province = ""
        country = ""
        headimgurl = ""
        subscribe_time = ""
        subscribe_time_format = ""

    End Sub
End Class
