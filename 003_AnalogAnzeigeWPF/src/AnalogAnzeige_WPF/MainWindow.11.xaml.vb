Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Every field here is WithEvents, so assigning a different object to one moves its
    ''' Handles-clause event handlers to that new object, and assigning Nothing detaches them.
    ''' Replacing an element in the visual tree without also assigning the field leaves the handlers
    ''' on the old instance. Being Friend, any code in the same assembly can read or reassign these
    ''' fields.
    ''' </summary>
    Friend WithEvents alles1 As System.Windows.Media.TransformGroup
    Friend WithEvents trans1 As System.Windows.Media.TranslateTransform
    Friend WithEvents fib_max As System.Windows.Controls.Label
    Friend WithEvents alles2 As System.Windows.Media.TransformGroup
    Friend WithEvents trans2 As System.Windows.Media.TranslateTransform
    Friend WithEvents rahmen_rec As System.Windows.Shapes.Rectangle
    Friend WithEvents lb_messbereichSP As System.Windows.Controls.Label
    Friend WithEvents lb_messbereichSM As System.Windows.Controls.Label
    Friend WithEvents lb_info As System.Windows.Controls.Label
    Friend WithEvents lb_messbereichp As System.Windows.Controls.Label
    Friend WithEvents lb_messbereichm As System.Windows.Controls.Label
    Friend WithEvents lb_maxi As System.Windows.Controls.Label
    Friend WithEvents lb_mini As System.Windows.Controls.Label
    Friend WithEvents lb_maxi_B As System.Windows.Controls.Label
    Friend WithEvents lb_mini_B As System.Windows.Controls.Label
    Friend WithEvents lb_maxiC As System.Windows.Controls.Label
    Friend WithEvents lb_miniC As System.Windows.Controls.Label
    Friend WithEvents lb_maxi_BC As System.Windows.Controls.Label
    Friend WithEvents lb_mini_BC As System.Windows.Controls.Label
    Friend WithEvents lb_FiC As System.Windows.Controls.Label
    Friend WithEvents lb_fi2C As System.Windows.Controls.Label
    Friend WithEvents lb_Fi As System.Windows.Controls.Label
    Friend WithEvents lb_fi2 As System.Windows.Controls.Label
    Friend WithEvents lb_FiC_B As System.Windows.Controls.Label
    Friend WithEvents lb_fi2C_B As System.Windows.Controls.Label
    Friend WithEvents lb_Fi_B As System.Windows.Controls.Label
    Friend WithEvents lb_fi2_B As System.Windows.Controls.Label
    Friend WithEvents lb_fi2_Binfo As System.Windows.Controls.Label
    Friend WithEvents lb_fi2_info As System.Windows.Controls.Label

    Friend WithEvents markierung_cutter As System.Windows.Shapes.Rectangle
    Friend WithEvents trans_cut As System.Windows.Media.TranslateTransform
    Friend WithEvents analog_canvas As System.Windows.Controls.Canvas
    Friend WithEvents Analogblatt As System.Windows.Controls.Image
    Friend WithEvents ra_re As System.Windows.Shapes.Line
    Friend WithEvents ra_li As System.Windows.Shapes.Line
    Friend WithEvents sehne_kurt As System.Windows.Shapes.Line
    Friend WithEvents grenze_max As System.Windows.Shapes.Line
    Friend WithEvents grenze_min As System.Windows.Shapes.Line
    Friend WithEvents grenze_max_B As System.Windows.Shapes.Line
    Friend WithEvents grenze_min_B As System.Windows.Shapes.Line
    Friend WithEvents tb_MaxMin As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tb_maxminstart As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lb_min As System.Windows.Controls.Label
    Friend WithEvents lb_max As System.Windows.Controls.Label
    Friend WithEvents lb_min_B As System.Windows.Controls.Label
    Friend WithEvents lb_max_B As System.Windows.Controls.Label
    Friend WithEvents lb_aufloseung As System.Windows.Controls.TextBox

End Class
End Namespace
