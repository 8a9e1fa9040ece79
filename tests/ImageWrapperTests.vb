''' <summary>
''' Tests MidaVel.ImageWrapper by checking pixel brightness in its saved output rather than exact
''' image content. Each drawing test goes through DrawOnBaseImage, which creates the base image,
''' runs the drawing calls, saves a JPEG to a unique temporary file and loads it back. IsDark then
''' counts a pixel as drawn when its brightness is below 0.5. The template test changes the
''' process-wide working directory and restores it afterwards.
''' </summary>
Public Class ImageWrapperTests

    ' Runs the drawing calls on the base image, saves it as JPEG and loads the saved file back.
    Private Function DrawOnBaseImage(ByVal draw As Action(Of MidaVel.ImageWrapper)) As Bitmap
        Dim wrapper As New MidaVel.ImageWrapper()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        wrapper.CreateBaseImage()
        draw(wrapper)
        wrapper.SaveImage(sFile)
        ' Reading the bytes first keeps Bitmap from holding the file open, so the delete below can
        ' succeed; the stream is left undisposed because Bitmap reads from it for its whole
        ' lifetime.
        Dim bytes As Byte() = File.ReadAllBytes(sFile)
        File.Delete(sFile)
        Return New Bitmap(New MemoryStream(bytes))
    End Function

    Private Function IsDark(ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer) As Boolean
        Return bmp.GetPixel(x, y).GetBrightness() < 0.5
    End Function

    <Fact>
    Public Sub WriteTextOnBaseImageIsSavedAsJpeg()
        Using bmp As Bitmap = DrawOnBaseImage(Sub(w) w.WriteText("MMMM", "Arial", 20, True, 10, 10))
            Assert.Equal(New Size(425, 158), bmp.Size)
            Dim dark As Integer = 0
            ' This region covers four 20-point bold letters starting at (10, 10), so more than 50
            ' dark pixels shows the text was drawn.
            For x As Integer = 10 To 110
                For y As Integer = 10 To 50
                    If IsDark(bmp, x, y) Then dark += 1
                Next
            Next
            Assert.True(dark > 50, "dark pixels where the text was written: " & dark)
        End Using
    End Sub

    <Fact>
    Public Sub DrawRectangleDrawsAnOutline()
        Using bmp As Bitmap = DrawOnBaseImage(Sub(w) w.DrawRectangle(20, 20, 100, 60))
            ' (20, 50) lies on the left edge and (70, 50) lies inside, so the rectangle must be an
            ' outline, not a fill.
            Assert.True(IsDark(bmp, 20, 50))
            Assert.False(IsDark(bmp, 70, 50))
        End Using
    End Sub

    <Fact>
    Public Sub DrawLineRunsFromStartToEnd()
        Using bmp As Bitmap = DrawOnBaseImage(Sub(w) w.DrawLine(startX:=0, endX:=400, startY:=120, endY:=120))
            Assert.True(IsDark(bmp, 200, 120))
            ' A point 10 pixels above the line at y 120 must stay light, so the line is thin.
            Assert.False(IsDark(bmp, 200, 110))
        End Using
    End Sub

    <Fact>
    Public Sub CallsBeforeCreateBaseImageThrow()
        Dim wrapper As New MidaVel.ImageWrapper()
        ' Assert.Throws passes only when the thrown type is exactly Exception, not a subclass.
        Assert.Throws(Of Exception)(Sub() wrapper.DrawRectangle(0, 0, 10, 10))
        Assert.Throws(Of Exception)(Sub() wrapper.DrawLine(0, 10, 0, 10))
        Assert.Throws(Of Exception)(Sub() wrapper.SetImageReslution(300, 300))
        Assert.Throws(Of Exception)(Sub() wrapper.SaveImage(Path.Combine(Path.GetTempPath(), "never.jpg")))
    End Sub

    <Fact>
    Public Sub CreateTemplateReadsLogosAndReturnsTheJpegAsBase64()
        Dim sOldDir As String = Environment.CurrentDirectory
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(sDir)
        Environment.CurrentDirectory = sDir
        Try
            ' Under Mono on Linux these are plain file names in the working directory.
            For Each sLogo As String In {"DEFT", "POST", "Computer", "Phone", "BPAY"}
                ' Blank 8x8 images are enough, because the test only needs the logo files to exist
                ' and load.
                Using logo As New Bitmap(8, 8)
                    logo.Save("C:\Development\Images\Sized\" & sLogo & ".jpg", Imaging.ImageFormat.Jpeg)
                End Using
            Next
            Dim sBase64 As String = New MidaVel.ImageWrapper().CreateTemplate(Path.Combine(sDir, "template.jpg"))
            Assert.True(File.Exists(Path.Combine(sDir, "template.jpg")))
            Using bmp As New Bitmap(New MemoryStream(Convert.FromBase64String(sBase64)))
                Assert.Equal(New Size(2126, 791), bmp.Size)
                ' At x 1 the pixel must be dark while the centre stays light.
                Assert.True(IsDark(bmp, 1, 400))
                Assert.False(IsDark(bmp, 1000, 400))
            End Using
        Finally
            Environment.CurrentDirectory = sOldDir
            Directory.Delete(sDir, True)
        End Try
    End Sub

End Class
