' Drives the analog gauge's interactive modes and redraws its recorded measurement trace.
' grenzen_stellen switches the window in and out of limit-setting mode: it stops or restarts
' timer1 and disables or enables the controls that would interfere. While dragging,
' grenzen_zeichnen and nullpunkte_zeichnen convert the mouse position into a position along the
' scale arc with kreisbogen_position, then move the red and yellow limit lines or a pointer.
' aktualisiere_alles applies the offsets and redraws whichever pointer is selected. arraymalen
' rebuilds the scrolling trace from rec_array and rec_array_B in chunks of Path objects, while the
' window and timer1 are held off.
Imports System.IO.Ports ' serielle Ports
Imports System.ComponentModel ' für Datei Öffnen Speicherndialog
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits Window

    ' ******************************* Grenzen stellen von rot und gelb Grenzwert***************
    Private Sub grenzen_stellen()
        ' Entering limit mode stops the periodic update and locks channel, record, pointer-option
        ' and zero buttons, so only the limit lines react to the mouse; the Else branch undoes
        ' this and restarts timer1.
        If Grenzen.IsChecked = True Then
            timer1.Stop()
            ' Restart the limit counter and select the first limit (rot_oder_gelb = 0) each time
            ' the mode is entered.
            grenzen_zaehler = 0
            MMess.Visibility = Windows.Visibility.Visible
            HMess.Visibility = Windows.Visibility.Visible
            ' In this mode HMess shows the yellow limit in orange and MMess shows the red limit in
            ' red; outside it they show measurement values in other colours.
            HMess.Foreground = Brushes.Orange
            MMess.Foreground = Brushes.Red
            b_kanalA.IsEnabled = False
            b_kanalB.IsEnabled = False
            REC.IsEnabled = False
            '*******************
            Zeigeroption.IsEnabled = False
            NULL.IsEnabled = False
            NULLB.IsEnabled = False
            '******************
            Canvas.SetLeft(canvas_genauigkeit, 620)
            canvas_genauigkeit.Visibility = Windows.Visibility.Visible
            rot_oder_gelb = 0
            Rectangle20.Stroke = Brushes.Orange
            tb_MaxMin.IsEnabled = False
            b_UP.IsEnabled = False
            b_DOWN.IsEnabled = False
            ' Both labels show the current limit values with the same number format used for
            ' measurements.
            MMess.Content = (Format(grenze_rot_messwert, format_stellen))
            HMess.Content = (Format(grenze_gelb_messwert, format_stellen))
        Else
            ' Restoring labels depends on the display mode: in two-channel mode a label is hidden
            ' only when its channel operator is 0, while in sum mode MMess is always hidden and
            ' HMess turns green.
            If Zeigeroption.IsChecked = False Then
                If messwertoperator2 = 0 Then MMess.Visibility = Windows.Visibility.Hidden '*****************
                If messwertoperator1 = 0 Then HMess.Visibility = Windows.Visibility.Hidden '**************************
                HMess.Foreground = Brushes.Red
                MMess.Foreground = Brushes.Blue
                ' The channel buttons are re-enabled only in two-channel mode; in sum mode they
                ' keep whatever state they had.
                b_kanalA.IsEnabled = True
                b_kanalB.IsEnabled = True
            Else
                MMess.Visibility = Windows.Visibility.Hidden
                HMess.Foreground = Brushes.Green
                MMess.Foreground = Brushes.Blue
            End If

            '*******************
            Zeigeroption.IsEnabled = True
            NULL.IsEnabled = True
            NULLB.IsEnabled = True
            ' *****************
            Rectangle20.Stroke = Brushes.Black
            REC.IsEnabled = True
            Canvas.SetLeft(canvas_genauigkeit, 11)
            canvas_genauigkeit.Visibility = Windows.Visibility.Hidden
            tb_MaxMin.IsEnabled = True
            b_UP.IsEnabled = True          ' wegen Maximal und Minimalwerte Timer anhalten
            b_DOWN.IsEnabled = True          ' wegen Maximal und Minimalwerte Timer anhalten
            ' Limits are re-evaluated before the timer runs again, so the range check reflects the
            ' newly set limits.
            bereichsgrenz_erreicht()
            ' modulabfrage is reset to 0 before timer1 resumes.
            modulabfrage = 0
            timer1.Start()
        End If

    End Sub
    ' mit  grenzen_stellen  kann die Grenzlinien eingestellt werden , dazu wird grenzen_zeichnen ,rechne_grenzen_laenge aufgerufen
    ' grenzen_zeichnen   errechnet die Distanz mit dem Arcustangens von den Grenzen Punkten zu 0,0 von der Zeigerline und rechnet
    ' sie so um das die Kreisposition des Bogen abhängig von den Würkel Abständen gefunden sind. Sind die Grenzen gefunden wird
    ' von rechne_Grenzen_laenge die Länge der roten und gelben Grenzlinie berechnet und so um die Linien verlängert oder gekürzt.
    '*******************************************************************************************
    ' +++++++++++++++++++++++++++++++++++ Grenzlinie ziehen von rot und gelb ++++++++++++++++++++++++++++++++++++++++++++++++++++
    '*****************************************************************************************************************************
    Private Sub grenzen_zeichnen(ByRef x As Double, ByRef y As Double)
        ' Errors from the geometry helpers are ignored, so a failed step leaves the lines where
        ' they were.
        On Error Resume Next
        ' The position is taken relative to this window, the same space as the pointer's pivot
        ' (zeiger.X1, zeiger.Y1) used by kreisbogen_position.
        Dim NeuePosition As Point = Mouse.GetPosition(Me)   ' Always screen relative
        Dim positiongrenzline, x1, y1 As Double
        x1 = NeuePosition.X
        y1 = NeuePosition.Y
        positiongrenzline = kreisbogen_position(x1, y1)   ' grenzlinien
        ' Positions more than 100 pixels before the arc's start or beyond 1100 are rejected; x and
        ' y then keep their previous values.
        If positiongrenzline < -100 Or positiongrenzline > 1100 Then Exit Sub ' nicht außerhalb des Bogen ziehen
        ' The caller's x and y are passed ByRef and receive the accepted mouse point, so the
        ' caller keeps the last valid drag position.
        x = x1           'Klick- bzw Mausbewegungsposition
        y = y1           '
        ' rechne_grenzen_laenge fills grenze_rot_x/y and grenze_gelb_x/y, which are copied to the
        ' line end points just below.
        rechne_grenzen_laenge(x, y)
        grenze_rot.X2 = grenze_rot_x
        grenze_rot.Y2 = grenze_rot_y
        grenze_gelb.X2 = grenze_gelb_x
        grenze_gelb.Y2 = grenze_gelb_y
    End Sub

    '********************************************************************************************
    ' ++++++++++++++++++++++++++++++++++++++++++Nullpunkt ziehen ++++++++++++++++++++++++++++++++++++++ -
    '*********************************************************************************************
    Private Sub nullpunkte_zeichnen(ByRef x As Double, ByRef y As Double)
        ' Errors are ignored here too, so a failed pointer computation simply leaves the pointer
        ' unmoved.
        On Error Resume Next
        Dim NeuePosition As Point = Mouse.GetPosition(Me)   ' Always screen relative
        Dim positionNULL, nullwert, x1, y1 As Double
        x1 = NeuePosition.X
        y1 = NeuePosition.Y
        positionNULL = kreisbogen_position(x1, y1)   ' grenzlinien
        ' Same arc window as for the limit lines: drags outside -100 to 1100 are ignored and x and
        ' y stay unchanged.
        If positionNULL < -100 Or positionNULL > 1100 Then Exit Sub ' nicht außerhalb des Bogen ziehen
        x = x1           'Klick- bzw Mausbewegungsposition
        y = y1           '
        rechne_grenzen_laenge(x, y)
        '***********************************************************************************************
        Dim dicke_x1, dicke_y1, dicke_x2, dicke_y2 As Double
        If NULL.IsChecked = True Then ' Knopf Null drücken wenn True linker zeiger verändern
            ' Maps arc position to a value with the arc centre as zero; e.g. kreisbogen 1000 and
            ' messbereich 100 at position 750 give (750 - 500) * 100 / 1000 = 25, and position 250
            ' gives -25.
            nullwert = (kreisbogen_position(x, y) - kreisbogen / 2) * messbereich / kreisbogen  ' Nullpunkt in Pixel
            ' zeichne_zeiger returns the thin needle tip through dicke_x2/dicke_y1. Mode 1 is for
            ' the left pointer and mode 3 for the right one. zeichne_zeigerdick then derives the
            ' thick pointer end from that tip.
            zeichne_zeiger(dicke_x2, dicke_y1, nullwert, 1)  ' Linker Zeiger
            zeiger.X2 = dicke_x2
            zeiger.Y2 = dicke_y1
            zeichne_zeigerdick(dicke_x1, dicke_y2, dicke_x2, dicke_y1)
            Zeiger_dick.X2 = dicke_x1
            Zeiger_dick.Y2 = dicke_y2
        Else
            nullwert = (kreisbogen_position(x, y) - kreisbogen / 2) * messbereich / kreisbogen  ' Nullpunkt
            ' When NULL is not checked, the right pointer pair (zeiger2, Zeiger_dick2) is moved
            ' instead.
            zeichne_zeiger(dicke_x2, dicke_y1, nullwert, 3)
            zeiger2.X2 = dicke_x2
            zeiger2.Y2 = dicke_y1
            zeichne_zeigerdick(dicke_x1, dicke_y2, dicke_x2, dicke_y1)
            Zeiger_dick2.X2 = dicke_x1
            Zeiger_dick2.Y2 = dicke_y2
        End If
    End Sub

    ''' <summary>
    ''' Adds the current offsets to the stored measurement values, then redraws only the pointer
    ''' whose zero button is checked.
    ''' </summary>
    Private Sub aktualisiere_alles()
        Dim messwertsumme_dicke_x1, messwertsumme_dicke_y1, messwertsumme_dicke_x2, messwertsumme_dicke_y2 As Double

        ' The offsets are added to the fields themselves on every call, so repeated calls keep
        ' shifting the values; in sum mode only messwertsumme changes.
        If Zeigeroption.IsChecked = True Then
            messwertsumme += offsetSumme
        Else
            messwert1 += offset
            messwert2 += offsetB
        End If
        ' NULL has priority: if both NULL and NULLB are checked, only the left pointer is redrawn.
        ' If neither is checked, the offsets are still applied but no pointer or label changes.
        If NULL.IsChecked = True Then ' Knopf Null drücken wenn True linker zeiger verändern
            If Zeigeroption.IsChecked = True Then
                ' The left pointer shows the sum in sum mode and channel 1 otherwise; its label
                ' HMess is updated with the same value.
                zeichne_zeiger(messwertsumme_dicke_x2, messwertsumme_dicke_y1, messwertsumme, 1)  ' Linker Zeiger
                zeiger.X2 = messwertsumme_dicke_x2
                zeiger.Y2 = messwertsumme_dicke_y1
                zeichne_zeigerdick(messwertsumme_dicke_x1, messwertsumme_dicke_y2, messwertsumme_dicke_x2, messwertsumme_dicke_y1)
                Zeiger_dick.X2 = messwertsumme_dicke_x1
                Zeiger_dick.Y2 = messwertsumme_dicke_y2
                HMess.Content = Format(messwertsumme, format_stellen)
            Else
                zeichne_zeiger(messwertsumme_dicke_x2, messwertsumme_dicke_y1, messwert1, 1)  ' Linker Zeiger
                zeiger.X2 = messwertsumme_dicke_x2
                zeiger.Y2 = messwertsumme_dicke_y1
                zeichne_zeigerdick(messwertsumme_dicke_x1, messwertsumme_dicke_y2, messwertsumme_dicke_x2, messwertsumme_dicke_y1)
                Zeiger_dick.X2 = messwertsumme_dicke_x1
                Zeiger_dick.Y2 = messwertsumme_dicke_y2
                HMess.Content = Format(messwert1, format_stellen)
            End If
        ElseIf NULLB.IsChecked = True Then
            ' The right pointer always shows channel 2 and writes its value to MMess.
            zeichne_zeiger(messwertsumme_dicke_x2, messwertsumme_dicke_y1, messwert2, 3)
            zeiger2.X2 = messwertsumme_dicke_x2
            zeiger2.Y2 = messwertsumme_dicke_y1
            zeichne_zeigerdick(messwertsumme_dicke_x1, messwertsumme_dicke_y2, messwertsumme_dicke_x2, messwertsumme_dicke_y1)
            Zeiger_dick2.X2 = messwertsumme_dicke_x1
            Zeiger_dick2.Y2 = messwertsumme_dicke_y2
            MMess.Content = Format(messwert2, format_stellen)
        End If
    End Sub



    ' ************************************ Messwert Kreisbogen position berechnen mit Pytagoras und pytagoras****************
    Private Function kreisbogen_position(ByVal x As Double, ByVal y As Double) As Double
        ' Returns the distance along the scale arc, in pixels, from the arc's left end to the
        ' direction of point (x, y) as seen from the pointer pivot.
        Dim fi, zeiger_laenge_mittelpunkt As Double
        ' The angle runs from 0 degrees at the pivot's left, through about 90 degrees above it, to
        ' 180 degrees at its right; e.g. a point 10 left and 10 above gives atan(1) = 45.
        fi = Math.Atan((zeiger.Y1 - y) / (zeiger.X1 - x)) / Math.PI * 180   ' 180 Grad beim traingel weil nordpol 90 Grad anstelle von 0 Grad
        ' Points at or right of the pivot give a negative or zero atan result, so 180 is added;
        ' e.g. 1 right and 10 above gives atan(-10) = -84.3, then 95.7.
        If (x < zeiger.X1) Then
            ' Nordpol ausrechnung drüber oder darunter
        Else
            fi += 180
        End If
        ' The arc is centred on the vertical and starts at 90 - winkel/2 degrees. With winkel 90
        ' and radius 100, a point straight above at 90 degrees gives (90 - 45) * 2π * 100 / 360 ≈
        ' 78.5 pixels.
        zeiger_laenge_mittelpunkt = (fi - (90 - winkel / 2)) * 2 * Math.PI * radius / 360
        ' Umfang / 360 Grad * (%zeiger_laenge/winkel)

        Return zeiger_laenge_mittelpunkt
    End Function
    ' ***********************************************************************************************
    ' **************************** Array Malen ***********************************************************************
    Private Sub arraymalen()
        ' objekt_merker is set to 1 but not read again in this method.
        Dim x1, y1 As Double
        Dim objekt_merker As Integer = 1     ' fängt mit li oberen strich an
        ' Maximum und minimum angaben zurückstellen
        lb_maxi.Content = -100000
        lb_mini.Content = 100000
        lb_maxi_B.Content = -100000
        lb_mini_B.Content = 100000
        lb_Fi.Content = 0
        lb_fi2.Content = 0
        lb_Fi_B.Content = 0
        lb_fi2_B.Content = 0
        Fi_a = 0
        Fi_b = 0
        fi2_a = 0
        fi2_b = 0
        ' The step buttons, the whole window and timer1 are held off during the rebuild and
        ' restored at the end in the same order.
        b_DOWN.IsEnabled = False          ' wegen Maximal und Minimalwerte Timer anhalten
        b_UP.IsEnabled = False          ' wegen Maximal und Minimalwerte Timer anhalten
        b_timerdown.IsEnabled = False          ' wegen Maximal und Minimalwerte Timer anhalten
        b_timerup.IsEnabled = False          ' wegen Maximal und Minimalwerte Timer anhalten
        Me.IsEnabled = False
        timer1.Stop()
        '*********************************** Linien sichtbar machen
        If cb_maxmin_man.IsChecked = True And messwertoperator1 <> 0 Then
            ' Manual max/min lines for channel A appear only when the manual checkbox is set and
            ' operator 1 is non-zero; channel B also needs two-channel mode.
            line_max_a.Visibility = Windows.Visibility.Visible
            line_max_a2.Visibility = Windows.Visibility.Visible
            line_min_a.Visibility = Windows.Visibility.Visible
            line_min_a2.Visibility = Windows.Visibility.Visible
        Else
            line_max_a.Visibility = Windows.Visibility.Hidden
            line_max_a2.Visibility = Windows.Visibility.Hidden
            line_min_a.Visibility = Windows.Visibility.Hidden
            line_min_a2.Visibility = Windows.Visibility.Hidden
        End If

        If Zeigeroption.IsChecked = False And messwertoperator2 <> 0 And cb_maxmin_man.IsChecked = True Then
            line_max_b.Visibility = Windows.Visibility.Visible
            line_max_b2.Visibility = Windows.Visibility.Visible
            line_min_b.Visibility = Windows.Visibility.Visible
            line_min_b2.Visibility = Windows.Visibility.Visible
        Else
            line_max_b.Visibility = Windows.Visibility.Hidden
            line_max_b2.Visibility = Windows.Visibility.Hidden
            line_min_b.Visibility = Windows.Visibility.Hidden
            line_min_b2.Visibility = Windows.Visibility.Hidden
        End If
        ' The previous trace is cleared before new Path objects are created, starting from index
        ' 1.
        loeschepathO(1)
        pb_Ladeanzeige.BorderBrush = (Brushes.Blue)
        lb_progress.Content = "Drawing"
        lb_progress.Visibility = Windows.Visibility.Visible
        pb_Ladeanzeige.Visibility = Windows.Visibility.Visible

        Dim neuesquadratx, messwert_y1, messwert_y2 As Double

        ' With zaehler = 0 the loop does not run, neuesquadratx stays 0 and the slider maximum
        ' below becomes -1004.
        For laufe = 0 To zaehler - 1

            If Zeigeroption.IsChecked = True Then
                ' Maps a value to the 406-pixel-high chart with 0 at y 203. +messbereichµm goes to
                ' the top (0) and -messbereichµm to the bottom (406). E.g. range 50 and value 25
                ' give -4.06 * 25 + 203 = 101.5.
                messwert_y1 = 406 / (-messbereichµm * 2) * rec_array(1, laufe) + 203
            Else
                messwert_y1 = 406 / (-messbereichµm * 2) * rec_array(1, laufe) + 203
                messwert_y2 = 406 / (-messbereichµm * 2) * rec_array_B(1, laufe) + 203
            End If
            ' One messzeit of recorded time spans 1004 pixels, the visible width; e.g. messzeit 10
            ' and time 25 give x 2510.
            neuesquadratx = 1004 / messzeit * rec_array(0, laufe)  ' ein Quadrat muss 1004 Hoch sein
            ' *********************************** neue Paht anlegen
            If laufe = 0 Then  ' mess path
                ' The first sample starts path 1 at its own point. Channel A gets a path in sum
                ' mode or when operator 1 is non-zero; channel B only in two-channel mode with
                ' operator 2 non-zero.
                pathobjekte = 1
                If Zeigeroption.IsChecked = True Or messwertoperator1 <> 0 Then
                    pathfigursammlung(pathobjekte) = New PathFigure
                    pathsammlung(pathobjekte) = New Path
                    pathGEOsammlung(pathobjekte) = New PathGeometry
                    pathtranslatetransform(pathobjekte) = New TranslateTransform
                    pathsammlung(pathobjekte).Stroke = Brushes.DarkRed
                    pathsammlung(pathobjekte).StrokeThickness = 2
                    pathsammlung(pathobjekte).Fill = Brushes.Red
                    pathfigursammlung(pathobjekte).IsFilled = False
                    pathsammlung(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                    pathsammlung(pathobjekte).RenderTransform = pathtranslatetransform(pathobjekte)
                    pathGEOsammlung(pathobjekte).Figures.Add(pathfigursammlung(pathobjekte))
                    pathsammlung(pathobjekte).Data = pathGEOsammlung(pathobjekte)
                    pathfigursammlung(pathobjekte).StartPoint = New Point(neuesquadratx, messwert_y1)
                    pathsammlung(pathobjekte).Visibility = Windows.Visibility.Visible
                    ' Each path is shifted left by the current slider value, so new chunks line up
                    ' with the existing scroll position.
                    pathtranslatetransform(pathobjekte).X = -path_schieber.Value
                    millimetercanvas.Children.Add(pathsammlung(pathobjekte))
                End If
                '*************************
                If Zeigeroption.IsChecked = False And messwertoperator2 <> 0 Then
                    pathfigursammlung_B(pathobjekte) = New PathFigure
                    pathsammlung_B(pathobjekte) = New Path
                    pathGEOsammlung_B(pathobjekte) = New PathGeometry
                    pathtranslatetransform_B(pathobjekte) = New TranslateTransform
                    pathsammlung_B(pathobjekte).Stroke = Brushes.DarkBlue
                    pathsammlung_B(pathobjekte).StrokeThickness = 2
                    pathsammlung_B(pathobjekte).Fill = Brushes.Blue
                    pathfigursammlung_B(pathobjekte).IsFilled = False
                    pathsammlung_B(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                    pathsammlung_B(pathobjekte).RenderTransform = pathtranslatetransform_B(pathobjekte)
                    pathGEOsammlung_B(pathobjekte).Figures.Add(pathfigursammlung_B(pathobjekte))
                    pathsammlung_B(pathobjekte).Data = pathGEOsammlung_B(pathobjekte)
                    pathfigursammlung_B(pathobjekte).StartPoint = New Point(neuesquadratx, messwert_y2)
                    pathsammlung_B(pathobjekte).Visibility = Windows.Visibility.Visible
                    pathtranslatetransform_B(pathobjekte).X = -path_schieber.Value
                    millimetercanvas.Children.Add(pathsammlung_B(pathobjekte))

                End If

            End If
            '  Inner lines Paht
            ' Path segment anlegen
            If laufe < pathobjekte * 100 Then  ' wenn kleiner 100 wie immer also bis 99
                ' Samples are appended to the current path until index pathobjekte * 100. Path 1
                ' holds samples 0 to 100, path 2 holds 101 to 200, and so on.
                If Zeigeroption.IsChecked = True Or messwertoperator1 <> 0 Then       ' sichtbar machen um werte zu übermitteln
                    ' ********** path be pathobjekte 1 bis 127 nehmen
                    pathfigursammlung(pathobjekte).Segments.Add(New LineSegment(New Point(neuesquadratx, messwert_y1), True))
                End If
                If Zeigeroption.IsChecked = False And messwertoperator2 <> 0 Then       ' sichtbar machen um werte zu übermitteln
                    pathfigursammlung_B(pathobjekte).Segments.Add(New LineSegment(New Point(neuesquadratx, messwert_y2), True))
                End If
                ' XY_werte(1, n) keeps the x of the latest sample in path n; after the loop it
                ' holds each path's right end.
                XY_werte(1, pathobjekte) = neuesquadratx

            Else   ' path neu anlegen 1 bis 127 dann ist pathsammlung um sonst kommt Überschreiten Feld array
                '*****************************************************************
                XY_werte(1, pathobjekte) = neuesquadratx
                ' At a chunk boundary the sample is added to the old path first and then used as
                ' the new path's start point, so adjacent chunks join without a gap.
                If Zeigeroption.IsChecked = True Or messwertoperator1 <> 0 Then       ' sichtbar machen um werte zu übermitteln
                    ' ********** path be pathobjekte 1 bis 127 nehmen
                    pathfigursammlung(pathobjekte).Segments.Add(New LineSegment(New Point(neuesquadratx, messwert_y1), True))
                End If
                '*********************************************************************
                If Zeigeroption.IsChecked = False And messwertoperator2 <> 0 Then       ' sichtbar machen um werte zu übermitteln
                    pathfigursammlung_B(pathobjekte).Segments.Add(New LineSegment(New Point(neuesquadratx, messwert_y2), True))
                End If
                '*********************************************************************

                ' **** neuanlegen bis 127 dann wird neu angefangen
                pathobjekte += 1
                ' pathobjekte has just been advanced; the new path is built the same way as path
                ' 1, with the same colours, thickness and slider offset.
                If Zeigeroption.IsChecked = True Or messwertoperator1 <> 0 Then
                    pathfigursammlung(pathobjekte) = New PathFigure
                    pathsammlung(pathobjekte) = New Path
                    pathGEOsammlung(pathobjekte) = New PathGeometry
                    pathtranslatetransform(pathobjekte) = New TranslateTransform
                    pathsammlung(pathobjekte).Stroke = Brushes.DarkRed
                    pathsammlung(pathobjekte).StrokeThickness = 2
                    pathsammlung(pathobjekte).Fill = Brushes.Red
                    pathfigursammlung(pathobjekte).IsFilled = False
                    pathsammlung(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                    pathsammlung(pathobjekte).RenderTransform = pathtranslatetransform(pathobjekte)
                    pathGEOsammlung(pathobjekte).Figures.Add(pathfigursammlung(pathobjekte))
                    pathsammlung(pathobjekte).Data = pathGEOsammlung(pathobjekte)
                    pathfigursammlung(pathobjekte).StartPoint = New Point(neuesquadratx, messwert_y1)
                    pathsammlung(pathobjekte).Visibility = Windows.Visibility.Visible
                    pathtranslatetransform(pathobjekte).X = -path_schieber.Value
                    millimetercanvas.Children.Add(pathsammlung(pathobjekte))
                End If
                '*************************
                If Zeigeroption.IsChecked = False And messwertoperator2 <> 0 Then
                    pathfigursammlung_B(pathobjekte) = New PathFigure
                    pathsammlung_B(pathobjekte) = New Path
                    pathGEOsammlung_B(pathobjekte) = New PathGeometry
                    pathtranslatetransform_B(pathobjekte) = New TranslateTransform
                    pathsammlung_B(pathobjekte).Stroke = Brushes.DarkBlue
                    pathsammlung_B(pathobjekte).StrokeThickness = 2
                    pathsammlung_B(pathobjekte).Fill = Brushes.Blue
                    pathfigursammlung_B(pathobjekte).IsFilled = False
                    pathsammlung_B(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                    pathsammlung_B(pathobjekte).RenderTransform = pathtranslatetransform_B(pathobjekte)
                    pathGEOsammlung_B(pathobjekte).Figures.Add(pathfigursammlung_B(pathobjekte))
                    pathsammlung_B(pathobjekte).Data = pathGEOsammlung_B(pathobjekte)
                    pathfigursammlung_B(pathobjekte).StartPoint = New Point(neuesquadratx, messwert_y2)
                    pathsammlung_B(pathobjekte).Visibility = Windows.Visibility.Visible
                    pathtranslatetransform_B(pathobjekte).X = -path_schieber.Value
                    millimetercanvas.Children.Add(pathsammlung_B(pathobjekte))
                End If
            End If
            ' ****************************************************************************************************************
            maxminfi_bestimmen(x1, y1, neuesquadratx, messwert_y1, messwert_y2, laufe)
        Next
        '*******************************************************************
        millimetercanvas.Children.Remove(lb_mini)
        ' A Canvas paints later children above earlier ones with equal ZIndex, so removing and
        ' re-adding the labels keeps them above the new paths.
        millimetercanvas.Children.Add(lb_mini)
        '*******************************************************************
        millimetercanvas.Children.Remove(lb_maxi)
        millimetercanvas.Children.Add(lb_maxi)
        '*******************************************************************
        millimetercanvas.Children.Remove(lb_mini_B)
        millimetercanvas.Children.Add(lb_mini_B)
        '*******************************************************************
        millimetercanvas.Children.Remove(lb_maxi_B)
        millimetercanvas.Children.Add(lb_maxi_B)
        '*******************************************************************

        millimetercanvas.Children.Remove(rahmen_rec)
        ' The frame rectangle is re-added after the labels so it is drawn over the trace as well.
        millimetercanvas.Children.Add(rahmen_rec)
        ' Zum NachYgehenstellen grenzen
        ' Globale setzen Linien nachstellen ****************************************
        If cb_maxmin_man.IsChecked = True Then
            ' The manual max/min lines are brought to the front only when manual mode is checked;
            ' otherwise their order is left as is.
            millimetercanvas.Children.Remove(line_max_a)
            millimetercanvas.Children.Add(line_max_a)
            millimetercanvas.Children.Remove(line_min_a)
            millimetercanvas.Children.Add(line_min_a)
            millimetercanvas.Children.Remove(line_max_b)
            millimetercanvas.Children.Add(line_max_b)
            millimetercanvas.Children.Remove(line_min_b)
            millimetercanvas.Children.Add(line_min_b)

        End If

        ' Maximale schieberposition angeben damit nichts überschrieben wird

        path_schieber.Maximum = neuesquadratx - 1004
        ' The slider maximum just set is the last sample's x minus the 1004-pixel window, so
        ' scrolling stops with the last sample at the right edge.
        scroll_zu_Wert()

        ' slidemax keeps the same limit, and the vertical scroll is then restored to y_merker.
        slidemax = neuesquadratx - 1004
        scroll_zu_Wert_Y(y_merker)

        '******************************************************************************************************
        lb_progress.Visibility = Windows.Visibility.Hidden
        pb_Ladeanzeige.Visibility = Windows.Visibility.Hidden
        ' The window and step buttons are re-enabled before the range check and timer restart,
        ' reversing the lock taken at the start.
        Me.IsEnabled = True
        b_DOWN.IsEnabled = True          ' wegen Maximal und Minimalwerte Timer anhalten
        b_UP.IsEnabled = True          ' wegen Maximal und Minimalwerte Timer anhalten
        b_timerdown.IsEnabled = True          ' wegen Maximal und Minimalwerte Timer anhalten
        b_timerup.IsEnabled = True          ' wegen Maximal und Minimalwerte Timer anhalten
        ' Range limits are checked against the redrawn data before timer1 resumes periodic
        ' updates.
        bereichsgrenz_erreicht()
        timer1.Start()
    End Sub
    ' *************************************************************************************

End Class
End Namespace
