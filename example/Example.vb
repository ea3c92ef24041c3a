' Example: a form that holds the GPS control, enables it at a chosen bit rate and shows what it
' decodes.
Module Example
    Sub Main()
        Application.Run(New GPSForm)
    End Sub
End Module

Public Class GPSForm
    Inherits Form
    ''' <summary>
    ''' WithEvents is what lets Gps_GPSDecoded attach through its Handles clause, and the Global
    ''' prefix makes the GPSControl namespace resolve from the root.
    ''' </summary>
    Private WithEvents Gps As New Global.GPSControl.GPSControl
    Private ReadOnly Rates As New ComboBox
    Private ReadOnly EnableButton As New Button
    Private ReadOnly Output As New TextBox

    Public Sub New()
        Text = "GPSControl example"
        ClientSize = New Size(440, 330)
        Gps.Location = New Point(10, 10)
        Rates.DropDownStyle = ComboBoxStyle.DropDownList
        ' The items are boxed Integers, so setting SelectedItem to 4800 matches by value, and
        ' EnableGps can unbox the selection with CInt.
        Rates.Items.AddRange(New Object() {1200, 2400, 4800})
        Rates.SelectedItem = 4800
        Rates.SetBounds(55, 15, 70, 21)
        ' Only the Enable button is kept in a field, because EnableGps and DisableGps switch it on
        ' and off, while Disable and About are never touched again.
        AddButton(EnableButton, "Enable", 135, AddressOf EnableGps)
        AddButton(New Button, "Disable", 235, AddressOf DisableGps)
        AddButton(New Button, "About", 335, Sub() Gps.About())
        Output.Multiline = True
        Output.ReadOnly = True
        Output.Font = New Font(FontFamily.GenericMonospace, 9)
        Output.SetBounds(10, 55, 420, 265)
        Controls.AddRange(New Control() {Gps, Rates, Output})
    End Sub

    Private Sub AddButton(ByVal b As Button, ByVal caption As String, ByVal x As Integer, ByVal click As Action)
        b.Text = caption
        b.SetBounds(x, 13, 90, 25)
        ' The lambda drops Click's sender and event arguments so that a plain parameterless Action
        ' can serve as the handler.
        AddHandler b.Click, Sub() click()
        Controls.Add(b)
    End Sub

    Private Sub EnableGps()
        ' The dropdown is a DropDownList that starts on 4800, so an item is always selected here
        ' and CInt never meets free text.
        Gps.BitRate = CInt(Rates.SelectedItem)
        ' Enable stays off while the control holds a port, until Disable.
        EnableButton.Enabled = Not Gps.GPSEnable(True)
        Output.Text = Gps.GPSPortData
    End Sub

    Private Sub DisableGps()
        ' The result of GPSEnable(False) is ignored, and Enable is offered again whatever it
        ' returns.
        Gps.GPSEnable(False)
        EnableButton.Enabled = True
        Output.Text = Gps.GPSPortData
    End Sub

    ''' <summary>
    ''' Every decode rebuilds the whole text box, with the port line first, and the Status argument
    ''' chooses the fix wording.
    ''' </summary>
    Private Sub Gps_GPSDecoded(ByVal Status As Boolean) Handles Gps.GPSDecoded
        Output.Lines = New String() {Gps.GPSPortData, _
            "Status:     " & Gps.status & If(Status, " (valid fix)", " (no valid fix)"), _
            "UTC:        " & Gps.UTCDate & " " & Gps.UTCTime, _
            "Local:      " & Gps.LocalDate & " " & Gps.LocalTime, _
            "Latitude:   " & Gps.Latitude & " " & Gps.LatitudeHemisphere & "  (" & Gps.DecimalLatitude & ")", _
            "Longitude:  " & Gps.Longitude & " " & Gps.LongitudeHemisphere & "  (" & Gps.DecimalLongitude & ")", _
            "Speed:      " & Gps.SpeedOverGround & " knots", _
            "Course:     " & Gps.CourseOverGround, _
            "Mag. var.:  " & Gps.MagneticVariation & " " & Gps.MagneticVariationDirection, _
            "Satellites: " & Gps.NumberOfSatellites, _
            "Altitude:   " & Gps.Altitude & " m"}
    End Sub
End Class
