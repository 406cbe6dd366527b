' Saves the meter window's settings to einstellungen.xml in the application folder and restores
' them. It also handles the buttons that switch the channel operators, the needle display mode,
' the measuring range and the time range. The writer puts every setting into one element as
' attributes. The reader walks the attributes of the element named by its argument strictly by
' position, so both must keep the same attribute order. After loading, the reader re-runs the
' channel, display and range routines and bereichsgrenz_erreicht so the controls match the
' restored values, while the step buttons move shared indices between fixed limits.
Imports System.IO.Ports
Imports System.Xml
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "XML"

    ''' <summary>
    ''' Overwrites einstellungen.xml with UTF-16 text, indented by four spaces, holding a Module
    ''' root and a single M1240 element. Each setting becomes a string attribute through implicit
    ''' conversion, so Booleans are stored as True or False, which XMLReader later passes to CBool
    ''' or assigns back to IsChecked.
    ''' </summary>
    Sub xmlwriter(ByVal nummer As String)

        Dim unicode As New UnicodeEncoding()
        ' The path is BaseDirectory plus a backslash and the file name; XmlTextWriter creates or
        ' truncates the file, and the Close at the end flushes it.
        Dim settingsWriter As New XmlTextWriter(AppDomain.CurrentDomain.BaseDirectory & "\einstellungen.xml", unicode)
        With settingsWriter
            .Formatting = Formatting.Indented
            .Indentation = 4
            .WriteStartDocument()
            .WriteStartElement("Module")
            ' XMLReader looks elements up by name, so this element is found only when its caller
            ' passes "M1240".
            .WriteStartElement("M1240")
            ' Attribute order is the contract: the reader ignores names and takes values back in
            ' exactly this sequence, so adding, removing or reordering an attribute here needs the
            ' same change in XMLReader.
            .WriteAttributeString("grenze_gelb_x", grenze_gelb_x)
            .WriteAttributeString("grenze_gelb_y", grenze_gelb_y)
            .WriteAttributeString("grenze_rot_x", grenze_rot_x)
            .WriteAttributeString("grenze_rot_y", grenze_rot_y)
            .WriteAttributeString("messbereich", index)
            .WriteAttributeString("Kanal1", mo1)
            .WriteAttributeString("Kanal2", mo2)
            .WriteAttributeString("Offset", offset)
            .WriteAttributeString("Wert", A_Faktor)
            .WriteAttributeString("COM", commport)
            .WriteAttributeString("Achsnummer", Achsnummer)
            .WriteAttributeString("poti1", poti1.Value)
            .WriteAttributeString("poti2", poti2.Value)
            .WriteAttributeString("format", format_stellen)

            .WriteAttributeString("offsetB", offsetB)
            .WriteAttributeString("offsetSumme", offsetSumme)

            .WriteAttributeString("Zeitbereich", indextimer)
            ' Distinct from the lowercase messbereich above because XML names are case-sensitive;
            ' both hold index, and the reader assigns index from each in turn.
            .WriteAttributeString("Messbereich", index)

            .WriteAttributeString("Zeigeroption", Zeigeroption.IsChecked)
            .WriteAttributeString(" grenze_gelb_messwert", grenze_gelb_messwert)
            .WriteAttributeString(" grenze_rot_messwert", grenze_rot_messwert)

            .WriteAttributeString("WertB", B_Faktor)
            .WriteAttributeString("hebela", hebela)
            .WriteAttributeString("alphaB", alphaB)
            .WriteAttributeString("x_achse_auflB", x_achse_auflB)
            .WriteAttributeString("alphaa", alphaa)
            .WriteAttributeString("laengeB", laengeB)
            .WriteAttributeString("UM_FAKa", UM_FAKa)
            .WriteAttributeString("UM_FAKB", UM_FAKB)
            .WriteAttributeString("hebelB", hebelB)
            .WriteAttributeString("laengea", laengea)
            .WriteAttributeString("mma", mm_A)
            .WriteAttributeString("mmb", mm_B)
            .WriteAttributeString("mmSum", mm_Sum)
            .WriteAttributeString("messwerte_pro_sekunde", messwert_pro_sekunde_Fak)
            .WriteAttributeString("IKA", IKA)
            .WriteAttributeString("IKB", IKB)
            .WriteAttributeString("Stelle_A", Stelle_A)
            .WriteAttributeString("Stelle_B", Stelle_B)
            .WriteAttributeString("print_auto", print_auto)
            .WriteAttributeString("Fi", Fi)
            .WriteAttributeString("fi", fi2)

            ' CheckBox states are written in text form and assigned straight back to IsChecked
            ' when loading.
            .WriteAttributeString("freeze_y_axis", cb_freeze.IsChecked)
            .WriteAttributeString("manuel_maxmin", cb_maxmin_man.IsChecked)
            .WriteAttributeString("maxminusmin", maxminusmin)


            ' Closes M1240 and then Module; Close ends the document and releases the file.
            .WriteEndElement()
            .WriteEndElement()
            .Close()
        End With

    End Sub


    ''' <summary>
    ''' Reads einstellungen.xml node by node and, for an element whose name equals nummer and that
    ''' has attributes, copies the attribute values into fields and controls in the order xmlwriter
    ''' wrote them. MoveToNextAttribute's result is not checked: on a shorter attribute list the
    ''' reader stays on the last attribute, and the remaining fields receive that same value. Text
    ''' that CInt or CBool cannot convert raises an exception.
    ''' </summary>
    Private Sub XMLReader(ByVal nummer As String)
        Dim reader As New XmlTextReader(AppDomain.CurrentDomain.BaseDirectory & "\einstellungen.xml")
        With reader
            Do While .Read()
                Select Case .NodeType
                    Case XmlNodeType.Element
                        If .Name = nummer Then
                            If .AttributeCount > 0 Then
                                ' The first move lands on the first attribute; from here each move
                                ' advances by one, so each assignment below corresponds to one
                                ' writer line.
                                .MoveToNextAttribute()
                                grenze_gelb_x = CInt(.Value)
                                .MoveToNextAttribute()
                                grenze_gelb_y = CInt(.Value)
                                .MoveToNextAttribute()
                                grenze_rot_x = CInt(.Value)
                                .MoveToNextAttribute()
                                grenze_rot_y = CInt(.Value)
                                ' The limit marker lines take their end points directly from the
                                ' stored coordinates.
                                grenze_rot.X2 = grenze_rot_x
                                grenze_rot.Y2 = grenze_rot_y
                                grenze_gelb.X2 = grenze_gelb_x
                                grenze_gelb.Y2 = grenze_gelb_y
                                .MoveToNextAttribute()
                                index = CInt(.Value)
                                ' Applies the first stored range index right away; indexauswahl
                                ' runs again at the end, once the time index and the other values
                                ' are loaded.
                                indexauswahl()
                                .MoveToNextAttribute()
                                ' Each channel mode is applied as soon as it is read, so
                                ' messwertoperator1 and messwertoperator2 are set before
                                ' Zeigeroption_Click runs at the end.
                                mo1 = CInt(.Value) : mo1_wechsel()
                                .MoveToNextAttribute()
                                mo2 = CInt(.Value) : mo2_wechsel()
                                .MoveToNextAttribute()
                                offset = .Value
                                .MoveToNextAttribute()
                                A_Faktor = .Value
                                .MoveToNextAttribute()
                                commport = (.Value)
                                cb_com.Text = commport
                                .MoveToNextAttribute()
                                Achsnummer = .Value : cb_achse.Text = Achsnummer
                                .MoveToNextAttribute()
                                poti1.Value = .Value
                                .MoveToNextAttribute()
                                poti2.Value = .Value
                                .MoveToNextAttribute()
                                format_stellen = .Value
                                .MoveToNextAttribute()
                                offsetB = .Value
                                .MoveToNextAttribute()
                                offsetSumme = .Value
                                .MoveToNextAttribute()
                                indextimer = .Value
                                .MoveToNextAttribute()
                                ' Second copy of the measuring range index; it overwrites the
                                ' value read above with the same stored number.
                                index = .Value
                                .MoveToNextAttribute()
                                Zeigeroption.IsChecked = .Value
                                .MoveToNextAttribute()
                                grenze_gelb_messwert = .Value
                                .MoveToNextAttribute()
                                grenze_rot_messwert = .Value
                                .MoveToNextAttribute()
                                B_Faktor = .Value
                                .MoveToNextAttribute()
                                hebela = .Value
                                .MoveToNextAttribute()
                                alphaB = .Value
                                .MoveToNextAttribute()
                                x_achse_auflB = .Value
                                .MoveToNextAttribute()
                                alphaa = .Value
                                .MoveToNextAttribute()
                                laengeB = .Value
                                .MoveToNextAttribute()
                                UM_FAKa = .Value
                                .MoveToNextAttribute()
                                UM_FAKB = .Value
                                .MoveToNextAttribute()
                                hebelB = .Value
                                .MoveToNextAttribute()
                                laengea = .Value
                                .MoveToNextAttribute()
                                mm_A = .Value
                                .MoveToNextAttribute()
                                mm_B = .Value
                                .MoveToNextAttribute()
                                mm_Sum = .Value
                                .MoveToNextAttribute()
                                messwert_pro_sekunde_Fak = .Value
                                .MoveToNextAttribute()
                                IKA = .Value
                                .MoveToNextAttribute()
                                IKB = .Value
                                .MoveToNextAttribute()
                                Stelle_A = .Value
                                .MoveToNextAttribute()
                                Stelle_B = .Value
                                .MoveToNextAttribute()
                                ' CBool accepts the True/False text produced by the writer, as
                                ' well as numeric text; any other text throws an
                                ' InvalidCastException.
                                print_auto = CBool(.Value)
                                .MoveToNextAttribute()
                                Fi = CBool(.Value)
                                .MoveToNextAttribute()
                                fi2 = CBool(.Value)
                                .MoveToNextAttribute()
                                cb_freeze.IsChecked = .Value
                                .MoveToNextAttribute()
                                cb_maxmin_man.IsChecked = .Value
                                .MoveToNextAttribute()
                                maxminusmin = .Value
                                ' A final move past maxminusmin that assigns nothing.
                                .MoveToNextAttribute()

                                ' Order matters: Zeigeroption_Click uses the operators set by the
                                ' channel routines above, and bereichsgrenz_erreicht must come
                                ' after the index values so that buttons at a limit end up
                                ' disabled.
                                Zeigeroption_Click()
                                indexauswahl()
                                indexauswahltimer()
                                bereichsgrenz_erreicht()
                            End If
                        End If
                End Select
            Loop
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Disables each step button whose direction is already at its limit: index runs from 0 to 11
    ''' and indextimer from 0 to 12. It only disables; the click handlers re-enable a button when
    ''' its opposite moves the index away from the limit.
    ''' </summary>
    Private Sub bereichsgrenz_erreicht()

        If index = 0 Then b_UP.IsEnabled = False
        If index = 11 Then b_DOWN.IsEnabled = False
        If indextimer = 12 Then b_timerup.IsEnabled = False
        If indextimer = 0 Then b_timerdown.IsEnabled = False

    End Sub


