' Draws the analogue dial's needle and limit markers, switches the display range and the recording
' time base, and runs the start-up, connection and shutdown of the main window. A measured value
' becomes an arc position, then an angle, and then the point where the needle line meets a scale
' circle; later drawing steps reuse the angle and line fields stored on the window. The two
' zero-setting toggles lock the other controls while a new preset is taken. At load, stored
' settings are read, a USB device (through the SI_ functions) or a serial port is opened, and the
' module is identified and its serial number checked before the polling timer is allowed to query
' it. On close, the settings are written back under the key they were read from.
Imports System.IO.Ports
Imports System.Math
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Globalization.CultureInfo
Imports System.Management
Imports System.IO.IsolatedStorage
Imports System.Xml
Imports System.Windows.Media.Animation
Imports System.Runtime


Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Finds the inner end of a thicker needle segment, three quarters of the needle's length out
    ''' from the pivot. It reads akt_winkel, so it must run after zeichne_zeiger has set that angle
    ''' for the same needle; x1 and y1 are outputs only.
    ''' </summary>
    Private Sub zeichne_zeigerdick(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        ' Needle length, as the straight-line distance from the pivot (zeiger.X1, zeiger.Y1) to
        ' the tip passed in x2/y2.
        Dim hy_zeiger As Double = ((zeiger.X1 - x2) ^ 2 + (zeiger.Y1 - y2) ^ 2) ^ 0.5

        ' The needle points along (-cos, -sin) of akt_winkel, matching how zeichne_zeiger places
        ' its point at the radius.
        x1 = zeiger.X1 - (hy_zeiger * 3 / 4) * Cos(akt_winkel * Math.PI / 180)
        y1 = zeiger.Y1 - (hy_zeiger * 3 / 4) * Sin(akt_winkel * Math.PI / 180)

    End Sub
    ''' <summary>
    ''' Turns a measured value into the needle tip (x2, y2) and stores the angle in akt_winkel and
    ''' dritterwinkel, plus the line fields m and b, for later calls. zeigerposi is ByVal, so the
    ''' clamping below does not change the caller's value.
    ''' </summary>
    Private Sub zeichne_zeiger(ByRef x2 As Double, ByRef y2 As Double, ByVal zeigerposi As Double, ByVal leuchtenummer As Integer)
        ' The value is held to 1.2 times half the range on each side: with messbereich = 2000,
        ' anything beyond ±1200 is drawn at ±1200, just past the scale ends.
        If zeigerposi < -messbereich / 2 * 1.2 Then
            zeigerposi = -messbereich / 2 * 1.2
        End If
        If zeigerposi > messbereich / 2 * 1.2 Then
            zeigerposi = messbereich / 2 * 1.2
        End If

        ' Arc length along the scale, with the centre at zero. For example, zeigerposi = 0 gives
        ' kreisbogen/2, +messbereich/2 gives kreisbogen, and the clamped maximum gives 1.1 *
        ' kreisbogen.
        position = kreisbogen / messbereich * zeigerposi + kreisbogen / 2
        ' The status lights only follow the needle while Grenzen is unchecked.
        If Grenzen.IsChecked = False Then
            leuchtenregelung(zeigerposi, leuchtenummer)
        End If
        ' Converts the arc length into degrees on a circle of the given radius, then shifts it so
        ' that position 0 lies at 90 - winkel/2 degrees.
        akt_winkel = (position / 2 / Math.PI / radius * 360 + (90 - winkel / 2))
        ' dritterwinkel = 90 - akt_winkel, so Sin(dritterwinkel) below equals Cos(akt_winkel).
        dritterwinkel = 180 - akt_winkel - 90
        Dim wurzel1, wurzel2 As Double


        ' A point at the given radius along the needle direction; together with the pivot it
        ' defines the needle line y = m*x + b.
        y_scale2 = zeiger.Y1 - Sin(akt_winkel * Math.PI / 180) * radius
        x_scale2 = zeiger.X1 - Sin(dritterwinkel * Math.PI / 180) * radius
        m = (y_scale2 - zeiger.Y1) / (x_scale2 - zeiger.X1)
        b = zeiger.Y1 - m * zeiger.X1
        ' The needle line is put into the circle (x - X1)^2 + (y - mittelpunkt_abzug)^2 =
        ' radius_scale^2. Dividing by (1 + m^2) gives x^2 + e*x + o = 0, and the two roots are
        ' -e/2 ± sqrt((e/2)^2 - o).
        Dim e = (-2 * zeiger.X1 + 2 * m * (b - mittelpunkt_abzug)) / (1 + m ^ 2)
        Dim o = (((b - mittelpunkt_abzug) ^ 2 + zeiger.X1 ^ 2 - (radius_scale) ^ 2)) / (1 + m ^ 2)
        wurzel1 = -(e / 2) + ((e / 2) ^ 2 - o) ^ 0.5
        wurzel2 = -(e / 2) - ((e / 2) ^ 2 - o) ^ 0.5

        y_scale1 = m * wurzel1 + b
        ' The line crosses the circle twice. The + root is kept unless its y lies below 300 on
        ' screen; in that case the other crossing is used.
        If y_scale1 > 300 Then
            y_scale1 = m * wurzel2 + b
            x2 = wurzel2
        Else
            x2 = wurzel1
        End If

        y2 = y_scale1
    End Sub
    ''' <summary>
    ''' Colours one status light: 1 is leuchteR, 2 is leuchteG and 3 is leuchteB; any other number,
    ''' such as the 0 passed from indexauswahl, changes nothing. The two thresholds may come in
    ''' either order.
    ''' </summary>
    Private Sub leuchtenregelung(ByVal zeigerposi As Double, ByVal leuchtenummer As Integer)
        If leuchtenummer = 1 Then
            ' Green means strictly between the yellow and red thresholds. A value exactly on a
            ' threshold matches no branch, so that light keeps its previous colour.
            If (zeigerposi < grenze_gelb_messwert And zeigerposi > grenze_rot_messwert) Or (zeigerposi > grenze_gelb_messwert And zeigerposi < grenze_rot_messwert) Then
                leuchteR.Fill = Brushes.LimeGreen
            ElseIf zeigerposi < grenze_gelb_messwert And grenze_gelb_messwert < grenze_rot_messwert Then
                leuchteR.Fill = Brushes.Yellow
            ElseIf zeigerposi < grenze_rot_messwert And grenze_rot_messwert < grenze_gelb_messwert Then
                leuchteR.Fill = Brushes.Red
            ElseIf zeigerposi > grenze_gelb_messwert And grenze_gelb_messwert > grenze_rot_messwert Then
                leuchteR.Fill = Brushes.Yellow
            ElseIf zeigerposi > grenze_rot_messwert And grenze_rot_messwert > grenze_gelb_messwert Then
                leuchteR.Fill = Brushes.Red
            End If
        ElseIf leuchtenummer = 2 Then
            If (zeigerposi < grenze_gelb_messwert And zeigerposi > grenze_rot_messwert) Or (zeigerposi > grenze_gelb_messwert And zeigerposi < grenze_rot_messwert) Then
                leuchteG.Fill = Brushes.LimeGreen
            ElseIf zeigerposi < grenze_gelb_messwert And grenze_gelb_messwert < grenze_rot_messwert Then
                leuchteG.Fill = Brushes.Yellow
            ElseIf zeigerposi < grenze_rot_messwert And grenze_rot_messwert < grenze_gelb_messwert Then
                leuchteG.Fill = Brushes.Red
            ElseIf zeigerposi > grenze_gelb_messwert And grenze_gelb_messwert > grenze_rot_messwert Then
                leuchteG.Fill = Brushes.Yellow
            ElseIf zeigerposi > grenze_rot_messwert And grenze_rot_messwert > grenze_gelb_messwert Then
                leuchteG.Fill = Brushes.Red
            End If
        ElseIf leuchtenummer = 3 Then
            If (zeigerposi < grenze_gelb_messwert And zeigerposi > grenze_rot_messwert) Or (zeigerposi > grenze_gelb_messwert And zeigerposi < grenze_rot_messwert) Then
                leuchteB.Fill = Brushes.LimeGreen
            ElseIf zeigerposi < grenze_gelb_messwert And grenze_gelb_messwert < grenze_rot_messwert Then
                leuchteB.Fill = Brushes.Yellow
            ElseIf zeigerposi < grenze_rot_messwert And grenze_rot_messwert < grenze_gelb_messwert Then
                leuchteB.Fill = Brushes.Red
            ElseIf zeigerposi > grenze_gelb_messwert And grenze_gelb_messwert > grenze_rot_messwert Then
                leuchteB.Fill = Brushes.Yellow
            ElseIf zeigerposi > grenze_rot_messwert And grenze_rot_messwert > grenze_gelb_messwert Then
                leuchteB.Fill = Brushes.Red
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the range choice in index: it sets the ±labels, messbereichµm (the labelled
    ''' half-range) and messbereich (the span the needle geometry divides by). It then redraws the
    ''' limit markers and rescales the stored slider values to the new range. An index outside 0–11
    ''' leaves the range unchanged.
    ''' </summary>
    Private Sub indexauswahl()
        Dim x_start As Double
        Dim y_start As Double
        Dim merker As Double
        x_start = 100
        y_start = 200
        ' Keeps the old range so the stored positions can be rescaled by the old/new ratio further
        ' down.
        merker = messbereichµm

        Select Case index
            Case 0
                lb_messbereichp.Content = "+30000.00µm"
                lb_messbereichm.Content = "-30000.00µm"
                messbereichµm = 30000
                ' messbereich is not always twice messbereichµm: here it is 63200 for 30000, while
                ' case 1 gives 20000 for 10000.
                messbereich = 63200
            Case 1
                lb_messbereichp.Content = "+10000.00µm"
                lb_messbereichm.Content = "-10000.00µm"
                messbereichµm = 10000
                messbereich = 20000
            Case 2
                lb_messbereichp.Content = "+3000.00µm"
                lb_messbereichm.Content = "-3000.00µm"
                messbereichµm = 3000
                messbereich = 6320
            Case 3
                lb_messbereichp.Content = "+1000.00µm"
                lb_messbereichm.Content = "-1000.00µm"
                messbereichµm = 1000
                messbereich = 2000
            Case 4
                lb_messbereichp.Content = "+300.00µm"
                lb_messbereichm.Content = "-300.00µm"
                messbereichµm = 300
                messbereich = 632
            Case 5
                lb_messbereichp.Content = "+100.00µm"
                lb_messbereichm.Content = "-100.00µm"
                messbereichµm = 100
                messbereich = 200
            Case 6
                lb_messbereichp.Content = "+30.00µm"
                lb_messbereichm.Content = "-30.00µm"
                messbereichµm = 30
                messbereich = 63.2
            Case 7
                lb_messbereichp.Content = "+10.00µm"
                lb_messbereichm.Content = "-10.00µm"
                messbereichµm = 10
                messbereich = 20
            Case 8
                lb_messbereichp.Content = "+3.00µm"
                lb_messbereichm.Content = "-3.00µm"
                messbereichµm = 3
                messbereich = 6.32
            Case 9
                lb_messbereichp.Content = "+1.00µm"
                lb_messbereichm.Content = "-1.00µm"
                messbereichµm = 1
                messbereich = 2
            Case 10
                lb_messbereichp.Content = "+0.30µm"
                lb_messbereichm.Content = "-0.30µm"
                messbereichµm = 0.3
                messbereich = 0.632
            Case 11
                lb_messbereichp.Content = "+0.10µm"
                lb_messbereichm.Content = "-0.10µm"
                messbereichµm = 0.1
                messbereich = 0.2

        End Select
        lb_aufloseung.Text = Format((messbereichµm), "####0.0µm")
        Kurt_ansatz()
        ' Limit markers are redrawn only once a maximum has been recorded. Each call passes
        ' leuchtenummer 0, so the lights are not touched; x_start and y_start are overwritten by
        ' every call and serve only as output buffers.
        If max(0) > 0 Then
            ' With Zeigeroption checked, the max/min markers follow the summed values (max_Sum,
            ' min_Sum) instead of channel A's. The channel B markers are redrawn either way.
            If Zeigeroption.IsChecked = True Then
                zeichne_zeiger(x_start, y_start, max_Sum(0), 0)
                grenze_max.X2 = x_start
                grenze_max.Y2 = y_start
                zeichne_zeiger(x_start, y_start, min_Sum(0), 0)
                grenze_min.X2 = x_start
                grenze_min.Y2 = y_start
            Else
                zeichne_zeiger(x_start, y_start, max(0), 0)
                grenze_max.X2 = x_start
                grenze_max.Y2 = y_start
                zeichne_zeiger(x_start, y_start, min(0), 0)
                grenze_min.X2 = x_start
                grenze_min.Y2 = y_start
            End If
            zeichne_zeiger(x_start, y_start, max_B(0), 0)
            grenze_max_B.X2 = x_start
            grenze_max_B.Y2 = y_start

            zeichne_zeiger(x_start, y_start, min_B(0), 0)
            grenze_min_B.X2 = x_start
            grenze_min_B.Y2 = y_start
        End If
        ' Keeps positions in step with the new scale. For example, switching from 1000 µm to 100
        ' µm multiplies y_merker and each slidemaxmin_y entry by 10.
        y_merker = y_merker * merker / messbereichµm
        slidemaxmin_y(0) = slidemaxmin_y(0) * merker / messbereichµm
        slidemaxmin_y(1) = slidemaxmin_y(1) * merker / messbereichµm
        slidemaxmin_y(2) = slidemaxmin_y(2) * merker / messbereichµm
        slidemaxmin_y(3) = slidemaxmin_y(3) * merker / messbereichµm
        ' The horizontal extremes are cleared rather than rescaled.
        slidemaxmin_x(0) = 0
        slidemaxmin_x(1) = 0
        slidemaxmin_x(2) = 0
        slidemaxmin_x(3) = 0
    End Sub
    ''' <summary>
    ''' Applies the recording time choice in indextimer, from 1000 s down to 1 s, and rescales the
    ''' slider position by the old/new time ratio, so going from 10 s to 5 s doubles x_merker. An
    ''' index outside 0–12 keeps the time and ratio unchanged.
    ''' </summary>
    Private Sub indexauswahltimer()
        Dim messzeitvorher As Double
        messzeitvorher = messzeit
        Select Case indextimer
            Case 0
                lb_timerwert.Text = "1000s"
                messzeit = 1000
            Case 1
                lb_timerwert.Text = "500s"
                messzeit = 500
            Case 2
                lb_timerwert.Text = "100s"
                messzeit = 100
            Case 3
                lb_timerwert.Text = "50s"
                messzeit = 50
            Case 4
                lb_timerwert.Text = "30s"
                messzeit = 30
            Case 5
                lb_timerwert.Text = "20s"
                messzeit = 20
            Case 6
                lb_timerwert.Text = "10s"
                messzeit = 10
            Case 7
                lb_timerwert.Text = "7s"
                messzeit = 7
            Case 8
                lb_timerwert.Text = "5s"
                messzeit = 5
            Case 9
                lb_timerwert.Text = "4s"
                messzeit = 4
            Case 10
                lb_timerwert.Text = "3s"
                messzeit = 3
            Case 11
                lb_timerwert.Text = "2s"
                messzeit = 2
            Case 12
                lb_timerwert.Text = "1s"
                messzeit = 1

        End Select
        x_merker = x_merker * messzeitvorher / messzeit
        slidemaxmin_x(0) = 0
        slidemaxmin_x(1) = 0
        slidemaxmin_x(2) = 0
        slidemaxmin_x(3) = 0
        path_schieber.Value = x_merker
        ' The time labels are rewritten only when the slider sits at 0. For example, with messzeit
        ' = 10 they read 0.0s and (0 + 1004) * 10 / 1004 = 10.0s.
        If x_merker = 0 Then
            lb_messbereichSM.Content = Format(x_merker * messzeit / 1004, "####0.0s")
            lb_messbereichSP.Content = Format((x_merker + 1004) * messzeit / 1004, "####0.0s")
        End If
    End Sub
    ''' <summary>
    ''' Moves the point (x, y) in place to where the line from the pivot through it meets a circle
    ''' centred at (zeiger.X1, mittelpunkt_abzug). It uses the same quadratic as zeichne_zeiger.
    ''' </summary>
    Private Sub rechne_grenzen_laenge(ByRef x As Double, ByRef y As Double)
        Dim mAb As Double
        Dim bAb As Double
        Dim wurzel1 As Double
        Dim wurzel2 As Double

        mAb = (y - zeiger.Y1) / (x - zeiger.X1)
        bAb = zeiger.Y1 - mAb * zeiger.X1
        Dim e = (-2 * zeiger.X1 + 2 * mAb * (bAb - mittelpunkt_abzug)) / (1 + mAb ^ 2)
        ' The circle's radius here is mittelpunkt_abzug - 85 rather than radius_scale.
        Dim o = (((bAb - mittelpunkt_abzug) ^ 2 + zeiger.X1 ^ 2 - (mittelpunkt_abzug - 85) ^ 2)) / (1 + mAb ^ 2)
        wurzel1 = -(e / 2) + ((e / 2) ^ 2 - o) ^ 0.5
        wurzel2 = -(e / 2) - ((e / 2) ^ 2 - o) ^ 0.5

        y = mAb * wurzel1 + bAb
        ' Root choice as in zeichne_zeiger, but with 600 as the y cut-off.
        If y > 600 Then
            y = mAb * wurzel2 + bAb
            x = wurzel2
        Else
            x = wurzel1
        End If


    End Sub

    ''' <summary>
    ''' Enters or leaves the channel A zero-setting mode. Entering needs a confirmed Yes; while it
    ''' is on, channel B, the pointer option, channel B zeroing, limits and recording are disabled.
    ''' Leaving reverses this and sets modulabfrage back to 0.
    ''' </summary>
    Private Sub NULLklick()
        Dim result As Integer
        If NULL.IsChecked = True Then
            ' The result is stored as an Integer and compared with the enum value, which equals 6
            ' for Yes (as does vbYes in NULLklickB).
            result = MessageBox.Show("New preset, are you sure?", "Warning", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes)
            If result = MessageBoxResult.Yes Then
                aktualisiere_alles()
                canvas_genauigkeit.Visibility = Visibility.Visible
                HMess.Visibility = Visibility.Visible
                b_kanalA.Visibility = Visibility.Hidden
                Nullen1.Visibility = Visibility.Visible
                b_kanalB.IsEnabled = False
                Zeigeroption.IsEnabled = False
                NULLB.IsEnabled = False
                Grenzen.IsEnabled = False
                REC.IsEnabled = False
                ' In sum mode the summed offset is cleared and the frame turns green; otherwise
                ' channel A's offset is cleared and the frame turns red.
                If Zeigeroption.IsChecked = True Then
                    offsetSumme = 0
                    Rectangle20.Stroke = Brushes.Green
                    Nullen1.BorderBrush = Brushes.Green
                Else
                    offset = 0
                    Rectangle20.Stroke = Brushes.Red
                    Nullen1.BorderBrush = Brushes.Red
                End If
            Else
                ' When the user declines, the toggle is unchecked so the UI matches the mode that
                ' was not entered.
                NULL.IsChecked = False
            End If
        Else
            canvas_genauigkeit.Visibility = Visibility.Hidden
            ' b_kanalA and b_kanalB are re-enabled only outside the sum display.
            If Zeigeroption.IsChecked = False Then
                b_kanalA.IsEnabled = True
                b_kanalB.IsEnabled = True
            End If
            b_kanalA.Visibility = Visibility.Visible
            Nullen1.Visibility = Visibility.Hidden
            NULLB.IsEnabled = True
            Grenzen.IsEnabled = True
            REC.IsEnabled = True
            Zeigeroption.IsEnabled = True
            ' Cleared on leaving the mode, as in NULLklickB and the demo start-up path.
            modulabfrage = 0

        End If
    End Sub
    ''' <summary>
    ''' Channel B counterpart of NULLklick. It clears offsetB, uses a blue frame and hides
    ''' Zeigeroption instead of disabling it; leaving the mode re-enables both channel buttons
    ''' unconditionally.
    ''' </summary>
    Private Sub NULLklickB()
        Dim result As Integer
        If NULLB.IsChecked = True Then
            result = MessageBox.Show("New preset, are you sure?", "Warning", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes)
            If result = vbYes Then
                aktualisiere_alles()
                canvas_genauigkeit.Visibility = Visibility.Visible
                Rectangle20.Stroke = Brushes.Blue
                offsetB = 0
                b_kanalA.IsEnabled = False
                b_kanalB.IsEnabled = False
                Nullenb.Visibility = Visibility.Visible
                Zeigeroption.Visibility = Visibility.Hidden
                NULL.IsEnabled = False
                Grenzen.IsEnabled = False
                REC.IsEnabled = False
            Else
                NULLB.IsChecked = False
            End If
        Else
            canvas_genauigkeit.Visibility = Visibility.Hidden
            b_kanalB.IsEnabled = True
            Nullenb.Visibility = Visibility.Hidden
            b_kanalA.IsEnabled = True
            Zeigeroption.Visibility = Visibility.Visible
            NULL.IsEnabled = True
            Grenzen.IsEnabled = True
            REC.IsEnabled = True
            modulabfrage = 0

        End If
    End Sub


    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        'Ausgabe der Kanalbezeichnung auf dem Formular RECORDER
        kanalbezeichnung_milli()
    End Sub
    ''' <summary>
    ''' For an AK1 module, the pointer option is reset and mo2_wechsel runs with mo2 = 3 before the
    ''' settings are saved.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If lb_modul.Content = "AK1" Then
            Zeigeroption.IsChecked = False
            Zeigeroption_Click()
            mo2 = 3
            mo2_wechsel()
        End If


        ' Saves under the same key that MainWindow_Loaded reads with XMLReader.
        xmlwriter("M1240")
    End Sub
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ident As Integer
        Me.Width = 1024
        Me.Height = 768
        ' The default span of 2000 matches range index 3 (±1000 µm) in indexauswahl.
        messbereich = 2000
        ident = RenderCapability.Tier >> 16
        ' Send priority with a one-millisecond interval, since TimeSpan(TicksPerMillisecond) is
        ' 10000 ticks.
        timer1 = New DispatcherTimer(DispatcherPriority.Send)
        timer1.Interval = New TimeSpan(TimeSpan.TicksPerMillisecond)
        AddHandler timer1.Tick, AddressOf timer_Tick
        ' clickereignis is 1 only while the stored settings are read and returns to 0 afterwards.
        clickereignis = 1
        XMLReader("M1240")
        clickereignis = 0

        If Demo_Master_merker = "Master" Then
            ' Once the COM branch of Kommunikationsaufbau has run On Error Resume Next, later
            ' errors in that method, including those from calls it makes, resume at the next
            ' statement instead of reaching this Catch.
            Try
                'Es ist min. eine Schnittstelle vorhanden
                Kommunikationsaufbau(commport)
                'COM Nummer eingetragen
            Catch ex As Exception
                MessageBox.Show("No connection to WS-Modul! Please check the cable", "Fehler",
                System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error, System.Windows.MessageBoxResult.Yes)

            End Try
            ' The timer starts even after a failed connection.
            timer1.Start()
        Else
            MesswertA.Visibility = Visibility.Visible
            MesswertB.Visibility = Visibility.Visible
            b_oeffnen.Content = "Order SELDARIO"
            modulabfrage = 0
            timer1.Start()
        End If
        ' AK1 modules get no channel B controls and switch to mo2 = 2, the mode that
        ' MainWindow_Closed changes to 3.
        If lb_modul.Content = "AK1" Then
            Zeigeroption.IsChecked = False
            Zeigeroption_Click()

            b_kanalB.Visibility = Visibility.Hidden
            NULLB.Visibility = Visibility.Hidden


            mo2 = 2
            mo2_wechsel()
        End If

    End Sub

    ''' <summary>
    ''' Returns 1 when the decoded serial number is marked in Seriennummern, otherwise 0. The table
    ''' entries are set again on every call, each keyed by HexToDec of a listed value.
    ''' </summary>
    Private Function Seriennummer_erlaubt(ByVal nummer As Integer) As Integer
        Seriennummern(HexToDec("1")) = 1
        Seriennummern(HexToDec("2")) = 1
        Seriennummern(HexToDec("3")) = 1
        Seriennummern(HexToDec("4")) = 1
        Seriennummern(HexToDec("9")) = 1
        Seriennummern(HexToDec("10")) = 1
        Seriennummern(HexToDec("11")) = 1
        Seriennummern(HexToDec("13")) = 1
        ' The loop passes the integers 17 to 37 to HexToDec, so each one is read as hex text.
        For index As Integer = 17 To 37
            Seriennummern(HexToDec(index)) = 1
        Next


        If Seriennummern(nummer) = 1 Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Reapplies the timeouts and baud rate to the already open USB handle. Only the baud-rate
    ''' status decides whether the timer starts, because it overwrites the timeout status.
    ''' </summary>
    Private Sub Kommunikationsaufbau_Neu()
        status = SI_SetTimeouts(200, 200)
        status = SI_SetBaudRate(hUSBDevice, 115200)

        If status = 0 Then
            timer1.Start()
        End If

    End Sub
    ''' <summary>
    ''' Opens the link to the module: over USB when SI_GetNumDevices reports success (status 0),
    ''' otherwise over the named serial port. It then sets the axis, reads the module name over COM,
    ''' and checks the serial number through erlaubtes_modul.
    ''' </summary>
    Private Sub Kommunikationsaufbau(ByVal commport As String)

        Dim anzahl_geraete As Integer
        Dim index As Integer

        anzahl_geraete = 0
        ' schnittstellen_merker is 0 after a USB open, so a previous USB handle is closed before
        ' reconnecting.
        If schnittstellen_merker = 0 Then
            SI_Close(hUSBDevice)
        End If


        status = SI_GetNumDevices(anzahl_geraete)

        If status = 0 Then
            ' Each product string goes into the same buffer, so only the last device's string is
            ' left for Modulerkennung.
            For index = 0 To anzahl_geraete - 1
                status = SI_GetProductString(index, DevStr(0), 0)
            Next index
            schnittstelleStr = "USB"
            hUSBDevice = Nothing
            ' Opens the last device found, the same one whose product string remains in DevStr.
            status = SI_Open(anzahl_geraete - 1, hUSBDevice)
            status = SI_SetTimeouts(200, 200)
            status = SI_SetBaudRate(hUSBDevice, 115200)
            schnittstellen_merker = 0

            Modulerkennung(ConvertToVBString(DevStr))
        Else
            schnittstelleStr = "COM"
            ' From here to the end of the method, errors are skipped, so a failed port open does
            ' not stop AchsUm or the module queries.
            On Error Resume Next
            If schnittstelle.IsOpen = True Then
                schnittstelle.Close()
            End If
            schnittstelle = New SerialPort
            schnittstelle.PortName = commport

            ' 115200 baud, 8 data bits, no parity, one stop bit, no handshake; reads wait up to
            ' 200 ms and writes up to 50 ms.
            schnittstelle.BaudRate = 115200
            schnittstelle.Handshake = Handshake.None
            schnittstelle.Parity = Parity.None
            schnittstelle.DataBits = 8
            schnittstelle.StopBits = StopBits.One
            schnittstelle.ReadTimeout = 200
            schnittstelle.WriteTimeout = 50
            schnittstelle.Open()


        End If
        AchsUm(Achsnummer)
        ' Modulerkennung senden
        If schnittstelleStr = "COM" Then
            Dim antwort As String

            antwort = comreceive("[0VN]", 0)
            ' Keeps the reply from its sixth character and drops the last one. For example, a
            ' 12-character reply yields the 6 characters from position 6 through 11.
            lb_modul.Content = Mid(antwort, 6, antwort.Length - 6)


        End If

        erlaubtes_modul()


    End Sub
    ''' <summary>
    ''' Asks the module for its serial number with "[0SN]". A reply starting "[0SN?" counts as
    ''' serial 0 and is rejected. Otherwise four characters from position 6 are decoded from hex and
    ''' checked. A rejected number shows an error and closes the window; an accepted one sets
    ''' modulabfrage = 1 and starts the timer.
    ''' </summary>
    Private Sub erlaubtes_modul()
        Dim InputString As String
        Dim Seriennummer As Integer
        Dim InputString0 As String
        Dim RecTimeout As Double
        InputString0 = "[0SN]"
        RecTimeout = 0
        InputString = comreceive(InputString0, RecTimeout)
        ' A reply that does not start with "[0SN" changes nothing: modulabfrage is untouched and
        ' the window stays open.
        If Strings.Left(InputString, 4) = "[0SN" Then
            If Strings.Left(InputString, 5) = "[0SN?" Then
                Seriennummer = 0
            Else
                InputString = Mid(InputString, 6, 4)

                Seriennummer = Seriennummer_erlaubt(HexToDec(InputString))

            End If
            If Seriennummer = 1 Then
                modulabfrage = 1
                timer1.Start()

            Else
                ' InputString holds the whole reply in the "?" case and only the four extracted
                ' characters otherwise.
                MessageBox.Show("Hardware number: " & InputString & " --> valid hardware required!", "Error",
                    System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error, System.Windows.MessageBoxResult.Yes)
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps a USB product code to an axis number and a display name; a code not listed leaves both
    ''' as they were. Several codes share "21" or "31", so lb_modul is what tells them apart.
    ''' </summary>
    Private Sub Modulerkennung(ByVal modul As String)

        If modul = "1021" Then
            Achsnummer = "21"
            lb_modul.Content = "AK1"
        End If

        If modul = "1031" Then
            Achsnummer = "31"
            lb_modul.Content = "AK2-IK1-IP1000"
        End If

        If modul = "2021" Then
            Achsnummer = "21"
            lb_modul.Content = "AK2"
        End If

        If modul = "4021" Then
            Achsnummer = "21"
            lb_modul.Content = "AK4"
        End If

        If modul = "0041" Then
            Achsnummer = "41"
            lb_modul.Content = "ADA2"
        End If

        If modul = "0031" Then
            Achsnummer = "31"
            lb_modul.Content = "AK2-IK1"
        End If

        ' Applied right away, and applied again by Kommunikationsaufbau after this returns.
        AchsUm(Achsnummer)


    End Sub

End Class
End Namespace
