Imports System.Threading
Public Class GPSControl
    Private m_Latitude As String
    Private m_Longitude As String
    Private m_UTCTime As String
    Private m_LatitudeHemisphere As String
    Private m_LongitudeHemisphere As String
    Private m_UTCDate As String
    Private m_CourseOverGround As String
    Private m_SpeedOverGround As String
    Private m_MagneticVariation As String
    Private m_MagneticVariationDirection As String
    Private m_LocalTime As String
    Private m_LocalDate As String
    Private m_Status As String
    Private m_DecimalLat As Double
    Private m_DecimalLon As Double
    Private m_Altitude As String
    Private m_NumberOfSatellites As String
    Private m_DateSeparator As String
    Dim GPSSerialPort As New IO.Ports.SerialPort
    ''' <summary>
    ''' True only when the RMC status is "A".
    ''' </summary>
    Event GPSDecoded(ByVal Status As Boolean)
    Public GPSFound As Boolean
    Public GPSPortData As String
    '
    'This routine takes the value of enable and performs
    'the needed actions to start using the GPS by finding
    'the correct com port.  It returns True if the GPS
    'device can be found and True if it is disabled,
    'false otherwise.
    '
    Public Function GPSEnable(ByVal Enable As Boolean) As Boolean
        ' Reset first so a success from an earlier scan is not taken as finding a device on this
        ' one.
        GPSFound = False
        With GPSSerialPort
            Dim portnames() As String
            portnames = IO.Ports.SerialPort.GetPortNames
            If Enable Then
                ' A port left open by an earlier call is closed first, because SerialPort will not
                ' change PortName while it is open.
                Timer1.Enabled = False
                If .IsOpen Then
                    .Close()
                End If
                Dim i As Integer
                For i = 0 To portnames.Length - 1
                    .PortName = portnames(i)
                    ' Ports that are busy or cannot be opened are skipped quietly. The IsOpen test
                    ' below decides whether to try the port.
                    Try
                        .Open()
                    Catch ex As Exception

                    End Try
                    If .IsOpen() Then
                        GPSPortData = "Trying " & .PortName
                        Timer1.Enabled = True
                        Me.Refresh()
                        ' Only Timer1.Tick reads the port, so the timer has to be enabled before
                        ' waiting here.
                        If WaitForGPS() Then
                            ' Leaving the loop keeps this port open and the timer running. That
                            ' port becomes the one in use.
                            Exit For
                        Else
                            ' The port is closed before the next one is tried, because SerialPort
                            ' will not change PortName while it is open.
                            .Close()
                            Timer1.Enabled = False
                        End If
                    End If
                Next
                ' With no ports at all the loop never runs, GPSFound stays False, and "GPS Not
                ' Found" is reported.
                If GPSFound = True Then
                    GPSPortData = "GPS Using " & .PortName
                    Return True
                Else
                    GPSPortData = "GPS Not Found"
                    Return False
                End If
            Else
                GPSPortData = "GPS Not Enabled "
                Timer1.Enabled = False
                If .IsOpen Then
                    .Close()
                End If
                GPSFound = False
                ' Disabling counts as success, so True here does not mean a device was found.
                Return True
            End If
        End With
    End Function
    '
    'Wait for the GPS to be found.  It will be considered
    'found as soon as we see a complete data record from the
    'GPS.  If we don't find a complete one within 3 seconds
    'we consider the GPS device to not be there.
    '
    Private Function WaitForGPS() As Boolean
        Dim timeout As Long
        ' A tick is 100 ns, so 30,000,000 ticks is the 3 second limit per port.
        timeout = Now.Ticks + 30000000
        Do While Now.Ticks < timeout
            If GPSFound Then
                Exit Do
            End If
            Thread.Sleep(1)
            ' DoEvents lets Timer1.Tick run on this same UI thread while we wait. Without it no
            ' data is read, GPSStream never sets GPSFound, and every port times out.
            Application.DoEvents()
        Loop
        Return GPSFound
    End Function
    '
    'Return the status from the last GPRMC message.
    '
    Public ReadOnly Property status() As String
        Get
            Return m_Status
        End Get
    End Property
    ''' <summary>
    ''' ReadOnly value of the latitude from the last GPRMC message
    ''' </summary>
    ''' <value>latitude in the format: ddmm.mmmmm</value>
    ''' <returns>String</returns>
    ''' <remarks>Format of latitude returned is: ddmm.mmmmm</remarks>
    Public ReadOnly Property Latitude() As String
        Get
            Return m_Latitude
        End Get
    End Property

    ''' <summary>
    ''' ReadOnly value of the longitude from the last GPRMC message
    ''' </summary>
    ''' <value>longitude in the format: dddmm.mmmmm</value>
    ''' <returns>String</returns>
    ''' <remarks>Format of longitude returned is: dddmm.mmmmm</remarks>
    Public ReadOnly Property Longitude() As String
        Get
            Return m_Longitude
        End Get
    End Property
    '
    'These properties allow access to the variables which
    'represent the individual pieces of data making up the
    'record.
    '
    ''' <summary>
    ''' Returns current UTC time from the GPS in format: hhmmss.ss
    ''' </summary>
    ''' <value>UTC TIME in format hhmmss.ss</value>
    ''' <returns>string</returns>
    ''' <remarks>time readings are UTC format: hhmmss.ss</remarks>
    Public ReadOnly Property UTCTime() As String
        Get
            Return m_UTCTime
        End Get
    End Property
    ''' <summary>
    ''' Returns the hemisphere containing the latitude
    ''' </summary>
    ''' <value>ReadOnly values will be N for northern or S for southern</value>
    ''' <returns>string</returns>
    ''' <remarks>Only histical hemispheres will be N or S</remarks>
    Public ReadOnly Property LatitudeHemisphere() As String
        Get
            Return m_LatitudeHemisphere
        End Get
    End Property
    ''' <summary>
    ''' Identifies hemisphere containing longitude
    ''' </summary>
    ''' <value>ReadOnly valid values are E for Eastern and W for Western</value>
    ''' <returns>string</returns>
    ''' <remarks>Historical values for longitude hemisphere are W or E</remarks>
    Public ReadOnly Property LongitudeHemisphere() As String
        Get
            Return m_LongitudeHemisphere
        End Get
    End Property
    ''' <summary>
    ''' Identifies current UTC date of the GPS
    ''' </summary>
    ''' <value>readonly value returns Universal Time date in format DDMMYY</value>
    ''' <returns>string</returns>
    ''' <remarks>Date format in NMEA messages was DDMMYY prior to 1/1/1971,
    ''' and will return to DDMMYY on 1/1/2100.</remarks>
    Public ReadOnly Property UTCDate() As String
        Get
            Return m_UTCDate
        End Get
    End Property
    ''' <summary>
    ''' Identifies the direction of travel from the position each
    ''' RMC message is received to the position the next RMC message
    ''' is received.
    ''' </summary>
    ''' <value>Expressed in the form DDD.DD</value>
    ''' <returns>string</returns>
    ''' <remarks>String is returned in the form DDD.DD to a precision
    ''' of 0.01 degree.  This value is only provided when the vehicle
    ''' is moving, and North is considered to be 0, East is 90 West is
    ''' -90, and South may be either 180 or -180.</remarks>
    Public ReadOnly Property CourseOverGround() As String
        Get
            Return m_CourseOverGround
        End Get
    End Property
    ''' <summary>
    ''' Returns the speed in knots from one RMC message to the next.
    ''' </summary>
    ''' <value>Format returned is SSS.SS</value>
    ''' <returns>String</returns>
    ''' <remarks>String returned has a format of SSS.SS with a 0.01
    ''' knot precision</remarks>
    Public ReadOnly Property SpeedOverGround() As String
        Get
            Return m_SpeedOverGround
        End Get
    End Property
    ''' <summary>
    ''' Magnetic variation from the last GPRMC message, empty when the GPS leaves it out.
    ''' </summary>
    ''' <value>Historically represented magnetic variation up to
    ''' 5 digits of precision.</value>
    ''' <returns>string</returns>
    ''' <remarks>It is pretty obviously not necessary for land based users.
    ''' It is also exremely limiting for marine users of high precision GPS
    ''' systems.  True course is so much more useful.</remarks>
    Public ReadOnly Property MagneticVariation() As String
        Get
            Return m_MagneticVariation
        End Get
    End Property
    ''' <summary>
    ''' Direction of the magnetic variation from the last GPRMC message.
    ''' </summary>
    ''' <value>Direction is 'E' or 'W'.</value>
    ''' <returns>string</returns>
    Public ReadOnly Property MagneticVariationDirection() As String
        Get
            Return m_MagneticVariationDirection
        End Get
    End Property
    ''' <summary>
    ''' returns local time based on current TimeZone and DST settings
    ''' </summary>
    ''' <value>local time in format: hh:mm:ss</value>
    ''' <returns>string</returns>
    ''' <remarks>This value is computed off of UTC time</remarks>
    Public ReadOnly Property LocalTime() As String
        Get
            Return m_LocalTime
        End Get
    End Property
    ''' <summary>
    ''' returns local date based on current TimeZone and DST settings
    ''' </summary>
    ''' <value>date in format mm/dd/yyyy</value>
    ''' <returns>string</returns>
    ''' <remarks>This value is computed off of UTC date</remarks>
    Public ReadOnly Property LocalDate() As String
        Get
            Return m_LocalDate
        End Get
    End Property
    ''' <summary>
    ''' Set the bit rate of the GPS data stream
    ''' </summary>
    ''' <value>valid rates are 1200, 2400, and 4800</value>
    ''' <remarks>4800 is the default value.  Normally will not need
    ''' to change this.  See GPS manual for information regarding
    ''' changes in bit rate</remarks>
    Public Property BitRate() As Integer
        Get
            Return GPSSerialPort.BaudRate
        End Get
        Set(ByVal value As Integer)
            ' Set this before GPSEnable so the port scan uses the new rate.
            GPSSerialPort.BaudRate = value
        End Set
    End Property
    '
    'Display an informational message for the user
    'telling the user who wrote the control and how
    'to find the source code.
    '
    Public Sub About()
        MsgBox("Copyright Alex Sample, 2009-2011" & vbCrLf & vbCrLf & _
        "Source Code for this control will be found on the CDROM that accompanies my book" & vbCrLf & _
        "Visual Basic Programmer's Guide to Serial Communications 4." & vbCrLf & vbCrLf & _
        "See www.serialbooks.example for ordering information.")

    End Sub
    '
    'Concatanate the GPS Data to what we've already
    'seen.  If we have a complete NMEA GPRMC and GPGGA message
    'then try to decode and extract that message.
    '
    Public Sub GPSStream(ByVal GPSData As String)
        ' Static keeps partial sentences between timer ticks, one buffer per control instance.
        Static stream As String = ""
        Dim delim() As Char = ",".ToCharArray
        Dim rmcstart As Integer
        Dim rmcend As Integer
        Dim ggastart As Integer
        Dim ggaend As Integer

        Dim GPSStr As String
        Dim parsed() As String
        Dim ggasplit() As String
        Dim DateComponent As String
        Dim TimeComponent As String
        Dim DecimalPosition As Integer
        Dim AllDateTime As Date
        '
        'Don't let our list of characters from the GPS device
        'grow without bounds.  If  we haven't processed a complete
        'record in 500 bytes, get rid of what we have.  Keep a
        'bit of buffer to make sure we don't accidentally miss
        'a data record.
        '
        If stream.Length > 500 Then
            stream = ""
        End If
        stream = stream & GPSData
        Try
            '
            'See if we have a complete record.  Sometimes,
            'this goes wrong and we get junk once in a while,
            'so assume anything that throws an exception is
            'connected with the GPS and just throw away the
            'accumulated buffer and try again when we get another
            'GPS record.
            '
            rmcstart = InStr(stream, "GPRMC")
            ggastart = InStr(stream, "GPGGA")
            If rmcstart > 0 Then
                rmcend = InStr(rmcstart, stream, vbCrLf)
            End If
            If ggastart > 0 Then
                ggaend = InStr(ggastart, stream, vbCrLf)
            End If

            ' Both sentences need their terminating CrLf before anything is decoded. A finished
            ' RMC is kept until a finished GGA arrives as well.
            If rmcend > 0 And ggaend > 0 Then
                ' Raised with the whole buffer before parsing, so it fires even when parsing then
                ' fails.
                RaiseEvent NMEA0183Data(stream)
                GPSStr = stream.Substring(rmcstart)
                parsed = GPSStr.Split(delim)

                ' The lock pairs with the SyncLock in the NumberOfSatellites, Altitude and decimal
                ' position getters.
                SyncLock Me
                    ' RMC fields are 1 time hhmmss, 2 status, 3 latitude, 4 N/S, 5 longitude, 6
                    ' E/W, 7 speed in knots, 8 course, 9 date ddmmyy, 10 magnetic variation, 11 E/W
                    ' with the checksum after it. A short record throws here,
                    ' the outer Catch clears the buffer, and fields already assigned keep their
                    ' new values.
                    m_UTCTime = parsed(1)
                    m_Status = parsed(2)
                    m_Latitude = parsed(3)
                    m_LatitudeHemisphere = parsed(4)
                    m_Longitude = parsed(5)
                    m_LongitudeHemisphere = parsed(6)
                    m_SpeedOverGround = parsed(7)
                    m_CourseOverGround = parsed(8)
                    m_UTCDate = parsed(9)
                    m_MagneticVariation = parsed(10)
                    m_MagneticVariationDirection = parsed(11).Split("*"c, ControlChars.Cr)(0)
                    '
                    'Get the UTC date and time 
                    '
                    ' An empty or invalid time or date, as a receiver without a fix may send, leaves
                    ' the local time and date empty.
                    Try
                        TimeComponent = m_UTCTime.Substring(0, 2) & ":" & m_UTCTime.Substring(2, 2) _
                        & ":" & m_UTCTime.Substring(4, 2)
                        ' Date "150611" becomes "06/15/2011" when the separator is "/". The century is
                        ' always taken as 20.
                        DateComponent = m_UTCDate.Substring(2, 2) & m_DateSeparator & m_UTCDate.Substring(0, 2) _
                        & m_DateSeparator & "20" & m_UTCDate.Substring(4, 2)
                        '
                        'Compute local time
                        '
                        ' Time "123519.00" becomes "12:35:19". The same separator is used to build
                        ' the text and to give the format, so the two agree.
                        AllDateTime = Date.ParseExact(DateComponent & " " & TimeComponent, _
                        "MM" & m_DateSeparator & "dd" & m_DateSeparator & "yyyy HH:mm:ss", _
                        System.Globalization.CultureInfo.InvariantCulture)
                        m_LocalTime = TimeZone.CurrentTimeZone.ToLocalTime(AllDateTime).ToLongTimeString
                        m_LocalDate = TimeZone.CurrentTimeZone.ToLocalTime(AllDateTime).ToShortDateString
                    Catch ex As Exception
                        m_LocalTime = ""
                        m_LocalDate = ""
                    End Try
                    '
                    'Get the latitude and longitude in decimal degrees
                    '
                    ' A receiver without a fix leaves both fields empty, and the decimal position
                    ' keeps its last value. NMEA writes a period whatever the culture, so the minutes
                    ' are read in the invariant culture.
                    If Latitude <> "" And Longitude <> "" Then
                        m_DecimalLat = CDbl(Latitude.Substring(0, 2)) + Double.Parse(Latitude.Substring(2), _
                        System.Globalization.CultureInfo.InvariantCulture) / 60.0
                        ' Southern latitudes are stored as negative values.
                        If LatitudeHemisphere = "S" Then
                            m_DecimalLat = -1 * m_DecimalLat
                        End If
                        ' The number of longitude degree digits varies, so degrees are everything up
                        ' to two digits before the point. "01131.000" gives 11 + 31.000/60 = 11.5167.
                        ' With no point IndexOf is -1, the Substring throws, and the buffer is
                        ' dropped.
                        DecimalPosition = Longitude.IndexOf(".")
                        m_DecimalLon = CDbl(Longitude.Substring(0, DecimalPosition - 2)) + Double.Parse(Longitude.Substring(DecimalPosition - 2), _
                        System.Globalization.CultureInfo.InvariantCulture) / 60.0
                        ' Western longitudes are stored as negative values.
                        If LongitudeHemisphere = "W" Then
                            m_DecimalLon = -1 * m_DecimalLon
                        End If
                    End If
                    '
                    'Ggasplit() contains the fairly esoteric, but very
                    'GPS specific info contained in the GPGGA message
                    '
                    GPSStr = stream.Substring(ggastart)
                    ggasplit = GPSStr.Split(delim)
                    m_NumberOfSatellites = ggasplit(7)
                    m_Altitude = ggasplit(9)

                End SyncLock
                ' Only status "A" reports a valid fix.
                If m_Status = "A" Then
                    RaiseEvent GPSDecoded(True)
                Else
                    RaiseEvent GPSDecoded(False)
                End If
                ' Any complete RMC plus GGA pair counts as finding the device, whether or not the
                ' fix is valid.
                GPSFound = True
                ' InStr finds the first occurrence. Clearing the buffer stops the same sentences
                ' from being decoded again, and also drops any text that came after them.
                stream = ""
            End If
        Catch ex As Exception
            '
            'if something goes wrong get rid of our input buffer
            'and toss the exception away.
            '
            stream = ""
        End Try


    End Sub
    ''' <summary>
    ''' Returns the number of satellites available at
    ''' last update (currently once per second)
    ''' </summary>
    ''' <value>Number of satellites 0 to 12</value>
    ''' <returns>string</returns>
    ''' <remarks>0 indicates GPS system not locked onto satellite.</remarks>
    Public ReadOnly Property NumberOfSatellites() As String
        Get
            SyncLock Me
                Return m_NumberOfSatellites
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns altitude above sea level, not geoid, based on last update.
    ''' </summary>
    ''' <value>Above sea level in meters.  Will be in 0.01 meter precision.</value>
    ''' <returns>string</returns>
    Public ReadOnly Property Altitude() As String
        Get
            SyncLock Me
                Return m_Altitude
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Returns the GPS portion of a position specification in decimal
    ''' </summary>
    ''' <value>latitude in format dd.yyyyyy to >.000001 degree precision</value>
    ''' <returns>double</returns>
    ''' <remarks>DD.MMMMM to DD.YYYYYY conversion is done automatically.#
    ''' I note that most people think and locate in this format.
    ''' Southern latitudes are negative.</remarks>
    Public ReadOnly Property DecimalLatitude() As Double
        Get
            SyncLock Me
                Return m_DecimalLat
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Returns GPS portion of a position specification in decimal
    ''' </summary>
    ''' <value>longitude in format ddd.yyyyyy to >.000001 degree precision</value>
    ''' <returns>double</returns>
    ''' <remarks>DDD.MMMMM to DDD.YYYYYY conversion is done automatically
    ''' Western longitudes are negative.  Longitude values are in triple
    ''' digit format whenever necessary.</remarks>
    Public ReadOnly Property DecimalLongitude() As Double
        Get
            SyncLock Me
                Return m_DecimalLon
            End SyncLock
        End Get
    End Property
    Public Sub New()
        Me.InitializeComponent()
        ' Read once at construction. Later culture changes do not affect date building or parsing.
        m_DateSeparator = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
        GPSPortData = "GPS Not Enabled"
        With GPSSerialPort
            ' These settings apply to whichever port GPSEnable opens later. PortName is set there.
            .BaudRate = 4800
            .StopBits = IO.Ports.StopBits.One
            .Parity = IO.Ports.Parity.None
            .RtsEnable = True
            .DtrEnable = True
        End With
    End Sub
    Public Event NMEA0183Data(ByVal GPSStream As String)
    '
    'Every time the timer expires read whatever the GPS
    'has sent so far and pass it on to be decoded.
    '
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        With GPSSerialPort
            ' The timer ticks every 200 ms on the UI thread. Decoding and both events therefore
            ' run on that thread.
            If .BytesToRead > 0 Then
                GPSStream(.ReadExisting())
            Else
                Application.DoEvents()
            End If
        End With
    End Sub
End Class