#End Region

#Region "BUTTON-EVENTS"


    ''' <summary>
    ''' Cycles channel A through modes 1, 2 and 3 and back to 1 (3 becomes 4, which wraps to 1),
    ''' then applies the mode; a starting value of 0 steps to 1.
    ''' </summary>
    Private Sub b_kanalA_Click() Handles b_kanalA.Click   'manueller Quellenwechsel
        mo1 = mo1 + 1
        If mo1 = 4 Then mo1 = 1
        mo1_wechsel()

        Beep()

    End Sub

    ''' <summary>
    ''' Same cycle for channel B, applied by mo2_wechsel.
    ''' </summary>
    Private Sub b_kanalB_Click() Handles b_kanalB.Click   'manueller Quellenwechsel
        mo2 = mo2 + 1
        If mo2 = 4 Then mo2 = 1
        mo2_wechsel()

        Beep()

    End Sub

    ''' <summary>
    ''' Switches between combined and separate needle display according to Zeigeroption's check
    ''' state; XMLReader calls it after loading. When checked, only the main needle is shown, in
    ''' green and labelled A + B. Channel B's needle and readout are hidden, and both channel
    ''' buttons are locked so the operators cannot change while the sum is shown.
    ''' </summary>
    Private Sub Zeigeroption_Click()

        If Zeigeroption.IsChecked = True Then

            MMess.Visibility = Windows.Visibility.Hidden
            Zeiger_dick2.Visibility = Windows.Visibility.Collapsed
            zeiger2.Visibility = Windows.Visibility.Collapsed
            Zeigeroption.Content = "A  +  B"
            NULLB.Visibility = Windows.Visibility.Collapsed
            b_kanalA.IsEnabled = False
            b_kanalB.IsEnabled = False
            HMess.Foreground = Brushes.Green
            Zeiger_dick.Stroke = Brushes.Green
            NULL.BorderBrush = Brushes.Green
            leuchteG.Visibility = Windows.Visibility.Visible
            leuchteB.Visibility = Windows.Visibility.Collapsed
            leuchteR.Visibility = Windows.Visibility.Collapsed

        Else

            Zeigeroption.Content = "A       B"
            b_kanalA.IsEnabled = True
            b_kanalB.IsEnabled = True
            leuchteG.Visibility = Windows.Visibility.Collapsed
            ' When unchecked, channel lamps and channel B's needle, readout and zero marker come
            ' back only for channels whose operator is not 0, that is, not switched off.
            If messwertoperator2 <> 0 Then leuchteB.Visibility = Windows.Visibility.Visible
            If messwertoperator1 <> 0 Then leuchteR.Visibility = Windows.Visibility.Visible
            HMess.Foreground = Brushes.Red
            Zeiger_dick.Stroke = Brushes.Red
            NULL.BorderBrush = Brushes.Red

            If messwertoperator2 <> 0 Then
                Zeiger_dick2.Visibility = Windows.Visibility.Visible
                zeiger2.Visibility = Windows.Visibility.Visible
                MMess.Visibility = Windows.Visibility.Visible
                NULLB.Visibility = Windows.Visibility.Visible
            End If

        End If

        Beep()

    End Sub

    ''' <summary>
    ''' Maps mo2 to channel B's sign: 1 gives -1 (subtract), 2 gives 0 (off), 3 gives +1 (add); any
    ''' other value changes nothing. The sum option is shown only while both operators are non-zero,
    ''' so switching either channel off hides it.
    ''' </summary>
    Private Sub mo2_wechsel()

        If mo2 = 1 Then                           'KanalB Subtraktion
            messwertoperator2 = -1
            b_kanalB.Content = "B           -"
            Zeiger_dick2.Visibility = Windows.Visibility.Visible
            zeiger2.Visibility = Windows.Visibility.Visible
            ' messwertoperator2 has just been set non-zero, so this test in effect checks whether
            ' channel A is active.
            If messwertoperator1 <> 0 And messwertoperator2 <> 0 Then
                Zeigeroption.Visibility = Windows.Visibility.Visible
            End If
            MMess.Visibility = Windows.Visibility.Visible
            NULLB.Visibility = Windows.Visibility.Visible
            leuchteB.Visibility = Windows.Visibility.Visible
        End If

        If mo2 = 2 Then                           'KanalB aus
            messwertoperator2 = 0
            b_kanalB.Content = "B           0"
            MMess.Visibility = Windows.Visibility.Collapsed
            NULLB.Visibility = Windows.Visibility.Collapsed
            Zeigeroption.Visibility = Windows.Visibility.Collapsed
            Zeiger_dick2.Visibility = Windows.Visibility.Collapsed
            zeiger2.Visibility = Windows.Visibility.Collapsed
            ' This later assignment overrides the Collapsed above, so MMess becomes invisible but
            ' keeps its layout space.
            MMess.Visibility = Windows.Visibility.Hidden
            NULLB.Visibility = Windows.Visibility.Collapsed
            leuchteB.Visibility = Windows.Visibility.Collapsed
        End If

        If mo2 = 3 Then                       'KanalB Addition
            messwertoperator2 = 1
            b_kanalB.Content = "B           +"
            Zeiger_dick2.Visibility = Windows.Visibility.Visible
            zeiger2.Visibility = Windows.Visibility.Visible
            If messwertoperator1 <> 0 And messwertoperator2 <> 0 Then
                Zeigeroption.Visibility = Windows.Visibility.Visible
            End If
            MMess.Visibility = Windows.Visibility.Visible
            NULLB.Visibility = Windows.Visibility.Visible
            leuchteB.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Mirror of mo2_wechsel for channel A. It drives messwertoperator1, the main needle, HMess,
    ''' the NULL marker and the red lamp.
    ''' </summary>
    Private Sub mo1_wechsel()

        If mo1 = 1 Then                           'KanalA Subtraktion
            messwertoperator1 = -1
            b_kanalA.Content = "A           -"
            Zeiger_dick.Visibility = Windows.Visibility.Visible
            zeiger.Visibility = Windows.Visibility.Visible
            If messwertoperator1 <> 0 And messwertoperator2 <> 0 Then
                Zeigeroption.Visibility = Windows.Visibility.Visible
            End If
            HMess.Visibility = Windows.Visibility.Visible
            NULL.Visibility = Windows.Visibility.Visible
            leuchteR.Visibility = Windows.Visibility.Visible
        End If

        If mo1 = 2 Then                           'KanalA aus
            messwertoperator1 = 0
            b_kanalA.Content = "A           0"
            Zeigeroption.Visibility = Windows.Visibility.Collapsed
            Zeiger_dick.Visibility = Windows.Visibility.Collapsed
            zeiger.Visibility = Windows.Visibility.Collapsed
            ' Hidden rather than Collapsed keeps HMess's layout space while channel A is off.
            HMess.Visibility = Windows.Visibility.Hidden
            NULL.Visibility = Windows.Visibility.Collapsed
            leuchteR.Visibility = Windows.Visibility.Collapsed
        End If

        If mo1 = 3 Then                       'KanalA Addition
            messwertoperator1 = 1
            b_kanalA.Content = "A           +"
            Zeiger_dick.Visibility = Windows.Visibility.Visible
            zeiger.Visibility = Windows.Visibility.Visible
            If messwertoperator1 <> 0 And messwertoperator2 <> 0 Then
                Zeigeroption.Visibility = Windows.Visibility.Visible
            End If
            HMess.Visibility = Windows.Visibility.Visible
            NULL.Visibility = Windows.Visibility.Visible
            leuchteR.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Moves to a larger measuring range by lowering index. The button is disabled once index
    ''' reaches 0, so this handler cannot take index below 0.
    ''' </summary>
    Private Sub b_UP_Click() Handles b_UP.Click
        index = index - 1                      ' Zähler zurücksetzen
        b_DOWN.IsEnabled = True                ' nach vorherigem Zurücksetzen wird der Button wieder freigeschaltet
        indexauswahl()                         'Messbereich anpassen
        ' Converts a limit marker's position on the arc into a reading: the arc midpoint maps to
        ' 0, and the full arc spans messbereich. Example: kreisbogen 200, marker position 150 and
        ' messbereich 10 give (150 - 100) * 10 / 200 = 2.5, formatted with format_stellen. Because
        ' it reads messbereich, this step comes after indexauswahl.
        grenze_gelb_messwert = Format((kreisbogen_position(grenze_gelb_x, grenze_gelb_y) - kreisbogen / 2) * messbereich / kreisbogen, format_stellen) ' Grenzen werden im Messbereich angepasst
        grenze_rot_messwert = Format((kreisbogen_position(grenze_rot_x, grenze_rot_y) - kreisbogen / 2) * messbereich / kreisbogen, format_stellen) 'Grenzwerte verhalten sich proportional zum Messbereich

        If pathobjekte > 0 AndAlso REC.IsChecked = True Then             ' Alte Punkte werden verworfen
            arraymalen()
        End If

        ' With the timer stopped and Grenzen unchecked, the chart is redrawn so the recomputed
        ' limits appear immediately.
        If timer1.IsEnabled = False AndAlso Grenzen.IsChecked = False Then ' Die neuen Grenzen werden übernommen
            arraymalen()
        End If

        If index = 0 Then b_UP.IsEnabled = False  'Button wird gesperrt wenn größter Messbereich erreicht ist

    End Sub

    ''' <summary>
    ''' Moves to a smaller measuring range; mirror of b_UP_Click, with 11 as the upper limit.
    ''' </summary>
    Private Sub b_DOWN_Click() Handles b_DOWN.Click
        index = index + 1
        b_UP.IsEnabled = True
        indexauswahl()
        grenze_gelb_messwert = Format((kreisbogen_position(grenze_gelb_x, grenze_gelb_y) - kreisbogen / 2) * messbereich / kreisbogen, format_stellen)
        grenze_rot_messwert = Format((kreisbogen_position(grenze_rot_x, grenze_rot_y) - kreisbogen / 2) * messbereich / kreisbogen, format_stellen)


        If pathobjekte > 0 AndAlso REC.IsChecked = True Then             ' Alte Punkte werden verworfen
            arraymalen()
        End If

        If timer1.IsEnabled = False AndAlso Grenzen.IsChecked = False Then ' Die neuen Grenzen werden übernommen
            arraymalen()
        End If

        ' At the smallest range the button locks itself until b_UP_Click re-enables it.
        If index = 11 Then b_DOWN.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Handles b_timerup despite its name: raises indextimer toward 12, re-enables the opposite
    ''' button and applies the new time range through indexauswahltimer. Unlike the range buttons,
    ''' it does not recompute limit values or redraw for the Grenzen case.
    ''' </summary>
    Private Sub timerdown() Handles b_timerup.Click
        indextimer = indextimer + 1
        b_timerdown.IsEnabled = True
        indexauswahltimer()

        If pathobjekte > 0 AndAlso REC.IsChecked = True Then             ' Alte Punkte werden verworfen
            arraymalen()
        End If

        If indextimer = 12 Then b_timerup.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Handles b_timerdown: lowers indextimer toward 0, re-enables b_timerup and otherwise mirrors
    ''' timerdown.
    ''' </summary>
    Private Sub timerup() Handles b_timerdown.Click
        indextimer = indextimer - 1
        b_timerup.IsEnabled = True


        indexauswahltimer()

        If pathobjekte > 0 AndAlso REC.IsChecked = True Then             ' Alte Punkte werden verworfen
            arraymalen()
        End If

        ' At the lowest time index the button locks itself until the opposite button raises
        ' indextimer again.
        If indextimer = 0 Then b_timerdown.IsEnabled = False


    End Sub


#End Region

End Class
End Namespace
