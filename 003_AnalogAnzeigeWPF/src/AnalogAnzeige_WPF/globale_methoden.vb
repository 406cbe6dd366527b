Namespace AnalogAnzeige_WPF
''' <summary>
''' Values shared by MainWindow and Kennzahlen, the link to the measuring module (USBXpress or COM
''' port) and the helpers the windows call.
''' </summary>
Module globale_methoden

#Region "Kennzahlen"
    ' Lever, angle, length and conversion factor per channel. A_Faktor and B_Faktor are computed
    ' from them in Kennzahlen and divide (IK off) or multiply (IK on) the raw value.
    Public hebela, alphaa, laengea, UM_FAKa As Double
    Public hebelB, alphaB, laengeB, UM_FAKB, x_achse_auflB As Double
    Public A_Faktor, B_Faktor As Double
    ' -1 = channel is written to Max-Min.txt, 0 = not (a checked box converts to -1).
    Public mm_A, mm_B, mm_Sum As Integer
    ' 0 = IK off, -1 = IK on (inverted: the factor multiplies).
    Public IKA, IKB As Integer
    Public Fi, fi2, maxminusmin, print_auto As Boolean
    ' Number of 1 ms timer ticks per measurement.
    Public messwert_pro_sekunde_Fak As Integer
    ' Start of the six hex digits of channel A / B in the measuring reply: 6, 13, 20 or 27.
    Public Stelle_A, Stelle_B As Integer
#End Region

#Region "Kommunikation"
    ' "Master" takes the values from the measuring module, with the serial-number check; any
    ' other value runs the demo with the MesswertA/B sliders.
    Public Demo_Master_merker As String = "Master"
    Public commport As String
    Public Achsnummer As String
    ' "USB" or "COM": the interface Kommunikationsaufbau opened.
    Public schnittstelleStr As String
    ' Command waiting to be sent by timer_Tick while flagsenden = 1.
    Public befehl As String
    ' Measuring query, set by AchsUm.
    Public Befehl_Messwert As String
    Public clickereignis As Integer
    Public flagsenden As Integer
    ' Last SI_* return value (0 = SI_SUCCESS).
    Public status As Integer
    Public hUSBDevice As IntPtr
    Public schnittstelle As SerialPort
#End Region

#Region "Zeichnen"
    ' Segments in the current recorder Path (1 to 99).
    Public pfad_segmente As Integer
    ' Sums of the least-squares fit in linreg over the time t and the values of channel A and
    ' B (summe_tt = Σt², summe_ta = Σt·A). Slope and offset per channel are kept, so the fitted
    ' line can be added back.
    Public summe_t, summe_tt, summe_a, summe_ta, summe_b, summe_tb As Double
    Public steigung_a, abschnitt_a, steigung_b, abschnitt_b As Double
#End Region

#Region "USBXpress"
    Public Declare Function SI_GetNumDevices Lib "SiUSBXp.dll" (ByRef lpdwNumDevices As Integer) As Integer
    Public Declare Function SI_GetProductString Lib "SiUSBXp.dll" (ByVal dwDeviceNum As Integer, ByRef lpvDeviceString As Byte, ByVal dwFlags As Integer) As Integer
    Public Declare Function SI_Open Lib "SiUSBXp.dll" (ByVal dwDevice As Integer, ByRef cyHandle As IntPtr) As Integer
    Public Declare Function SI_Close Lib "SiUSBXp.dll" (ByVal cyHandle As IntPtr) As Integer
    Public Declare Function SI_SetTimeouts Lib "SiUSBXp.dll" (ByVal dwReadTimeout As Integer, ByVal dwWriteTimeout As Integer) As Integer
    Public Declare Function SI_SetBaudRate Lib "SiUSBXp.dll" (ByVal cyHandle As IntPtr, ByVal dwBaudRate As Integer) As Integer
    Public Declare Function SI_Write Lib "SiUSBXp.dll" (ByVal cyHandle As IntPtr, ByRef lpBuffer As Byte, ByVal dwBytesToWrite As Integer, ByRef lpdwBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Public Declare Function SI_Read Lib "SiUSBXp.dll" (ByVal cyHandle As IntPtr, ByRef lpBuffer As Byte, ByVal dwBytesToRead As Integer, ByRef lpdwBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Public Declare Function SI_FlushBuffers Lib "SiUSBXp.dll" (ByVal cyHandle As IntPtr, ByVal FlushTransmit As Byte, ByVal FlushReceive As Byte) As Integer
#End Region

    ''' <summary>
    ''' Sends a command such as "[0SN]" over the open interface and returns the reply from "[" to
    ''' "]", e.g. "[0SN!0017]". Bytes before the "[" are dropped. RecTimeout is how many seconds
    ''' to keep waiting for the "]" (0 = one read timeout of the interface, 200 ms). "1" means
    ''' no reply: no interface open, the write failed or the time ran out.
    ''' </summary>
    Public Function comreceive(ByVal sendetext As String, ByVal RecTimeout As Double) As String
        Dim antwort As New System.Text.StringBuilder()
        Dim uhr As Stopwatch = Stopwatch.StartNew()
        Dim zeichen As Integer
        Try
            ' Old bytes, e.g. a reply that came too late, are discarded first.
            If schnittstelleStr = "USB" Then
                Dim daten() As Byte = System.Text.Encoding.ASCII.GetBytes(sendetext)
                Dim geschrieben As Integer
                SI_FlushBuffers(hUSBDevice, 1, 1)
                status = SI_Write(hUSBDevice, daten(0), daten.Length, geschrieben, IntPtr.Zero)
                If status <> 0 Or geschrieben <> daten.Length Then Return "1"
            ElseIf schnittstelleStr = "COM" Then
                schnittstelle.DiscardInBuffer()
                schnittstelle.Write(sendetext)
            Else
                Return "1"
            End If

            Do
                zeichen = zeichen_lesen()
                If zeichen < 0 Then
                    If uhr.Elapsed.TotalSeconds >= RecTimeout Then Return "1"
                ElseIf zeichen = AscW("[") Then
                    antwort.Clear()
                    antwort.Append("["c)
                ElseIf antwort.Length > 0 Then
                    antwort.Append(ChrW(zeichen))
                    If zeichen = AscW("]") Then Return antwort.ToString()
                End If
            Loop
        Catch ex As Exception
            Return "1"
        End Try
    End Function

    ''' <summary>
    ''' One byte from the open interface, or -1 when none came within its read timeout.
    ''' </summary>
    Private Function zeichen_lesen() As Integer
        If schnittstelleStr = "USB" Then
            Dim zeichen As Byte
            Dim gelesen As Integer
            If SI_Read(hUSBDevice, zeichen, 1, gelesen, IntPtr.Zero) = 0 And gelesen = 1 Then
                Return zeichen
            End If
            Return -1
        End If
        Try
            Return schnittstelle.ReadByte()
        Catch ex As TimeoutException
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Hex text to its value, e.g. "0017" -> 23, "FFFFFF" -> 16777215. Text that is not hex
    ''' (also an empty one) throws.
    ''' </summary>
    Public Function HexToDec(ByVal hexwert As String) As Long
        Return Convert.ToInt64(hexwert, 16)
    End Function

    ''' <summary>
    ''' Selects the measuring query for the axis number: "21" gives "[021]", whose reply holds
    ''' the channel values from position 6 on.
    ''' </summary>
    Public Sub AchsUm(ByVal achse As String)
        Befehl_Messwert = "[0" & achse & "]"
    End Sub

    ''' <summary>
    ''' Removes the recorder curves (the Paths the code adds to millimetercanvas, which have no
    ''' name) from the main window. Both numbers the callers pass, 0 on a page change and 1
    ''' before a new recording or a redraw, remove all of them.
    ''' </summary>
    Public Sub loeschepathO(ByVal nummer As Integer)
        For Each fenster As MainWindow In System.Windows.Application.Current.Windows.OfType(Of MainWindow)()
            Dim kinder As System.Windows.Controls.UIElementCollection = fenster.millimetercanvas.Children
            For i As Integer = kinder.Count - 1 To 0 Step -1
                Dim pfad As System.Windows.Shapes.Path = TryCast(kinder(i), System.Windows.Shapes.Path)
                If pfad IsNot Nothing AndAlso pfad.Name = "" Then
                    kinder.RemoveAt(i)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Text of a zero-terminated ASCII byte buffer, e.g. the product string of SI_GetProductString.
    ''' </summary>
    Public Function ConvertToVBString(ByVal puffer() As Byte) As String
        Dim laenge As Integer = Array.IndexOf(puffer, CByte(0))
        If laenge < 0 Then laenge = puffer.Length
        Return System.Text.Encoding.ASCII.GetString(puffer, 0, laenge)
    End Function

End Module
End Namespace
