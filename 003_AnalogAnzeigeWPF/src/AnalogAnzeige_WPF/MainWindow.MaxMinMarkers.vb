' Lets the user drag four vertical marker lines across the recorded curves, snaps each one to a
' recorded sample, and shows that sample's value and the max-minus-min difference in labels.
' Markers 0 and 1 (line_max_a, line_min_a) read rec_array and fill max/min or max_Sum/min_Sum.
' Markers 2 and 3 (line_max_b, line_min_b) read rec_array_B, fill max_B/min_B, and can also be
' stepped with the arrow keys. Button down stores the grab offset and sets slide_maxmin to the
' marker number, and the move and up handlers act only while slide_maxmin names their marker.
' max_min_istwert holds each marker's snapped sample index, and slidemaxmin_x holds its offset in
' unscrolled canvas pixels.
Imports System.Xml.Serialization
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Verschieben der Schieber" 'Maus-Events für die beweglichen Linien

    ''' <summary>
    ''' Steps marker 2 by one sample with the arrow keys, keeping the index within 0 through zaehler
    ''' - 1, then re-derives its position and labels as the mouse handlers do. Any other key leaves
    ''' the index unchanged, but the marker is still redrawn and the key is still marked handled.
    ''' </summary>
    Private Sub line_max_b_KeyDown(sender As Object, e As KeyEventArgs) Handles line_max_b.KeyDown
        Select Case e.Key
            Case Key.Right
                If max_min_istwert(2) < zaehler - 1 Then max_min_istwert(2) += 1
            Case Key.Left
                If max_min_istwert(2) > 0 Then max_min_istwert(2) -= 1
            Case Else
        End Select

        ' Converts the sample's time to pixels at 1004 px per messzeit, then subtracts the rounded
        ' scroll offset and the left edge of line_max_b2 so the translation is relative to that
        ' line. Example: messzeit 10 and time 2.0 give 200.8 px; with scroll 50.4 (rounded to 50)
        ' and left edge 10, X = 200.8 - 50 - 10 = 140.8.
        trans_maxb.X = (1004 / messzeit) * rec_array(0, max_min_istwert(2)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_max_b2)
        ' Stores the offset with the scroll added back (140.8 + 50.4 = 191.2 in the example), so
        ' the next grab offset is measured from the snapped spot rather than from the pointer.
        slidemaxmin_x(2) = trans_maxb.X + path_schieber.Value
        ' Index 0 holds the sample's B value and index 1 its time, taken from row 0 of rec_array;
        ' only index 0 goes into the labels.
        max_B(0) = rec_array_B(1, max_min_istwert(2))
        max_B(1) = rec_array(0, max_min_istwert(2))
        ' The pattern prints at least one integer digit and three decimals, so 1.23456 becomes
        ' 1.235.
        lb_maxi_B.Content = Format(max_B(0), "####0.000") + "µm"
        ' The difference label is rebuilt from both stored values, so it stays current whichever
        ' of the two B markers moved.
        lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") + "µm"
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Same stepping as line_max_b_KeyDown, but for marker 3; it changes min_B and recomputes the B
    ''' difference against the current max_B.
    ''' </summary>
    Private Sub line_min_b_KeyDown(sender As Object, e As KeyEventArgs) Handles line_min_b.KeyDown
        Select Case e.Key
            Case Key.Right
                If max_min_istwert(3) < zaehler - 1 Then max_min_istwert(3) += 1
            Case Key.Left
                If max_min_istwert(3) > 0 Then max_min_istwert(3) -= 1
            Case Else
        End Select

        trans_minb.X = (1004 / messzeit) * rec_array(0, max_min_istwert(3)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_min_b2)
        slidemaxmin_x(3) = trans_minb.X + path_schieber.Value
        min_B(0) = rec_array_B(1, max_min_istwert(3))
        min_B(1) = rec_array(0, max_min_istwert(3))
        lb_mini_B.Content = Format(min_B(0), "####0.000") + "µm"
        lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") + "µm"
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Sets the canvas cursor to the arrow while the pointer is over the marker.
    ''' </summary>
    Private Sub line_max_a_MouseEnter(sender As Object, e As MouseEventArgs) Handles line_max_a.MouseEnter
        millimetercanvas.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Starts a drag of marker 0. The grab offset is the pointer X minus the marker's current
    ''' offset, so the line keeps its distance to the pointer instead of jumping under it.
    ''' </summary>
    Private Sub line_max_a_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles line_max_a.MouseLeftButtonDown
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        xspeicher_manuell(0) = pos.X - slidemaxmin_x(0)
        ' Claims the drag for marker 0, so the move and up handlers of the other markers ignore
        ' events while this value holds.
        slide_maxmin = 0
        ' Removing and re-adding puts the line last in Children, which draws it above the other
        ' canvas children of equal z-index.
        millimetercanvas.Children.Remove(line_max_a)
        millimetercanvas.Children.Add(line_max_a)

        ' Highlights this marker's labels; line_max_a_LostKeyboardFocus sets them back to black,
        ' which is why the line also takes keyboard focus below.
        lb_maxi.Foreground = Brushes.DarkRed
        lb_maxiC.Foreground = Brushes.DarkRed
        ' Capture keeps MouseMove and MouseLeftButtonUp coming to this line even when the pointer
        ' leaves its thin hit area during a fast drag.
        line_max_a.CaptureMouse()
        Keyboard.Focus(line_max_a)
    End Sub

    ''' <summary>
    ''' While the left button is held and marker 0 owns the drag, follows the pointer and snaps to
    ''' the sample just left of it.
    ''' </summary>
    Private Sub line_max_a_MouseMove(sender As Object, e As MouseEventArgs) Handles line_max_a.MouseMove
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If Mouse.LeftButton = MouseButtonState.Pressed And slide_maxmin = 0 Then
            slidemaxmin_x(0) = pos.X - xspeicher_manuell(0)
            ' Adding the line's left edge back to the offset gives the pointer's position on the
            ' unscrolled time axis, rounded to whole pixels; the loop compares it after adding the
            ' rounded scroll again.
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(0)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_max_a2) + anzahl_verschiebung)
            ' Looks for the i whose pointer position lies strictly between the pixels of samples i
            ' and i+1. The last pass reads column zaehler, so rec_array needs zaehler + 1 columns.
            ' If the pointer sits exactly on a sample pixel or outside the sampled range, no i
            ' matches and the previous index is kept. Example: samples at 200.8 and 210.84 px with
            ' the pointer at 205 select the lower sample.
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(0) = i
                End If
            Next

            ' Puts the line onto the chosen sample, so during a drag it jumps from sample to
            ' sample instead of following the pointer smoothly.
            trans_maxa.X = (1004 / messzeit) * rec_array(0, max_min_istwert(0)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_max_a2)
            slidemaxmin_x(0) = trans_maxa.X + path_schieber.Value
            ' With Zeigeroption checked, marker 0 feeds the max_Sum/min_Sum pair and the
            ' difference uses that pair; otherwise it feeds max/min. The two pairs are stored
            ' separately.
            If Zeigeroption.IsChecked = True Then
                max_Sum(0) = rec_array(1, max_min_istwert(0))
                max_Sum(1) = rec_array(0, max_min_istwert(0))
                lb_maxi.Content = Format(max_Sum(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") + "µm"
            Else
                max(0) = rec_array(1, max_min_istwert(0))
                max(1) = rec_array(0, max_min_istwert(0))
                lb_maxi.Content = Format(max(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max(0) - min(0), "####0.000") + "µm"
            End If
        End If
    End Sub

    Private Sub line_max_a_MouseLeave(sender As Object, e As MouseEventArgs) Handles line_max_a.MouseLeave
    End Sub


    ''' <summary>
    ''' Ends a drag of marker 0 with one final snap at the release point. Unlike MouseMove it does
    ''' not check the button state; it relies only on slide_maxmin still naming this marker.
    ''' </summary>
    Private Sub line_max_a_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles line_max_a.MouseLeftButtonUp
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If slide_maxmin = 0 Then
            slidemaxmin_x(0) = pos.X - xspeicher_manuell(0)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(0)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_max_a2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(0) = i
                End If
            Next
            trans_maxa.X = (1004 / messzeit) * rec_array(0, max_min_istwert(0)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_max_a2)
            slidemaxmin_x(0) = trans_maxa.X + path_schieber.Value

            If Zeigeroption.IsChecked = True Then
                max_Sum(0) = rec_array(1, max_min_istwert(0))
                max_Sum(1) = rec_array(0, max_min_istwert(0))
                lb_maxi.Content = Format(max_Sum(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") + "µm"
            Else
                max(0) = rec_array(1, max_min_istwert(0))
                max(1) = rec_array(0, max_min_istwert(0))
                lb_maxi.Content = Format(max(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max(0) - min(0), "####0.000") + "µm"
            End If

            ' Releases the mouse capture taken in MouseLeftButtonDown; slide_maxmin keeps its
            ' value.
            line_max_a.ReleaseMouseCapture()
        End If
    End Sub
    Private Sub line_min_a_MouseLeave(sender As Object, e As MouseEventArgs) Handles line_min_a.MouseLeave
    End Sub
    ''' <summary>
    ''' Starts a drag of marker 1, the minimum line for the first curve, using slot 1 of the shared
    ''' arrays in the same way marker 0 uses slot 0.
    ''' </summary>
    Private Sub line_min_a_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles line_min_a.MouseLeftButtonDown
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        xspeicher_manuell(1) = pos.X - slidemaxmin_x(1)
        slide_maxmin = 1
        millimetercanvas.Children.Remove(line_min_a)
        millimetercanvas.Children.Add(line_min_a)

        lb_mini.Foreground = Brushes.DarkRed
        lb_miniC.Foreground = Brushes.DarkRed
        line_min_a.CaptureMouse()
        Keyboard.Focus(line_min_a)
    End Sub
    ''' <summary>
    ''' Snaps marker 1 while dragging, with the same search as marker 0 but measured against the
    ''' left edge of line_min_a2.
    ''' </summary>
    Private Sub line_min_a_MouseMove(sender As Object, e As MouseEventArgs) Handles line_min_a.MouseMove
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If Mouse.LeftButton = MouseButtonState.Pressed And slide_maxmin = 1 Then
            slidemaxmin_x(1) = pos.X - xspeicher_manuell(1)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(1)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_min_a2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(1) = i
                End If
            Next
            trans_mina.X = (1004 / messzeit) * rec_array(0, max_min_istwert(1)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_min_a2)
            slidemaxmin_x(1) = trans_mina.X + path_schieber.Value
            'For Sum
            If Zeigeroption.IsChecked = True Then
                min_Sum(0) = rec_array(1, max_min_istwert(1))
                min_Sum(1) = rec_array(0, max_min_istwert(1))
                lb_mini.Content = Format(min_Sum(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") + "µm"
            Else
                min(0) = rec_array(1, max_min_istwert(1))
                min(1) = rec_array(0, max_min_istwert(1))
                lb_mini.Content = Format(min(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max(0) - min(0), "####0.000") + "µm"
            End If
        End If
    End Sub
    Private Sub line_min_a_MouseEnter(sender As Object, e As MouseEventArgs) Handles line_min_a.MouseEnter
        millimetercanvas.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Final snap of marker 1 at the release point, after which the mouse capture is released.
    ''' </summary>
    Private Sub line_min_a_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles line_min_a.MouseLeftButtonUp
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If slide_maxmin = 1 Then
            slidemaxmin_x(1) = pos.X - xspeicher_manuell(1)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(1)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_min_a2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(1) = i
                End If
            Next
            trans_mina.X = (1004 / messzeit) * rec_array(0, max_min_istwert(1)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_min_a2)
            slidemaxmin_x(1) = trans_mina.X + path_schieber.Value
            If Zeigeroption.IsChecked = True Then
                min_Sum(0) = rec_array(1, max_min_istwert(1))
                min_Sum(1) = rec_array(0, max_min_istwert(1))
                lb_mini.Content = Format(min_Sum(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max_Sum(0) - min_Sum(0), "####0.000") + "µm"
            Else
                min(0) = rec_array(1, max_min_istwert(1))
                min(1) = rec_array(0, max_min_istwert(1))
                lb_mini.Content = Format(min(0), "####0.000") + "µm"
                lb_Fi.Content = Format(max(0) - min(0), "####0.000") + "µm"
            End If
            line_min_a.ReleaseMouseCapture()

        End If
    End Sub

    ''' <summary>
    ''' Turning manual markers on brings all four lines above the other canvas children and zeroes
    ''' their offsets before the redraw, so the next grab offset in each MouseLeftButtonDown is
    ''' measured from zero.
    ''' </summary>
    Private Sub cb_maxmin_man_Checked(sender As Object, e As RoutedEventArgs) Handles cb_maxmin_man.Checked
        millimetercanvas.Children.Remove(line_max_a)
        millimetercanvas.Children.Add(line_max_a)
        millimetercanvas.Children.Remove(line_min_a)
        millimetercanvas.Children.Add(line_min_a)
        millimetercanvas.Children.Remove(line_max_b)
        millimetercanvas.Children.Add(line_max_b)
        millimetercanvas.Children.Remove(line_min_b)
        millimetercanvas.Children.Add(line_min_b)
        slidemaxmin_x(0) = 0
        slidemaxmin_x(1) = 0
        slidemaxmin_x(2) = 0
        slidemaxmin_x(3) = 0
        arraymalen()
    End Sub

    ''' <summary>
    ''' Turning manual markers off puts rahmen_rec on top of the canvas children and zeroes the
    ''' value part (index 0) of every max/min pair before redrawing; the time parts at index 1 keep
    ''' their values.
    ''' </summary>
    Private Sub cb_maxmin_man_Unchecked(sender As Object, e As RoutedEventArgs) Handles cb_maxmin_man.Unchecked
        millimetercanvas.Children.Remove(rahmen_rec)
        millimetercanvas.Children.Add(rahmen_rec)
        max(0) = 0
        min(0) = 0
        max_Sum(0) = 0
        min_Sum(0) = 0
        max_B(0) = 0
        min_B(0) = 0
        arraymalen()
    End Sub
    'Max Min B
    Private Sub line_max_b_MouseEnter(sender As Object, e As MouseEventArgs) Handles line_max_b.MouseEnter
        millimetercanvas.Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Starts a drag of marker 2 for the B values and highlights its labels in dark blue instead of
    ''' the dark red used by the first curve.
    ''' </summary>
    Private Sub line_max_b_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles line_max_b.MouseLeftButtonDown
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        xspeicher_manuell(2) = pos.X - slidemaxmin_x(2)
        yspeicher_manuell(2) = pos.Y - slidemaxmin_y(2)
        slide_maxmin = 2
        millimetercanvas.Children.Remove(line_max_b)
        millimetercanvas.Children.Add(line_max_b)
        lb_maxi_B.Foreground = Brushes.DarkBlue
        lb_maxi_BC.Foreground = Brushes.DarkBlue
        ' Keyboard focus is what lets line_max_b_KeyDown step this marker with the arrow keys
        ' after it has been clicked.
        Keyboard.Focus(line_max_b)
        line_max_b.CaptureMouse()
    End Sub
    ''' <summary>
    ''' Snaps marker 2 while dragging. The position comes from the shared time row of rec_array,
    ''' while the displayed value comes from rec_array_B at the same index, so both arrays must line
    ''' up by sample.
    ''' </summary>
    Private Sub line_max_b_MouseMove(sender As Object, e As MouseEventArgs) Handles line_max_b.MouseMove
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If Mouse.LeftButton = MouseButtonState.Pressed And slide_maxmin = 2 Then
            slidemaxmin_x(2) = pos.X - xspeicher_manuell(2)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(2)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_max_b2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(2) = i
                End If
            Next
            trans_maxb.X = (1004 / messzeit) * rec_array(0, max_min_istwert(2)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_max_b2)
            slidemaxmin_x(2) = trans_maxb.X + path_schieber.Value
            max_B(0) = rec_array_B(1, max_min_istwert(2))
            max_B(1) = rec_array(0, max_min_istwert(2))
            lb_maxi_B.Content = Format(max_B(0), "####0.000") + "µm"
            lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") + "µm"


        End If
    End Sub
    ''' <summary>
    ''' Final snap of marker 2 at the release point; like the markers of the first curve, it checks
    ''' only slide_maxmin.
    ''' </summary>
    Private Sub line_max_b_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles line_max_b.MouseLeftButtonUp
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If slide_maxmin = 2 Then
            slidemaxmin_x(2) = pos.X - xspeicher_manuell(2)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(2)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_max_b2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(2) = i
                End If
            Next
            trans_maxb.X = (1004 / messzeit) * rec_array(0, max_min_istwert(2)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_max_b2)
            slidemaxmin_x(2) = trans_maxb.X + path_schieber.Value
            max_B(0) = rec_array_B(1, max_min_istwert(2))
            max_B(1) = rec_array(0, max_min_istwert(2))
            lb_maxi_B.Content = Format(max_B(0), "####0.000") + "µm"
            lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") + "µm"
            line_max_b.ReleaseMouseCapture()


        End If
    End Sub
    ''' <summary>
    ''' Starts a drag of marker 3, the B minimum line, using slot 3 of the shared arrays.
    ''' </summary>
    Private Sub line_min_b_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles line_min_b.MouseLeftButtonDown
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        xspeicher_manuell(3) = pos.X - slidemaxmin_x(3)
        yspeicher_manuell(3) = pos.Y - slidemaxmin_y(3)
        slide_maxmin = 3
        millimetercanvas.Children.Remove(line_min_b)
        millimetercanvas.Children.Add(line_min_b)

        lb_mini_B.Foreground = Brushes.DarkBlue
        lb_mini_BC.Foreground = Brushes.DarkBlue
        line_min_b.CaptureMouse()
        Keyboard.Focus(line_min_b)
    End Sub
    ''' <summary>
    ''' Snaps marker 3 while dragging and recomputes the B difference against the current max_B.
    ''' </summary>
    Private Sub line_min_b_MouseMove(sender As Object, e As MouseEventArgs) Handles line_min_b.MouseMove
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If Mouse.LeftButton = MouseButtonState.Pressed And slide_maxmin = 3 Then
            slidemaxmin_x(3) = pos.X - xspeicher_manuell(3)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(3)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_min_b2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(3) = i
                End If
            Next
            trans_minb.X = (1004 / messzeit) * rec_array(0, max_min_istwert(3)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_min_b2)
            slidemaxmin_x(3) = trans_minb.X + path_schieber.Value
            min_B(0) = rec_array_B(1, max_min_istwert(3))
            min_B(1) = rec_array(0, max_min_istwert(3))
            lb_mini_B.Content = Format(min_B(0), "####0.000") + "µm"
            lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") + "µm"

        End If
    End Sub
    Private Sub line_min_b_MouseEnter(sender As Object, e As MouseEventArgs) Handles line_min_b.MouseEnter
        millimetercanvas.Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Final snap of marker 3 at the release point, after which the mouse capture is released.
    ''' </summary>
    Private Sub line_min_b_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles line_min_b.MouseLeftButtonUp
        Dim i As Integer
        Dim pos As Point = Mouse.GetPosition(millimetercanvas)
        If slide_maxmin = 3 Then
            slidemaxmin_x(3) = pos.X - xspeicher_manuell(3)
            Dim anzahl_verschiebung As Double = -path_schieber.Value + slidemaxmin_x(3)
            Dim anzahl_verschiebung_abs As Integer = Math.Round(Canvas.GetLeft(line_min_b2) + anzahl_verschiebung)
            For i = 0 To zaehler - 1
                If Math.Round(path_schieber.Value) + anzahl_verschiebung_abs < (1004 / messzeit) * rec_array(0, i + 1) And Math.Round(path_schieber.Value) + anzahl_verschiebung_abs > (1004 / messzeit) * rec_array(0, i) Then
                    max_min_istwert(3) = i
                End If
            Next
            trans_minb.X = (1004 / messzeit) * rec_array(0, max_min_istwert(3)) - Math.Round(path_schieber.Value) - Canvas.GetLeft(line_min_b2)
            slidemaxmin_x(3) = trans_minb.X + path_schieber.Value
            min_B(0) = rec_array_B(1, max_min_istwert(3))
            min_B(1) = rec_array(0, max_min_istwert(3))
            lb_mini_B.Content = Format(min_B(0), "####0.000") + "µm"
            lb_Fi_B.Content = Format(max_B(0) - min_B(0), "####0.000") + "µm"
            line_min_b.ReleaseMouseCapture()
        End If
    End Sub
    ''' <summary>
    ''' Removes the dark blue highlight set on button down once the line loses keyboard focus, for
    ''' example when another marker is clicked and takes the focus.
    ''' </summary>
    Private Sub line_max_b_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles line_max_b.LostKeyboardFocus
        lb_maxi_B.Foreground = Brushes.Black
        lb_maxi_BC.Foreground = Brushes.Black
    End Sub

    Private Sub line_min_b_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles line_min_b.LostKeyboardFocus
        lb_mini_B.Foreground = Brushes.Black
        lb_mini_BC.Foreground = Brushes.Black
    End Sub
    ''' <summary>
    ''' Removes the dark red highlight of marker 0 when keyboard focus leaves it.
    ''' </summary>
    Private Sub line_max_a_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles line_max_a.LostKeyboardFocus
        lb_maxi.Foreground = Brushes.Black
        lb_maxiC.Foreground = Brushes.Black
    End Sub

    Private Sub line_min_a_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles line_min_a.LostKeyboardFocus
        lb_mini.Foreground = Brushes.Black
        lb_miniC.Foreground = Brushes.Black
    End Sub
#End Region
End Class
End Namespace
