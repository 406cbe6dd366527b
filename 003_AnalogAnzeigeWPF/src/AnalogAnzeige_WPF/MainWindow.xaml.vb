' Holds the state of a WPF window that draws an analog gauge: geometry values, limit markers,
' measurement buffers and drawing objects are all kept as class-level fields shared by its
' methods. The constructor ties pairs of named line elements to shared translate transforms, so
' each pair moves together. Kurt_ansatz derives the gauge's radii, opening angle and arc length
' from the positions of named lines in the markup.
Imports System.IO
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading

Imports System.Windows.Media.Imaging
Imports System.Windows.Controls

Imports System.Threading

Namespace AnalogAnzeige_WPF
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Dim stopwatch As Stopwatch = New Stopwatch()
    Dim kennzahlen_fenster As Kennzahlen = New Kennzahlen()

    'KENNZAHLENAUGE 1

    Dim winkel As Double
    Dim winkel_bogenmaß As Double
    Dim kreisbogen As Double
    Dim kreissehne As Double

    Dim kreissehne_abzug As Double
    Dim winkel_abzug As Double
    Dim winkel_bogenmaß_abzug As Double
    Dim kreisbogen_abzug As Double
    'KENNZAHLEN MESSAUFNAHME
    Dim radius As Double
    Dim radius_scale As Double
    Dim radius_zeiger2 As Double
    Dim radius_abzug As Double
    Dim mittelpunkt_abzug As Double
    Dim x_scale1 As Double
    Dim x_scale2 As Double
    Dim y_scale1 As Double
    Dim y_scale2 As Double

    Dim akt_winkel As Double
    Dim dritterwinkel As Double

    Dim akt_winkel_abzug As Double
    Dim dritterwinkel_abzug As Double
    Dim mittelpunkt_x As Double
    Dim mittelpunkt_y As Double

    Dim position As Integer
    Dim Messungsmerker As Integer ' für Analoganzeige überprüfung 0 aus 1 An
    Dim flag_reihe As Integer 'für Kennung Reihenmessung
    Dim index As Integer = 1
    Dim index_merker As Integer = 0
    Dim indextimer As Integer = 6

    Dim scharf As Integer
    Dim modulabfrage As Integer = 0
    Dim einstellen As Integer
    Dim seite1_zq As Double
    Dim seite2_rl As Double
    Dim seite3_re As Double
    Dim offset As Double
    Dim offsetB As Double
    Dim offsetSumme As Double
    Dim maxmin_pause As Double = 0
    ''' <summary>
    ''' A .NET custom numeric format that shows at least one integer digit and exactly one decimal
    ''' place, e.g. 12.345 becomes "12.3".
    ''' </summary>
    Dim format_stellen As String = "###0.0"

    Dim messwert1 As Double
    Dim messwert2 As Double
    Dim messwertsumme As Double
    Dim messwert_zeit As Double

    Dim mittelwert As Double
    Dim m As Double
    Dim b As Double
    Dim null_x As Double
    Dim null_y As Double
    Dim nullb_x As Double
    Dim nullb_y As Double

    Dim grenze_gelb_x As Double
    Dim grenze_gelb_y As Double
    Dim grenze_rot_x As Double
    Dim grenze_rot_y As Double
    Dim grenze_max_x As Double
    Dim grenze_max_y As Double
    Dim grenze_min_x As Double
    Dim grenze_min_y As Double
    Dim grenze_max_postion As Double
    Dim grenze_min_postion As Double
    Dim grenze_rot_messwert As Double
    Dim grenze_gelb_messwert As Double
    Dim rot_oder_gelb As Integer

    ''' <summary>
    ''' Both factors start at 1, the neutral value for multiplication.
    ''' </summary>
    Dim poti1_faktor As Double = 1
    Dim poti2_faktor As Double = 1

    ''' <summary>
    ''' VB array bounds are upper indices, so each of these holds three elements (0 to 2).
    ''' </summary>
    Dim max(2) As Double
    Dim min(2) As Double
    Dim max_B(2) As Double
    Dim min_B(2) As Double
    Dim max_Sum(2) As Double
    Dim min_Sum(2) As Double
    Dim fi2_a As Double
    Dim fi2_aspeicher(3) As Double
    Dim fi2_bspeicher(3) As Double
    Dim startfi_a(5) As Double
    Dim startfi_b(5) As Double
    Dim Fi_a As Double
    Dim fi2_b As Double
    Dim Fi_b As Double

    Dim grenzen_zaehler As Integer = 0
    Dim welche_grenze As Double
    Dim messwertoperator1 As Integer = 1
    Dim messwertoperator2 As Integer = 1
    Dim mo1 As Integer = 0
    Dim mo2 As Integer = 0

    Dim Messwerte_pro_zaehl As Integer
    Private WithEvents timer1 As DispatcherTimer
    Dim zeicher_bitmap As BitmapImage
    Dim mypath_points As New PointCollection()
    ''' <summary>
    ''' These four arrays have the same length of 200001 elements, and so do the four _B arrays
    ''' below.
    ''' </summary>
    Dim pathsammlung(200000) As System.Windows.Shapes.Path
    Dim pathfigursammlung(200000) As PathFigure
    Dim pathGEOsammlung(200000) As PathGeometry
    Dim pathtranslatetransform(200000) As TranslateTransform

    Dim pathsammlung_B(200000) As System.Windows.Shapes.Path
    Dim pathfigursammlung_B(200000) As PathFigure
    Dim pathGEOsammlung_B(200000) As PathGeometry
    Dim pathtranslatetransform_B(200000) As TranslateTransform

    Dim xspeicher_manuell(4) As Double
    Dim yspeicher_manuell(4) As Double
    Dim max_min_istwert(4) As Integer
    Dim loeschthread As Thread
    Dim pathobjekte As Integer = 0
    Dim messbereich As Double
    Dim messzeit As Double
    Dim messbereichµm As Double
    Dim zaehler As Integer
    Dim merker_aufnahme As Integer = 0

    Dim pixelzaehler As Long = 10
    ''' <summary>
    ''' Two rows (indices 0 and 1) by 220001 columns.
    ''' </summary>
    Dim rec_array(1, 220000) As Double
    Dim rec_array_B(1, 220000) As Double
    Dim linreg_start As Integer
    Dim linreg_ende As Integer
    Dim linreg_clickmerker As Object = 0
    Dim rec_array_linreg(1, 220000) As Double
    Dim rec_array_B_linreg(1, 220000) As Double
    Dim zaehler_linreg As Integer

    Dim XY_werte(1, 100000) As Double
    Dim Seriennummern(70000) As Integer

    Dim lablesammlung(100) As Label
    Dim offsetx As Double
    Dim durchlauf As Integer
    Dim start As DateTime
    ''' <summary>
    ''' Holds 257 bytes, indices 0 to 256.
    ''' </summary>
    Dim DevStr(256) As Byte

    'KOMUNIKATOR
    Dim schnittstellen_merker As Integer = 0

    'LAZY MODUS
    Dim x_slider As Double
    Dim y_slider As Double

    Dim messbereichp_µm As Double
    Dim messbereichm_µm As Double
    Dim messbereichdiff_µm As Double
    Dim x_merker As Double
    Dim y_merker As Double
    Dim slideflag As Integer = 0
    Dim slidemax As Double
    Dim slidemaxmin_x(4) As Double
    Dim slidemaxmin_y(4) As Double
    Dim slide_maxmin As Integer

    ''' <summary>
    ''' Each transform is shared by two line elements in the constructor, so setting its X or Y
    ''' offset shifts both lines at once.
    ''' </summary>
    Dim trans_maxa As New TranslateTransform()
    Dim trans_mina As New TranslateTransform()
    Dim trans_maxb As New TranslateTransform()
    Dim trans_minb As New TranslateTransform()

    Public Sub New()
        InitializeComponent()
        ' This has to run after InitializeComponent, because the named line elements do not exist
        ' before it.
        line_max_a.RenderTransform = trans_maxa
        line_max_a2.RenderTransform = trans_maxa
        line_min_a.RenderTransform = trans_mina
        line_min_a2.RenderTransform = trans_mina
        line_max_b.RenderTransform = trans_maxb
        line_max_b2.RenderTransform = trans_maxb
        line_min_b.RenderTransform = trans_minb
        line_min_b2.RenderTransform = trans_minb
    End Sub

    ''' <summary>
    ''' Reads endpoint coordinates of the named lines ra_li, ra_re, sehne_kurt and Zeiger_dick, so
    ''' the markup has to be loaded first; all results go to fields, not a return value.
    ''' </summary>
    Private Sub Kurt_ansatz()
        Dim x As Double
        ' messbereich is a Double converted implicitly to text in the current culture, so "0,2"
        ' only matches where the comma is the decimal separator; a value of 2 or 0.2 selects 85,
        ' anything else 135.
        If Strings.Left(messbereich, 1) = "2" Or Strings.Left(messbereich, 3) = "0,2" Then
            x = 85
        Else
            x = 135
        End If
        mittelpunkt_abzug = 1060
        ' With the fixed centre value of 1060 this gives 975 for x = 85 and 925 for x = 135.
        radius_scale = mittelpunkt_abzug - x
        radius_zeiger2 = mittelpunkt_abzug - Zeiger_dick.Y2
        ' Euclidean length of the left line, used as the radius; seite2_rl below is computed the
        ' same way.
        radius = Math.Pow(Math.Pow(ra_li.Y1 - ra_li.Y2, 2) + Math.Pow(ra_li.X1 - ra_li.X2, 2), 0.5)
        ' Only the X coordinates are used, so this equals the line's length only when sehne_kurt
        ' is horizontal.
        kreissehne = sehne_kurt.X2 - sehne_kurt.X1

        seite2_rl = Math.Pow(Math.Pow(ra_li.Y1 - ra_li.Y2, 2) + Math.Pow(ra_li.X1 - ra_li.X2, 2), 0.5)
        seite3_re = Math.Pow(Math.Pow(ra_re.Y1 - ra_re.Y2, 2) + Math.Pow(ra_re.X2 - ra_re.X1, 2), 0.5)
        ' Law of cosines for the angle opposite the chord, converted to degrees. For example,
        ' sides 100 and 100 with chord 100 give (10000 + 10000 - 10000) / 20000 = 0.5, so the
        ' angle is 60°. A zero side length divides by zero, and a ratio outside -1 to 1 makes Acos
        ' return NaN.
        winkel = Math.Acos((Math.Pow(seite2_rl, 2) + Math.Pow(seite3_re, 2) - Math.Pow(kreissehne, 2)) / (2 * seite2_rl * seite3_re)) * 180 / Math.PI
        ' Arc length for the angle in degrees. With radius 100 and 60°, this is 2π·100·60/360 ≈
        ' 104.7.
        kreisbogen = 2 * Math.PI * radius * winkel / 360

    End Sub
End Class
End Namespace
