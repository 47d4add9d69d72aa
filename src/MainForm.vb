' Shows current readings as raw ADC samples, either received live from a serial device through the
' MSComm control or replayed from a .kmz file on a timer. Each frame is converted to amperes with
' a linear step and offset, optionally smoothed, and plotted with a scaled grid in the picture box
' P_I. Connect, Timer_Tick, MSComm1_OnComm and B_Load_Click fill AktRohWerte. Display_StandardMake
' then calls ROHtoAMP, Display_Generate and Display_AddCurve in that order; the last two share
' PixProYVal, Ynull and the bitmap in P_I.Image. MWStg and MWOff are shared by every conversion:
' the range selector and file loads replace them, and the zero button shifts the offset.
Imports System.IO
Imports System.Threading
Imports System.IO.Ports
Imports System.Text

Public Class MainForm
    'Messrate
    Const SampleRate As Double = 1.25 'ms
    'MessBereich 0: -16A..+16A
    Const MBTXT0 As String = "-16A bis +16A"
    ''' <summary>
    ''' Each range maps a raw value to amperes as raw * step + offset. With this range a raw 512
    ''' gives 512 * 0.025 - 12.8 = 0 A. The text constants fill C_Modus in this order, so its index
    ''' selects the matching pair.
    ''' </summary>
    Const MWSTG0 As Double = 0.025 'Ampere/ADC-Wert
    Const MWOFF0 As Double = -12.8 'Ampere-Offset
    'Messbereich 1: -20A..+20A
    Const MBTXT1 As String = "-20A bis +20A"
    Const MWSTG1 As Double = 0.03861003861003861 'Ampere/ADC-Wert
    Const MWOFF1 As Double = -19.8 'Ampere-Offset
    'Messbereich 2: -6A..+97A
    Const MBTXT2 As String = "-6A bis +97A"
    Const MWSTG2 As Double = 0.10101010101010101 'Ampere/ADC-Wert
    Const MWOFF2 As Double = -6.6 'Ampere-Offset
    'Messbereich 3: -8A..+143A
    Const MBTXT3 As String = "-8A bis +143A"
    Const MWSTG3 As Double = 0.14705882352941177 'Ampere/ADC-Wert
    Const MWOFF3 As Double = -7.8 'Ampere-Offset
    'CommEvent-Werte
    Const comEvReceive As Short = 2
    ''' <summary>
    ''' Compared with MSComm1.CommEvent in MSComm1_OnComm; any other event value is ignored there.
    ''' </summary>
    Const comEventOverrun As Short = 1006
    Const comEventRxOver As Short = 1008
    ''' <summary>
    ''' WithEvents lets MSComm1_OnComm handle the control's OnComm event.
    ''' </summary>
    Public WithEvents MSComm1 As MSCommLib.MSComm = New MSCommLib.MSCommClass
    ''' <summary>
    ''' Step and offset used by every conversion. The range selector sets them, file loads overwrite
    ''' them, and the zero button shifts the offset.
    ''' </summary>
    Dim MWStg As Double
    Dim MWOff As Double
    Dim AktAvgI As Double 'Aktueller Stromwert (gemittelt in Ampere)
    ''' <summary>
    ''' Last frame of raw samples, which is shown, redrawn and saved. It stays Nothing until the
    ''' first frame arrives or a file loads.
    ''' </summary>
    Dim AktRohWerte() As UInt16 'rohe Abtastwerte
    ''' <summary>
    ''' fstream holds the whole replay file. fspointer is the next sample the timer copies, and it
    ''' wraps to 0 at the end.
    ''' </summary>
    Dim fstream() As UInt16
    Dim fspointer As Integer
    ''' <summary>
    ''' Frame duration in seconds, taken from the timebase box; "350" gives 0.35.
    ''' </summary>
    Dim messzeit As Double
    ''' <summary>
    ''' True only while a serial port is open, so range changes are sent to the device only then.
    ''' </summary>
    Dim connected As Boolean
    Dim imageshow As Boolean
    'Konstanten Display
    Const RANDL As Byte = 1 '1 Pixel extra für Rand Links
    Const RANDR As Byte = 1 '1 Pixel extra für Rand Rechts
    Const RANDO As Byte = 6 '6 Pixel extra für Rand Oben
    Const RANDU As Byte = 6 '6 Pixel extra für Rand Unten
    ''' <summary>
    ''' Minimum pixel gap between grid lines. The tick step is chosen so that lines are at least
    ''' this far apart.
    ''' </summary>
    Const SKYABSTMIN As Byte = 30 'frei wählbar: Mindestpixel für Y-Achse
    Const SKXABSTMIN As Byte = 50 'frei wählbar: Mindestpixel für X-Achse
    ''' <summary>
    ''' Labels are added to the form beside P_I and rebuilt on each redraw. The last slot of each
    ''' array stays empty, and the disposal loops rely on that.
    ''' </summary>
    Dim YLbl() As Label 'Array mit Labels zur Skalierung
    Dim XLbl() As Label 'Array mit Labels zur Skalierung
    ''' <summary>
    ''' Set by Display_Generate and read by Display_AddCurve: a value v is drawn at row Ynull - v *
    ''' PixProYVal.
    ''' </summary>
    Dim PixProYVal As Double 'Pixel für einen Y-Einheit
    Dim Ynull As Integer 'Pixel 0 innerhalb des Displays

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'alle bereitstehenden COM-Ports zur Auswahl anbieten
        FillCOMPortList()
        C_COMPorts.Enabled = True
        'Start-Status
        B_Connect.Text = "Connect"
        B_Connect.Enabled = True
        connected = False
        'Modus
        C_Modus.Enabled = False
        C_Modus.Items.Add(MBTXT0)
        C_Modus.Items.Add(MBTXT1)
        C_Modus.Items.Add(MBTXT2)
        C_Modus.Items.Add(MBTXT3)
        ' Setting the index raises C_Modus_SelectedIndexChanged, which loads range 0's step and
        ' offset. connected is already False here, so nothing is sent.
        C_Modus.SelectedIndex = 0
        'Timebase
        C_Timebase.Enabled = False
        C_Timebase.Items.Add("100")
        C_Timebase.Items.Add("350")
        C_Timebase.Items.Add("700")
        C_Timebase.Items.Add("2000")
        C_Timebase.Items.Add("5000")
        C_Timebase.Items.Add("6000")
        C_Timebase.Items.Add("8000")
        C_Timebase.SelectedIndex = 0
        ' Same conversion as the timebase handler: "100" gives 0.1 s.
        messzeit = Convert.ToInt32(C_Timebase.Text) / 1000
        'Buttons freischalten
        B_Load.Enabled = True
        B_Save.Enabled = True
        Timer.Enabled = False
        'Ini
        ReDim YLbl(1)
        YLbl(0) = New Label
        ReDim XLbl(1)
        XLbl(0) = New Label
        AktAvgI = 0
        imageshow = False

    End Sub

    Private Sub B_Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Connect.Click
        ' The button text serves as the connection state. Connect and Disconnect pick file replay
        ' or serial by the same combo index, which is why the port box is locked while connected.
        If B_Connect.Text = "Connect" Then 'Ziel: connect, Status disconnected
            'Laden
            Connect()
            'Knöpfe
            B_Load.Enabled = False
            B_Save.Enabled = False
            B_Connect.Text = "Disconnect"
            'andere Parameter sperren
            C_COMPorts.Enabled = False
            C_Modus.Enabled = True
            C_Timebase.Enabled = True
        Else 'Ziel: disconnect, Status connected
            'Disconnects
            Disconnect()
            'Knöpfe
            B_Load.Enabled = True
            B_Save.Enabled = True
            B_Connect.Text = "Connect"
            'parameter freigeben
            C_COMPorts.Enabled = True
            C_Modus.Enabled = False
            C_Timebase.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Index 0 of C_COMPorts replays a file through the timer; any other index opens that serial
    ''' port and waits for OnComm frames.
    ''' </summary>
    Private Sub Connect()
        Dim message As String
        Dim filename As String
        Dim strw As StreamReader
        Dim fsp As Integer
        'Whether we want to load from file (COM0) or from serial (others)
        If C_COMPorts.SelectedIndex = 0 Then
            'File (COM0)
            filename = ""
            'Dialog aufmachen
            With OpenFileDialog
                'Ladedialog initialisieren
                .Filter = "Messzangen-Files (*.kmz)|*.kmz"
                .FilterIndex = 1
                .Title = "Messzangen-File laden"
                .FileName = ""
                'Dialog aufmachen, Ergebnis prüfen
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    filename = .FileName
                End If
                'Dialog wieder zumachen (implizit)
            End With
            'Weiter bei Ladevorgang
            If Len(filename) > 0 Then
                'Open Reader
                Try
                    strw = New StreamReader(filename)
                Catch
                    MsgBox("Ladefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                    Exit Sub
                End Try
                'Load Content
                Try
                    ' File layout: a header line, the step, the offset, then one raw sample per
                    ' line, the same layout B_Save_Click writes. The file's calibration replaces
                    ' the range selector's.
                    strw.BaseStream.Seek(0, SeekOrigin.Begin)
                    strw.ReadLine() 'Kopfinformation überlesen
                    'Calibration einlesen
                    MWStg = CDbl(strw.ReadLine)
                    MWOff = CDbl(strw.ReadLine)
                    'Array einlesen
                    fsp = 0
                    ' fstream grows by one element per line. A non-numeric line makes CInt throw,
                    ' which ends in the Lesefehler box.
                    Do Until strw.EndOfStream
                        ReDim Preserve fstream(fsp)
                        message = strw.ReadLine
                        fstream(fsp) = CInt(message)
                        fsp += 1
                    Loop
                    strw.Close()
                    'bereit machen
                    fspointer = 0
                    ' From here the timer feeds frames from fstream, starting at its first sample.
                    Timer.Enabled = True
                    'HouseKeeping
                Catch
                    MsgBox("Lesefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                    strw.Close()
                    Exit Sub
                End Try
            End If
        Else 'wir verbinden uns per Serial (COM1 .. COMx)

            'Open Port
            Dim buflen As Integer = Math.Round(messzeit / SampleRate * 1000) * 2 + 1
            ' Two bytes per sample plus one spare byte, so a frame can still be aligned when the
            ' first byte read is a low byte: 0.1 s gives 80 * 2 + 1 = 161. RThreshold raises
            ' OnComm once that many characters are waiting, and InputLen makes Input return
            ' exactly that many.
            With MSComm1
                ' Reading from character 4 drops the "COM" prefix, so "COM3" gives port 3.
                .CommPort = Val(Mid(C_COMPorts.SelectedItem, 4)) 'come from COMPorts Box
                ' MSComm settings string: 19200 baud, no parity, 8 data bits, 1 stop bit.
                .Settings = "19200,N,8,1" 'settings for standard make via RS232
                .RThreshold = buflen
                .InputLen = buflen
                .PortOpen = True
            End With
            connected = True
        End If
        imageshow = False
    End Sub

    ''' <summary>
    ''' Stops whichever source Connect started. Because the port box is locked while connected, the
    ''' same combo index selects the same branch.
    ''' </summary>
    Private Sub Disconnect()
        If C_COMPorts.SelectedIndex = 0 Then
            Timer.Enabled = False
        Else
            MSComm1.PortOpen = False
            connected = False
        End If
        ' While imageshow is True, the smoothing and scale handlers redraw the stored frame, once
        ' there is one. Connect clears it, so they stay idle during live data.
        imageshow = AktRohWerte IsNot Nothing
    End Sub

    Private Sub C_Modus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles C_Modus.SelectedIndexChanged
        ' The index follows the order in which MBTXT0..3 were added; any index above 2 uses range
        ' 3.
        Dim idx As Byte = CByte(C_Modus.SelectedIndex)
        'ModusChange an PIC melden
        If connected Then SetPICChannel(idx)
        'ModusChange selbst eintragen
        If idx = 0 Then
            MWStg = MWSTG0
            MWOff = MWOFF0
        ElseIf idx = 1 Then
            MWStg = MWSTG1
            MWOff = MWOFF1
        ElseIf idx = 2 Then
            MWStg = MWSTG2
            MWOff = MWOFF2
        Else
            MWStg = MWSTG3
            MWOff = MWOFF3
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the frame duration and the serial frame size in bytes: "350" gives 0.35 s and
    ''' round(280) * 2 + 1 = 561. The size is written to MSComm1 at once, so the next OnComm fires
    ''' at the new length.
    ''' </summary>
    Private Sub C_Timebase_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles C_Timebase.SelectedIndexChanged
        Dim msc As Integer = Convert.ToInt32(C_Timebase.Text)
        Dim buflen As Integer
        messzeit = msc / 1000
        buflen = Math.Round(msc / SampleRate) * 2 + 1
        MSComm1.RThreshold = buflen
        MSComm1.InputLen = buflen
    End Sub

    ''' <summary>
    ''' Reads a .kmz file in the same layout as Connect's file branch, but straight into
    ''' AktRohWerte. It draws the data once and sets imageshow, so later scale or smoothing changes
    ''' redraw it.
    ''' </summary>
    Private Sub B_Load_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Load.Click
        Dim strw As StreamReader
        Dim filename As String = ""
        Dim i As Integer
        Dim msg As String
        'Dialog aufmachen
        With OpenFileDialog
            'Ladedialog initialisieren
            .Filter = "Messzangen Files (*.kmz)|*.kmz"
            .FilterIndex = 1
            .Title = "Messzangen File laden"
            .FileName = ""
            'Dialog aufmachen, Ergebnis prüfen
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                filename = .FileName
            End If
            'Dialog wieder zumachen (implizit)
        End With
        'Weiter bei Ladevorgang
        If Len(filename) > 0 Then
            'Open Reader
            Try
                strw = New StreamReader(filename)
            Catch
                MsgBox("Ladefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                Exit Sub
            End Try
            'Load Content
            Try
                strw.BaseStream.Seek(0, SeekOrigin.Begin)
                strw.ReadLine() 'Kopfinformation überlesen
                'Calibration einlesen
                MWStg = CDbl(strw.ReadLine)
                MWOff = CDbl(strw.ReadLine)
                'Array einlesen
                i = 0
                Do Until strw.EndOfStream
                    ReDim Preserve AktRohWerte(i)
                    msg = strw.ReadLine
                    AktRohWerte(i) = CInt(msg)
                    i += 1
                Loop
                strw.Close()
                'Display erzeugen und Daten anzeigen
                Display_StandardMake(AktRohWerte, AktRohWerte.Length * SampleRate / 1000)
                imageshow = True
                'HouseKeeping
            Catch
                MsgBox("Lesefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                strw.Close()
                Exit Sub
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes the header line, the current step and offset, then one raw sample per line, the
    ''' layout both loaders read back. ToString and CDbl both use the current culture for the
    ''' decimal separator.
    ''' </summary>
    Private Sub B_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Save.Click
        Dim filename As String = ""
        Dim i As Integer
        'ohne Daten nichts zu speichern
        If AktRohWerte Is Nothing Then Exit Sub
        'Dialog aufmachen, Save initialisieren
        With SaveFileDialog
            .Filter = "Messzangen-Files (*.kmz)|*.kmz"
            .FilterIndex = 1
            .Title = "Daten in Messzangen-File speichern"
            .FileName = ""
        End With
        'Dialog aufmachen, Ergebnis prüfen, weiter mit Save-Vorgang
        If SaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            filename = SaveFileDialog.FileName
            ' FileMode.Create replaces any existing file of that name.
            Dim fsw As FileStream = New FileStream(filename, FileMode.Create)
            Dim strw As StreamWriter = New StreamWriter(fsw)
            strw.BaseStream.Seek(0, SeekOrigin.Begin)
            strw.WriteLine("1.0" & ":KMZ - Messzangen-File")
            'Kalibrierung schreiben
            strw.WriteLine(MWStg.ToString)
            strw.WriteLine(MWOff.ToString)
            'Daten schreiben
            For i = 0 To AktRohWerte.Length - 1
                strw.WriteLine(AktRohWerte(i).ToString)
            Next
            strw.Close()
            fsw.Close()
        End If


    End Sub

    ''' <summary>
    ''' Index 0 is always "File", which Connect and Disconnect treat as replay. The first detected
    ''' serial port is preselected when there is one.
    ''' </summary>
    Private Sub FillCOMPortList()
        Dim scomp As String
        Dim strScomm As String()
        strScomm = SerialPort.GetPortNames

        C_COMPorts.Items.Add("File")
        For Each scomp In strScomm
            C_COMPorts.Items.Add(scomp)
        Next

        If C_COMPorts.Items.Count > 1 Then
            C_COMPorts.SelectedIndex = 1
        Else
            C_COMPorts.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Sends one command byte for the range: 0 sends 0, 1 sends 32, 2 sends 16, and 3 sends 48
    ''' (both bits).
    ''' </summary>
    Public Sub SetPICChannel(ByVal ch As Byte)
        Dim value As Byte = 0
        Dim MM_Input As String
        'PICCommand
        If ch = 1 Or ch = 3 Then value += 32
        If ch = 2 Or ch = 3 Then value += 16
        MM_Input = Chr(value)
        MSComm1.Output = MM_Input
        'Empfangsbuffer lehren und später wieder zusammenbauen
        Dim oldbufferlen As Integer = MSComm1.InputLen
        Thread.Sleep(5)
        MSComm1.InputLen = 0
        Dim msg As String = MSComm1.Input
        MSComm1.InputLen = oldbufferlen
    End Sub


    ''' <summary>
    ''' On a buffer error the port is closed before the message box. On receive, a frame of
    ''' RThreshold characters is turned into bytes, decoded into 16-bit samples and drawn.
    ''' </summary>
    Private Sub MSComm1_OnComm() Handles MSComm1.OnComm
        Dim MM_Input As String
        Dim bstream() As Byte
        Dim enc As Encoding = Encoding.Default
        Dim rohint1 As Byte
        Dim rohint2 As Byte
        Dim rohstart As Integer
        Select Case MSComm1.CommEvent
            ' Error from serial device
            Case comEventOverrun
                Disconnect()
                MsgBox("comEventOverrun aufgetreten")
            Case comEventRxOver
                Disconnect()
                MsgBox("comEventRxOver aufgetreten")
            Case comEvReceive
                'Data received; RThreshold # of chars in buffer.
                MM_Input = MSComm1.Input
                ' Encoding.Default, the system ANSI code page, maps the received characters back
                ' to bytes.
                bstream = enc.GetBytes(MM_Input)
                ' 161 bytes give (161 - 1) / 2 - 1 = 79 as the upper bound, which is 80 samples
                ' and leaves the spare byte for alignment.
                ReDim AktRohWerte((bstream.Length - 1) / 2 - 1)
                ' A high byte has bit 7 set and a low byte has it clear. If the frame starts on a
                ' low byte, decoding starts one byte later.
                If bstream(0) >= 128 Then rohstart = 0 Else rohstart = 1
                For i As Integer = 0 To AktRohWerte.Length - 1
                    rohint1 = bstream(2 * i + rohstart)
                    rohint2 = bstream(2 * i + rohstart + 1)
                    ' A high byte without bit 7, or a low byte with it, marks a bad pair, which is
                    ' stored as 65535.
                    If rohint1 < 128 Or rohint2 >= 128 Then 'Bereichsfehler erkannt
                        rohint1 = 255
                        rohint2 = 255
                    Else
                        ' After bit 7 is removed, the high byte's lowest bit becomes the low
                        ' byte's bit 7. For example, 133 and 16 give 5, which is odd, so the pair
                        ' becomes 2 and 144, and 2 * 256 + 144 = 656.
                        rohint1 -= 128
                        If rohint1 Mod 2 = 0 Then
                            rohint1 /= 2
                        Else
                            rohint2 += 128
                            rohint1 = (rohint1 - 1) / 2
                        End If
                    End If
                    AktRohWerte(i) = rohint1 * 256 + rohint2
                Next
                ' Serial frames use the timebase duration as the X span.
                Display_StandardMake(AktRohWerte, messzeit)
        End Select
    End Sub

    ''' <summary>
    ''' Copies one frame of messzeit / SampleRate * 1000 samples from fstream, continuing at
    ''' fspointer and wrapping at the end so a short file loops. 0.35 s takes 280 samples.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        Dim buflen As Integer = Math.Round(messzeit / SampleRate * 1000)
        Dim inx As Integer
        ReDim AktRohWerte(buflen - 1)

        For inx = 0 To AktRohWerte.Length - 1
            AktRohWerte(inx) = fstream(fspointer)
            fspointer += 1
            If fspointer = fstream.Length Then fspointer = 0
        Next
        Display_StandardMake(AktRohWerte, messzeit)

    End Sub

    ''' <summary>
    ''' Converts raw samples to amperes, averaging 2n + 1 neighbours where n is S_Glaettung.Value.
    ''' It stores the frame mean in AktAvgI for the display and the zero button.
    ''' </summary>
    Private Function ROHtoAMP(ByRef ADC As UInt16()) As Double()
        Dim valSum As Integer
        Dim valBuf As Integer
        Dim slopeBuf As Integer
        Dim inx As Integer
        Dim i As Integer
        Dim AMP() As Double
        Dim sumI As Double
        ReDim AMP(ADC.Length - 1)
        sumI = 0
        For inx = 0 To ADC.Length - 1
            If S_Glaettung.Value = 0 Then
                AMP(inx) = ADC(inx) * MWStg + MWOff
            Else
                valSum = 0
                ' Near the start, the missing samples before index 0 are extrapolated backward
                ' with the slope of the first two. With n = 2, inx = 0 and samples 10, 12, 14, the
                ' virtual values are 8 and 6, the sum is 50 and the mean is 10. This branch reads
                ' ADC(1), so it needs at least two samples.
                If inx < S_Glaettung.Value Then 'Nulloptimierung unten
                    slopeBuf = CInt(ADC(1)) - ADC(0)
                    valBuf = ADC(0)
                    For i = inx - S_Glaettung.Value To -1
                        valBuf -= slopeBuf
                        valSum += valBuf
                    Next
                    For i = 0 To (inx + S_Glaettung.Value)
                        valSum += ADC(i)
                    Next
                ElseIf inx < ADC.Length - S_Glaettung.Value Then 'Normalbereich
                    For i = (inx - S_Glaettung.Value) To (inx + S_Glaettung.Value)
                        valSum += ADC(i)
                    Next
                Else 'Nulloptimierung oben
                    ' Near the end, samples past the last index are extrapolated forward with the
                    ' slope of the last two, mirroring the start.
                    For i = (inx - S_Glaettung.Value) To (ADC.Length - 1)
                        valSum += ADC(i)
                    Next
                    slopeBuf = CInt(ADC(ADC.Length - 1)) - ADC(ADC.Length - 2)
                    valBuf = ADC(ADC.Length - 1)
                    For i = ADC.Length To (inx + S_Glaettung.Value)
                        valBuf += slopeBuf
                        valSum += valBuf
                    Next

                End If
                ' Dividing by the full window width holds in every branch because extrapolated
                ' values pad the window to 2n + 1 terms.
                AMP(inx) = valSum / (2 * S_Glaettung.Value + 1) * MWStg + MWOff
            End If
            sumI += AMP(inx)
        Next

        ' The mean is taken over the converted, smoothed values.
        AktAvgI = sumI / AMP.Length
        L_I.Text = AktAvgI.ToString("F2")
        Return AMP
    End Function

    ''' <summary>
    ''' Converts the frame and picks the Y range, then builds the grid before drawing the curve.
    ''' Display_AddCurve draws onto the bitmap and scale that Display_Generate has just set, so this
    ''' order must stay.
    ''' </summary>
    Private Sub Display_StandardMake(ByRef Rohwerte() As UInt16, ByVal Xmax As Double)
        Dim Ymax As Double
        Dim Ymin As Double
        Dim Yval As Double()
        Dim inx As Integer

        Yval = ROHtoAMP(AktRohWerte)
        ' Auto scaling takes the frame's own minimum and maximum. Otherwise the full raw range
        ' 0..1023 is converted, so range 0 gives -12.8 to 12.775 A.
        If R_ScAuto.Checked Then
            For inx = 0 To Yval.Length - 1
                If (Yval(inx) > Ymax) Or (inx = 0) Then Ymax = Yval(inx)
                If (Yval(inx) < Ymin) Or (inx = 0) Then Ymin = Yval(inx)
            Next
        Else
            Ymin = MWOff
            Ymax = 1023 * MWStg + MWOff
        End If
        Display_Generate(0, Xmax, Ymin, Ymax, True)
        Display_AddCurve(Yval)
    End Sub

    ''' <summary>
    ''' Builds a fresh bitmap with grid lines and labels, and sets PixProYVal and Ynull for the
    ''' curve. With full False, only short ticks in the margins plus axis lines are drawn.
    ''' </summary>
    Private Sub Display_Generate(ByVal Xmin As Double, ByVal Xmax As Double, ByVal Ymin As Double, ByVal Ymax As Double, ByVal full As Boolean)
        Dim img As Bitmap
        img = New Bitmap(P_I.Width, P_I.Height)
        Dim maincolor As Color = Color.Green
        Dim modcolor As Pen = New Pen(Color.DarkGray, 1)
        Dim i As Integer
        Dim val As Double
        Dim dal As Double
        Dim maxStep As Double
        Dim pos As Integer
        Dim optSKY As Double 'Y val
        Dim optSKX As Double 'X val
        Dim PixProXVal As Double
        Dim Xnull As Integer
        'clear out old axes
        For i = 0 To UBound(YLbl, 1) - 1
            YLbl(i).Dispose()
        Next
        For i = 0 To UBound(XLbl, 1) - 1
            XLbl(i).Dispose()
        Next
        '
        If Ymax = Ymin Then dal = 1 Else dal = Ymax - Ymin
        PixProYVal = (P_I.Height - RANDO - RANDU) / dal
        ' Ynull is the row of value 0, which places Ymax at RANDO and Ymin at height - RANDU.
        Ynull = PixProYVal * Ymax + RANDO
        '
        val = SKYABSTMIN / PixProYVal
        maxStep = val * 2
        ' The step is the smallest power of ten covering the minimum gap, halved or then divided
        ' by 2.5 if it exceeds twice the gap. Height 212 with a 20 A span gives 10 px/A and a 3 A
        ' minimum; 10 is too large and 5 is kept, so lines fall every 5 A, 50 px apart.
        optSKY = 10 ^ Math.Ceiling(Math.Log10(val))
        If optSKY > maxStep Then optSKY = optSKY / 2
        If optSKY > maxStep Then optSKY = optSKY / 2.5
        '
        If Xmax = Xmin Then dal = 1 Else dal = Xmax - Xmin
        PixProXVal = (P_I.Width - RANDR - RANDL) / dal
        Xnull = PixProXVal * Xmin + RANDL
        '
        val = SKXABSTMIN / PixProXVal
        maxStep = val * 2
        optSKX = 10 ^ Math.Ceiling(Math.Log10(val))
        If optSKX > maxStep Then optSKX = optSKX / 2
        If optSKX > maxStep Then optSKX = optSKX / 2.5
