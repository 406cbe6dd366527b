' Edits the measuring parameters of two channels, A and B, together with display options and the
' device's filter setting. The constructor fills its boxes and check boxes from shared values and
' only then attaches the change handlers, so filling does not run them; handlers bound with
' Handles are live after InitializeComponent and do run. Each edit writes back into its shared
' value and recomputes A_Faktor or B_Faktor from the current set. Commands for the device are not
' sent here but placed in befehl with flagsenden raised, and only while Demo_Master_merker is
' "Master".
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace AnalogAnzeige_WPF
Partial Public Class Kennzahlen
    Public Sub New()
        InitializeComponent()
        ' The boxes are filled before the TextChanged handlers are attached below, so these
        ' assignments do not recompute the factors; moving the AddHandler lines above them would
        ' change that.
        kenn_HebelA.Text = hebela
        kenn_AlphaB.Text = alphaB
        kenn_X_auflB.Text = x_achse_auflB
        kenn_AlphaA.Text = alphaa
        kenn_LaengeB.Text = laengeB
        kenn_Um_fak_A.Text = UM_FAKa
        kenn_Um_fak_B.Text = UM_FAKB
        kenn_laengeA.Text = laengea
        kenn_HebelB.Text = hebelB


        ' A zero shared value leaves the box unchecked and any other value checks it; the three
        ' blocks after this one use the same rule.
        If mm_A = 0 Then
            cb_mmA.IsChecked = False
        Else
            cb_mmA.IsChecked = True
        End If

        If mm_B = 0 Then
            cb_mmB.IsChecked = False
        Else
            cb_mmB.IsChecked = True
        End If

        If IKA = 0 Then
            cb_IKA.IsChecked = False
        Else
            cb_IKA.IsChecked = True
        End If

        If IKB = 0 Then
            cb_IKB.IsChecked = False
        Else
            cb_IKB.IsChecked = True
        End If


        ' cb_Fi_Checked is already live here, so if Fi is True this line also clears
        ' cb_maxminusmin and maxminusmin before the test below.
        cb_Fi.IsChecked = Fi

        If cb_Fi.IsChecked = True Then
            cb_maxminusmin.IsChecked = False
        Else
            ' Checking cb_maxminusmin here fires cb_maxminusmin_Checked, which sets Fi to False,
            ' so the two options stay exclusive after loading.
            cb_maxminusmin.IsChecked = maxminusmin
        End If

        cb_fi2.IsChecked = fi2

        ' The delete buttons follow IKA and IKB: 0 disables, -1 enables, and any other value
        ' leaves the button in its designed state.
        If IKA = 0 Then
            b_delA.IsEnabled = False
        End If
        If IKA = -1 Then
            b_delA.IsEnabled = True
        End If
        If IKB = 0 Then
            b_delB.IsEnabled = False
        End If
        If IKB = -1 Then
            b_delB.IsEnabled = True
        End If

        If mm_Sum = 0 Then
            cb_mmSum.IsChecked = False
        Else
            cb_mmSum.IsChecked = True
        End If

        setze_messwert_Fakt(messwert_pro_sekunde_Fak)

        ' Setting a combo box index that differs from the current one fires
        ' cb_KSA_SelectionChanged or cb_KSB_SelectionChanged, so the factors can already be
        ' recomputed here during construction.
        setze_stellenAB()

        AddHandler kenn_HebelA.TextChanged, AddressOf HebelA_neuerwert
        AddHandler kenn_AlphaA.TextChanged, AddressOf AlphaA_neuerwert
        AddHandler kenn_laengeA.TextChanged, AddressOf laengeA_neuerwert
        AddHandler kenn_Um_fak_A.TextChanged, AddressOf Um_fak_A_neuerwert
        AddHandler kenn_HebelB.TextChanged, AddressOf HebelB_neuerwert
        AddHandler kenn_AlphaB.TextChanged, AddressOf AlphaB_neuerwert
        AddHandler kenn_LaengeB.TextChanged, AddressOf laengeB_neuerwert
        AddHandler kenn_Um_fak_B.TextChanged, AddressOf Um_fak_B_neuerwert
        AddHandler kenn_X_auflB.TextChanged, AddressOf X_auflB_neuerwert
        AddHandler cb_mmA.Click, AddressOf cb_mmA_anaus
        AddHandler cb_mmB.Click, AddressOf cb_mmB_anaus
        AddHandler cb_mmSum.Click, AddressOf cb_mmSum_anaus
        AddHandler cb_Fi.Click, AddressOf Fi_anaus
        AddHandler cb_fi2.Click, AddressOf fi2_anaus
        AddHandler cb_IKA.Click, AddressOf cb_IKA_anaus
        AddHandler cb_IKB.Click, AddressOf cb_IKB_anaus

    End Sub

    ''' <summary>
    ''' Maps the stored rate factor back to its radio button: for example 21 selects RadioButton6. A
    ''' value outside the eight listed leaves every button as it was.
    ''' </summary>
    Private Sub setze_messwert_Fakt(ByVal messwert_pro_sekunde_Fak As Integer)
        If messwert_pro_sekunde_Fak = 64 Then
            RadioButton8.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 32 Then
            RadioButton7.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 21 Then
            RadioButton6.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 12 Then
            RadioButton5.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 6 Then
            RadioButton4.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 3 Then
            RadioButton3.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 2 Then
            RadioButton2.IsChecked = True
        End If
        If messwert_pro_sekunde_Fak = 1 Then
            RadioButton1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Shows Stelle_A and Stelle_B as list positions, 6, 13, 20 and 27 mapping to indices 0 to 3;
    ''' the inverse mapping sits in the SelectionChanged handlers, and both must change together.
    ''' </summary>
    Private Sub setze_stellenAB()
        If Stelle_A = 6 Then
            cb_KSA.SelectedIndex = 0
        End If
        If Stelle_A = 13 Then
            cb_KSA.SelectedIndex = 1
        End If
        If Stelle_A = 20 Then
            cb_KSA.SelectedIndex = 2
        End If
        If Stelle_A = 27 Then
            cb_KSA.SelectedIndex = 3
        End If

        If Stelle_B = 6 Then
            cb_KSB.SelectedIndex = 0
        End If
        If Stelle_B = 13 Then
            cb_KSB.SelectedIndex = 1
        End If
        If Stelle_B = 20 Then
            cb_KSB.SelectedIndex = 2
        End If
        If Stelle_B = 27 Then
            cb_KSB.SelectedIndex = 3
        End If
    End Sub

    Public Sub cb_mmA_anaus() 'MM Wert ändern
        ' With On Error Resume Next a failed conversion or division is skipped and the target
        ' keeps its previous value instead of raising.
        On Error Resume Next
        mm_A = cb_mmA.IsChecked
        If IKA = 0 Then
            ' Worked example: UM_FAKa 100, hebela 2, alphaa 5, laengea 10 gives 100 / (2 * 5 * 10)
            ' = 1. While IKA is set, the lever value is used as the factor directly.
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
        Else
            A_Faktor = hebela
        End If
    End Sub

    Public Sub cb_mmB_anaus() 'MM Wert ändern
        On Error Resume Next
        mm_B = cb_mmB.IsChecked
        If IKB = 0 Then
            ' Channel B also divides by x_achse_auflB: UM_FAKB 200, hebelB 2, alphaB 5, laengeB 2,
            ' x_achse_auflB 10 gives 200 / (2 * 5 * 2 * 10) = 1.
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If
    End Sub

    Public Sub cb_mmSum_anaus() 'MM Sum Wert ändern
        On Error Resume Next
        mm_Sum = cb_mmSum.IsChecked
    End Sub

    ''' <summary>
    ''' Fi_anaus runs on Click, after the box has toggled, so it reads the new state; it is where Fi
    ''' is cleared when the user unchecks cb_Fi.
    ''' </summary>
    Public Sub Fi_anaus() 'Fi Wert ändern
        On Error Resume Next
        Fi = cb_Fi.IsChecked
    End Sub

    Public Sub fi2_anaus() 'Fi2 Wert ändern
        On Error Resume Next
        fi2 = cb_fi2.IsChecked
    End Sub

    Public Sub cb_IKA_anaus() 'IKA Wert ändern
        On Error Resume Next
        ' A checked box stores True, which compares equal to -1, the value the constructor tests
        ' for to enable the delete button.
        IKA = cb_IKA.IsChecked
        If IKA = 0 Then
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
            ' The delete button is enabled only while IKA is set, so b_delA_Click is reachable
            ' only in that mode.
            b_delA.IsEnabled = False
        Else
            A_Faktor = hebela
            b_delA.IsEnabled = True
        End If
    End Sub

    Public Sub cb_IKB_anaus() 'IKB Wert ändern
        On Error Resume Next
        IKB = cb_IKB.IsChecked
        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
            b_delB.IsEnabled = False
        Else
            B_Faktor = hebelB
            b_delB.IsEnabled = True
        End If
    End Sub

    Public Sub HebelA_neuerwert() 'hebela Wert ändern
        On Error Resume Next
        ' Each of the nine text handlers stores its box text into the shared value and recomputes
        ' the channel factor with the same formula as cb_mmA_anaus; a formula change must be
        ' repeated in every copy, including the KSA and KSB handlers.
        hebela = kenn_HebelA.Text
        If IKA = 0 Then
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
        Else
            A_Faktor = hebela
        End If
    End Sub

    Public Sub AlphaA_neuerwert() 'alphaa Wert ändern
        On Error Resume Next
        alphaa = kenn_AlphaA.Text
        If IKA = 0 Then
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
        Else
            A_Faktor = hebela
        End If
    End Sub

    Public Sub laengeA_neuerwert() 'laengea Wert ändern
        On Error Resume Next
        laengea = kenn_laengeA.Text
        If IKA = 0 Then
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
        Else
            A_Faktor = hebela
        End If
    End Sub

    Public Sub Um_fak_A_neuerwert() 'UM_FAKA Wert ändern
        On Error Resume Next
        UM_FAKa = kenn_Um_fak_A.Text
        If IKA = 0 Then
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
        Else
            A_Faktor = hebela
        End If
    End Sub

    Public Sub HebelB_neuerwert() 'hebelB Wert ändern
        On Error Resume Next
        ' All five B inputs, including x_achse_auflB, feed B_Faktor, so each of their handlers
        ' recomputes it.
        hebelB = kenn_HebelB.Text
        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If
    End Sub

    Public Sub AlphaB_neuerwert() 'AlphaB Wert ändern
        On Error Resume Next
        alphaB = kenn_AlphaB.Text
        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If
    End Sub

    Public Sub laengeB_neuerwert() 'laengeB Wert ändern
        On Error Resume Next
        laengeB = kenn_LaengeB.Text
        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If
    End Sub

    Public Sub Um_fak_B_neuerwert() 'UM_FAKB Wert ändern
        On Error Resume Next
        UM_FAKB = kenn_Um_fak_B.Text
        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If
    End Sub

    Public Sub X_auflB_neuerwert() 'x_achse_auflB Wert ändern
        On Error Resume Next
        x_achse_auflB = kenn_X_auflB.Text
        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If
    End Sub

    Private Sub kenn_HebelA_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_HebelA.PreviewKeyDown

        Dim taste As Double

        ' Storing the Key enum in a Double lets the range tests below compare key codes
        ' numerically.
        taste = e.Key

        ' And binds tighter than Or, so each range test pairs up as written: top-row digits
        ' (between Insert and A), arrows, Back, minus, decimal and comma, or keypad digits (between
        ' Sleep and Multiply). Any other key is swallowed before it reaches the box. The same test is
        ' repeated in every input box below, so a change must be made in all nine.
        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If

    End Sub

    Private Sub kenn_AlphaA_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_AlphaA.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If

    End Sub

    Private Sub kenn_laengeA_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_laengeA.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If
    End Sub

    Private Sub kenn_Um_fak_A_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_Um_fak_A.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If
    End Sub

    Private Sub kenn_HebelB_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_HebelB.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If


    End Sub

    Private Sub kenn_AlphaB_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_AlphaB.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If


    End Sub

    Private Sub kenn_LaengeB_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_LaengeB.PreviewKeyDown

        Dim taste As Double

        taste = e.Key


        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If

    End Sub

    Private Sub kenn_Um_fak_B_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_Um_fak_B.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If


    End Sub

    Private Sub kenn_X_auflB_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles kenn_X_auflB.PreviewKeyDown

        Dim taste As Double

        taste = e.Key

        If taste < Key.A And taste > Key.Insert Or taste = Key.Left Or taste = Key.Right Or taste = Key.Back Or taste = Key.OemMinus Or taste = Key.Decimal Or taste = Key.OemComma Or taste > Key.Sleep And taste < Key.Multiply Then

        Else
            e.Handled = True
        End If

    End Sub

    Private Sub messwerte_pro_sec(sender As Object, e As RoutedEventArgs)

        ' The sender is cast to RadioButton, so this handler only works when attached to radio
        ' buttons; the rate factor comes from the button's Tag.
        Dim rb As RadioButton = CType(sender, RadioButton)

        messwert_pro_sekunde_Fak = rb.Tag ' automatische übergabe des wertes an die sendemehtode

    End Sub

    Private Sub cb_filter_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb_filter.SelectionChanged

        ' Only in Master mode, and only for user changes: Kennzahlen_Loaded sets clickereignis to
        ' 1 while it mirrors the device's answer, so that selection is not sent back.
        If Demo_Master_merker = "Master" Then
            If clickereignis = 0 Then
                If cb_filter.SelectedIndex = 0 Then
                    ' Each list position 0 to 6 maps to one fixed command; its digit group matches
                    ' the answer strings tested in Kennzahlen_Loaded, so both lists must change
                    ' together.
                    befehl = "[0FP0010]"
                End If
                If cb_filter.SelectedIndex = 1 Then
                    befehl = "[0FP0020]"
                End If
                If cb_filter.SelectedIndex = 2 Then
                    befehl = "[0FP0040]"
                End If
                If cb_filter.SelectedIndex = 3 Then
                    befehl = "[0FP0080]"
                End If
                If cb_filter.SelectedIndex = 4 Then
                    befehl = "[0FP0100]"
                End If
                If cb_filter.SelectedIndex = 5 Then
                    befehl = "[0FP0200]"
                End If
                If cb_filter.SelectedIndex = 6 Then
                    befehl = "[0FP0400]"
                End If


                ' The command is handed on through befehl and flagsenden rather than sent from
                ' this handler.
                flagsenden = 1
            End If
        End If
    End Sub

    Private Sub cb_KSA_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb_KSA.SelectionChanged

        If cb_KSA.SelectedIndex = 0 Then
            Stelle_A = 6
        End If
        If cb_KSA.SelectedIndex = 1 Then
            Stelle_A = 13
        End If
        If cb_KSA.SelectedIndex = 2 Then
            Stelle_A = 20
        End If
        If cb_KSA.SelectedIndex = 3 Then
            Stelle_A = 27
        End If

        ' Changing the position recomputes A_Faktor with the usual formula, though Stelle_A itself
        ' does not enter it.
        If IKA = 0 Then
            A_Faktor = UM_FAKa / (hebela * alphaa * laengea)
        Else
            A_Faktor = hebela
        End If

    End Sub

    Private Sub cb_KSB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb_KSB.SelectionChanged

        If cb_KSB.SelectedIndex = 0 Then
            Stelle_B = 6
        End If
        If cb_KSB.SelectedIndex = 1 Then
            Stelle_B = 13
        End If
        If cb_KSB.SelectedIndex = 2 Then
            Stelle_B = 20
        End If
        If cb_KSB.SelectedIndex = 3 Then
            Stelle_B = 27
        End If

        If IKB = 0 Then
            B_Faktor = UM_FAKB / (hebelB * alphaB * laengeB * x_achse_auflB)
        Else
            B_Faktor = hebelB
        End If

    End Sub

    Private Sub b_save_Click(sender As Object, e As RoutedEventArgs) Handles b_save.Click

        If Demo_Master_merker = "Master" Then 'speichern der Kennzahlen im EEPROM
            befehl = "[0ff01]"

            ' As with the other commands, only the flag is raised here.
            flagsenden = 1
        End If
    End Sub

    Private Sub Kennzahlen_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim antwort As String 'Hilfsvariable aus comreceive

        If Demo_Master_merker = "Master" Then 'aufrufbar wenn ws usb angeschlossen
            ' comreceive is called with the query and its answer is compared as a whole string; an
            ' answer of "1" is reported as a lost connection, and since it matches none of the
            ' patterns below the filter list keeps its selection.
            antwort = comreceive("[0fP]", 0)

            If antwort = "1" Then
                MessageBox.Show("No connection to WS-Modul! Please check the cable and restart the program", "Fehler", MessageBoxButton.OK, MessageBoxImage.Hand, MessageBoxResult.Yes)
            End If

            ' clickereignis stays 1 while the selection is set, so cb_filter_SelectionChanged does
            ' not echo the value back as a command; it must be reset to 0 afterwards or later user
            ' changes would not be sent.
            clickereignis = 1

            If antwort = "[0fP!0010]" Then
                cb_filter.SelectedIndex = 0
            End If
            If antwort = "[0fP!0020]" Then
                cb_filter.SelectedIndex = 1
            End If
            If antwort = "[0fP!0040]" Then
                cb_filter.SelectedIndex = 2
            End If
            If antwort = "[0fP!0080]" Then
                cb_filter.SelectedIndex = 3
            End If
            If antwort = "[0fP!0100]" Then
                cb_filter.SelectedIndex = 4
            End If
            If antwort = "[0fP!0200]" Then
                cb_filter.SelectedIndex = 5
            End If
            If antwort = "[0fP!0400]" Then
                cb_filter.SelectedIndex = 6
            End If

            clickereignis = 0

        End If


    End Sub

    Private Sub b_delA_Click(sender As Object, e As RoutedEventArgs) Handles b_delA.Click

        ' Both channels use the same command per position, 6, 13, 20 and 27 giving "[1PR]" to
        ' "[4PR]", so A and B on the same position send the same command.
        If Demo_Master_merker = "Master" Then
            If Stelle_A = 6 Then
                befehl = "[1PR]"
            ElseIf Stelle_A = 13 Then
                befehl = "[2PR]"
            ElseIf Stelle_A = 20 Then
                befehl = "[3PR]"
            ElseIf Stelle_A = 27 Then
                befehl = "[4PR]"
            End If
            flagsenden = 1
        End If
    End Sub
    Private Sub b_delB_Click(sender As Object, e As RoutedEventArgs) Handles b_delB.Click

        If Demo_Master_merker = "Master" Then
            If Stelle_B = 6 Then
                befehl = "[1PR]"
            ElseIf Stelle_B = 13 Then
                befehl = "[2PR]"
            ElseIf Stelle_B = 20 Then
                befehl = "[3PR]"
            ElseIf Stelle_B = 27 Then
                befehl = "[4PR]"
            End If

            flagsenden = 1
        End If
    End Sub
    ''' <summary>
    ''' cb_Fi and cb_maxminusmin exclude each other: checking one clears the other box and its
    ''' shared value.
    ''' </summary>
    Private Sub cb_Fi_Checked(sender As Object, e As RoutedEventArgs) Handles cb_Fi.Checked
        cb_maxminusmin.IsChecked = False
        maxminusmin = False
        Fi = True
    End Sub

    Private Sub cb_maxminusmin_Checked(sender As Object, e As RoutedEventArgs) Handles cb_maxminusmin.Checked
        ' cb_Fi has no Unchecked handler, and Fi_anaus runs only on a click, so Fi is written
        ' directly here when the box is cleared by code.
        cb_Fi.IsChecked = False
        Fi = False
        maxminusmin = True
    End Sub

    ''' <summary>
    ''' Unchecking cb_Fi needs no counterpart here because Fi_anaus handles that case on click.
    ''' </summary>
    Private Sub cb_maxminusmin_Unchecked(sender As Object, e As RoutedEventArgs) Handles cb_maxminusmin.Unchecked
        maxminusmin = False
    End Sub

End Class
End Namespace
