' Handles the hand-operated parts of the analog display window: dragging the view with the mouse,
' stepping needle readings and limit lines by fixed amounts, zeroing a channel, pausing recording,
' the progress bar and the channel labels. The ten step buttons and both zero buttons all go
' through stelle_genauigkeit, which applies one signed amount to whichever of channel A (or the
' sum), channel B and the selected limit are armed by their check boxes, and redraws each moved
' needle. Clicking the B reading selects the red limit for that stepping. kanalbezeichnung_milli
' rebuilds the channel caption and shows or hides the Max, Min, Fi and fi labels from the sign
' operators and the sum option.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Turns pointer movement since the previous call into a shift: x_slider and y_slider hold the
    ''' last pointer position, and the difference is subtracted from x_merker and y_merker. E.g.
    ''' x_slider 100 with the pointer now at 130 lowers x_merker by 30, so dragging right lowers the
    ''' value.
    ''' </summary>
    Private Sub schieben()

        Dim position As Point = Mouse.GetPosition(Me)

        x_merker -= (position.X - x_slider)
        ' With cb_freeze checked the vertical value stays put, though scroll_zu_Wert_Y is still
        ' called with the unchanged y_merker.
        If cb_freeze.IsChecked = False Then
            y_merker -= (position.Y - y_slider)
        End If
        scroll_zu_Wert_Y(y_merker)

        path_schieber.Value = x_merker

        ' The clamp runs after path_schieber was set, so only the stored x_merker is kept in
        ' 0..slidemax for the next drag; the empty first branch leaves in-range values alone, and
        ' exactly 0 or slidemax pass through unchanged.
        If x_merker > 0 And x_merker < slidemax Then
        ElseIf x_merker < 0 Then
            x_merker = 0
        ElseIf x_merker > slidemax Then
            x_merker = slidemax
        End If
        ' Storing the current position makes the next call measure only new movement; without it
        ' each shift would be measured from the first point again.
        x_slider = position.X
        y_slider = position.Y
    End Sub

    ''' <summary>
    ''' Step buttons: bp* add and bm* subtract 100, 10, 1, 0.1 or 0.01, with kanal left at 0 so
    ''' every armed target moves.
    ''' </summary>
    Private Sub bp100_Click(sender As Object, e As RoutedEventArgs) Handles bp100.Click
        stelle_genauigkeit(100)
    End Sub

    Private Sub bp10_Click(sender As Object, e As RoutedEventArgs) Handles bp10.Click
        stelle_genauigkeit(10)
    End Sub

    Private Sub bp1_Click(sender As Object, e As RoutedEventArgs) Handles bp1.Click
        stelle_genauigkeit(1)
    End Sub

    Private Sub bp01_Click(sender As Object, e As RoutedEventArgs) Handles bp01.Click
        stelle_genauigkeit(0.1)

    End Sub

    Private Sub bp001_Click(sender As Object, e As RoutedEventArgs) Handles bp001.Click
        stelle_genauigkeit(0.01)
    End Sub

    Private Sub bm10_Click(sender As Object, e As RoutedEventArgs) Handles bm10.Click
        stelle_genauigkeit(-10)
    End Sub

    Private Sub bm100_Click(sender As Object, e As RoutedEventArgs) Handles bm100.Click
        stelle_genauigkeit(-100)
    End Sub

    Private Sub bm1_Click(sender As Object, e As RoutedEventArgs) Handles bm1.Click
        stelle_genauigkeit(-1)
    End Sub

    Private Sub bm01_Click(sender As Object, e As RoutedEventArgs) Handles bm01.Click
        stelle_genauigkeit(-0.1)
    End Sub

    Private Sub bm001_Click(sender As Object, e As RoutedEventArgs) Handles bm001.Click
        stelle_genauigkeit(-0.01)
    End Sub

    ''' <summary>
    ''' Adds one step to every armed target: channel A or the sum (NULL), channel B (NULLB) and the
    ''' selected limit (Grenzen). Several can be armed at once, so one click can move more than one
    ''' needle. kanal 1 (zero A) or 2 (zero B) moves only that channel.
    ''' </summary>
    Private Sub stelle_genauigkeit(wert As Double, Optional kanal As Integer = 0)


        ' All four start at 0 and are handed to the drawing helpers; afterwards Ende/Ende_b serve
        ' as the thin needle's end point and Start/Start_b as the thick needle's, and they are
        ' reused for channel B.
        Dim Start, Ende, Start_b, Ende_b As Double

        If NULL.IsChecked = True And kanal <> 2 Then 'falls nullen-taste unten herunter rutscht darf der offset nicht überschrieben werden
            ' With Zeigeroption checked the combined reading messwertsumme and offsetSumme are
            ' stepped instead of channel A.
            If Zeigeroption.IsChecked = False Then
                messwert1 += wert

                HMess.Content = Format(messwert1, format_stellen)
                ' offset moves by the same exact amount as messwert1, the other way; e.g. wert
                ' -3.456 gives messwert1 -= 3.456 and offset += 3.456.
                offset -= wert
                zeichne_zeiger(Ende, Ende_b, messwert1, 1)
            Else
                messwertsumme += wert

                HMess.Content = Format(messwertsumme, format_stellen)
                offsetSumme -= wert

                zeichne_zeiger(Ende, Ende_b, messwertsumme, 1)

            End If

            zeiger.X2 = Ende
            zeiger.Y2 = Ende_b
            ' The thick needle is computed from the thin needle's end point just set, so this call
            ' must follow zeichne_zeiger.
            zeichne_zeigerdick(Start, Start_b, Ende, Ende_b)
            Zeiger_dick.X2 = Start
            Zeiger_dick.Y2 = Start_b

        End If
        ' kanal 1 skips this block, so zeroing A never touches B; B passes mode 3 to
        ' zeichne_zeiger where A and the limits pass 1.
        If NULLB.IsChecked = True And kanal <> 1 Then 'falls nullen-taste unten herunter rutscht darf der offset nicht überschrieben werden
            messwert2 += wert

            MMess.Content = Format(messwert2, format_stellen)
            offsetB -= wert
            zeichne_zeiger(Ende, Ende_b, messwert2, 3)

            zeiger2.X2 = Ende
            zeiger2.Y2 = Ende_b

            zeichne_zeigerdick(Start, Start_b, Ende, Ende_b)
            Zeiger_dick2.X2 = Start
            Zeiger_dick2.Y2 = Start_b
        End If

        ' Limits move only for the plain step buttons (kanal 0). Because this block runs last, the
        ' red limit's value replaces the B reading in MMess and the yellow limit's value replaces
        ' the A reading in HMess.
        If Grenzen.IsChecked = True And kanal = 0 Then

            ' rot_oder_gelb 1 picks the red limit and 0 the yellow; any other value leaves both
            ' limits unchanged.
            If rot_oder_gelb = 1 Then ' senden des messwertes an die funktion die die lage der zeiger berechnet
                grenze_rot_messwert += wert
                zeichne_zeiger(grenze_rot_x, grenze_rot_y, grenze_rot_messwert, 1)
                ' rechne_grenzen_laenge is applied to the end point between computing it and
                ' copying it into the line.
                rechne_grenzen_laenge(grenze_rot_x, grenze_rot_y)

                grenze_rot.X2 = grenze_rot_x
                grenze_rot.Y2 = grenze_rot_y
                MMess.Content = Format(grenze_rot_messwert, format_stellen)

            ElseIf rot_oder_gelb = 0 Then
                grenze_gelb_messwert += wert
                zeichne_zeiger(grenze_gelb_x, grenze_gelb_y, grenze_gelb_messwert, 1)
                rechne_grenzen_laenge(grenze_gelb_x, grenze_gelb_y)

                grenze_gelb.X2 = grenze_gelb_x
                grenze_gelb.Y2 = grenze_gelb_y

                HMess.Content = Format(grenze_gelb_messwert, format_stellen)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Pressing on the B reading selects the red limit for limit stepping and marks Rectangle20
    ''' red; nothing in this handler switches back to yellow.
    ''' </summary>
    Private Sub MMess_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles MMess.PreviewMouseLeftButtonDown
        Rectangle20.Stroke = Brushes.Red
        rot_oder_gelb = 1
    End Sub


    Private Sub Nullen1_Click(sender As Object, e As RoutedEventArgs) Handles Nullen1.Click
        If Zeigeroption.IsChecked = False Then
            ' Passing the negative reading brings it to 0, e.g. messwert1 = 2.5 sends -2.5 and
            ' raises offset by 2.5. Nothing changes unless NULL is checked; channel B and the
            ' limits are left alone even when NULLB or Grenzen are checked.
            stelle_genauigkeit(-messwert1, 1)
        Else
            stelle_genauigkeit(-messwertsumme, 1)
        End If

    End Sub

    Private Sub Nullenb_Click(sender As Object, e As RoutedEventArgs) Handles Nullenb.Click
        ' Same rule for B: it only takes effect with NULLB checked, and it leaves A and the
        ' limits alone.
        stelle_genauigkeit(-messwert2, 2)
    End Sub

    ''' <summary>
    ''' Pausing stops the timer and sets maxmin_pause only while recording runs.
    ''' </summary>
    Sub pause_rec() Handles tb_pause.Checked
        If Start_rec.IsChecked = True Then
            stopwatch.Stop()
            maxmin_pause = 1
        End If
    End Sub

    Sub resume_rec() Handles tb_pause.Unchecked
        If Start_rec.IsChecked = True Then
            stopwatch.Start()
        End If
        ' Resuming restarts the timer only while recording, but clears maxmin_pause in every case.
        maxmin_pause = 0
    End Sub

    ''' <summary>
    ''' Shows the bar and its caption on the first count (zaehler 1) with the given colour and name,
    ''' and hides both when zaehler reaches maxwert; counts in between change nothing here. With
    ''' maxwert 1 both happen in one call, so the bar never stays visible.
    ''' </summary>
    Private Sub ladeanzeige(zaehler As Integer, maxwert As Integer, name As String, farbe As Brush)
        If zaehler = 1 Then
            pb_Ladeanzeige.Visibility = Windows.Visibility.Visible
            pb_Ladeanzeige.Foreground = farbe
            lb_progress.Visibility = Windows.Visibility.Visible
            lb_progress.Content = name
        End If
        If zaehler = maxwert Then
            pb_Ladeanzeige.Visibility = Windows.Visibility.Hidden
            lb_progress.Visibility = Windows.Visibility.Hidden

        End If
    End Sub

    ''' <summary>
    ''' Sum mode shows one set of unprefixed labels and hides every B label; otherwise the A and B
    ''' sets are shown or hidden separately, and a channel whose operator is 0 has its set hidden.
    ''' </summary>
    Private Sub kanalbezeichnung_milli()
        ' Both signs default to "+", so an operator other than -1, 0 or 1 is shown as "+".
        Dim zeichen1 As String = "+"
        Dim zeichen2 As String = "+"

        If messwertoperator1 = -1 Then
            zeichen1 = "-"
        End If
        If messwertoperator1 = 1 Then
            zeichen1 = "+"
        End If
        If messwertoperator1 = 0 Then
            zeichen1 = "0"
        End If

        If messwertoperator2 = 0 Then
            zeichen2 = "0"
        End If
        If messwertoperator2 = -1 Then
            zeichen2 = "-"
        End If
        If messwertoperator2 = 1 Then
            zeichen2 = "+"
        End If

        lb_info.Content = ""
        If Zeigeroption.IsChecked = True Then

            ' E.g. messwertoperator1 = 1 and messwertoperator2 = -1 give "∑(+A -B)".
            lb_info.Content = "∑(" & zeichen1 & "A " & zeichen2 & "B)"
            HMess.Foreground = Brushes.Green
            HMess.Visibility = Windows.Visibility.Visible
            MMess.Visibility = Windows.Visibility.Hidden


            lb_maxi.Visibility = Windows.Visibility.Visible
            lb_mini.Visibility = Windows.Visibility.Visible

            lb_maxi_B.Visibility = Windows.Visibility.Hidden
            lb_mini_B.Visibility = Windows.Visibility.Hidden

            lb_maxiC.Content = "Max:"
            lb_miniC.Content = "Min:"

            ' When Fi is on, the If expressions below always yield Visible; otherwise the same
            ' labels read Max-Min and show only if maxminusmin is on.
            If globale_methoden.Fi = True Then

                lb_FiC.Content = "Fi:"
                lb_FiC.FontSize = 17
                lb_Fi.Visibility = If(globale_methoden.Fi, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                lb_FiC.Visibility = If(globale_methoden.Fi, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            Else

                lb_FiC.Content = "Max-Min:"
                lb_FiC.FontSize = 17
                lb_Fi.Visibility = If(globale_methoden.maxminusmin, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                lb_FiC.Visibility = If(globale_methoden.maxminusmin, Windows.Visibility.Visible, Windows.Visibility.Hidden)

            End If

            lb_fi2C.Content = "fi:"

            lb_Fi_B.Visibility = Windows.Visibility.Hidden
            lb_FiC_B.Visibility = Windows.Visibility.Hidden

            lb_fi2.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            lb_fi2C.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            lb_fi2_info.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)

            lb_fi2_B.Visibility = Windows.Visibility.Hidden
            lb_fi2C_B.Visibility = Windows.Visibility.Hidden
            lb_fi2_Binfo.Visibility = Windows.Visibility.Hidden

            lb_maxiC.Visibility = Windows.Visibility.Visible
            lb_miniC.Visibility = Windows.Visibility.Visible

            lb_maxi_BC.Visibility = Windows.Visibility.Hidden
            lb_mini_BC.Visibility = Windows.Visibility.Hidden


        Else
            ' Operator 0 hides the A labels, leaves lb_info empty and does not touch HMess; in
            ' this branch HMess and MMess are only ever set Visible, and HMess keeps any green set
            ' by sum mode.
            If messwertoperator1 = 0 Then

                lb_maxi.Visibility = Windows.Visibility.Hidden
                lb_mini.Visibility = Windows.Visibility.Hidden
                lb_maxiC.Visibility = Windows.Visibility.Hidden
                lb_miniC.Visibility = Windows.Visibility.Hidden

                lb_Fi.Visibility = Windows.Visibility.Hidden
                lb_FiC.Visibility = Windows.Visibility.Hidden

                lb_fi2.Visibility = Windows.Visibility.Hidden
                lb_fi2C.Visibility = Windows.Visibility.Hidden
                lb_fi2_info.Visibility = Windows.Visibility.Hidden

            Else

                ' The two spaces separate A from the B part appended below, e.g. operators -1 and
                ' 1 give "-A  +B"; with A at 0 the caption is only the B part, e.g. "+B".
                lb_info.Content = zeichen1 & "A  "

                HMess.Visibility = Windows.Visibility.Visible

                lb_maxi.Visibility = Windows.Visibility.Visible
                lb_mini.Visibility = Windows.Visibility.Visible

                lb_maxiC.Content = "A-Max:"
                lb_miniC.Content = "A-Min:"

                If globale_methoden.Fi = True Then

                    lb_FiC.Content = "A-Fi:"
                    lb_FiC.FontSize = 17
                    lb_Fi.Visibility = If(globale_methoden.Fi, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                    lb_FiC.Visibility = If(globale_methoden.Fi, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                Else
                    lb_FiC.FontSize = 17
                    lb_FiC.Content = "Max-Min:"
                    lb_Fi.Visibility = If(globale_methoden.maxminusmin, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                    lb_FiC.Visibility = If(globale_methoden.maxminusmin, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                End If
                lb_fi2C.Content = "A-fi:"

                lb_maxiC.Visibility = Windows.Visibility.Visible
                lb_miniC.Visibility = Windows.Visibility.Visible

                lb_fi2.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                lb_fi2C.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                lb_fi2_info.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            End If

            If messwertoperator2 = 0 Then

                lb_maxi_B.Visibility = Windows.Visibility.Hidden
                lb_mini_B.Visibility = Windows.Visibility.Hidden
                lb_maxi_BC.Visibility = Windows.Visibility.Hidden
                lb_mini_BC.Visibility = Windows.Visibility.Hidden

                lb_Fi_B.Visibility = Windows.Visibility.Hidden
                lb_FiC_B.Visibility = Windows.Visibility.Hidden

                lb_fi2_B.Visibility = Windows.Visibility.Hidden
                lb_fi2_Binfo.Visibility = Windows.Visibility.Hidden
                lb_fi2C_B.Visibility = Windows.Visibility.Hidden
            Else

                ' CStr reads back the A part written above, so this line must come after it.
                lb_info.Content = CStr(lb_info.Content) & zeichen2 & "B"

                MMess.Visibility = Windows.Visibility.Visible

                lb_maxi_B.Visibility = Windows.Visibility.Visible
                lb_mini_B.Visibility = Windows.Visibility.Visible
                lb_maxi_BC.Visibility = Windows.Visibility.Visible
                lb_mini_BC.Visibility = Windows.Visibility.Visible

                ' Same Fi or Max-Min choice as for A, applied to the B labels.
                If globale_methoden.Fi = True Then

                    lb_FiC_B.Content = "B-Fi:"
                    lb_FiC_B.FontSize = 17
                    lb_Fi_B.Visibility = If(globale_methoden.Fi, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                    lb_FiC_B.Visibility = If(globale_methoden.Fi, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                Else

                    lb_FiC_B.Content = "Max-Min:"
                    lb_FiC_B.FontSize = 17
                    lb_Fi_B.Visibility = If(globale_methoden.maxminusmin, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                    lb_FiC_B.Visibility = If(globale_methoden.maxminusmin, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                End If

                lb_fi2_B.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                lb_fi2_Binfo.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
                lb_fi2C_B.Visibility = If(globale_methoden.fi2, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            End If
        End If

    End Sub

End Class
End Namespace
