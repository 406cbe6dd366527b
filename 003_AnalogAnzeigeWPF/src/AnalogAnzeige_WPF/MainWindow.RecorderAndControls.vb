' Switches the window between the analog gauge view and the recorder view, and runs a recording
' session. REC swaps the canvases and the visible controls. Start_rec allocates fresh sample
' buffers, resets markers and offsets, and locks the settings until it is unchecked, which unlocks
' them and redraws through arraymalen. The slider path_schieber pans the recorded path segments
' through a 1004-unit-wide window, and scroll_zu_Wert_Y shifts them vertically while it recomputes
' the shown measuring range. Several handlers do nothing while clickereignis is nonzero. Other
' handlers reconnect the port, open a file, print the recorder canvas, toggle limit lines or open
' the Kennzahlen dialog.
Imports System.Windows
Imports System
Imports System.IO.Ports
Imports System.Threading
Imports System.Threading.Timer
Imports System.Windows.Resources
Imports System.Windows.Media.Animation
Imports Microsoft.Win32.SafeHandles
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Printing
Imports System.Windows.Controls

Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Ends a recording, re-enables the controls that were locked during it, and redraws the
    ''' stored data.
    ''' </summary>
    Private Sub Start_rec_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Start_rec.Unchecked
        'Zählervariable für Rec
        merker_aufnahme = 0

        ' Pairs with stopwatch.Restart in Start_rec_Checked, so the elapsed time covers the span
        ' from the Start click to the Stop.
        stopwatch.Stop()

        'pause,ausblenden
        tb_pause.IsChecked = False

        tb_maxminstart.IsChecked = False
        ' These re-enables mirror the list that Start_rec_Checked disables, control for control.
        ' When one list changes, the other must change with it, or a control stays locked after a
        ' recording.
        b_load.IsEnabled = True
        b_oeffnen.IsEnabled = True
        b_drucken.IsEnabled = True
        REC.IsEnabled = True

        b_speichern.IsEnabled = True
        path_schieber.IsEnabled = True
        lb_aufloseung.IsEnabled = True
        b_DOWN.IsEnabled = True
        b_UP.IsEnabled = True
        b_timerdown.IsEnabled = True
        b_timerup.IsEnabled = True
        lb_timerwert.IsEnabled = True
        bereichsgrenz_erreicht()

        Start_rec.Content = "Start"

        'Dreher frei geben
        millimetercanvas.IsEnabled = True


        arraymalen()

    End Sub

    ''' <summary>
    ''' Starts a recording. It discards all buffers from the previous run, moves markers and
    ''' transforms back to their origin, locks the controls that could change scale or mode mid-run,
    ''' and restarts the stopwatch.
    ''' </summary>
    Private Sub Start_rec_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Start_rec.Checked

        'neuinitialisieren
        rec_array = Nothing
        ' New Double(1, 220000) gives two rows of 220001 values each, which is 440002 doubles or
        ' about 3.5 MB per array. Four such arrays are allocated on every start.
        rec_array_B = Nothing
        rec_array = New Double(1, (220 * 1000)) {}
        rec_array_B = New Double(1, (220 * 1000)) {}

        rec_array_linreg = Nothing
        rec_array_B_linreg = Nothing
        rec_array_linreg = New Double(1, (220 * 1000)) {}
        rec_array_B_linreg = New Double(1, (220 * 1000)) {}

        fi2_aspeicher = Nothing
        ' Upper bounds are inclusive in VB, so the fi2 stores hold 4 values (0 to 3) and the
        ' startfi stores hold 6 values (0 to 5), all starting at zero.
        fi2_aspeicher = New Double(3) {}
        fi2_bspeicher = Nothing
        fi2_bspeicher = New Double(3) {}
        startfi_a = Nothing
        startfi_a = New Double(5) {}
        startfi_b = Nothing
        startfi_b = New Double(5) {}

        ' Placing the four min/max markers at -100/-100 puts them outside the visible canvas until
        ' new extremes are found.
        fi_min.SetValue(Canvas.TopProperty, -100.0)
        fi_min.SetValue(Canvas.LeftProperty, -100.0)

        fi_max.SetValue(Canvas.TopProperty, -100.0)
        fi_max.SetValue(Canvas.LeftProperty, -100.0)

        fib_min.SetValue(Canvas.TopProperty, -100.0)
        fib_min.SetValue(Canvas.LeftProperty, -100.0)

        fib_max.SetValue(Canvas.TopProperty, -100.0)
        fib_max.SetValue(Canvas.LeftProperty, -100.0)

        ' All eight limit lines of both channels return to a left offset of 10.
        line_max_a.SetValue(Canvas.LeftProperty, 10.0)
        line_max_a2.SetValue(Canvas.LeftProperty, 10.0)
        line_min_a.SetValue(Canvas.LeftProperty, 10.0)
        line_min_a2.SetValue(Canvas.LeftProperty, 10.0)

        line_max_b.SetValue(Canvas.LeftProperty, 10.0)
        line_max_b2.SetValue(Canvas.LeftProperty, 10.0)
        line_min_b.SetValue(Canvas.LeftProperty, 10.0)
        line_min_b2.SetValue(Canvas.LeftProperty, 10.0)

        ' Both regression display options start cleared for a new recording.
        cb_rohlinreg.IsChecked = False
        cb_linreg.IsChecked = False

        'Löschen den Pfad beim Starten
        loeschepathO(1)

        ' The same toggle now reads Stop. Unchecking it runs Start_rec_Unchecked, which sets the
        ' label back to Start.
        Start_rec.Content = "Stop"

        'Buttons ausblenden
        tb_maxminstart.IsChecked = True
        'schieber zurück man beachte die vorzeichen
        path_schieber.Value = 0
        ' Setting path_schieber.Value above can already raise ValueChanged and run scroll_zu_Wert.
        ' These explicit resets also cover the Y offsets and the slidemaxmin offsets, which
        ' scroll_zu_Wert never clears, so every path and marker starts unshifted.
        x_merker = 0
        y_merker = 0
        trans.X = 0
        trans1.X = 0
        trans2.X = 0
        trans3.X = 0

        trans.Y = 0
        trans1.Y = 0
        trans2.Y = 0
        trans3.Y = 0

        trans_maxa.X = 0
        trans_mina.X = 0
        trans_maxb.X = 0
        trans_minb.X = 0
        slidemaxmin_x(0) = 0
        slidemaxmin_x(1) = 0
        slidemaxmin_x(2) = 0
        slidemaxmin_x(3) = 0

        slidemaxmin_y(0) = 0
        slidemaxmin_y(1) = 0
        slidemaxmin_y(2) = 0
        slidemaxmin_y(3) = 0

        ' This disable list must stay in step with the re-enable list in Start_rec_Unchecked.
        path_schieber.IsEnabled = False

        b_load.IsEnabled = False
        b_drucken.IsEnabled = False
        b_speichern.IsEnabled = False

        lb_aufloseung.IsEnabled = False
        b_oeffnen.IsEnabled = False
        REC.IsEnabled = False
        b_DOWN.IsEnabled = False
        b_UP.IsEnabled = False
        b_timerdown.IsEnabled = False
        b_timerup.IsEnabled = False
        lb_timerwert.IsEnabled = False


        'Zählervariable für Rec
        zaehler = 0
        ' The sample counters and the pass counter start from zero for the new buffers.
        Messwerte_pro_zaehl = 0
        offsetx = 0
        durchlauf = 0

        millimetercanvas.IsEnabled = False
        ' With no vertical shift, the range labels show the plain ±messbereichµm. Example: 25
        ' gives 25.00µm and -25.00µm, and messbereichdiff_µm is 0 to match.
        lb_messbereichp.Content = Format(messbereichµm, "####0.00µm")
        lb_messbereichm.Content = Format(-messbereichµm, "####0.00µm")
        messbereichdiff_µm = 0


        ' Restart sets the elapsed time to zero and starts counting in one call.
        stopwatch.Restart()

    End Sub

    ''' <summary>
    ''' Enters recorder view: limits off and hidden, recorder controls shown, analog_canvas swapped
    ''' for millimetercanvas, and stored data redrawn.
    ''' </summary>
    Private Sub REC_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles REC.Checked
        'Kanalzuordnung brauch ich nicht nur in Millliveriante

        Grenzen.IsChecked = False
        ' Runs after Grenzen is unchecked, so grenzen_stellen sees the limits switched off.
        grenzen_stellen()
        'kreuze rot oder nicht Bereich >x< das andere ist Maximum
        Grenzen.Visibility = Windows.Visibility.Hidden
        ' The toggle's label now offers the way back to the analog view.
        REC.Content = "Analog"
        kanalbezeichnung_milli()
        lb_aufloseung.IsEnabled = True

        ' These Visible settings mirror the Hidden settings in REC_Unchecked. tb_MaxMin is the one
        ' control that REC_Unchecked shows but this handler leaves untouched.
        b_oeffnen.Visibility = Windows.Visibility.Visible
        b_speichern.Visibility = Windows.Visibility.Visible
        b_load.Visibility = Windows.Visibility.Visible
        b_drucken.Visibility = Windows.Visibility.Visible
        'wegen slidermaxmin

        path_schieber.Visibility = Windows.Visibility.Visible
        lb_timerwert.Visibility = Windows.Visibility.Visible
        b_timerdown.Visibility = Windows.Visibility.Visible
        b_timerup.Visibility = Windows.Visibility.Visible
        cb_linreg.Visibility = Windows.Visibility.Visible
        cb_freeze.Visibility = Windows.Visibility.Visible
        cb_maxmin_man.Visibility = Windows.Visibility.Visible
        cb_rohlinreg.Visibility = Windows.Visibility.Visible
        lb_messwertx.Visibility = Windows.Visibility.Visible
        lb_messwerty.Visibility = Windows.Visibility.Visible

        ' Each canvas is hidden and disabled, or shown and enabled, together, so only one of the
        ' two views is active at a time.
        analog_canvas.Visibility = Windows.Visibility.Hidden
        analog_canvas.IsEnabled = False


        millimetercanvas.Visibility = Windows.Visibility.Visible
        millimetercanvas.IsEnabled = True

        schwarzoben.Visibility = Windows.Visibility.Visible
        Start_rec.Visibility = Windows.Visibility.Visible
        tb_pause.Visibility = Windows.Visibility.Visible

        'Kanalzuweisung zur Analogeseite
        indexauswahltimer()

        canvas_rec.Visibility = Windows.Visibility.Hidden

        arraymalen()

    End Sub

    ''' <summary>
    ''' Leaves recorder view. It drops a manual measuring range, stops any running recording, swaps
    ''' back to analog_canvas, and switches the channels back through mo1_wechsel and mo2_wechsel.
    ''' </summary>
    Private Sub REC_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles REC.Unchecked

        'Beim Start des Aufnahmemodus soll eine Meldung erscheinen, dass der manuelle Messbereich zurückgesetzt ist
        If index_merker = 1 Then
            ' index_merker = 1 marks a manual range. The user is warned before it is cleared and
            ' indexauswahl reselects the range.
            MessageBox.Show("Manual measuring range is reset!", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK)

            index_merker = 0
            indexauswahl()
        End If

        lb_aufloseung.IsEnabled = False

        Grenzen.Visibility = Windows.Visibility.Visible
        ' Setting IsChecked to False raises Start_rec_Unchecked only if a recording was running.
        ' That recording is then stopped and its controls unlocked before the view changes.
        Start_rec.IsChecked = False
        REC.Content = "Recorder"

        ' Hides the recorder-only controls that REC_Checked showed.
        b_oeffnen.Visibility = Windows.Visibility.Hidden
        tb_MaxMin.Visibility = Windows.Visibility.Visible


        b_speichern.Visibility = Windows.Visibility.Hidden
        b_load.Visibility = Windows.Visibility.Hidden
        b_drucken.Visibility = Windows.Visibility.Hidden

        'wegen slidermaxmin
        path_schieber.Visibility = Windows.Visibility.Hidden
        lb_timerwert.Visibility = Windows.Visibility.Hidden
        b_timerdown.Visibility = Windows.Visibility.Hidden
        b_timerup.Visibility = Windows.Visibility.Hidden
        cb_linreg.Visibility = Windows.Visibility.Hidden
        cb_freeze.Visibility = Windows.Visibility.Hidden
        cb_maxmin_man.Visibility = Windows.Visibility.Hidden
        cb_rohlinreg.Visibility = Windows.Visibility.Hidden
        lb_messwertx.Visibility = Windows.Visibility.Hidden
        lb_messwerty.Visibility = Windows.Visibility.Hidden


        ' Swaps back to the analog canvas, the reverse of the swap in REC_Checked.
        analog_canvas.Visibility = Windows.Visibility.Visible
        analog_canvas.IsEnabled = True

        millimetercanvas.Visibility = Windows.Visibility.Hidden
        millimetercanvas.IsEnabled = False

        schwarzoben.Visibility = Windows.Visibility.Hidden
        Start_rec.Visibility = Windows.Visibility.Hidden
        tb_pause.Visibility = Windows.Visibility.Hidden


        'Textbox Messwert auf Rot
        HMess.Foreground = Brushes.Red

        ' With the pointer option on, only the first channel is switched and Zeigeroption_Click runs.
        ' Otherwise both channels are switched.
        If Zeigeroption.IsChecked = True Then
            mo1_wechsel()

            Zeigeroption_Click()

        Else
            mo1_wechsel()
            mo2_wechsel()
        End If

        ' The yellow and red limit markers of the analog view are shown again.
        grenze_gelb.Visibility = Windows.Visibility.Visible
        grenze_rot.Visibility = Windows.Visibility.Visible

        canvas_rec.Visibility = Windows.Visibility.Visible
    End Sub


    ''' <summary>
    ''' Selecting a port stores its name in commport and reconnects at once. While clickereignis is
    ''' nonzero, selection changes are ignored.
    ''' </summary>
    Private Sub cb_com_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cb_com.SelectionChanged
        If clickereignis = 0 Then

            ' Content is read through late binding, so every item in cb_com must expose a Content
            ' property, as ComboBoxItem does.
            commport = (cb_com.SelectedItem.content).ToString()

            Kommunikationsaufbau(commport)

        End If
    End Sub


    ''' <summary>
    ''' A right click on Image1 first reconnects in Master mode. Then, if the interface string is
    ''' exactly "COM" (case-sensitive), it toggles the port and axis pickers together.
    ''' </summary>
    Private Sub Image1_PreviewMouseRightButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image1.PreviewMouseRightButtonDown

        If Demo_Master_merker = "Master" Then
            Kommunikationsaufbau(commport)
        End If

        If String.Equals(globale_methoden.schnittstelleStr, "COM") Then
            ' The toggle is decided by cb_com alone. cb_achse simply follows it.
            If cb_com.IsVisible = False Then
                cb_com.Visibility = Windows.Visibility.Visible
                cb_achse.Visibility = Windows.Visibility.Visible
            Else
                cb_com.Visibility = Windows.Visibility.Hidden
                cb_achse.Visibility = Windows.Visibility.Hidden
            End If
        End If


    End Sub


    Private Sub leuchteR_PreviewMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles leuchteR.PreviewMouseLeftButtonUp
        ' Toggles both potentiometer controls together, judged only by whether poti1 is visible.
        If poti1.IsVisible = False Then
            poti1.Visibility = Windows.Visibility.Visible
            poti2.Visibility = Windows.Visibility.Visible
        Else
            poti1.Visibility = Windows.Visibility.Hidden
            poti2.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    Private Sub leuchteR_PreviewMouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles leuchteR.PreviewMouseRightButtonUp
        ' Opens a new Kennzahlen dialog centred on the main window only when none is loaded.
        ' ShowDialog blocks until it closes. Example: main Left 100, Width 800 and dialog Width
        ' 400 give a dialog Left of 100 + 400 - 200 = 300.
        If kennzahlen_fenster.IsLoaded = False Then
            kennzahlen_fenster = New AnalogAnzeige_WPF.Kennzahlen
            kennzahlen_fenster.Left = Me.Left + (Me.Width / 2) - (kennzahlen_fenster.Width / 2)
            kennzahlen_fenster.Top = Me.Top + (Me.Height / 2) - (kennzahlen_fenster.Height / 2)
            kennzahlen_fenster.ShowDialog()
        End If

    End Sub

    Private Sub leuchteG_PreviewMouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles leuchteG.PreviewMouseRightButtonUp
        ' Same centred modal Kennzahlen dialog as the other two lamp handlers.
        If kennzahlen_fenster.IsLoaded = False Then
            kennzahlen_fenster = New AnalogAnzeige_WPF.Kennzahlen
            kennzahlen_fenster.Left = Me.Left + (Me.Width / 2) - (kennzahlen_fenster.Width / 2)
            kennzahlen_fenster.Top = Me.Top + (Me.Height / 2) - (kennzahlen_fenster.Height / 2)
            kennzahlen_fenster.ShowDialog()
        End If

    End Sub

    Private Sub leuchteB_PreviewMouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles leuchteB.PreviewMouseRightButtonUp
        ' Third copy of the same dialog opener. A change to one should be made to all three.
        If kennzahlen_fenster.IsLoaded = False Then
            kennzahlen_fenster = New AnalogAnzeige_WPF.Kennzahlen
            kennzahlen_fenster.Left = Me.Left + (Me.Width / 2) - (kennzahlen_fenster.Width / 2)
            kennzahlen_fenster.Top = Me.Top + (Me.Height / 2) - (kennzahlen_fenster.Height / 2)
            kennzahlen_fenster.ShowDialog()
        End If


    End Sub


    Private Sub cb_achse_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cb_achse.SelectionChanged
        If clickereignis = 0 Then
            ' The chosen axis number is stored and the connection is rebuilt on the current
            ' commport.
            Achsnummer = (cb_achse.SelectedItem.content).ToString()

            Kommunikationsaufbau(commport)

        End If
    End Sub

    ''' <summary>
    ''' In Master mode it lets the user pick a file. Otherwise it opens a fixed PDF from the
    ''' application's base directory. Either way the path is handed to the shell, which opens it
    ''' with the associated program.
    ''' </summary>
    Sub oeffnen() Handles b_oeffnen.Click

        Dim dateipfad As String
        Dim dateiöffnen As New Microsoft.Win32.OpenFileDialog

        dateipfad = ""
        ' On Error Resume Next skips any failing statement without a message. For example, a
        ' cancelled dialog leaves FileName empty, and the Process.Start call that follows fails
        ' silently.
        On Error Resume Next

        If Demo_Master_merker = "Master" Then
            dateiöffnen.InitialDirectory = 0
            dateiöffnen.Filter = "(*.txt,*.xls,*.bmp)|*.txt;*.xls;*.bmp|All files (*.*)|*.*"
            dateiöffnen.FilterIndex = 1
            dateiöffnen.RestoreDirectory = True
            dateiöffnen.ShowDialog()
            dateipfad = dateiöffnen.FileName
        Else
            dateiöffnen.InitialDirectory = System.AppDomain.CurrentDomain.BaseDirectory()
            dateipfad = System.AppDomain.CurrentDomain.BaseDirectory() & "\SELDARIO_Order.pdf"
        End If
        ' UseShellExecute = True lets the shell choose the program from the file's type, rather
        ' than running the path as an executable.
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(dateipfad) With {.UseShellExecute = True})


    End Sub

    ''' <summary>
    ''' Prints a snapshot of millimetercanvas. The canvas is rendered to a bitmap, wrapped in an
    ''' unstretched, centred Image, and laid out to the printable area chosen in the dialog.
    ''' </summary>
    Sub print() Handles b_drucken.Click
        Dim pd As New PrintDialog
        Dim printSize As Size
        Dim dlgResult As Boolean?
        Dim tx As String = ""
        Dim Img1 As Image = New Image()
        Dim elementRect As Rect


        pd.PageRangeSelection = PageRangeSelection.AllPages 'auswählen ob alle Seiten/einzelne drucken Sellection=Auswahl hier alle
        pd.UserPageRangeEnabled = True

        'Dialog quer Ausrichtung
        pd.PrintTicket.PageOrientation = PageOrientation.Landscape
        pd.PrintTicket.PageBorderless = PageBorderless.Borderless 'randlos drucken

        ' 1004 × 406 at 96 dpi maps one device-independent unit to one pixel. This matches the
        ' 1004-wide window in scroll_zu_Wert and the 406 height in scroll_zu_Wert_Y.
        Dim rtb As New RenderTargetBitmap(1004, 406, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)

        rtb.Render(millimetercanvas)

        Img1.Stretch = System.Windows.Media.Stretch.None
        Img1.StretchDirection = StretchDirection.Both
        Img1.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        Img1.VerticalAlignment = VerticalAlignment.Center
        Img1.Source = rtb

        dlgResult = pd.ShowDialog

        ' ShowDialog returns a nullable Boolean. A cancelled or closed dialog does not equal True,
        ' so nothing is printed.
        If dlgResult = True Then
            printSize = New Size(pd.PrintableAreaWidth, pd.PrintableAreaHeight)
            ' Measure and Arrange give the Image, which is not part of any window, a layout size
            ' before PrintVisual. Stretch.None keeps it at bitmap size, centred in that area.
            Img1.Measure(printSize)
            elementRect = New Rect(printSize)
            Img1.Arrange(elementRect)
            pd.PrintVisual(Img1, "SELDARIO_Druck")
        End If
    End Sub

    ''' <summary>
    ''' timer1 stops while the slider is held and restarts when it is released, so the periodic
    ''' update does not move the view during a drag.
    ''' </summary>
    Private Sub path_schieber_PreviewMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles path_schieber.PreviewMouseDown
        'Timer anhalten beim schieben
        timer1.Stop()

    End Sub

    Private Sub path_schieber_PreviewMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles path_schieber.PreviewMouseUp
        'Timer fortsetzten nach schieben
        timer1.Start()
    End Sub

    Private Sub path_schieber_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles path_schieber.ValueChanged
        scroll_zu_Wert()
    End Sub


    ''' <summary>
    ''' Pans the recorded segments. Segment i is kept visible only if it overlaps the window from
    ''' Value to Value + 1004, that is, its start X is below the right edge and its end X in
    ''' XY_werte(1, i) is above the left edge. Visible segments are shifted left by Value.
    ''' </summary>
    Private Sub scroll_zu_Wert()
        Dim i As Integer
        If clickereignis = 0 Then

            ' pathobjekte counts segments stored from index 1 upward.
            For i = 1 To pathobjekte

                If path_schieber.Value + 1004 > pathfigursammlung(i).StartPoint.X And path_schieber.Value < XY_werte(1, i) Then
                    ' Channel A is drawn when messwertoperator1 is nonzero or the pointer option
                    ' is on. Channel B is drawn only when messwertoperator2 is nonzero and the
                    ' pointer option is off.
                    If (messwertoperator1 <> 0 Or Zeigeroption.IsChecked = True) Then
                        pathsammlung(i).Visibility = Windows.Visibility.Visible

                        pathtranslatetransform(i).X = -path_schieber.Value
                        If fi_max.Visibility = Windows.Visibility.Visible Then
                            trans.X = -path_schieber.Value
                        End If
                        If fi_min.Visibility = Windows.Visibility.Visible Then
                            trans1.X = -path_schieber.Value
                        End If

                        ' The limit-line transforms add their own dragged offsets,
                        ' slidemaxmin_x(0) to (3), on top of the scroll shift, so a dragged line
                        ' keeps its place relative to the data.
                        trans_maxa.X = -path_schieber.Value + slidemaxmin_x(0)
                        trans_mina.X = -path_schieber.Value + slidemaxmin_x(1)

                    End If
                    If (messwertoperator2 <> 0 And Zeigeroption.IsChecked = False) Then
                        pathsammlung_B(i).Visibility = Windows.Visibility.Visible

                        pathtranslatetransform_B(i).X = -path_schieber.Value
                        If fib_max.Visibility = Windows.Visibility.Visible Then
                            trans2.X = -path_schieber.Value
                        End If
                        If fib_min.Visibility = Windows.Visibility.Visible Then
                            trans3.X = -path_schieber.Value
                        End If

                        trans_maxb.X = -path_schieber.Value + slidemaxmin_x(2)
                        trans_minb.X = -path_schieber.Value + slidemaxmin_x(3)

                    End If

                Else
                    ' Segments outside the window are hidden, under the same channel conditions
                    ' used for showing them.
                    If (messwertoperator1 <> 0 Or Zeigeroption.IsChecked = True) Then
                        pathsammlung(i).Visibility = Windows.Visibility.Hidden
                    End If
                    If (messwertoperator2 <> 0 And Zeigeroption.IsChecked = False) Then
                        pathsammlung_B(i).Visibility = Windows.Visibility.Hidden
                    End If


                End If
            Next i
            x_merker = path_schieber.Value

            ' The edge labels convert canvas units to seconds, with 1004 units equal to messzeit.
            ' Example: messzeit 60 and Value 502 show 30.0s at the left edge and 90.0s at the
            ' right.
            lb_messbereichSM.Content = Format(Math.Round(path_schieber.Value) * messzeit / 1004, "####0.0s")
            lb_messbereichSP.Content = Format((Math.Round(path_schieber.Value) + 1004) * messzeit / 1004, "####0.0s")
        End If


    End Sub

    ''' <summary>
    ''' Shifts the segments inside the current horizontal window, plus any visible min/max markers,
    ''' vertically by -posY. It then recomputes the range labels for the shifted view. posY is
    ''' untyped, so it is converted at each use.
    ''' </summary>
    Private Sub scroll_zu_Wert_Y(ByRef posY)
        Dim i As Integer

        If clickereignis = 0 Then
            For i = 1 To pathobjekte
                If path_schieber.Value + 1004 + 0 > pathfigursammlung(i).StartPoint.X And path_schieber.Value < XY_werte(1, i) + 0 Then

                    If (messwertoperator1 <> 0 Or Zeigeroption.IsChecked = True) Then

                        pathtranslatetransform(i).Y = -posY

                    End If
                    If (messwertoperator2 <> 0 And Zeigeroption.IsChecked = False) Then
                        pathtranslatetransform_B(i).Y = -posY
                    End If

                    ' Unlike the path shifts above, these marker shifts do not check the channel
                    ' conditions. Only marker visibility decides.
                    If fi_max.Visibility = Windows.Visibility.Visible Then
                        trans.Y = -posY
                    End If
                    If fi_min.Visibility = Windows.Visibility.Visible Then
                        trans1.Y = -posY
                    End If
                    If fib_max.Visibility = Windows.Visibility.Visible Then
                        trans2.Y = -posY
                    End If
                    If fib_min.Visibility = Windows.Visibility.Visible Then
                        trans3.Y = -posY
                    End If

                End If
            Next i
            ' The 406-unit canvas height spans 2 × messbereichµm. Example: messbereichµm 10 and
            ' posY -40.6 give a shift of 2, so the upper bound is 12, the lower bound -8, and
            ' messbereichdiff_µm is 2.
            messbereichp_µm = (messbereichµm * 2 * -posY) / 406 + messbereichµm
            messbereichm_µm = (messbereichµm * 2 * -posY) / 406 - messbereichµm
            messbereichdiff_µm = messbereichp_µm - messbereichµm
            lb_messbereichp.Content = Format(messbereichp_µm, "####0.00µm")
            lb_messbereichm.Content = Format(messbereichm_µm, "####0.00µm")
        End If


    End Sub

    ''' <summary>
    ''' Shows the limit lines for the active channels and locks channel, zero, pointer and REC
    ''' controls while limits are tracked. MaxMin_Unchecked undoes every one of these changes.
    ''' </summary>
    Private Sub MaxMin_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tb_MaxMin.Checked
        tb_maxminstart.Visibility = Windows.Visibility.Visible


        ' With the pointer option on, channel A's lines are drawn green. Without it, the same
        ' lines are drawn black when channel A is active. Channel B's lines keep their stroke.
        If Zeigeroption.IsChecked = True Then
            grenze_max.Visibility = Windows.Visibility.Visible
            grenze_min.Visibility = Windows.Visibility.Visible
            lb_max.Visibility = Windows.Visibility.Visible
            lb_min.Visibility = Windows.Visibility.Visible


            grenze_max.Stroke = Brushes.Green
            grenze_min.Stroke = Brushes.Green

        End If
        If messwertoperator1 <> 0 And Zeigeroption.IsChecked = False Then

            grenze_max.Visibility = Windows.Visibility.Visible
            grenze_min.Visibility = Windows.Visibility.Visible
            lb_max.Visibility = Windows.Visibility.Visible
            lb_min.Visibility = Windows.Visibility.Visible


            grenze_max.Stroke = Brushes.Black
            grenze_min.Stroke = Brushes.Black
        End If
        If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then

            grenze_max_B.Visibility = Windows.Visibility.Visible
            grenze_min_B.Visibility = Windows.Visibility.Visible
            lb_max_B.Visibility = Windows.Visibility.Visible
            lb_min_B.Visibility = Windows.Visibility.Visible


        End If

        b_kanalA.IsEnabled = False
        b_kanalB.IsEnabled = False


        Zeigeroption.IsEnabled = False
        NULL.IsEnabled = False
        NULLB.IsEnabled = False
        REC.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Leaving limit tracking reverses every lock and marker set when it was checked, then runs
    ''' Zeigeroption_Click.
    ''' </summary>
    Private Sub MaxMin_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles tb_MaxMin.Unchecked
        grenze_max.Visibility = Windows.Visibility.Hidden
        grenze_min.Visibility = Windows.Visibility.Hidden

        grenze_max_B.Visibility = Windows.Visibility.Hidden
        grenze_min_B.Visibility = Windows.Visibility.Hidden
        tb_maxminstart.Visibility = Windows.Visibility.Hidden


        lb_max.Visibility = Windows.Visibility.Hidden
        lb_min.Visibility = Windows.Visibility.Hidden

        lb_max_B.Visibility = Windows.Visibility.Hidden
        lb_min_B.Visibility = Windows.Visibility.Hidden

        b_kanalA.IsEnabled = True
        b_kanalB.IsEnabled = True


        Zeigeroption.IsEnabled = True
        NULL.IsEnabled = True
        NULLB.IsEnabled = True
        REC.IsEnabled = True
        ' tb_maxminstart is hidden above. Unchecking it as well keeps it from staying checked
        ' while out of sight.
        tb_maxminstart.IsChecked = False

        Zeigeroption_Click()
    End Sub
End Class
End Namespace
