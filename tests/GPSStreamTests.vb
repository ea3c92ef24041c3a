' Decoding of NMEA text that a caller hands to GPSStream.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class GPSStreamTests
    ''' <summary>
    ''' Both records end in CRLF and carry the same time, 123519, so together they form one fix.
    ''' </summary>
    Const Rmc As String = "$GPRMC,123519,A,4807.038,N,01131.000,E,022.4,084.4,150611,003.1,W*67" & vbCrLf
    Const Gga As String = "$GPGGA,123519,4807.038,N,01131.000,E,1,08,0.9,545.4,M,46.9,M,,*47" & vbCrLf

    <Fact>
    Public Sub DecodesPairSplitOverCalls()
        Dim gps As New GPSControl.GPSControl
        Dim decoded As New List(Of Boolean)
        Dim data As New List(Of String)
        AddHandler gps.GPSDecoded, Sub(status) decoded.Add(status)
        AddHandler gps.NMEA0183Data, Sub(text) data.Add(text)
        ' The control is expected to come with a default background image.
        Assert.NotNull(gps.BackgroundImage)

        ' The pair is fed in three pieces, with the cuts falling inside the RMC record and inside
        ' the GGA record, so nothing may decode until the third call completes the GGA.
        gps.GPSStream(Rmc.Substring(0, 30))
        gps.GPSStream(Rmc.Substring(30) & Gga.Substring(0, 20))
        Assert.Empty(decoded)
        gps.GPSStream(Gga.Substring(20))

        Assert.Equal({True}, decoded)
        ' NMEA0183Data is expected to fire once, with the full text of both records joined.
        Assert.Equal({Rmc & Gga}, data)
        Assert.Equal("123519", gps.UTCTime)
        Assert.Equal("A", gps.status)
        Assert.Equal("4807.038", gps.Latitude)
        Assert.Equal("N", gps.LatitudeHemisphere)
        Assert.Equal("01131.000", gps.Longitude)
        Assert.Equal("E", gps.LongitudeHemisphere)
        Assert.Equal("022.4", gps.SpeedOverGround)
        Assert.Equal("084.4", gps.CourseOverGround)
        Assert.Equal("150611", gps.UTCDate)
        Assert.Equal("003.1", gps.MagneticVariation)
        Assert.Equal("W", gps.MagneticVariationDirection)
        ' 4807.038 is 48 degrees plus 7.038/60, which gives 48.1173, and 01131.000 gives 11 +
        ' 31/60 = 11.516667.
        Assert.Equal(48.1173, gps.DecimalLatitude, 4)
        Assert.Equal(11.516667, gps.DecimalLongitude, 6)
        Assert.Equal("08", gps.NumberOfSatellites)
        Assert.Equal("545.4", gps.Altitude)
        ' Date 150611 and time 123519 mean 15 June 2011 at 12:35:19 UTC, which is converted to the
        ' machine's zone and formatted in the current culture, just as LocalTime and LocalDate
        ' should be.
        Dim local As Date = New Date(2011, 6, 15, 12, 35, 19, DateTimeKind.Utc).ToLocalTime
        Assert.Equal(local.ToLongTimeString, gps.LocalTime)
        Assert.Equal(local.ToShortDateString, gps.LocalDate)
    End Sub

    <Fact>
    Public Sub SouthernAndWesternPositionsAreNegative()
        ' NMEA always writes a period, also where the culture's decimal separator is a comma.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The de-DE culture uses a comma as its decimal separator.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim gps As New GPSControl.GPSControl
            gps.GPSStream("$GPRMC,081836,A,3351.600,S,15112.000,W,000.0,360.0,130998,011.3,E*75" & vbCrLf & Gga)
            ' 3351.600 S is 33 + 51.6/60 = 33.86, negated for the south, and 15112.000 W is 151 +
            ' 12/60 = 151.2, negated for the west.
            Assert.Equal(-33.86, gps.DecimalLatitude, 6)
            Assert.Equal(-151.2, gps.DecimalLongitude, 6)
        Finally
            ' The thread's culture is restored even when an assertion fails.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub InvalidFixAndJunkRecords()
        Dim gps As New GPSControl.GPSControl
        Dim decoded As New List(Of Boolean)
        AddHandler gps.GPSDecoded, Sub(status) decoded.Add(status)

        ' Status V in place of A still decodes, but the event reports False.
        gps.GPSStream(Rmc.Replace(",A,", ",V,") & Gga)
        Assert.Equal({False}, decoded)

        ' A receiver without a fix leaves the position empty, and is still found.
        gps.GPSFound = False
        gps.GPSStream("$GPRMC,,V,,,,,,,,,,N*53" & vbCrLf & "$GPGGA,,,,,,0,00,99.99,,,,,,*48" & vbCrLf)
        Assert.Equal({False, False}, decoded)
        Assert.True(gps.GPSFound)
        Assert.Equal("", gps.Latitude)

        ' Malformed records raise no event, and the valid pair that follows still decodes with
        ' True.
        gps.GPSStream("$GPRMC,junk" & vbCrLf & "$GPGGA,1" & vbCrLf)
        Assert.Equal({False, False}, decoded)
        gps.GPSStream(Rmc & Gga)
        Assert.Equal({False, False, True}, decoded)
        Assert.Equal("A", gps.status)
        Assert.Equal("08", gps.NumberOfSatellites)
    End Sub
End Class
