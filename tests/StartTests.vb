<Collection("App")>
Public Class StartTests
    <Fact>
    Public Sub MainWindowStartsWithShippedSettingsAndMap()
        Assert.NotNull(AppFixture.frmMain)
        ' TorreRio_Settings.xml places the bot at 60, 90 and points the bot at this machine.
        Assert.Equal(60S, tbpBotPose.Location.X)
        Assert.Equal(90S, tbpBotPose.Location.Y)
        Assert.Equal("127.0.0.1", ipRobot_IPAddress.ToString)
        ' Every wall pixel of TorreRio_Map.bmp (green byte 0) is an occupied cell, and no other.
        Using bmpShipped As New Bitmap("TorreRio_Map.bmp")
            Assert.Equal(bmpShipped.Width, intMapWidth)
            Assert.Equal(bmpShipped.Height, intMapHeight)
            For intX As Integer = 0 To intMapWidth - 1
                For intY As Integer = 0 To intMapHeight - 1
                    Assert.Equal(bmpShipped.GetPixel(intX, intY).G = 0, boolOccupiedCell(intBestParticle, intX, intY))
                Next
            Next
        End Using
        Assert.Contains("subInitialize: START", AppFixture.ftnLog())
    End Sub
End Class
