' Turns a posted XML message into string properties. The constructor loads the XML and reads four
' header fields from the root's children. It lowercases the message type, and for event messages
' also reads the event type and an optional event key. Location events also get their latitude and
' longitude. Content, Scale, Label and PicUrl are never set here; they stay empty unless a caller
' assigns them.
Imports System.Web
Imports System.Xml

Public Class RequestXML
    ''' <summary>
    ''' Every field starts as "", so a value the XML did not supply reads as "" rather than Nothing.
    ''' </summary>
    Private m_EventKey As String = ""
    Private m_EventType As String = ""
    Private m_toUserName As String = ""
    Private m_fromUserName As String = ""
    Private m_createTime As String = ""
    Private m_msgType As String = ""
    Private m_content As String = ""
    Private m_location_X As String = ""
    Private m_location_Y As String = ""
    Private m_scale As String = ""
    Private m_label As String = ""
    Private m_picUrl As String = ""


    Public Sub New(ByVal post_xml As String)
        '创建xmldocument类对象，然后加载XML
        Dim requestXmlDoc As New XmlDocument()
        ' Malformed XML makes LoadXml throw, and nothing here catches it, so construction fails.
        requestXmlDoc.LoadXml(post_xml)
        '得到根节点
        Dim requestNode As XmlElement = requestXmlDoc.DocumentElement

        ' SelectSingleNode returns Nothing for a missing child, so a missing one of these four
        ' elements throws a NullReferenceException.
        ToUserName = requestNode.SelectSingleNode("ToUserName").InnerText
        FromUserName = requestNode.SelectSingleNode("FromUserName").InnerText
        CreateTime = requestNode.SelectSingleNode("CreateTime").InnerText
        ' Lowercased so the Select Case below can match lowercase literals, for example "Event"
        ' becomes "event".
        MsgType = requestNode.SelectSingleNode("MsgType").InnerText.ToLower()

        Select Case MsgType
            ' Text messages read no further elements, so Content stays "".
            Case "text"
            Case "event"
                ' Event is required for event messages, while EventKey is checked for presence
                ' before it is read.
                EventType = requestNode.SelectSingleNode("Event").InnerText.ToLower()
                If Not requestNode.SelectSingleNode("EventKey") Is Nothing Then
                    ' The key is lowercased before Replace, so "QRSCENE_12" and "qrscene_12" both
                    ' become "12"; Replace removes every occurrence, not only a leading one.
                    EventKey = requestNode.SelectSingleNode("EventKey").InnerText.ToLower().Replace("qrscene_", "")
                    ' This runs after the prefix is removed, so "qrscene_0" is also mapped to the
                    ' fixed text for "0".
                    If EventKey = "0" Then EventKey = "北京"
                    If EventKey = "1" Then EventKey = "广州"
                End If

                ' The lowercased event type is compared, so "LOCATION" also matches; Latitude goes
                ' to Location_X and Longitude to Location_Y.
                If EventType = "location" Then
                    m_location_X = requestNode.SelectSingleNode("Latitude").InnerText.ToLower()
                    m_location_Y = requestNode.SelectSingleNode("Longitude").InnerText.ToLower()
                End If
            ' Any other message type keeps only the four header fields.
            Case Else

        End Select


    End Sub
    Public Property EventKey() As String
        Get
            Return Me.m_EventKey
        End Get
        Set(ByVal value As String)
            Me.m_EventKey = value
        End Set
    End Property

    Public Property EventType() As String
        Get
            Return Me.m_EventType
        End Get
        Set(ByVal value As String)
            Me.m_EventType = value
        End Set
    End Property


    ''' <summary>
    ''' 开发者微信号
    ''' </summary>
    Public Property ToUserName() As String
        Get
            Return Me.m_toUserName
        End Get
        Set(ByVal value As String)
            Me.m_toUserName = value
        End Set
    End Property

    ''' <summary>
    ''' 发送方帐号（OpendId)
    ''' </summary>
    Public Property FromUserName() As String
        Get
            Return Me.m_fromUserName
        End Get
        Set(ByVal value As String)
            Me.m_fromUserName = value
        End Set
    End Property
    ''' <summary>
    ''' 时间
    ''' </summary>
    Public Property CreateTime() As String
        Get
            Return Me.m_createTime
        End Get
        Set(ByVal value As String)
            Me.m_createTime = value
        End Set
    End Property

    ''' <summary>
    ''' 消息类型
    ''' </summary>
    Public Property MsgType() As String
        Get
            Return Me.m_msgType
        End Get
        Set(ByVal value As String)
            Me.m_msgType = value
        End Set
    End Property


    Public Property Content() As String
        Get
            Return Me.m_content
        End Get
        Set(ByVal value As String)
            Me.m_content = value
        End Set
    End Property

    Public Property Location_X() As String
        Get
            Return Me.m_location_X
        End Get
        Set(ByVal value As String)
            Me.m_location_X = value
        End Set
    End Property

    Public Property Location_Y() As String
        Get
            Return Me.m_location_Y
        End Get
        Set(ByVal value As String)
            Me.m_location_Y = value
        End Set
    End Property

    Public Property Scale() As String
        Get
            Return Me.m_scale
        End Get
        Set(ByVal value As String)
            Me.m_scale = value
        End Set
    End Property

    Public Property Label() As String
        Get
            Return Me.m_label
        End Get
        Set(ByVal value As String)
            Me.m_label = value
        End Set
    End Property
    Public Property PicUrl() As String
        Get
            Return Me.m_picUrl
        End Get
        Set(ByVal value As String)
            Me.m_picUrl = value
        End Set
    End Property


End Class
