Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI

''' <summary>
''' Answers each request with a PNG arithmetic challenge. CreateVerifyImage takes a question from
''' RndNumber and draws it over a light background with noise. It stores the numeric answer in
''' Session("VerifyChar") and then warps the image twice with TwistImage.
''' </summary>
Public Class VerifyCode
    Inherits System.Web.UI.Page

    Private Const PI1 As Double = Math.PI
    ''' <summary>
    ''' One full sine period, so each TwistImage wave completes exactly one cycle along its base
    ''' axis.
    ''' </summary>
    Private Const PI2 As Double = 2 * Math.PI


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Response.Buffer = True
            ' A past expiry plus no-cache and no-store make the browser fetch a fresh image, and
            ' so a fresh question, on every request.
            Response.ExpiresAbsolute = DateTime.Now.AddDays(-1)
            Response.Cache.SetExpires(DateTime.Now.AddDays(-1))
            Response.Expires = 0
            Response.CacheControl = "no-cache"
            Response.Cache.SetNoStore()


            Dim imgstr As IO.MemoryStream
            imgstr = CreateVerifyImage()
            Response.AddHeader("content-type", "image/png")

            ' Because buffering is on, Clear can drop any page markup already queued so that only
            ' the PNG bytes go out; End then stops further page output.
            Response.Clear()
            Response.BinaryWrite(imgstr.ToArray)
            Response.End()
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
    End Sub


    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的
        '
        InitializeComponent()
    End Sub


    '''<summary>
    '''设计器支持所需的方法 - 不要使用代码编辑器修改
    '''此方法的内容。
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    '计算字符串像素长度，作用：根据实际字符长度动态生成图片
    Public Shared Function GetWidth(ByVal txt As String, ByVal font_name As String, ByVal font_size As Integer) As Integer
        Dim f_size As SizeF
        Dim f As New Font(font_name, font_size)
        Dim startPoint As New PointF(0, 0)
        ' GenericTypographic leaves out the padding MeasureString adds by default; the scratch
        ' 10x10 bitmap only supplies a Graphics, and CInt rounds the width to whole pixels.
        Dim drawFormat As New StringFormat(StringFormat.GenericTypographic)
        Dim bmp As New Bitmap(10, 10, PixelFormat.Format32bppRgb)
        Dim g As Graphics = Graphics.FromImage(bmp)
        f_size = g.MeasureString(txt, f, startPoint, drawFormat)
        Return CInt(f_size.Width)
    End Function

    Public Shared Function CreateVerifyImage() As IO.MemoryStream
        Dim RndQuest As String = RndNumber()   '生成随机算式
        Dim minteger As Int32
        Dim mrnd As Single
        Dim mBrush As Brush
        mBrush = Brushes.Black

        Dim intFontSize As Integer = 15
        Dim mfont As Font = New Font("Arial", intFontSize, FontStyle.Strikeout)
        ' Width follows question length: "45 + 67 =  ?" has 12 characters, giving 12*15-50 = 130
        ' px, while "1 + 1 =  ?" gives 100 px; the height stays fixed at 22.
        Dim intWidth As Integer = (Len(RndQuest) * intFontSize) - 50
        Dim bmp As New Bitmap(intWidth, 22)  '这里是图片的大小。可以更改
        Dim g As Graphics = Graphics.FromImage(bmp)

        ' 生成随机生成器
        Dim random As New Random()

        ' 清空图片背景色
        Dim rRed As Integer = random.Next(255) Mod 128 + 128
        Dim rGreen As Integer = random.Next(255) Mod 128 + 128
        Dim rBlue As Integer = random.Next(255) Mod 128 + 128
        g.FillRectangle(New SolidBrush(Color.FromArgb(rRed, rGreen, rBlue)), 0, 0, bmp.Width, bmp.Height)

        Dim i As Integer = 0
        Dim x1 As Single
        Dim y1 As Single
        Dim x2 As Single
        Dim y2 As Single
        Dim errx As Integer
        ' Three gray 1-px lines (i = 0, 1, 2) between random points anywhere in the image.
        While i <= 2
            Randomize()  '随机取随机数种子，保证每次不同
            x1 = bmp.Width * Rnd()  '随机取随机数0-1
            y1 = bmp.Height * Rnd()
            x2 = bmp.Width * Rnd()
            y2 = bmp.Height * Rnd()

            errx = 1
            g.DrawLine(New Pen(Brushes.Gray, errx), x1, y1, x2, y2)

            i = i + 1
        End While

        ' 生成干扰点
        Dim errp As Integer
        errp = 2

        i = 0
        ' Eleven dots, each a 1x1 rectangle stroked with a 2-px pen in its own light colour from
        ' the same 128–255 range.
        While i <= 10
            Randomize()  '随机取随机数种子，保证每次不同
            x1 = bmp.Width * Rnd()  '随机取随机数0-1
            y1 = bmp.Height * Rnd()

            rRed = random.Next(255) Mod 128 + 128
            rGreen = random.Next(255) Mod 128 + 128
            rBlue = random.Next(255) Mod 128 + 128
            g.DrawRectangle(New Pen(Color.FromArgb(rRed, rGreen, rBlue), errp), x1, y1, 1, 1)
            i = i + 1
        End While

        ' 文字溢出边界控制
        x1 = 16 * Rnd() - 6
        y1 = 0
        mrnd = Rnd()
        ' In roughly one case in ten, light-blue copies are drawn at (x1-1, y1+1) and (x1, y1)
        ' under the black text, leaving a one-pixel shadow down and to the left.
        If mrnd > 0.9 Then
            i = 1
            While i >= 0
                g.DrawString(RndQuest, mfont, Brushes.LightBlue, x1 - i, y1 + i)
                i = i - 1
            End While
        End If

        ' 写验证码
        g.DrawString(RndQuest, mfont, mBrush, x1, y1)
        Dim ArrstrVerifyChar() As String

        ' Splitting "45 + 67 =  ?" on single spaces gives six parts, one of them empty from the
        ' double space after "=". Parts 0 and 2 are the operands and part 1 the operator, so this
        ' example stores "112".
        ArrstrVerifyChar = Split(RndQuest, " ")

        If ArrstrVerifyChar.Length > 3 Then
            If ArrstrVerifyChar(1) = "x" Then
                minteger = CInt(ArrstrVerifyChar(0)) * CInt(ArrstrVerifyChar(2))
            Else
                If ArrstrVerifyChar(1) = "+" Then
                    minteger = CInt(ArrstrVerifyChar(0)) + CInt(ArrstrVerifyChar(2))
                Else
                    minteger = CInt(ArrstrVerifyChar(0)) - CInt(ArrstrVerifyChar(2))
                End If

            End If

        End If

        ' Needs session state on the current request; if the parts test fails, the stored value is
        ' "0".
        Web.HttpContext.Current.Session("VerifyChar") = minteger.ToString


        ' 变形验证码，防止图片识别
        Dim sinXrnd As Single
        Dim sinYrnd As Single

        ' sinXrnd is the amplitude of both twists and sinYrnd their phase. In the shadow case the
        ' amplitude is 0, so both passes only copy pixels; otherwise the amplitude lies in [0, 3)
        ' px and the phase in [0, 2) radians.
        If mrnd > 0.9 Then
            sinXrnd = 0
            sinYrnd = 2
        Else
            sinXrnd = Rnd() * 3
            sinYrnd = Rnd() * 2
        End If

        ' The first pass shifts rows sideways with one period over the height; the second shifts
        ' columns vertically with one period over the width, with the opposite sign.
        bmp = TwistImage(bmp, True, -sinXrnd, -sinYrnd)
        bmp = TwistImage(bmp, False, sinXrnd, sinYrnd)

        ' 输出到Stream
        Dim imgstr As New IO.MemoryStream
        bmp.Save(imgstr, ImageFormat.Png)
        g.Dispose()
        bmp.Dispose()
        Return imgstr
    End Function

    ''' <summary>
    ''' random.Next(1, 3) returns only 1 or 2, so the result is either an addition of two numbers in
    ''' 1–99 or a product.
    ''' </summary>
    Public Shared Function RndNumber() As String
        Dim RndQuest As String = ""
        Dim x, y, z As Integer
        Dim random As Random = New Random
        x = random.Next(1, 100)

        y = random.Next(1, 100)

        z = random.Next(1, 3)
        Select Case z.ToString
            Case "1"
                RndQuest = x.ToString & " + " & y.ToString & " =  "
                RndQuest = RndQuest & "?"
            Case "2"
                ' A pair is kept when one operand is under 10 and the other is not 10. Any other
                ' pair, such as 42 x 37 or 10 x 5, is replaced by two operands in 1–9.
                If (x > 10 And y < 10) Or (x < 10 And y > 10) Or (x < 10 And y < 10) Then
                    RndQuest = x.ToString & " x " & y.ToString & " =  "
                    RndQuest = RndQuest & "?"
                Else
                    Dim xx, yy As Integer

                    xx = random.Next(1, 10)

                    yy = random.Next(1, 10)
                    RndQuest = xx.ToString & " x " & yy.ToString & " =  "
                    RndQuest = RndQuest & "?"
                End If
        End Select

        RndNumber = RndQuest


    End Function

    '创建并返回随机字母
    Public Shared Function RndChar(ByVal VcodeNum As Integer) As String
        Dim chars As String
        Dim rchar() As String
        chars = "1,2,3,4,5,6,7,8,9,A,B,C,D,E,F,G,H,J,K,L,M,N,P,Q,R,S,T,U,W,X,Y,Z"

        rchar = Split(chars, ",")
        chars = ""
        Dim y As Integer = 0
        While y <= 3
            Randomize()
            ' Four picks are made (y = 0 to 3). The Single index is rounded to an Integer, so only
            ' entries 0–25 of the list can appear.
            Dim r As Single = 25 * Rnd()
            chars = chars & rchar(r)
            y += 1
        End While

        Return chars

    End Function
    ' 处理图像的正弦扭曲
    Public Shared Function TwistImage(ByVal srcBmp As Bitmap, ByVal bXDir As Boolean, ByVal dMultValue As Double, ByVal dPhase As Double) As System.Drawing.Bitmap
        ' Each source pixel (i, j) is copied to a displaced spot in a new bitmap of the same size.
        ' Spots pushed outside are dropped, and destination pixels that nothing lands on keep the
        ' new bitmap's initial colour.
        Dim destBmp As New Bitmap(srcBmp.Width, srcBmp.Height)

        Dim dBaseAxisLen As Double
        If bXDir Then
            dBaseAxisLen = destBmp.Height
        Else
            dBaseAxisLen = destBmp.Width
        End If

        ' 扭曲图像
        For i As Integer = 0 To destBmp.Width - 1
            For j As Integer = 0 To destBmp.Height - 1
                Dim dx As Double = 0
                If bXDir Then
                    ' The angle goes once around the circle along the base axis; with height 22,
                    ' row 11 gives π. After adding the phase, Sin gives a factor in [-1, 1],
                    ' scaled by dMultValue and rounded by CInt; for example, factor 1 with
                    ' amplitude 2.6 shifts 3 px.
                    dx = PI2 * j / dBaseAxisLen
                Else
                    dx = PI2 * i / dBaseAxisLen
                End If
                dx += dPhase
                Dim dy As Double = Math.Sin(dx)
                Dim nOldX As Integer = 0
                Dim nOldY As Integer = 0

                If bXDir Then
                    nOldX = i + CInt(dy * dMultValue)
                    nOldY = j
                Else
                    nOldX = i
                    nOldY = j + CInt(dy * dMultValue)
                End If

                Dim pixColor As Color = srcBmp.GetPixel(i, j)
                If nOldX >= 0 And nOldX < destBmp.Width And nOldY >= 0 And nOldY < destBmp.Height Then
                    destBmp.SetPixel(nOldX, nOldY, pixColor)
                End If
            Next
        Next

        Return destBmp
    End Function

End Class
