' Runs one measuring cycle on every messwert_pro_sekunde_Fak-th tick of the window's timer. Each
' cycle gets two signal values, either from hexadecimal fields in a device reply or, in demo mode,
' from the two sliders, and scales them with factors and offsets into messwert1, messwert2 and
' their sum. Without recording the values move the dial pointers. With recording they drive the
' lamp logic, are drawn as a time trace on millimetercanvas in a chain of Path objects, and are
' stored as text rows in rec_array. Max/min tracking, the fi_bestimmen evaluation and a pending
' output command follow in that order in the same cycle. All lasting state lives in fields of the
' partial MainWindow class, and any exception stops timer1 and, for USB, offers a reconnect.
Imports System.Threading
Imports System.IO.Ports
Imports Microsoft.Win32 'for Dialogs (Opensave)......
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits Window

#Region "Timer"

    ''' <summary>
    ''' Ticks that do not reach the cycle count only advance the counter. The locals below are
    ''' scratch values for one tick, so zeigery and zeigery_B start at 0 on every call.
    ''' </summary>
    Private Sub timer_Tick(sender As Object, e As EventArgs)
        Dim nachricht As String
        Dim seriennummerfreigabe As Integer
        Dim messwertab As String = ""
        Dim zaehl As Integer = 0
        ' zeigerx2/zeigery2 and zeiger_dickx2/zeiger_dicky2 are reused. They first hold the
        ' pointer end points and later the end points of the max/min limit markers.
        Dim zeigerx, zeigery, zeigery_B, zeiger_dickx2, zeigerx2, zeiger_dicky2, zeigery2 As Double
        Try

            ' Example with messwert_pro_sekunde_Fak = 8: calls 1 to 7 only raise the counter, and
            ' the 8th call reaches 8, resets it to 0 and runs one full cycle, so one cycle runs
            ' per eight ticks.
            Messwerte_pro_zaehl = Messwerte_pro_zaehl + 1

            If Messwerte_pro_zaehl >= messwert_pro_sekunde_Fak Then 'Messungen innerhalb einer Sekunde , Messzaehlung 0,8,16,24,32,.....

                Messwerte_pro_zaehl = 0

                ' Any value other than "Master" takes the demo branch, which reads the sliders
                ' instead of the port.
                If Demo_Master_merker = "Master" Then 'take values from hardwaredevice 
                    ' modulabfrage changes only when the module is accepted. A reply that does not
                    ' start with "[0SN" changes nothing, so the query is sent again in the next
                    ' cycle.
                    If modulabfrage = 0 Then      'Serial Numbre has to be checked once
                        nachricht = comreceive("[0SN]", 0)
                        If Strings.Left(nachricht, 4) = "[0SN" Then
                            ' A "[0SN?" reply counts as no serial number and leads to rejection.
                            If Strings.Left(nachricht, 5) = "[0SN?" Then
                                seriennummerfreigabe = 0
                            Else
                                ' Mid is 1-based, so this takes characters 6 to 9: four hex digits
                                ' after "[0SN" and the character at position 5.
                                ' Seriennummer_erlaubt must return 1 for the decoded number to be
                                ' accepted.
                                nachricht = Mid(nachricht, 6, 4)

                                seriennummerfreigabe = Seriennummer_erlaubt(HexToDec(nachricht))
                            End If
                            If seriennummerfreigabe = 1 Then  'Modul accepted
                                modulabfrage = 1
                            Else
                                ' nachricht holds either the four digits or the whole "[0SN?"
                                ' reply. Me.Close() does not leave the method, so the measurement
                                ' request below still runs in this tick.
                                MessageBox.Show("Hardware number: " + nachricht + " --> valid hardware required!", "Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.Yes)
                                Me.Close()
                            End If
                        End If
                    End If

                    ' The reply holds both channels as 6-character hex fields at the 1-based
                    ' positions Stelle_A and Stelle_B.
                    messwertab = comreceive(Befehl_Messwert, 0) 'cyclic measurement
                    ' IKA chooses the scaling: 0 divides the raw value by A_Faktor and -1
                    ' multiplies by it. Any other value leaves messwert1 at its previous value.
                    ' Example: field decodes to 5000, A_Faktor 100, both factors 1, offset 2 gives
                    ' 5000 / 100 - 2 = 48.
                    If IKA = 0 Then      'Signal 1 (orange)
                        messwert1 = HexToDec(Mid(messwertab, Stelle_A, 6)) / A_Faktor * messwertoperator1 * poti1_faktor - offset
                    ElseIf IKA = -1 Then            'inverted
                        messwert1 = HexToDec(Mid(messwertab, Stelle_A, 6)) * A_Faktor * messwertoperator1 * poti1_faktor - offset

                    End If
                    ' Same rule for channel B with IKB, B_Faktor and offsetB.
                    If IKB = 0 Then      'Signal 2 (blue)
                        messwert2 = HexToDec(Mid(messwertab, Stelle_B, 6)) / B_Faktor * messwertoperator2 * poti2_faktor - offsetB
                    ElseIf IKB = -1 Then            'inverted
                        messwert2 = HexToDec(Mid(messwertab, Stelle_B, 6)) * B_Faktor * messwertoperator2 * poti2_faktor - offsetB
                    End If
                    ' offsetSumme is taken off the sum only, not off the single channels.
                    messwertsumme = messwert1 + messwert2 - offsetSumme
                Else
                    ' The slider value maps linearly: 0 gives -messbereich/2, 30000 gives 0, 60000
                    ' gives +messbereich/2. Example with messbereich 100 and Value 45000: -50 + 50
                    ' / 30000 * 45000 = 25, then the same factors and offset as in the device
                    ' branch.
                    messwert1 = (-messbereich / 2.0 + messbereich / 2.0 / 30000.0 * MesswertA.Value) * messwertoperator1 * poti1_faktor - offset
                    messwert2 = (-messbereich / 2.0 + messbereich / 2.0 / 30000.0 * MesswertB.Value) * messwertoperator2 * poti2_faktor - offsetB
                    messwertsumme = messwert1 + messwert2 - offsetSumme
                End If
                ' Not recording shows the analog dial. Recording uses the lamps and the strip
                ' chart instead.
                If REC.IsChecked = False Then
                    ' Checked shows one pointer for the sum (mode 2). Unchecked shows one pointer
                    ' per channel (modes 1 and 3).
                    If Zeigeroption.IsChecked = True Then
                        HMess.Content = Format(messwertsumme, format_stellen)
                        zeichne_zeiger(zeigerx2, zeigery2, messwertsumme, 2)

                        zeiger.X2 = zeigerx2
                        zeiger.Y2 = zeigery2
                        ' The thick pointer is derived from the thin pointer's end point, so this
                        ' call must follow the assignment of zeigerx2/zeigery2.
                        zeichne_zeigerdick(zeiger_dickx2, zeiger_dicky2, zeigerx2, zeigery2)
                        Zeiger_dick.X2 = zeiger_dickx2
                        Zeiger_dick.Y2 = zeiger_dicky2
                    Else

                        zeichne_zeiger(zeigerx2, zeigery2, messwert1, 1)  ' draw   valu pointer 

                        zeiger.X2 = zeigerx2
                        zeiger.Y2 = zeigery2
                        zeichne_zeigerdick(zeiger_dickx2, zeiger_dicky2, zeigerx2, zeigery2)
                        Zeiger_dick.X2 = zeiger_dickx2
                        Zeiger_dick.Y2 = zeiger_dicky2
                        ' This call overwrites zeigerx2/zeigery2. The first pointer has already
                        ' copied them into zeiger, so that copy must come before this line.
                        zeichne_zeiger(zeigerx2, zeigery2, messwert2, 3)
                        zeiger2.X2 = zeigerx2
                        zeiger2.Y2 = zeigery2

                        zeichne_zeigerdick(zeiger_dickx2, zeiger_dicky2, zeigerx2, zeigery2)
                        Zeiger_dick2.X2 = zeiger_dickx2
                        Zeiger_dick2.Y2 = zeiger_dicky2

                        HMess.Content = Format(messwert1, format_stellen)
                        MMess.Content = Format(messwert2, format_stellen)
                    End If

                Else


                    If Zeigeroption.IsChecked = True Then
                        ' leuchtenregelung gets the same mode numbers as the pointers: 2 for the
                        ' sum, 1 for A, 3 for B.
                        leuchtenregelung(messwertsumme, 2)
                        HMess.Content = Format(messwertsumme, format_stellen)
                    Else
                        ' A channel whose operator is 0 skips the lamp logic and is shown as 0.
                        If messwertoperator1 <> 0 Then
                            leuchtenregelung(messwert1, 1)
                        Else
                            messwert1 = 0
                        End If
                        If messwertoperator2 <> 0 Then
                            leuchtenregelung(messwert2, 3)
                        Else
                            messwert2 = 0
                        End If
                        HMess.Content = Format(messwert1, format_stellen)
                        MMess.Content = Format(messwert2, format_stellen)
                    End If

                    ' Tracing and row storage happen only while stopwatch runs.
                    If stopwatch.IsRunning Then
                        ' zaehler counts stored rows. Rows 0 through 200000 get written, and the
                        ' next cycle reaches this branch, unchecks Start_rec and shows the
                        ' message.
                        If zaehler > 200000 Then
                            Start_rec.IsChecked = False

                            MsgBox("reached maximum measurevalues : " + "200000", vbInformation, "Caution")
                        Else
                            ' lb_max, lb_min and their B labels are filled further down in this
                            ' method, and Fi_a, fi2_a and the B values are set there too. So these
                            ' labels show the previous cycle's results.
                            lb_maxi.Content = Format(lb_max.Content, "####0.000") & "µm"
                            lb_mini.Content = Format(lb_min.Content, "####0.000") & "µm"
                            lb_maxi_B.Content = Format(lb_max_B.Content, "####0.000") & "µm"
                            lb_mini_B.Content = Format(lb_min_B.Content, "####0.000") & "µm"
                            lb_Fi.Content = Format(Fi_a, "####0.000") & "µm"
                            lb_fi2.Content = Format(fi2_a, "####0.000") & "µm"
                            lb_fi2_B.Content = Format(fi2_b, "####0.000") & "µm"
                            lb_Fi_B.Content = Format(Fi_b, "####0.000") & "µm"

                            ' Elapsed recording time in seconds. The value stays in the field and
                            ' also serves as the time stamp for max/min tracking.
                            messwert_zeit = stopwatch.ElapsedMilliseconds / 1000 'get elapsedtime 
                            ' One page of 1004 px covers messzeit seconds, and offsetx removes the
                            ' pages already passed. Example with messzeit 10, time 12.5 s,
                            ' durchlauf 1: 1004 / 10 * 12.5 - 1004 = 251.
                            zeigerx = 1004 / messzeit * messwert_zeit - offsetx 'Setting of Zero offset
                            If Zeigeroption.IsChecked = True Then
                                ' The plot is 406 px high with zero at 203, and ±messbereichµm
                                ' reaches the edges with positive values upward. Example with
                                ' messbereichµm 50 and value 25: -4.06 * 25 + 203 = 101.5. A value
                                ' of 60 gives -40.6, which is clamped to 0 below.
                                zeigery = 406 / (-messbereichµm * 2) * messwertsumme + 203
                            Else
                                If messwertoperator1 <> 0 Then
                                    zeigery = 406 / (-messbereichµm * 2) * messwert1 + 203
                                End If
                                If messwertoperator2 <> 0 Then
                                    zeigery_B = 406 / (-messbereichµm * 2) * messwert2 + 203
                                End If
                            End If

                            ' Values outside the range run along the edge. The right edge of x is
                            ' not clamped here because passing 1004 starts a new page below.
                            If zeigery > 406 Then zeigery = 406
                            If zeigerx < 0 Then zeigerx = 0
                            If zeigery < 0 Then zeigery = 0
                            If zeigery_B > 406 Then zeigery_B = 406
                            If zeigery_B < 0 Then zeigery_B = 0


                            ' The first plotted point of a recording builds Path 1 as the chain
                            ' Path, PathGeometry, PathFigure: red outline, unfilled figure, added
                            ' to the canvas. The blue B trace exists only in two-pointer mode with
                            ' a non-zero operator2.
                            If merker_aufnahme = 0 Then 'first entry of path object
                                merker_aufnahme = 1
                                pathobjekte = 1
                                pathfigursammlung(pathobjekte) = New PathFigure
                                pathsammlung(pathobjekte) = New Path
                                pathGEOsammlung(pathobjekte) = New PathGeometry
                                pathsammlung(pathobjekte).Stroke = Brushes.DarkRed
                                pathsammlung(pathobjekte).StrokeThickness = 2
                                pathsammlung(pathobjekte).Fill = Brushes.Red
                                pathfigursammlung(pathobjekte).IsFilled = False
                                pathsammlung(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                                pathGEOsammlung(pathobjekte).Figures.Add(pathfigursammlung(pathobjekte))
                                pathsammlung(pathobjekte).Data = pathGEOsammlung(pathobjekte)
                                ' Starts at the left edge at the current height, so the first
                                ' segment begins at x = 0.
                                pathfigursammlung(pathobjekte).StartPoint = New Point(0, zeigery)
                                millimetercanvas.Children.Add(pathsammlung(pathobjekte))

                                If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then
                                    pathfigursammlung_B(pathobjekte) = New PathFigure
                                    pathsammlung_B(pathobjekte) = New Path
                                    pathGEOsammlung_B(pathobjekte) = New PathGeometry
                                    pathsammlung_B(pathobjekte).Stroke = Brushes.DarkBlue
                                    pathsammlung_B(pathobjekte).StrokeThickness = 2
                                    pathsammlung_B(pathobjekte).Fill = Brushes.Blue
                                    pathfigursammlung_B(pathobjekte).IsFilled = False
                                    pathsammlung_B(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                                    pathGEOsammlung_B(pathobjekte).Figures.Add(pathfigursammlung_B(pathobjekte))
                                    pathsammlung_B(pathobjekte).Data = pathGEOsammlung_B(pathobjekte)
                                    pathfigursammlung_B(pathobjekte).StartPoint = New Point(0, zeigery_B)
                                    millimetercanvas.Children.Add(pathsammlung_B(pathobjekte))
                                End If

                                ' A fresh Path starts with no segments.
                                pfad_segmente = 0
                            End If

                            ' When x passes the right edge, durchlauf advances, offsetx moves by
                            ' one page width, loeschepathO(0) is called and path numbering
                            ' restarts at 1. This point is drawn at x = 0 instead of its computed
                            ' x.
                            If zeigerx > 1004 Then
                                durchlauf = durchlauf + 1
                                ' Example: durchlauf 2 gives offsetx 2008, so times from 2 to 3
                                ' times messzeit map to 0 through 1004 px.
                                offsetx = 1004 * durchlauf
                                zeigerx = 0
                                loeschepathO(0)
                                pathobjekte = 1
                                pfad_segmente = 0

                                pathfigursammlung(pathobjekte) = New PathFigure
                                pathsammlung(pathobjekte) = New Path
                                pathGEOsammlung(pathobjekte) = New PathGeometry
                                pathsammlung(pathobjekte).Stroke = Brushes.DarkRed
                                pathsammlung(pathobjekte).StrokeThickness = 2
                                pathsammlung(pathobjekte).Fill = Brushes.Red
                                pathfigursammlung(pathobjekte).IsFilled = False
                                pathsammlung(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                                pathGEOsammlung(pathobjekte).Figures.Add(pathfigursammlung(pathobjekte))
                                pathsammlung(pathobjekte).Data = pathGEOsammlung(pathobjekte)

                                pathfigursammlung(pathobjekte).StartPoint = New Point(0, zeigery)
                                millimetercanvas.Children.Add(pathsammlung(pathobjekte))
                                If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then
                                    pathfigursammlung_B(pathobjekte) = New PathFigure
                                    pathsammlung_B(pathobjekte) = New Path
                                    pathGEOsammlung_B(pathobjekte) = New PathGeometry
                                    pathsammlung_B(pathobjekte).Stroke = Brushes.DarkBlue
                                    pathsammlung_B(pathobjekte).StrokeThickness = 2
                                    pathsammlung_B(pathobjekte).Fill = Brushes.Blue
                                    pathfigursammlung_B(pathobjekte).IsFilled = False
                                    pathsammlung_B(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                                    pathGEOsammlung_B(pathobjekte).Figures.Add(pathfigursammlung_B(pathobjekte))
                                    pathsammlung_B(pathobjekte).Data = pathGEOsammlung_B(pathobjekte)
                                    pathfigursammlung_B(pathobjekte).StartPoint = New Point(0, zeigery_B)
                                    millimetercanvas.Children.Add(pathsammlung_B(pathobjekte))
                                End If
                                ' zeigerx is 0 here, so the left label is durchlauf * messzeit and
                                ' the right label is one page later. Example with messzeit 10 and
                                ' durchlauf 1: "10.0s" and "20.0s".
                                lb_messbereichSM.Content = Format((zeigerx + offsetx) * messzeit / 1004, "####0.0s")
                                lb_messbereichSP.Content = Format((zeigerx + offsetx + 1004) * messzeit / 1004, "####0.0s")
                                ' Removing and re-adding rahmen_rec makes it the last child, so
                                ' the canvas draws it over the paths just added.
                                millimetercanvas.Children.Remove(rahmen_rec)
                                millimetercanvas.Children.Add(rahmen_rec)

                            End If
                            ' Each Path takes at most 99 segments: pfad_segmente counts 1 to 99, and at 99 a
                            ' new Path starts at the point just drawn, so the curve stays
                            ' unbroken. pathobjekte grows by one per 99 points and goes back to 1
                            ' only on a page change.
                            pfad_segmente = pfad_segmente + 1
                            If pfad_segmente < 100 Then
                                ' Each point adds one LineSegment from the previous point. The B
                                ' trace uses the same x with its own height.
                                pathfigursammlung(pathobjekte).Segments.Add(New System.Windows.Media.LineSegment(New System.Windows.Point(zeigerx, zeigery), True))

                                If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then
                                    pathfigursammlung_B(pathobjekte).Segments.Add(New System.Windows.Media.LineSegment(New System.Windows.Point(zeigerx, zeigery_B), True))
                                End If

                                If pfad_segmente = 99 Then
                                    ' The new Path starts at the point just added, so the trace
                                    ' has no gap between Paths.
                                    pathobjekte = pathobjekte + 1
                                    pathfigursammlung(pathobjekte) = New PathFigure
                                    pathsammlung(pathobjekte) = New Path
                                    pathGEOsammlung(pathobjekte) = New PathGeometry
                                    pathsammlung(pathobjekte).Stroke = Brushes.DarkRed
                                    pathsammlung(pathobjekte).StrokeThickness = 2
                                    pathsammlung(pathobjekte).Fill = Brushes.Red
                                    pathfigursammlung(pathobjekte).IsFilled = False
                                    pathsammlung(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                                    pathGEOsammlung(pathobjekte).Figures.Add(pathfigursammlung(pathobjekte))
                                    pathsammlung(pathobjekte).Data = pathGEOsammlung(pathobjekte)
                                    pathfigursammlung(pathobjekte).StartPoint = New Point(zeigerx, zeigery)
                                    millimetercanvas.Children.Add(pathsammlung(pathobjekte))
                                    If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then
                                        pathfigursammlung_B(pathobjekte) = New PathFigure
                                        pathsammlung_B(pathobjekte) = New Path
                                        pathGEOsammlung_B(pathobjekte) = New PathGeometry
                                        pathsammlung_B(pathobjekte).Stroke = Brushes.DarkBlue
                                        pathsammlung_B(pathobjekte).StrokeThickness = 2
                                        pathsammlung_B(pathobjekte).Fill = Brushes.Blue
                                        pathfigursammlung_B(pathobjekte).IsFilled = False
                                        pathsammlung_B(pathobjekte).StrokeLineJoin = PenLineJoin.Round
                                        pathGEOsammlung_B(pathobjekte).Figures.Add(pathfigursammlung_B(pathobjekte))
                                        pathsammlung_B(pathobjekte).Data = pathGEOsammlung_B(pathobjekte)
                                        pathfigursammlung_B(pathobjekte).StartPoint = New Point(zeigerx, zeigery_B)
                                        millimetercanvas.Children.Add(pathsammlung_B(pathobjekte))
                                    End If
                                    pfad_segmente = 0
                                End If

                                ' Re-layers the frame after every point, for the same reason as on
                                ' a page change.
                                millimetercanvas.Children.Remove(rahmen_rec)
                                millimetercanvas.Children.Add(rahmen_rec)
                            End If
                            ' The first index selects the field: 0 holds the time, 1 holds the
                            ' value. The second index is the row. rec_array_B gets only the value,
                            ' and its time is the one in rec_array(0, row).
                            rec_array(0, zaehler) = Format(messwert_zeit, "##0.000")
                            If Zeigeroption.IsChecked = True Then
                                rec_array(1, zaehler) = Format(messwertsumme, "#####0.000")
                            Else
                                ' In two-pointer mode with operator1 = 0, rec_array(1, zaehler) is
                                ' not written in this cycle.
                                If messwertoperator1 <> 0 Then
                                    rec_array(1, zaehler) = Format(messwert1, "#####0.000")
                                End If
                                If messwertoperator2 <> 0 Then
                                    rec_array_B(1, zaehler) = Format(messwert2, "#####0.000")
                                End If
                            End If

                            ' zaehler advances once per stored row, whichever channels were
                            ' written.
                            zaehler = zaehler + 1

                        End If
                    End If

                End If
                ' Max/min tracking runs with or without recording while enabled and not paused.
                ' Index 0 holds the extreme and index 1 the messwert_zeit when it occurred.
                If tb_maxminstart.IsChecked = True Then
                    If maxmin_pause = 0 Then

                        ' Each comparison uses the value rounded by Format to three decimals, the
                        ' same text that gets stored. All six trackers (sum, A, B) update every
                        ' cycle; the mode only decides which are shown.
                        If max_Sum(0) < Format(messwertsumme, "#####0.000") Then
                            max_Sum(0) = Format(messwertsumme, "#####0.000")
                            max_Sum(1) = Format(messwert_zeit, "##0.000")
                        End If


                        If min_Sum(0) > Format(messwertsumme, "#####0.000") Then
                            min_Sum(0) = Format(messwertsumme, "#####0.000")
                            min_Sum(1) = Format(messwert_zeit, "##0.000")
                        End If
                        If max(0) < Format(messwert1, "#####0.000") Then
                            max(0) = Format(messwert1, "#####0.000")

                            max(1) = Format(messwert_zeit, "##0.000")
                        End If
                        If min(0) > Format(messwert1, "#####0.000") Then
                            min(0) = Format(messwert1, "#####0.000")
                            min(1) = Format(messwert_zeit, "##0.000")

                        End If
                        If max_B(0) < Format(messwert2, "#####0.000") Then
                            max_B(0) = Format(messwert2, "#####0.000")
                            max_B(1) = Format(messwert_zeit, "##0.000")
                        End If
                        If min_B(0) > Format(messwert2, "#####0.000") Then
                            min_B(0) = Format(messwert2, "#####0.000")
                            min_B(1) = Format(messwert_zeit, "##0.000")
                        End If

                        ' With operator1 = 0 the sum/A labels, markers and Fi_a keep their old
                        ' values.
                        If messwertoperator1 <> 0 Then
                            If Zeigeroption.IsChecked = True Then

                                If REC.IsChecked = False Then
                                    ' Mode 0 gives the limit marker end points: max into
                                    ' zeiger_dickx2/zeiger_dicky2, min into zeigerx2/zeigery2.
                                    ' These then feed grenze_max and grenze_min. They are not
                                    ' computed while recording.
                                    zeichne_zeiger(zeiger_dickx2, zeiger_dicky2, max_Sum(0), 0)
                                End If
                                If REC.IsChecked = False Then
                                    zeichne_zeiger(zeigerx2, zeigery2, min_Sum(0), 0)
                                End If
                                lb_max.Content = max_Sum(0)
                                lb_min.Content = min_Sum(0)
                                ' fi_bestimmen gets the two previous values from fi2_aspeicher(0)
                                ' and (1), the current value, the third slot, the output fi2_a and
                                ' the current plot position. The shift after it keeps a window of
                                ' two. Example: stored 3 and 5 with current 4 become 5 and 4, so
                                ' the call must come before the shift.
                                fi_bestimmen(fi2_aspeicher(0), fi2_aspeicher(1), messwertsumme, fi2_aspeicher(2), fi2_a, zeigerx, zeigery, fi_max, fi_min, startfi_a, fi2)
                                fi2_aspeicher(0) = fi2_aspeicher(1)
                                fi2_aspeicher(1) = messwertsumme
                                ' Span of the tracked extremes. Example: 12.5 - (-3.0) = 15.5,
                                ' shown in lb_Fi on the next recording cycle.
                                Fi_a = max_Sum(0) - min_Sum(0)

                            Else

                                If REC.IsChecked = False Then
                                    zeichne_zeiger(zeiger_dickx2, zeiger_dicky2, max(0), 0)
                                End If
                                If REC.IsChecked = False Then
                                    zeichne_zeiger(zeigerx2, zeigery2, min(0), 0)
                                End If
                                lb_max.Content = max(0)
                                lb_min.Content = min(0)
                                fi_bestimmen(fi2_aspeicher(0), fi2_aspeicher(1), messwert1, fi2_aspeicher(2), fi2_a, zeigerx, zeigery, fi_max, fi_min, startfi_a, fi2)
                                fi2_aspeicher(0) = fi2_aspeicher(1)
                                fi2_aspeicher(1) = messwert1
                                Fi_a = max(0) - min(0)

                            End If
                            grenze_max.X2 = zeiger_dickx2
                            grenze_max.Y2 = zeiger_dicky2
                            grenze_min.X2 = zeigerx2
                            grenze_min.Y2 = zeigery2

                        End If

                        ' Channel B is evaluated only in two-pointer mode with a non-zero
                        ' operator2, using its own plot height zeigery_B and its own fi window.
                        If messwertoperator2 <> 0 And Zeigeroption.IsChecked = False Then

                            If REC.IsChecked = False Then
                                zeichne_zeiger(zeiger_dickx2, zeiger_dicky2, max_B(0), 0)
                            End If
                            grenze_max_B.X2 = zeiger_dickx2
                            grenze_max_B.Y2 = zeiger_dicky2
                            If REC.IsChecked = False Then
                                zeichne_zeiger(zeigerx2, zeigery2, min_B(0), 0)
                            End If
                            grenze_min_B.X2 = zeigerx2
                            grenze_min_B.Y2 = zeigery2
                            lb_max_B.Content = max_B(0)
                            lb_min_B.Content = min_B(0)
                            fi_bestimmen(fi2_bspeicher(0), fi2_bspeicher(1), messwert2, fi2_bspeicher(2), fi2_b, zeigerx, zeigery_B, fib_max, fib_min, startfi_b, fi2)
                            fi2_bspeicher(0) = fi2_bspeicher(1)
                            fi2_bspeicher(1) = messwert2
                            Fi_b = max_B(0) - min_B(0)
                        End If

                    End If
                End If
                ' A pending output command in befehl is sent with mode 4 after this cycle's
                ' measurement exchange. The flag is then cleared, so each request goes out once.
                If flagsenden = 1 Then
                    comreceive(befehl, 4) ' transmit actual switched on output 
                    flagsenden = 0
                End If

            End If
        Catch exc As Exception

            ' Any exception in the cycle, including one from the port exchange, lands here.
            ' Stopping timer1 ends all further cycles until it is started again.
            timer1.Stop()
            schnittstellen_merker = 1
            ' Only USB gets the reconnect dialog. For any other interface the timer stays stopped
            ' with no message.
            If schnittstelleStr = "USB" Then
                SI_Close(hUSBDevice)

                ' The dialog result is stored in nachricht and compared. OK runs
                ' Kommunikationsaufbau with commport and restarts the timer, and Cancel closes the
                ' window.
                nachricht = MessageBox.Show("No connection to WS-Modul! Please check the cable", "Fehler", MessageBoxButton.OKCancel, MessageBoxImage.Error, MessageBoxResult.Yes)
                If nachricht = MessageBoxResult.OK Then
                    Kommunikationsaufbau(commport)
                    timer1.Start()
                ElseIf nachricht = MessageBoxResult.Cancel Then
                    Me.Close()
                End If

            End If

        End Try

    End Sub

#End Region

End Class
End Namespace
