' Holds one GDI+ bitmap and a Graphics drawing surface on it as shared state. Both stay Nothing
' until CreateBaseImage decodes a base64 JPEG from an XML resource and creates them. The text,
' rectangle and line methods then draw in black on that surface, SetImageReslution changes its
' DPI, and SaveImage writes it out as JPEG, so CreateBaseImage must run before any of them.
' CreateTemplate stands apart: it builds a new 300 DPI bitmap from image files on disk, saves it
' and returns it as base64 without touching the shared fields.
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Xml.Linq

''' <summary>
''' Creates new Images, manipulates Images, draws lines on Images
''' This is basically a GDI wrapper class for System.Drawing for the
''' needs of this library.
''' </summary>
Public Class ImageWrapper

    ''' <summary>
    ''' Owned by this instance and replaced and disposed only by CreateBaseImage.
    ''' </summary>
    Private oBM As Bitmap
    Private oGraphics As Graphics

    Public Sub WriteText(ByVal sText As String, ByVal sFont As String, _
                ByVal iFontSize As Integer, ByVal Bold As Boolean, ByVal x As Integer, ByVal y As Integer)
        Dim objFont As Font

        ' Without a surface this shows a message box and draws nothing, instead of throwing as the
        ' other drawing methods do.
        If Not oGraphics Is Nothing Then
            If Bold Then
                objFont = New Font(sFont, iFontSize, FontStyle.Bold)
            Else
                objFont = New Font(sFont, iFontSize)
            End If

            oGraphics.DrawString(sText, objFont, Brushes.Black, x, y)
            objFont.Dispose()
        Else
            MsgBox("Error in DrawLine WriteText. oGraphics has not be instantiated")
        End If
    End Sub

    Public Sub DrawRectangle(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        If Not oGraphics Is Nothing Then
            oGraphics.DrawRectangle(Pens.Black, New Rectangle(x, y, width, height))
        Else
            Throw New Exception("Error in DrawLine. oGraphics has not been instantiated.")
        End If
    End Sub

    ''' <summary>
    ''' Arguments arrive as both X values then both Y values and are reordered into GDI's start
    ''' point, end point form.
    ''' </summary>
    Public Sub DrawLine(ByVal startX As Integer, ByVal endX As Integer, ByVal startY As Integer, ByVal endY As Integer)
        If Not oGraphics Is Nothing Then
            oGraphics.DrawLine(Pens.Black, startX, startY, endX, endY)
        Else
            Throw New Exception("Error in DrawLine. oGraphics has not been instantiated.")
        End If
    End Sub

    Public Sub SetImageReslution(ByVal xDIP As Single, ByVal yDIP As Single)
        If Not oBM Is Nothing Then
            oBM.SetResolution(xDIP, yDIP)
        Else
            Throw New Exception("Error in SetImageReslution. oBM has not been instantiated.")
        End If
    End Sub

    Public Sub CreateBaseImage()
        Dim b64String As String
        Dim sBase64String As String
        Dim buffer() As Byte
        Dim xdoc As XDocument
        xdoc = XDocument.Parse(My.Resources.DEFT_BaseImage)

        sBase64String = xdoc.Element("BaseImage").Element("Base64String").Value
        ' Base64 uses '+', and FromBase64String skips whitespace, so a '+' stored as a space would
        ' otherwise be dropped and the bytes would decode wrongly.
        b64String = sBase64String.Replace(" ", "+")
        buffer = Convert.FromBase64String(b64String)
        ' GDI+ may read the stream as long as the Bitmap lives, so it is not closed here.
        Dim ioStream As New IO.MemoryStream(buffer)
        ' Releases any earlier surface so repeated calls don't leak it; the Graphics goes first
        ' because it draws onto the bitmap.
        If Not oGraphics Is Nothing Then oGraphics.Dispose()
        If Not oBM Is Nothing Then oBM.Dispose()
        oBM = New Bitmap(ioStream, False) 'True uses embedded color management (default is false).
        oGraphics = Graphics.FromImage(oBM)

    End Sub

    Public Sub SaveImage(ByVal strFile As String)
        If Not oBM Is Nothing Then
            oBM.Save(strFile, ImageFormat.Jpeg)
        Else
            Throw New Exception("Error in SaveImage. oBM has not been instantiated.")
        End If
    End Sub

    Public Function CreateTemplate(ByVal sPath As String) As String
        Dim nWidth As Single = 18.0
        Dim nHeight As Single = 6.7
        Dim oImage As Drawing.Image
        Dim sBase64String As String = ""

        ' The factor is about 300 / 2.54, the pixels per centimetre at the 300 DPI set below, so
        ' 18 by 6.7 becomes 2125.98 by 791.34, and the Integer conversions round that to 2126 by
        ' 791 pixels.
        nWidth = nWidth * 118.11023399999999
        nHeight = nHeight * 118.11023399999999

        ' This local bitmap hides the field of the same name.
        Dim oBM As New Bitmap(CType(nWidth, Integer), CType(nHeight, Integer), Imaging.PixelFormat.Format32bppArgb)
        oBM.SetResolution(300, 300)

        Using oGraphics As Graphics = Graphics.FromImage(oBM)
            oGraphics.Clear(Color.White)
            Dim objFont As New Font("Arial", 8)

            ' Each image is disposed right after drawing so its file is not kept open.
            oImage = Bitmap.FromFile("C:\Development\Images\Sized\DEFT.jpg")
            oGraphics.DrawImage(oImage, 10, 10)
            oImage.Dispose()
            oImage = Bitmap.FromFile("C:\Development\Images\Sized\POST.jpg")
            oGraphics.DrawImage(oImage, 10, 350)
            oImage.Dispose()
            oImage = Bitmap.FromFile("C:\Development\Images\Sized\Computer.jpg")
            oGraphics.DrawImage(oImage, 55, 475)
            oImage.Dispose()
            oImage = Bitmap.FromFile("C:\Development\Images\Sized\Phone.jpg")
            oGraphics.DrawImage(oImage, 59, 575)
            oImage.Dispose()
            oImage = Bitmap.FromFile("C:\Development\Images\Sized\BPAY.jpg")
            oGraphics.DrawImage(oImage, 62, 660)
            oImage.Dispose()

            ' The border is inset by one pixel so it stays wholly inside the bitmap.
            oGraphics.DrawRectangle(Pens.Black, New Rectangle(1, 1, nWidth - 2, nHeight - 2))
            objFont.Dispose()
        End Using
        oBM.Save(sPath, ImageFormat.Jpeg)

        ' The same bitmap is encoded again in memory to produce the returned string.
        Using ms As New IO.MemoryStream()
            oBM.Save(ms, ImageFormat.Jpeg)
            Dim byteImage As Byte() = ms.ToArray()
            sBase64String = Convert.ToBase64String(byteImage)
        End Using
        oBM.Dispose()
        oBM = Nothing

        Return sBase64String

    End Function

End Class
