Imports System.IO.Ports

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow

    Inherits System.Windows.Window
    Friend WithEvents lb_timerwert As System.Windows.Controls.TextBox
    Friend WithEvents cb_linreg As System.Windows.Controls.CheckBox
    Friend WithEvents cb_rohlinreg As System.Windows.Controls.CheckBox
    Friend WithEvents lb_modul As System.Windows.Controls.Label
    Friend WithEvents canvas_rec As System.Windows.Controls.Canvas
    Friend WithEvents Nullen1 As System.Windows.Controls.Button
    Friend WithEvents Nullenb As System.Windows.Controls.Button
    Friend WithEvents Start_rec As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tb_pause As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents Image1 As System.Windows.Controls.Image
    Friend WithEvents lb_messwertx As System.Windows.Controls.Label
    Friend WithEvents lb_messwerty As System.Windows.Controls.Label
    Friend WithEvents b_oeffnen As System.Windows.Controls.Button
    Friend WithEvents b_speichern As System.Windows.Controls.Button
    Friend WithEvents b_load As System.Windows.Controls.Button
    Friend WithEvents b_drucken As System.Windows.Controls.Button
    Friend WithEvents MesswertA As System.Windows.Controls.Slider
    Friend WithEvents MesswertB As System.Windows.Controls.Slider
    Friend WithEvents path_schieber As System.Windows.Controls.Slider
    Friend WithEvents rahmen As System.Windows.Shapes.Rectangle
    Friend WithEvents schwarzunten As System.Windows.Shapes.Rectangle
    Friend WithEvents schwarzoben As System.Windows.Shapes.Rectangle
    Friend WithEvents pb_Ladeanzeige As System.Windows.Controls.ProgressBar
    Friend WithEvents lb_progress As System.Windows.Controls.Label
    Friend WithEvents canvas_genauigkeit As System.Windows.Controls.Canvas
    Friend WithEvents Rectangle20 As System.Windows.Shapes.Rectangle
    Friend WithEvents bp100 As System.Windows.Controls.Button
    Friend WithEvents bp10 As System.Windows.Controls.Button
    Friend WithEvents bp1 As System.Windows.Controls.Button
    Friend WithEvents bp01 As System.Windows.Controls.Button
    Friend WithEvents bp001 As System.Windows.Controls.Button
    Friend WithEvents bm100 As System.Windows.Controls.Button
    Friend WithEvents bm10 As System.Windows.Controls.Button
    Friend WithEvents bm01 As System.Windows.Controls.Button
    Friend WithEvents bm001 As System.Windows.Controls.Button
    Friend WithEvents bm1 As System.Windows.Controls.Button
End Class
End Namespace
