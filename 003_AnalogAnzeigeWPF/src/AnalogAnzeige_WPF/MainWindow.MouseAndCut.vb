' Handles the analog gauge window's mouse and toggle input. It starts and stops max/min tracking
' and can append the recorded extremes to a text file. It lets the user drag limit lines and zero
' points on the dial, shows readings under the cursor on the recorded chart, and cuts a time range
' out of the recording with an undo. A zero-point drag runs as press, move and release: the press
' adds the current reading to an offset, each move recomputes the reading from the pointer's arc
' position, and the release subtracts the final reading. A cut likewise spans right-button down,
' move and up on the chart frame, with a backup of the sample arrays taken on the first press and
' restored by the undo checkbox. All handlers share window fields such as grenzen_zaehler,
' linreg_start, zaehler and the rec_array buffers.
Imports System.Windows.Markup
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization


Namespace AnalogAnzeige_WPF
    Partial Public Class MainWindow
        Inherits Window

        'Start Zeichnen
        Private Sub tb_maxminstart_Checked(sender As Object, e As RoutedEventArgs) Handles tb_maxminstart.Checked
            tb_maxminstart.Content = "Stop"

            'Initialisieren
            max_Sum(0) = Format(messwertsumme, "#####0.000")
            ' Each pair keeps the value in index 0 and zero in index 1, stored as formatted
            ' strings with three decimals; for example, a sum of 12.3456 is stored as "12.346".
            max_Sum(1) = Format(0, "##0.000")
            ' Min starts equal to max, so both extremes begin at the reading current when tracking
            ' starts.
            min_Sum(0) = max_Sum(0)
            min_Sum(1) = Format(0, "##0.000")

            max(1) = Format(0, "##0.000")
            max(0) = Format(messwert1, "#####0.000")
            max(1) = Format(0, "##0.000")
            min(0) = max(0)
            min(1) = Format(0, "##0.000")

            max_B(0) = Format(messwert2, "#####0.000")
            max_B(1) = Format(0, "##0.000")
            min_B(0) = max_B(0)
            min_B(1) = Format(0, "##0.000")

            ' The start value for pointer A depends on Zeigeroption: the summed reading when it is
            ' checked, otherwise channel 1.
            If Zeigeroption.IsChecked = True Then
                fi2_aspeicher(1) = messwertsumme
            Else
                fi2_aspeicher(1) = messwert1
            End If
            fi2_a = 0
            fi2_b = 0

            fi2_bspeicher(1) = messwert2


        End Sub
        'Stop Zeichnen
        Private Sub tb_maxminstart_Unchecked(sender As Object, e As RoutedEventArgs) Handles tb_maxminstart.Unchecked
            Dim datei As String
            Dim antwort As Integer
            tb_maxminstart.Content = "Start"
            ' The prompt appears only when at least one channel flag equals -1, the integer value
            ' of True in VB.
            If mm_A = -1 Or mm_B = -1 Or mm_sum = -1 Then
                antwort = MessageBox.Show("Max/Min-Wert/e abspeichern?", "Frage", MessageBoxButton.YesNo, MessageBoxImage.Question)
                Select Case antwort
                    Case vbYes

                        ' The file sits in the application's base directory and is appended to, so
                        ' each confirmed stop adds one line.
                        datei = AppDomain.CurrentDomain.BaseDirectory & "\Max-Min.txt"
                        Dim ifo As New System.IO.FileInfo(datei)
                        ' FileInfo.AppendText creates the file if it does not exist yet.
                        Using sw As StreamWriter = ifo.AppendText()
                            ' Each record starts with the time and unit, then for each flagged
                            ' channel a label followed by max and min separated by semicolons; the
                            ' Sum min has no trailing semicolon.
                            sw.Write("Messung: " & Date.Now & "  in µm;")

                            If mm_A = -1 Then
                                sw.Write("  A;  ")
                                sw.Write(max(0) & ";")
                                sw.Write(min(0) & ";")
                            End If

                            If mm_B = -1 Then
                                sw.Write("  B;  ")
                                sw.Write(max_B(0) & ";")
                                sw.Write(min_B(0) & ";")
                            End If

                            If mm_sum = -1 Then
                                sw.Write("  Sum;  ")
                                sw.Write(max_Sum(0) & ";")
                                sw.Write(min_Sum(0))
                            End If

                            sw.Write(Environment.NewLine)
                            sw.Close()
                        End Using

                    Case Else

                End Select

            End If
        End Sub
        'Grenzen Faktoren
        Private Sub poti1_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double)) Handles poti1.ValueChanged
            ' Factor is 1 plus one hundredth of the slider value; for example, 25 gives 1.25 and 0
            ' gives exactly 1.
            poti1_faktor = 0.01 * poti1.Value + 1

        End Sub
        Private Sub poti2_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double)) Handles poti2.ValueChanged
            poti2_faktor = 0.01 * poti2.Value + 1

        End Sub
        'HMess HIGHLIGHT
        Private Sub HMess_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles HMess.MouseLeftButtonDown

            ' Resets the colour selector and outlines the display in orange.
            rot_oder_gelb = 0

            Rectangle20.Stroke = Brushes.Orange

            ' Only when no limit or zero-point edit mode is active does a click cycle the decimals
            ' from 0 to 1 to 2 and back to 0; any other format string is left unchanged.
            If Grenzen.IsChecked = False And NULL.IsChecked = False And NULLB.IsChecked = False Then
                If format_stellen = "###0" Then
                    format_stellen = "###0.0"
                ElseIf format_stellen = "###0.0" Then
                    format_stellen = "###0.00"
                ElseIf format_stellen = "###0.00" Then
                    format_stellen = "###0"
                End If
            End If
        End Sub

        'Linken Mausklick bei Grenzen und Nullpunkte
        Private Sub analog_canvas_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles analog_canvas.PreviewMouseDown


            Dim mauspos As Point
            Dim steigung_gelb As Double
            Dim steigung_gelb_0 As Double
            Dim steigung_rot As Double
            Dim steigung_rot_0 As Double
            Dim welche_y_rot As Double
            Dim welche_y_gelb As Double


            ' For each limit line, takes slope m and intercept b of y = m*x + b, then solves x =
            ' (y - b) / m at the pointer's Y. The line whose x is nearer the pointer's X is
            ' picked. For example, a line from (0,0) to (10,10) has m = 1 and b = 0; a pointer at
            ' (4,6) gives x = 6, a distance of 2.
            If Grenzen.IsChecked = True Then
                mauspos = Mouse.GetPosition(Me)
                welche_grenze = mauspos.X
                steigung_gelb = (grenze_gelb.Y2 - grenze_gelb.Y1) / (grenze_gelb.X2 - grenze_gelb.X1)
                steigung_rot = (grenze_rot.Y2 - grenze_rot.Y1) / (grenze_rot.X2 - grenze_rot.X1)
                steigung_gelb_0 = grenze_gelb.Y1 - steigung_gelb * grenze_gelb.X1
                steigung_rot_0 = grenze_rot.Y1 - steigung_rot * grenze_rot.X1
                welche_y_rot = (mauspos.Y - steigung_rot_0) / steigung_rot
                welche_y_gelb = (mauspos.Y - steigung_gelb_0) / steigung_gelb

                If Math.Abs(welche_grenze - welche_y_gelb) < Math.Abs(welche_grenze - welche_y_rot) Then
                    ' grenzen_zaehler 0 selects yellow and 1 selects red; the move handler reads
                    ' it to know which line to drag.
                    grenzen_zaehler = 0
                    grenzen_zeichnen(grenze_gelb_x, grenze_gelb_y)
                Else
                    grenzen_zaehler = 1
                    grenzen_zeichnen(grenze_rot_x, grenze_rot_y)

                End If
            End If

            If NULL.IsChecked = True Then
                mauspos = Mouse.GetPosition(Me)
                welche_grenze = mauspos.X - Me.Left
                nullpunkte_zeichnen(null_x, null_y)
                If Zeigeroption.IsChecked = False Then 'Anzeige Wert Null Punkt A
                    HMess.Content = Format(messwert1, format_stellen)
                    ' The offset is raised by the reading at press here and lowered by the reading
                    ' at release, so it changes by old minus new. For example, 5.00 at press and
                    ' 2.00 at release raise it by 3.00.
                    offset = offset + messwert1
                Else
                    HMess.Content = Format(messwertsumme, format_stellen)
                    offsetSumme = offsetSumme + messwertsumme
                End If
            End If

            'Anzeige Wert Null Punkt Rand
            If NULLB.IsChecked = True Then
                mauspos = Mouse.GetPosition(Me)
                welche_grenze = mauspos.X - Me.Left
                nullpunkte_zeichnen(nullb_x, nullb_y)
                MMess.Content = Format(messwert2, format_stellen)
                offsetB = offsetB + messwert2
            End If


        End Sub

        'MausMove bei Grenzen und Nullpunkte
        Private Sub analog_canvas_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles analog_canvas.PreviewMouseMove
            Dim punkt As Point
            punkt = Mouse.GetPosition(Me)


            ' While the left button is held, the line is redrawn and its arc position is converted
            ' to a reading with (pos - kreisbogen/2) * messbereich / kreisbogen. The arc middle
            ' maps to 0 and the ends to plus or minus half the range. For example, kreisbogen 200,
            ' messbereich 100 and pos 150 give 25.
            If Grenzen.IsChecked = True And grenzen_zaehler = 0 And Mouse.LeftButton = MouseButtonState.Pressed Then 'Die gelbe Grenze

                grenzen_zeichnen(grenze_gelb_x, grenze_gelb_y) 'Koordinaten der Grenzen probieren
                grenze_gelb_messwert = (kreisbogen_position(grenze_gelb_x, grenze_gelb_y) - kreisbogen / 2) * messbereich / kreisbogen
                HMess.Content = Format(grenze_gelb_messwert, format_stellen)
            End If
            If Grenzen.IsChecked = True And grenzen_zaehler = 1 And Mouse.LeftButton = MouseButtonState.Pressed Then 'Die rote Grenze
                grenzen_zeichnen(grenze_rot_x, grenze_rot_y) 'Koordinaten der Grenzen probieren
                grenze_rot_messwert = (kreisbogen_position(grenze_rot_x, grenze_rot_y) - kreisbogen / 2) * messbereich / kreisbogen
                MMess.Content = Format(grenze_rot_messwert, format_stellen)
            End If

            ' Dragging zero point A writes messwert1 directly, so the shown reading follows the
            ' pointer during the drag.
            If NULL.IsChecked = True And Mouse.LeftButton = MouseButtonState.Pressed Then
                nullpunkte_zeichnen(null_x, null_y)
                messwert1 = (kreisbogen_position(null_x, null_y) - kreisbogen / 2) * messbereich / kreisbogen
                HMess.Content = Format(messwert1, format_stellen)

            End If
            If NULLB.IsChecked = True And Mouse.LeftButton = MouseButtonState.Pressed Then
                nullpunkte_zeichnen(nullb_x, nullb_y)
                messwert2 = (kreisbogen_position(nullb_x, nullb_y) - kreisbogen / 2) * messbereich / kreisbogen

                MMess.Content = Format(messwert2, format_stellen)
            End If


        End Sub

        'ENTER Rechteck
        Private Sub rahmen_rec_MouseEnter(sender As Object, ByVal e As MouseEventArgs) Handles rahmen_rec.MouseEnter
            ' When the chart is frozen the cursor signals horizontal scrolling only; otherwise it
            ' signals movement in all directions.
            If cb_freeze.IsChecked = True Then
                Me.millimetercanvas.Cursor = Cursors.ScrollWE
            Else
                Me.millimetercanvas.Cursor = Cursors.ScrollAll
            End If
            lb_messwertx.Visibility = Visibility.Visible
            lb_messwerty.Visibility = Visibility.Visible

        End Sub

        'LEAVE
        Private Sub rahmen_rec_MouseLeave(sender As Object, ByVal e As MouseEventArgs) Handles rahmen_rec.MouseLeave
            Me.millimetercanvas.Cursor = Cursors.Arrow
            lb_messwertx.Visibility = Visibility.Hidden
            lb_messwerty.Visibility = Visibility.Hidden
        End Sub

        'LINKS Loslassen bei Nullpunkte und Grenzen
        Private Sub analog_canvas_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles analog_canvas.PreviewMouseUp

            If Grenzen.IsChecked = True Then
                'Vertauschung der Grenzgeraden (Nummerierung)
                If grenzen_zaehler = 0 Then
                    grenzen_zaehler = grenzen_zaehler + 1
                Else
                    grenzen_zaehler = grenzen_zaehler - 1
                End If
                On Error Resume Next
            End If
            If NULL.IsChecked = True Then
                nullpunkte_zeichnen(null_x, null_y)

                If Zeigeroption.IsChecked = False Then
                    ' The reading from the pointer's final arc position is subtracted, pairing
                    ' with the addition made on press.
                    messwert1 = (kreisbogen_position(null_x, null_y) - kreisbogen / 2) * messbereich / kreisbogen
                    HMess.Content = Format(messwert1, format_stellen)
                    offset = offset - messwert1
                Else
                    ' In sum mode the same pairing runs on messwertsumme and offsetSumme instead
                    ' of messwert1 and offset.
                    messwertsumme = (kreisbogen_position(null_x, null_y) - kreisbogen / 2) * messbereich / kreisbogen 'Nullpunkt mit Summe bestimmt
                    HMess.Content = Format(messwertsumme, format_stellen)
                    offsetSumme = offsetSumme - messwertsumme
                End If


            End If
            If NULLB.IsChecked = True Then
                nullpunkte_zeichnen(nullb_x, nullb_y)

                messwert2 = (kreisbogen_position(nullb_x, nullb_y) - kreisbogen / 2) * messbereich / kreisbogen

                MMess.Content = Format(messwert2, format_stellen)
                offsetB = offsetB - messwert2
            End If

        End Sub


        Private Sub rahmen_rec_MouseMove(sender As Object, e As MouseEventArgs) Handles rahmen_rec.MouseMove
            Dim punkt As Point
            punkt = Mouse.GetPosition(Me)

            ' The left button in slide mode pans the chart; otherwise a held right button sizes
            ' the cut marker, and with neither the cursor readout is updated.
            If slideflag = 1 And e.LeftButton = MouseButtonState.Pressed Then
                schieben()
            Else


                If e.RightButton = MouseButtonState.Pressed Then
                    ' When the pointer is left of the marker's anchor, the marker is shifted left
                    ' by the gap and given that gap as width, so it spans from pointer to anchor.
                    ' For example, anchor 300 and pointer X 250 give -60, so it shifts by -60 with
                    ' width 60. Otherwise the width grows to the right.
                    If (punkt.X - 10) < markierung_cutter.GetValue(Canvas.LeftProperty) Then
                        trans_cut.X = (punkt.X - 10) - markierung_cutter.GetValue(Canvas.LeftProperty)
                        markierung_cutter.Width = -trans_cut.X

                    Else
                        trans_cut.X = 0
                        markierung_cutter.Width = (punkt.X - 10) - markierung_cutter.GetValue(Canvas.LeftProperty)

                    End If

                Else

                    ' Y maps to µm over a 406 px span whose middle is at Y = 261. Y = 261 gives
                    ' messbereichdiff_µm, and Y = 58 gives messbereichµm above that. Time maps
                    ' 1004 px to messzeit seconds, counted from the scroll position.
                    lb_messwertx.Content = "Measurevalue: " & Format(((punkt.Y - 58 - 203) * (-messbereichµm * 2) / 406) + messbereichdiff_µm, "####0.00") & "µm"
                    lb_messwerty.Content = "Time: " & Format(((path_schieber.Value + punkt.X - 10) * messzeit / 1004), "####0.00") & "s"

                End If
            End If


        End Sub

        Private Sub rahmen_rec_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles rahmen_rec.MouseUp
            ' sender is an Object, so IsMouseCaptured and ReleaseMouseCapture are late-bound
            ' calls. Releasing capture raises LostMouseCapture, which ends slide mode.
            If sender.ismousecaptured Then

                sender.releasemousecapture()
            End If


        End Sub

        Private Sub rahmen_rec_LostMouseCapture(sender As Object, e As MouseEventArgs) Handles rahmen_rec.LostMouseCapture
            ' Leaves slide mode, clears modulabfrage and restarts timer1.
            slideflag = 0
            modulabfrage = 0
            timer1.Start()


        End Sub
        Private Sub rahmen_rec_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles rahmen_rec.MouseRightButtonDown
            ' Nothing recorded yet, so there is nothing to cut.
            If zaehler = 0 Then Exit Sub
            linreg_clickmerker = 1
            Dim punkt As Point
            Dim hor As Double
            punkt = Mouse.GetPosition(Me)


            ' Removing and re-adding the frame moves it to the end of the Children list, so the
            ' Canvas draws it on top.
            millimetercanvas.Children.Remove(Me.rahmen_rec)
            'Rahmen um Rechteck zum verschieben 
            millimetercanvas.Children.Add(Me.rahmen_rec)


            ' The marker is anchored at the pointer X minus the 10 px chart offset and starts with
            ' zero width.
            markierung_cutter.SetValue(Canvas.LeftProperty, punkt.X - 10)
            markierung_cutter.Width = 0
            markierung_cutter.Visibility = Visibility.Visible


            'Sicherung der Rec_Array in Array_Lincut
            If cb_rohlinreg.IsChecked = False Then
                For hor = 0 To zaehler - 1
                    rec_array_linreg(0, hor) = rec_array(0, hor)
                    rec_array_linreg(1, hor) = rec_array(1, hor)
                    rec_array_B_linreg(1, hor) = rec_array_B(1, hor)
                    zaehler_linreg = zaehler

                Next hor
            End If

            On Error Resume Next

            'Bestimmung der ersten x Koordinate des Anfangspunktes der linearen Regression
            If Math.Round(path_schieber.Value) + punkt.X - 10 > 1004 / messzeit * rec_array(0, zaehler - 1) Then
                linreg_start = zaehler - 1
                Exit Sub
            Else

                ' Otherwise the start is the index whose interval between two sample times
                ' strictly contains the press. For example, with messzeit 10 (100.4 px/s), x = 251
                ' lies between 2.4 s (241 px) and 2.6 s (261 px). When no interval matches,
                ' linreg_start keeps its earlier value.
                For hor = 0 To zaehler - 1
                    If Math.Round(path_schieber.Value) + punkt.X - 10 < 1004 / messzeit * rec_array(0, hor + 1) And Math.Round(path_schieber.Value) + punkt.X - 10 > 1004 / messzeit * rec_array(0, hor) Then
                        linreg_start = hor
                    End If
                Next hor
            End If
        End Sub
        'Cutter beenden
        Private Sub rahmen_rec_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles rahmen_rec.MouseRightButtonUp
            Dim hor As Integer
            Dim punkt As Point
            Dim zaehler_merker As Integer

            zaehler_merker = 0
            If linreg_clickmerker = 1 Then
                punkt = Mouse.GetPosition(Me)

                markierung_cutter.Visibility = Visibility.Hidden
                ' The end defaults to the last sample when the release falls inside no interval.
                linreg_ende = zaehler - 1

                For hor = 0 To zaehler - 1
                    If Math.Round(path_schieber.Value) + punkt.X - 10 < 1004 / messzeit * rec_array(0, hor + 1) And Math.Round(path_schieber.Value) + punkt.X - 10 > 1004 / messzeit * rec_array(0, hor) Then

                        ' If the release lies left of the press, start and end are swapped, so
                        ' linreg_start never exceeds linreg_ende.
                        If linreg_start > hor Then
                            linreg_ende = linreg_start
                            linreg_start = hor
                        Else
                            linreg_ende = hor
                        End If

                    End If
                Next hor
                On Error Resume Next

                ' Copies the cut segment to the front of the same arrays with its time rebased to
                ' start at 0. For rows 1 and B the target index (hor - linreg_start) never exceeds
                ' hor, so each source value is read before it is overwritten. The start time is
                ' kept first, as the copy overwrites its slot once hor reaches 2 * linreg_start.
                Dim zeit_start As Double = rec_array(0, linreg_start)
                For hor = linreg_start To linreg_ende
                    rec_array(0, zaehler_merker) = Format(rec_array(0, hor) - zeit_start, "##0.000")
                    rec_array(1, zaehler_merker) = rec_array(1, hor)

                    rec_array_B(1, zaehler_merker) = rec_array_B(1, hor)
                    zaehler_merker = zaehler_merker + 1

                Next hor
                ' The new count is linreg_ende - linreg_start + 1, the number of samples copied.
                zaehler = zaehler_merker

                ' Checking this box marks a cut as active; the next right press then skips the
                ' backup.
                cb_rohlinreg.IsChecked = True

                arraymalen()
                cb_rohlinreg.IsEnabled = True
                cb_rohlinreg.Content = "Cut"

                ' Converts the time now stored at index linreg_start to pixels at 1004 px per
                ' messzeit and scrolls the chart there.
                x_merker = (rec_array(0, linreg_start) / messzeit) * 1004
                path_schieber.Value = x_merker

                linreg_clickmerker = 0


            End If


        End Sub


        'LINREG Checkbox geklickt
        Private Sub reihe_lincut() Handles cb_linreg.Click
            ' flag_reihe records the mode for undo: 1 when checked, with the box locked, and 2
            ' when unchecked.
            If cb_linreg.IsChecked = True Then
                flag_reihe = 1
                cb_linreg.IsEnabled = False
            End If
            If cb_linreg.IsChecked = False Then
                flag_reihe = 2
            End If

        End Sub
        'cut_undo
        Private Sub rohdaten_back() Handles cb_rohlinreg.Click
            ' Undo reverses the mode change: in mode 2 cb_linreg is unchecked, and in mode 1 it is
            ' unlocked again.
            If flag_reihe = 2 Then
                cb_linreg.IsChecked = False
            End If
            If flag_reihe = 1 Then
                cb_linreg.IsEnabled = True
            End If

            ' Restores the sample count from the backup and reallocates both arrays with 220001
            ' columns per row, zeroing them before the copy. Row 0 of rec_array_B is not in the
            ' backup and stays zero.
            zaehler = zaehler_linreg
            rec_array = Nothing
            rec_array_B = Nothing


            ReDim rec_array(1, 220000)
            ReDim rec_array_B(1, 220000)

            For i = 0 To zaehler - 1
                rec_array(0, i) = rec_array_linreg(0, i)
                rec_array(1, i) = rec_array_linreg(1, i)

                rec_array_B(1, i) = rec_array_B_linreg(1, i)

            Next i

            ' The backup arrays are reallocated empty so the next cut takes a fresh copy.
            rec_array_linreg = Nothing
            rec_array_B_linreg = Nothing


            ReDim rec_array_linreg(1, 220000)
            ReDim rec_array_B_linreg(1, 220000)

            ' Clears the stored slide extremes so they no longer refer to the discarded cut.
            slidemaxmin_x(0) = 0
            slidemaxmin_x(1) = 0
            slidemaxmin_x(2) = 0
            slidemaxmin_x(3) = 0
            slidemaxmin_y(0) = 0
            slidemaxmin_y(1) = 0
            slidemaxmin_y(2) = 0
            slidemaxmin_y(3) = 0

            arraymalen()
            ' The undo box stays disabled, labelled "Original", until the next cut re-enables it.
            cb_rohlinreg.IsEnabled = False
            cb_rohlinreg.Content = "Original"



        End Sub

    End Class
End Namespace
