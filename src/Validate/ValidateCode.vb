Imports System.Drawing
Imports System.Web

Namespace Validate
Public Class ValidateCode
    ''' <summary>
    ''' Cryptographic generator shared by all instances; it only supplies seeds for the Random
    ''' objects below.
    ''' </summary>
    Private Shared ReadOnly SeedSource As New System.Security.Cryptography.RNGCryptoServiceProvider()
    '不可预测的种子
    Private Shared Function NewSeed() As Integer
        Dim bytes(3) As Byte
        SeedSource.GetBytes(bytes)
        ' Masking off the sign bit keeps the seed in 0 to Integer.MaxValue.
        Return BitConverter.ToInt32(bytes, 0) And Integer.MaxValue
    End Function
    Public Function CreateRandomCode(ByVal codeCount As Integer) As String
        Dim numbers() As Integer
        Dim digits() As Integer
        Dim index As Integer
        ' ReDim gives codeCount + 1 slots; only the first codeCount are filled and read.
        ReDim numbers(codeCount)
        ReDim digits(codeCount)
        Dim result As String = ""
        Dim r As New Random(NewSeed())
        ' The upper bound leaves room for codeCount additions of 10000. For example, with
        ' codeCount 4 the start stays below MaxValue - 40000, so the last seed cannot overflow.
        Dim seed As Integer = r.Next(0, Integer.MaxValue - (10000 * (codeCount)))
        Dim seeds(codeCount) As Integer
        For index = 0 To codeCount - 1
            seed = seed + 10000
            seeds(index) = seed
        Next
        '构造codeCount个数字
        For index = 0 To codeCount - 1
            Dim ro As New Random(seeds(index))
            ' For codeCount 4 the minimum is 10000, so each number has at least five digits;
            ' codeCount of 10 or more makes CInt overflow.
            Dim minimum As Integer = CInt(Math.Pow(10, codeCount))
            numbers(index) = ro.Next(minimum, Integer.MaxValue)
        Next
        ' Pick one random digit from each number
        For index = 0 To codeCount - 1
            Dim strro As String = numbers(index).ToString
            Dim len As Integer = strro.Length
            Dim ro As New Random(NewSeed())
            ' Any position from 0 to len - 1; the picked digit is 0 to 9.
            Dim pos As Integer = ro.Next(0, len)
            digits(index) = Integer.Parse(strro.Substring(pos, 1))
        Next
        For index = 0 To codeCount - 1
            result = result & digits(index).ToString()
        Next
        Return result
    End Function
    '生成图片
    Public Sub CreateImage(ByVal checkCode As String)

        '建立Bitmap对象。 

        Dim Img As Bitmap = New Bitmap(CInt(Math.Ceiling(checkCode.Length * 12.5)), 20)

        '建立Graphic对象。 

        Dim g As Graphics = Graphics.FromImage(Img)


        ' Finally disposes g and Img even if drawing or writing the response throws.
        Try

            '定义Random对象。 

            Dim random As Random = New Random()

            g.Clear(Color.White)

            Dim i As Integer

            ' Draws 25 silver noise lines behind the text.
            For i = 0 To 24

                Dim x1 As Integer = random.Next(Img.Width)

                Dim x2 As Integer = random.Next(Img.Width)

                Dim y1 As Integer = random.Next(Img.Height)

                Dim y2 As Integer = random.Next(Img.Height)

                g.DrawLine(Pens.Silver, x1, y1, x2, y2)

            Next

            Dim font12 As Font = New Font("Arial", 12, (FontStyle.Regular))

            Dim rectangle As Rectangle = New Rectangle(0, 0, Img.Width, Img.Height)

            Dim brush As System.Drawing.Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(rectangle, Color.Blue, Color.DarkRed, 1.2F, True)

            g.DrawString(checkCode, font12, brush, 3, 2)
            font12.Dispose()
            brush.Dispose()

            ' Scatters 25 randomly coloured pixels over the drawn text.
            For i = 0 To 24

                Dim x As Integer = random.Next(Img.Width)

                Dim y As Integer = random.Next(Img.Height)

                Img.SetPixel(x, y, Color.FromArgb(random.Next()))

            Next

            ' Inset by one pixel so the border lies inside the bitmap.
            g.DrawRectangle(Pens.Silver, 0, 0, Img.Width - 1, Img.Height - 1)

            Dim ms As New System.IO.MemoryStream()

            Img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)

            ' Clearing first leaves only the JPEG bytes in the response; this needs a current HTTP
            ' request.
            HttpContext.Current.Response.Clear()

            HttpContext.Current.Response.ContentType = "image/jpeg"

            HttpContext.Current.Response.BinaryWrite(ms.ToArray())
            ms.Dispose()

        Finally

            g.Dispose()

            Img.Dispose()

        End Try

    End Sub
End Class
End Namespace
