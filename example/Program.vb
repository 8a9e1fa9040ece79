' Draws a payment slip on the base image and saves it as JPEG to the path given as the argument.
Module Program

    Sub Main(ByVal args() As String)
        Dim oSlip As New MidaVel.ImageWrapper()
        oSlip.CreateBaseImage()
        oSlip.SetImageReslution(300, 300)
        oSlip.WriteText("Biller Code: 12345", "Arial", 10, True, 15, 15)
        oSlip.WriteText("Ref: 6789 0123 45", "Arial", 10, False, 15, 45)
        oSlip.DrawLine(startX:=15, endX:=410, startY:=80, endY:=80)
        oSlip.DrawRectangle(5, 5, 414, 147)
        oSlip.SaveImage(args(0))
    End Sub

End Module