'
            Dim g As Graphics = Graphics.FromImage(img)
            Try
                g.Clear(maincolor)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                'X-Achse
                val = Math.Floor(Ymax / optSKY) * optSKY
                pos = Ynull - val * PixProYVal
                i = 0
                If Not full Then g.DrawLine(modcolor, RANDL, 0, RANDL, P_I.Height)
                Do While pos <= P_I.Height - RANDU
                    If Not full Then
                        g.DrawLine(modcolor, 0, pos, RANDL, pos)
                    Else
                        g.DrawLine(modcolor, 0, pos, P_I.Width, pos)
                    End If
                    'label
                    ReDim Preserve YLbl(i + 1)
                    YLbl(i) = New Label

                    YLbl(i).Text = ScaleLabel(val, optSKY)
                    YLbl(i).Width = 86
                    YLbl(i).Height = 20
                    ' Labels sit left of P_I, 86 px wide, right-aligned and centred vertically on
                    ' their line.
                    YLbl(i).Left = P_I.Left - YLbl(i).Width
                    YLbl(i).Top = P_I.Top + pos - YLbl(i).Height / 2
                    YLbl(i).TextAlign = ContentAlignment.MiddleRight
                    YLbl(i).Visible = True
                    Me.Controls.Add(YLbl(i))
                    'weiter
                    i = i + 1
                    val -= optSKY
                    pos = Ynull - val * PixProYVal
                Loop
                'Y-Achse
                val = Math.Floor(Xmin / optSKY) * optSKY
                pos = CInt(val * PixProXVal) + RANDL
                i = 0
                If Not full Then g.DrawLine(modcolor, 0, P_I.Height - RANDU, P_I.Width, P_I.Height - RANDU)
                Do While pos <= P_I.Width - RANDR
                    If Not full Then
                        g.DrawLine(modcolor, pos, P_I.Height, pos, P_I.Height - RANDU)
                    Else
                        g.DrawLine(modcolor, pos, P_I.Height, pos, 0)
                    End If
                    'label
                    ReDim Preserve XLbl(i + 1)
                    XLbl(i) = New Label
                    XLbl(i).Text = ScaleLabel(val, optSKX)
                    ' Each X label is one grid step wide, so its text fills the space up to the
                    ' next line.
                    XLbl(i).Width = optSKX * PixProXVal
                    XLbl(i).Height = 20
                    XLbl(i).Left = P_I.Left + pos - 2
                    XLbl(i).Top = P_I.Bottom
                    XLbl(i).TextAlign = ContentAlignment.MiddleLeft
                    XLbl(i).Visible = True
                    Me.Controls.Add(XLbl(i))
                    'weiter
                    i = i + 1
                    val += optSKX
                    pos = CInt(val * PixProXVal) + RANDL
                Loop

            Finally
                If g IsNot Nothing Then g.Dispose()
                modcolor.Dispose()

            End Try
            ' The new bitmap is shown before the old one is disposed, so the picture box never
            ' holds a disposed image.
            Dim oldimg As Image = P_I.Image
            P_I.Image = img
            If oldimg IsNot Nothing Then oldimg.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the frame as a polyline on the bitmap Display_Generate left in P_I.Image, spreading
    ''' samples evenly across the plot width; it needs at least one value. Point i sits at i / count
    ''' of the width, so with 80 samples and width 402 the last point lands at 396.
    ''' </summary>
    Private Sub Display_AddCurve(ByRef YVal As Double())
        Dim img As Bitmap
        Dim XPos As Integer
        Dim YPos As Integer
        Dim XOld As Integer
        Dim YOld As Integer
        Dim modcolor As Pen = New Pen(Color.GreenYellow, 1)
        Dim i As Integer
        'grundbild füllen
        img = CType(P_I.Image, Bitmap)
        Dim g As Graphics = Graphics.FromImage(img)
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            '
            XOld = RANDL
            ' Rows use the same mapping as the grid, so the curve lines up with the labels.
            YOld = Ynull - YVal(0) * PixProYVal
            For i = 1 To YVal.Length - 1
                XPos = CInt(Math.Round(i / YVal.Length * (P_I.Width - RANDL - RANDR), 0)) + RANDL
                YPos = Ynull - YVal(i) * PixProYVal
                g.DrawLine(modcolor, XOld, YOld, XPos, YPos)
                XOld = XPos
                YOld = YPos
            Next
        Finally
            If g IsNot Nothing Then g.Dispose()
            modcolor.Dispose()
        End Try
        P_I.Image = img
    End Sub

    ''' <summary>
    ''' Picks a prefix from the magnitude of val, and the number of decimals from the tick step res
    ''' as ceil(log10(unit / res)), never below zero. 2500 with res 500 gives "2.5K", 0.25 with 0.05
    ''' gives "0.25", and 15 with 5 gives "15". Values from 0.1 up to 1000 get no prefix, and 0
    ''' gives "0".
    ''' </summary>
    Private Function ScaleLabel(ByVal val As Double, ByVal res As Double) As String
        '"Dynamischer" Faktor bei der Umrechnung in einen Bereich <1000 gegen Ende
        Dim uinx As Integer
        Dim labl As String
        Dim cval As Double
        Dim uval As Double
        uinx = 0
        uval = Math.Abs(val)
        If uval >= 1000000000 Then   'g
            cval = val / 1000000000
            labl = "G"
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1000000000 / res))
        ElseIf uval >= 1000000 Then 'M
            cval = val / 1000000
            labl = "M"
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1000000 / res))
        ElseIf uval >= 1000 Then 'K
            cval = val / 1000
            labl = "K"
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1000 / res))
        ElseIf uval >= 0.1 Then
            cval = val
            labl = ""
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1 / res))
        ElseIf uval >= 0.0001 Then 'm
            cval = val * 1000
            labl = "m"
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1 / 1000 / res))
        ElseIf uval >= 0.0000001 Then 'u
            cval = val * 1000000
            labl = "u"
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1 / 1000000 / res))
        ElseIf uval >= 0.0000000001 Then 'n
            cval = val * 1000000000
            labl = "n"
            If res > 0 Then uinx = Math.Ceiling(Math.Log10(1 / 1000000000 / res))
        Else
            cval = val
            labl = ""
            uinx = 0
        End If

        If uinx < 0 Then uinx = 0
        Return cval.ToString("F" & uinx.ToString) & labl
    End Function

    Private Sub B_Null_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Null.Click
        ' Shifts the offset by the last frame's mean, so the next converted frame averages near
        ' zero: a mean of 0.4 A with offset -12.8 gives -13.2. Choosing a range or loading a file
        ' later replaces this offset.
        MWOff -= AktAvgI
    End Sub

    ''' <summary>
    ''' Redraws the stored frame only once Disconnect or B_Load has set imageshow, using a span
    ''' derived from its sample count.
    ''' </summary>
    Private Sub R_ScAuto_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles R_ScAuto.CheckedChanged
        If imageshow Then
            Display_StandardMake(AktRohWerte, AktRohWerte.Length * SampleRate / 1000)
        End If
    End Sub

    ''' <summary>
    ''' The same redraw applies the new smoothing width at once. During live or replayed data, the
    ''' next frame picks it up instead.
    ''' </summary>
    Private Sub S_Glaettung_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles S_Glaettung.ValueChanged
        If imageshow Then
            Display_StandardMake(AktRohWerte, AktRohWerte.Length * SampleRate / 1000)
        End If
    End Sub

End Class
