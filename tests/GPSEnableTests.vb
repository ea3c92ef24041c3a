' GPSEnable and live decoding against the stand-in GPS receiver, stubs/gps-receiver.sh. The test
' process needs stubs/ptymodem.so in LD_PRELOAD, as the README's test command sets it.
Public Class GPSEnableTests
    <Fact>
    Public Sub NoReceiverIsNotFound()
        Dim gps As New GPSControl.GPSControl
        Assert.False(gps.GPSEnable(True))
        Assert.Equal("GPS Not Found", gps.GPSPortData)
    End Sub

    <Fact>
    Public Sub FindsReceiverAndFollowsItUntilDisabled()
        Dim n As Integer = 0
        Do While IO.File.Exists("/dev/ttyUSB" & n)
            n += 1
        Loop
        Dim port As String = "/dev/ttyUSB" & n
        Dim nmea As String = IO.Path.GetTempFileName
        IO.File.WriteAllLines(nmea, {"$GPRMC,225446,A,4916.45,N,12311.12,W,000.5,054.7,191194,020.3,E*68", _
            "$GPGGA,225446,4916.45,N,12311.12,W,1,05,1.5,12.0,M,-16.0,M,,*43"})
        Dim script As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/gps-receiver.sh")
        Dim receiver As Process = Process.Start("bash", script & " " & nmea & " " & n)
        Try
            Pump(5, Function() IO.File.Exists(port))
            Dim gps As New GPSControl.GPSControl
            Dim decoded As Integer = 0
            AddHandler gps.GPSDecoded, Sub(status) decoded += 1

            Assert.True(gps.GPSEnable(True))
            Assert.Equal("GPS Using " & port, gps.GPSPortData)
            decoded = 0
            Pump(3, Function() False)
            Assert.True(decoded > 0)
            Assert.Equal("225446", gps.UTCTime)
            Assert.Equal(-123.185333, gps.DecimalLongitude, 6)
            Assert.Equal("05", gps.NumberOfSatellites)

            ' Enabling again, with the port still open, scans anew and finds the same receiver.
            Assert.True(gps.GPSEnable(True))
            Assert.Equal("GPS Using " & port, gps.GPSPortData)

            Assert.True(gps.GPSEnable(False))
            Assert.Equal("GPS Not Enabled ", gps.GPSPortData)
            decoded = 0
            Pump(2, Function() False)
            Assert.Equal(0, decoded)
        Finally
            Process.Start("kill", receiver.Id.ToString).WaitForExit()
            receiver.WaitForExit()
            IO.File.Delete(nmea)
        End Try
    End Sub

    ' Runs the message loop for up to the given seconds, or until done.
    Private Shared Sub Pump(ByVal seconds As Integer, ByVal done As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(seconds)
        Do While Now < limit AndAlso Not done()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub
End Class
