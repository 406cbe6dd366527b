' Analyses recorded samples of two channels for the main window. maxminfi_bestimmen is called with
' one sample index at a time; it keeps each channel's running maximum and minimum together with
' the abscissa where they occurred, and passes the last three values to fi_bestimmen. fi_bestimmen
' tracks the largest single rising or falling run and places two arrow labels at its ends. linreg
' subtracts or restores a least-squares trend on the whole recording, and the remaining handlers
' edit the displayed range or step the channel A markers with the arrow keys, overwriting the
' extremes that maxminfi_bestimmen compares against.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Row 0 of rec_array is the abscissa, which linreg also uses as its x, and row 1 is the
    ''' channel A value; row 1 of rec_array_B is channel B, whose abscissa also comes from
    ''' rec_array. Extremes are kept as (value, abscissa) pairs so a later call can recognise the
    ''' exact sample again. werta and wertb are the run sums that fi_bestimmen keeps between calls.
    ''' </summary>
    Private Sub maxminfi_bestimmen(ByRef werta As Double, ByRef wertb As Double, x_wert As Double, y_wert As Double, y_wert_B As Double, akt_wert As Integer)

        '------------------------------------------  für Fahnen- maxi-minimumbestimmung
        If Zeigeroption.IsChecked = False Then
            ' With manual markers on, extremes are never updated here; when the sample being drawn
            ' matches the stored maximum in both value and abscissa, both max lines move to its x.
            ' With manual markers off, only a strictly larger value replaces the maximum, so on
            ' ties the earliest sample stays.
            If cb_maxmin_man.IsChecked = True And rec_array(1, akt_wert) = max(0) And max(1) = rec_array(0, akt_wert) Then 'alter wert
                line_max_a.SetValue(Canvas.LeftProperty, x_wert)
                line_max_a2.SetValue(Canvas.LeftProperty, x_wert)
            Else
                If cb_maxmin_man.IsChecked = False And rec_array(1, akt_wert) > max(0) Then
                    max(0) = rec_array(1, akt_wert)
                    max(1) = rec_array(0, akt_wert)
                End If
            End If
            If cb_maxmin_man.IsChecked = True And Zeigeroption.IsChecked = False And rec_array(1, akt_wert) = min(0) And min(1) = rec_array(0, akt_wert) Then 'alter wert

                line_min_a.SetValue(Canvas.LeftProperty, x_wert)
                line_min_a2.SetValue(Canvas.LeftProperty, x_wert)
            Else
                If cb_maxmin_man.IsChecked = False And rec_array(1, akt_wert) < min(0) Then
                    min(0) = rec_array(1, akt_wert)
                    min(1) = rec_array(0, akt_wert)
                End If
            End If
            ' Fi is the peak-to-peak span, e.g. max 1.250 and min -0.500 show 1.750µm.
            lb_maxi.Content = Format(max(0), "####0.000") & "µm"
            lb_mini.Content = Format(min(0), "####0.000") & "µm"
            lb_Fi.Content = Format(max(0) - min(0), "####0.000") & "µm"
        Else
            ''versuche den Maxi Wert durch die Militzung darzustellen
            If cb_maxmin_man.IsChecked = True And rec_array(1, akt_wert) = max_Sum(0) And max_Sum(1) = rec_array(0, akt_wert) Then
                line_max_a.SetValue(Canvas.LeftProperty, x_wert)
                line_max_a2.SetValue(Canvas.LeftProperty, x_wert)

            Else
                ' With Zeigeroption checked the same rules run on the separate max_Sum and min_Sum
                ' pairs, so the two sets of extremes never overwrite each other.
                If cb_maxmin_man.IsChecked = False And rec_array(1, akt_wert) > max_Sum(0) Then
                    max_Sum(0) = rec_array(1, akt_wert)
                    max_Sum(1) = rec_array(0, akt_wert)
                End If
            End If
            If cb_maxmin_man.IsChecked = True And Zeigeroption.IsChecked = True And rec_array(1, akt_wert) = min_Sum(0) And min_Sum(1) = rec_array(0, akt_wert) Then
                line_min_a.SetValue(Canvas.LeftProperty, x_wert)
                line_min_a2.SetValue(Canvas.LeftProperty, x_wert)


            Else
                If cb_maxmin_man.IsChecked = False And rec_array(1, akt_wert) < min_Sum(0) Then
                    min_Sum(0) = rec_array(1, akt_wert)
                    min_Sum(1) = rec_array(0, akt_wert)
                End If
            End If
            lb_maxi.Content = Format(max_Sum(0), "####0.000") & "µm"
            lb_mini.Content = Format(min_Sum(0), "####0.000") & "µm"
            lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") & "µm"
        End If



        ' Channel B is tracked whatever Zeigeroption is, under the same manual and automatic
        ' rules.
        If cb_maxmin_man.IsChecked = True And rec_array_B(1, akt_wert) = max_B(0) And max_B(1) = rec_array(0, akt_wert) Then
            line_max_b.SetValue(Canvas.LeftProperty, x_wert)
            line_max_b2.SetValue(Canvas.LeftProperty, x_wert)

        Else
            If cb_maxmin_man.IsChecked = False And rec_array_B(1, akt_wert) > max_B(0) Then
                max_B(0) = rec_array_B(1, akt_wert)
                max_B(1) = rec_array(0, akt_wert)
            End If
        End If


        If cb_maxmin_man.IsChecked = True And rec_array_B(1, akt_wert) = min_B(0) And min_B(1) = rec_array(0, akt_wert) Then
            line_min_b.SetValue(Canvas.LeftProperty, x_wert)
            line_min_b2.SetValue(Canvas.LeftProperty, x_wert)
        Else
            If cb_maxmin_man.IsChecked = False And rec_array_B(1, akt_wert) < min_B(0) Then
                min_B(0) = rec_array_B(1, akt_wert)
                min_B(1) = rec_array(0, akt_wert)
            End If
        End If
        ' fi_bestimmen needs the two preceding samples; for akt_wert below 2 the index akt_wert -
        ' 2 is out of range, and the empty Catch drops that exception so the labels below are
        ' still written.
        Try
            ' Channel A runs are tracked when messwertoperator1 is nonzero or Zeigeroption is
            ' checked; channel B runs only when messwertoperator2 is nonzero and Zeigeroption is
            ' unchecked. Both use fi2 for arrow visibility.
            If messwertoperator1 <> 0 Or Zeigeroption.IsChecked = True Then
                fi_bestimmen(rec_array(1, akt_wert - 2), rec_array(1, akt_wert - 1), rec_array(1, akt_wert), werta, fi2_a, x_wert, y_wert, fi_max, fi_min, startfi_a, fi2)
            End If
            If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then
                fi_bestimmen(rec_array_B(1, akt_wert - 2), rec_array_B(1, akt_wert - 1), rec_array_B(1, akt_wert), wertb, fi2_b, x_wert, y_wert_B, fib_max, fib_min, startfi_b, fi2)
            End If
        Catch
        End Try
        lb_maxi_B.Content = Format(max_B(0), "####0.000") & "µm"
        lb_mini_B.Content = Format(min_B(0), "####0.000") & "µm"
        ' fi2_a and fi2_b hold the signed largest run, so a falling run is shown as negative.
        lb_fi2.Content = Format(fi2_a, "####0.000") & "µm"

        lb_fi2_B.Content = Format(fi2_b, "####0.000") & "µm"

        lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") & "µm"

    End Sub

    ''' <summary>
    ''' speicher is the sum of the current monotonic run and cont the run of largest magnitude so
    ''' far; both persist through ByRef. start(0), start(1) hold the latest falling point and
    ''' start(2), start(3) the latest rising point. Example: values 5, 4, 2 with speicher -1 from
    ''' 5→4 give speicher = -2 + -1 = -3; if |cont| was below 3, cont becomes -3 and pfeil_min moves
    ''' here. Equal values change nothing.
    ''' </summary>
    Private Sub fi_bestimmen(vorvor As Double, vor As Double, akt As Double, ByRef speicher As Double, ByRef cont As Double, xkor As Double, ykor As Double, pfeil_max As Label, pfeil_min As Label, ByRef start() As Double, sichtbar As Boolean)


        ''bestimmung der Fahnenbreite
        'übertragen der globalen fahnenbreite aus der letzten aufnahe, damit sie nicht verloren geht.
        If akt < vor Then 'kleinerer wert
            ' A falling step extends the run only if the previous step did not rise and the sum is
            ' not positive; otherwise the run restarts with this step alone, e.g. 3 after 5 gives
            ' -2.
            If vor <= vorvor And speicher <= 0 Then
                speicher = akt - vor + speicher
                start(0) = xkor
                start(1) = ykor

                ' On a new record pfeil_min moves to the current point, and, unless cont is still
                ' 0, pfeil_max is put back at the latest rising point.
                If Math.Abs(cont) < Math.Abs(speicher) Then
                    pfeil_min.SetValue(Canvas.TopProperty, ykor - 3 - 5)
                    pfeil_min.SetValue(Canvas.LeftProperty, xkor - 20)
                    If cont <> 0 Then 'soll bei der ersten Bestimmung des Maximums nicht ündern
                        ' The offset -35 - 7 equals the -42 used when pfeil_max is placed
                        ' directly, and -3 - 5 matches the pfeil_min offset.
                        pfeil_max.SetValue(Canvas.TopProperty, start(3) - 35 - 7)
                        pfeil_max.SetValue(Canvas.LeftProperty, start(2) - 20)
                    End If

                    cont = speicher
                End If
            Else
                speicher = akt - vor 'erster wert

            End If
        ElseIf akt > vor Then ' größere werte
            ' Rising steps mirror the falling case: the run grows only after a non-falling step
            ' with a non-negative sum.
            If vor >= vorvor And speicher >= 0 Then

                speicher = akt - vor + speicher
                start(2) = xkor
                start(3) = ykor


                If Math.Abs(cont) < Math.Abs(speicher) Then
                    pfeil_max.SetValue(Canvas.TopProperty, ykor - 42)
                    pfeil_max.SetValue(Canvas.LeftProperty, xkor - 20)
                    If cont <> 0 Then 'soll bei der ersten Bestimmung des Maximums nicht ündern
                        pfeil_min.SetValue(Canvas.TopProperty, start(1) - 3 - 5)
                        pfeil_min.SetValue(Canvas.LeftProperty, start(0) - 20)
                    End If

                    cont = speicher
                End If
            Else
                speicher = akt - vor 'erstes mal
            End If
        End If

        ' While cont is 0 all four entries follow the current point, so the opposite direction's
        ' entries hold a recent point when the first record is set.
        If Math.Abs(cont) = 0 Then
            start(0) = xkor
            start(1) = ykor
            start(2) = xkor
            start(3) = ykor

        End If

        ' Visibility is only assigned when it differs, avoiding a property change on every sample.
        If pfeil_max.Visibility <> If(sichtbar, Windows.Visibility.Visible, Windows.Visibility.Hidden) Then pfeil_max.Visibility = If(sichtbar, Windows.Visibility.Visible, Windows.Visibility.Hidden)
        If pfeil_min.Visibility <> If(sichtbar, Windows.Visibility.Visible, Windows.Visibility.Hidden) Then pfeil_min.Visibility = If(sichtbar, Windows.Visibility.Visible, Windows.Visibility.Hidden)

    End Sub

    ''' <summary>
    ''' The stored values themselves are changed, not only the drawing, and arraymalen redraws them
    ''' afterwards. Channel B is fitted and corrected only when Zeigeroption is unchecked.
    ''' </summary>
    Private Sub linreg() Handles cb_linreg.Click
        Dim x, i As Integer

        If cb_linreg.IsChecked = True Then
            ' All sums restart at zero so each fit uses only the current zaehler samples.
            summe_t = 0
            summe_tt = 0
            summe_a = 0
            summe_ta = 0
            summe_b = 0
            summe_tb = 0

            ' Least-squares line over all zaehler samples. steigung_a = (n·Σxy − Σx·Σy)/(n·Σx² − (Σx)²) is
            ' the slope and abschnitt_a = (Σx²·Σy − Σx·Σxy)/(same) is the offset. Example: points (0,1),
            ' (1,3), (2,5) give steigung_a = (39 − 27)/6 = 2 and abschnitt_a = (45 − 39)/6 = 1.
            For x = 0 To zaehler - 1
                summe_t = summe_t + rec_array(0, x)

                summe_tt = summe_tt + rec_array(0, x) * rec_array(0, x)
                summe_a = summe_a + rec_array(1, x)
                summe_ta = summe_ta + rec_array(0, x) * rec_array(1, x)
                If Zeigeroption.IsChecked = False Then
                    summe_b = summe_b + rec_array_B(1, x)
                    summe_tb = summe_tb + rec_array(0, x) * rec_array_B(1, x)
                End If
            Next
            'steigung_a & abschnitt_a sind die verbesserung um die wert zu quitschen
            steigung_a = (zaehler * summe_ta - summe_t * summe_a) / (zaehler * summe_tt - summe_t * summe_t)
            abschnitt_a = (summe_tt * summe_a - summe_t * summe_ta) / (zaehler * summe_tt - summe_t * summe_t)
            If Zeigeroption.IsChecked = False Then
                steigung_b = (zaehler * summe_tb - summe_t * summe_b) / (zaehler * summe_tt - summe_t * summe_t)
                abschnitt_b = (summe_tt * summe_b - summe_t * summe_tb) / (zaehler * summe_tt - summe_t * summe_t)
            End If
            For i = 0 To zaehler - 1
                ' Each value is replaced by its residual from the fitted line, rounded to three
                ' decimals by Format before it is stored.
                rec_array(1, i) = Format(rec_array(1, i) - (steigung_a * rec_array(0, i) + abschnitt_a), "#####0.000")
                If Zeigeroption.IsChecked = False Then
                    rec_array_B(1, i) = Format(rec_array_B(1, i) - (steigung_b * rec_array(0, i) + abschnitt_b), "#####0.000")

                End If
            Next


        Else
            ' Restoring adds back the last fitted line. steigung_a, abschnitt_a, steigung_b and abschnitt_b must therefore still
            ' hold the values used when the trend was subtracted.
            If cb_linreg.IsChecked = False Then
                For i = 0 To zaehler - 1
                    rec_array(1, i) = Format(rec_array(1, i) + (steigung_a * rec_array(0, i) + abschnitt_a), "#####0.000")
                    If Zeigeroption.IsChecked = False Then
                        rec_array_B(1, i) = Format(rec_array_B(1, i) + (steigung_b * rec_array(0, i) + abschnitt_b), "#####0.000")

                    End If
                Next
            End If

        End If
        arraymalen()

    End Sub


    Private Sub rahmen_rec_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles rahmen_rec.MouseLeftButtonDown
        ' The drag starts only if the frame captured the mouse, called late-bound through sender,
        ' and pathobjekte is positive.
        If sender.CaptureMouse And pathobjekte > 0 Then
            Dim pointermove As Point = Mouse.GetPosition(Me)

            welche_grenze = pointermove.X - Me.Left

            ' slideflag, x_slider and y_slider keep the drag start, and timer1 is stopped as the
            ' drag begins.
            slideflag = 1
            x_slider = pointermove.X
            y_slider = pointermove.Y
            timer1.Stop()

        End If
    End Sub
    Private Sub lb_aufloseung_GotFocus(sender As Object, e As RoutedEventArgs) Handles lb_aufloseung.GotFocus
        ' On focus the text shows the bare number without the µm suffix, so it can be edited and
        ' converted back in LostFocus.
        lb_aufloseung.Text = Format(messbereichµm, "####0.0")

    End Sub
    Private Sub lb_aufloseung_LostFocus(sender As Object, e As RoutedEventArgs) Handles lb_aufloseung.LostFocus
        ' On Error Resume Next makes a non-numeric entry skip the failing statements instead of
        ' raising; the text is compared and assigned through implicit numeric conversion.
        On Error Resume Next
        If lb_aufloseung.Text > 99999.9 Then
            MessageBox.Show("Range is too large!", "Warning", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK)
            lb_aufloseung.Text = 99999.9
        End If
        messbereichµm = lb_aufloseung.Text
        ' messbereich is twice the µm value, e.g. 50.0 gives labels +50.0µm and -50.0µm and
        ' messbereich 100.
        messbereich = messbereichµm * 2
        arraymalen()
        lb_messbereichp.Content = Format(messbereichµm, "+####0.0µm")
        lb_messbereichm.Content = Format(messbereichµm, "-####0.0µm")
        lb_aufloseung.Text = Format(messbereichµm, "####0.0µm")

    End Sub

    Private Sub lb_aufloseung_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles lb_aufloseung.PreviewKeyDown
        Dim taste As Double = e.Key
        index_merker = 1 'kennzeichen für manuelles setzen der linie
        ' Keys pass through when they lie between Insert and A (the top-row digits among them) or
        ' between Sleep and Multiply (the keypad digits), or are arrows, Backspace, minus, Decimal
        ' or comma. Enter moves focus to HMess, which raises LostFocus and applies the value;
        ' every other key is swallowed.
        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then
        ElseIf taste = Key.Enter Then
            HMess.Focus()
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub line_max_a_KeyDown(sender As Object, e As KeyEventArgs) Handles line_max_a.KeyDown
        Dim taste As Double = e.Key
        Select Case taste
            Case Key.Right
                ' Right and Left step the selected sample index, kept within 0 to zaehler - 1.
                If max_min_istwert(0) < zaehler - 1 Then max_min_istwert(0) = max_min_istwert(0) + 1
            Case Key.Left
                If max_min_istwert(0) > 0 Then max_min_istwert(0) = max_min_istwert(0) - 1
        End Select

        ' unter Umständen geänderte Position auf die Schieberposition setzen
        trans_maxa.X = 1004 / messzeit * rec_array(0, max_min_istwert(0)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_max_a2)
        ' trans_maxa.X is the shift from where maxminfi_bestimmen last put line_max_a2 to the
        ' selected sample, whose abscissa is scaled by 1004 / messzeit minus the rounded slider
        ' value; slidemaxmin_x(0) stores it with the slider value added back.
        slidemaxmin_x(0) = trans_maxa.X + path_schieber.Value
        ' The selected sample becomes the stored maximum, so in manual mode maxminfi_bestimmen
        ' recognises it and moves the lines there when it draws that sample.
        If Zeigeroption.IsChecked = True Then
            max_Sum(0) = rec_array(1, max_min_istwert(0))
            max_Sum(1) = rec_array(0, max_min_istwert(0))

            lb_maxi.Content = (Format(max_Sum(0), "####0.000") & "µm")
            lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") & "µm"
        Else
            max(0) = rec_array(1, max_min_istwert(0))
            max(1) = rec_array(0, max_min_istwert(0))

            lb_maxi.Content = (Format(max(0), "####0.000") & "µm")
            lb_Fi.Content = Format(max(0) - min(0), "####0.000") & "µm"
        End If

        ' Marking the key handled stops the arrow keys from being processed further, such as by
        ' keyboard navigation.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Works like line_max_a_KeyDown for the minimum marker, using max_min_istwert(1), trans_mina,
    ''' slidemaxmin_x(1) and min or min_Sum.
    ''' </summary>
    Private Sub line_min_a_KeyDown(sender As Object, e As KeyEventArgs) Handles line_min_a.KeyDown
        Dim taste As Double = e.Key
        Select Case taste
            Case Key.Right
                If max_min_istwert(1) < zaehler - 1 Then max_min_istwert(1) = max_min_istwert(1) + 1
            Case Key.Left
                If max_min_istwert(1) > 0 Then max_min_istwert(1) = max_min_istwert(1) - 1
        End Select

        ' unter Umständen geänderte Position auf die Schieberposition setzen
        trans_mina.X = 1004 / messzeit * rec_array(0, max_min_istwert(1)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_min_a2)
        slidemaxmin_x(1) = trans_mina.X + path_schieber.Value
        If Zeigeroption.IsChecked = True Then
            min_Sum(0) = rec_array(1, max_min_istwert(1))
            min_Sum(1) = rec_array(0, max_min_istwert(1))

            lb_mini.Content = (Format(min_Sum(0), "####0.000") & "µm")
            lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") & "µm"
        Else
            min(0) = rec_array(1, max_min_istwert(1))
            min(1) = rec_array(0, max_min_istwert(1))

            lb_mini.Content = (Format(min(0), "####0.000") & "µm")
            lb_Fi.Content = Format(max(0) - min(0), "####0.000") & "µm"
        End If

        e.Handled = True
    End Sub

End Class
End Namespace
