Imports System.IO
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Project1
Imports Xunit

' Run with LANG=de_DE.ISO-8859-1: the culture is de-DE and Encoding.Default keeps all 256 bytes.
Public Class MainFormTests
    <Fact>
    Public Sub StartOffersPortsRangesAndTimeBases()
        Dim form As MainForm = Start()
        Assert.Equal("CYVAVO Strommesszange", form.Text)
        Assert.Equal("File", Ctl(Of ComboBox)(form, "C_COMPorts").Items(0))
        Assert.Equal(4, Ctl(Of ComboBox)(form, "C_Modus").Items.Count)
        Assert.Equal(7, Ctl(Of ComboBox)(form, "C_Timebase").Items.Count)
        Assert.Equal(0.025, Field(form, "MWStg"))
        Assert.Equal(-12.8, Field(form, "MWOff"))
        form.Close()
    End Sub

    ' The meter's end of a pseudo-terminal pair whose other end is COM0, the line that every
    ' serial entry of the port list opens under Linux.
    Private Sub Live(ByVal job As Action(Of MainForm, FileStream))
        ' Stale links from an earlier run are removed first, so the wait below passes only once
        ' this socat has made new ones.
        File.Delete("COM0")
        File.Delete("METER")
        Dim socat As Process = Process.Start("socat", "pty,rawer,link=COM0 pty,rawer,link=METER")
        Try
            Assert.True(RunUntil(Function() File.Exists("COM0") AndAlso File.Exists("METER")))
            ' A one-byte buffer makes each write reach the pseudo-terminal at once.
            Using meter As New FileStream("METER", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                Dim form As MainForm = Start()
                ' Index 0 is the file replay, so index 1 is the first serial entry.
                Ctl(Of ComboBox)(form, "C_COMPorts").SelectedIndex = 1
                Click(form, "B_Connect")
                job(form, meter)
                ' The second click disconnects, and that must close the port again.
                Click(form, "B_Connect")
                Assert.False(form.MSComm1.PortOpen)
                form.Close()
            End Using
        Finally
            ' Killed in Finally so that the pseudo-terminal pair does not outlive a failed
            ' assertion.
            socat.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' This is the meter's encoding: a first byte with bit 7 set that carries the upper three bits,
    ''' then the lower seven bits. For example, 421 gives 131, 37.
    ''' </summary>
    Private Shared Function Pair(ByVal value As Integer) As Byte()
        Return {CByte(128 + (value >> 7)), CByte(value And 127)}
    End Function

    ' Sends one frame of 161 bytes (the time base 100 ms) and waits until it is shown.
    Private Shared Function Frame(ByVal form As MainForm, ByVal meter As FileStream, ByVal bytes As IEnumerable(Of Byte)) As UShort()
        ' A new frame is detected by a new array object rather than by its contents, so a frame
        ' equal to the previous one still counts.
        Dim before As Object = Field(form, "AktRohWerte")
        ' Exactly 161 bytes are written, so the sequence must hold at least that many.
        meter.Write(bytes.ToArray(), 0, 161)
        meter.Flush()
        Assert.True(RunUntil(Function() Field(form, "AktRohWerte") IsNot before))
        Return CType(Field(form, "AktRohWerte"), UShort())
    End Function

    <Fact>
    Public Sub LiveFramesAreShownAndTheRangeIsSentToTheMeter()
        Live(Sub(form, meter)
                 ' 80 samples at 1.25 ms fill the 100 ms frame as 160 bytes. The trailing 131, the
                 ' first byte of a following pair, brings the total to 161.
                 Dim values As Integer() = Enumerable.Range(400, 80).ToArray()
                 Dim shown As UShort() = Frame(form, meter, values.SelectMany(AddressOf Pair).Concat({CByte(131)}))
                 Assert.Equal(values, shown.Select(Function(v) CInt(v)))
                 Assert.Equal("-1,81", Ctl(Of Label)(form, "L_I").Text) ' 439.5 * 0.025 - 12.8
                 Ctl(Of ComboBox)(form, "C_Modus").SelectedIndex = 1
                 ' ReadByte blocks, so it runs on a task whose wait is limited to five seconds.
                 Dim command As Task(Of Integer) = Task.Run(Function() meter.ReadByte())
                 Assert.True(command.Wait(5000))
                 Assert.Equal(32, command.Result)
             End Sub)
    End Sub

    <Fact>
    Public Sub FramesAreDecodedFromTheirFirstPairAndBrokenPairsMarked()
        ' The lone 37 before the first marker byte is skipped. The pair 37, 37 yields 65535, and
        ' 78 pairs of 1023 complete the 80 values.
        Live(Sub(form, meter)
                 ' Opens with a second byte; the second pair lacks its marker bit.
                 Dim shown As UShort() = Frame(form, meter, {CByte(37)}.Concat(Pair(421)).Concat({CByte(37), CByte(37)}).Concat(Enumerable.Repeat(Pair(1023), 78).SelectMany(Function(p) p)))
                 Assert.Equal({421, 65535, 1023, 1023}, shown.Take(4).Select(Function(v) CInt(v)))
                 Assert.Equal(80, shown.Length)
             End Sub)
    End Sub

    ''' <summary>
    ''' With step 0.25, offset -1 and samples 2, 4, 6, 8, the mean of 5 gives 5 * 0.25 - 1 = 0.25 A,
    ''' shown with the German decimal comma.
    ''' </summary>
    <Fact>
    Public Sub LoadShowsTheFileAndItsAverage()
        Dim form As MainForm = Start()
        ClickWithFile(form, "B_Load", Kmz(0.25, -1, 2, 4, 6, 8))
        Assert.Equal("0,25", Ctl(Of Label)(form, "L_I").Text)
        Assert.NotNull(Ctl(Of PictureBox)(form, "P_I").Image)
        form.Close()
    End Sub

    <Fact>
    Public Sub SaveWritesWhatLoadReads()
        Dim form As MainForm = Start()
        Dim source As String = Kmz(0.25, -1, 2, 4, 6, 8)
        Dim saved As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".kmz")
        ' Right after the start there is nothing to save.
        ClickWithFile(form, "B_Save", saved)
        Assert.False(File.Exists(saved))
        ClickWithFile(form, "B_Load", source)
        ClickWithFile(form, "B_Save", saved)
        ' Save must reproduce the loaded text exactly, header and culture-formatted numbers
        ' included.
        Assert.Equal(File.ReadAllText(source), File.ReadAllText(saved))
        form.Close()
    End Sub

    <Fact>
    Public Sub ReplayShowsOneTimeBaseATickAndWraps()
        Dim form As MainForm = Start()
        Dim shown As Func(Of UShort()) = Function() CType(Field(form, "AktRohWerte"), UShort())
        Ctl(Of ComboBox)(form, "C_COMPorts").SelectedIndex = 0
        ' With step 1, offset 0 and raw samples 0 to 99, each tick shows 80 of them. The second
        ' frame therefore takes 80 to 99 and continues from 0 to 59.
        ClickWithFile(form, "B_Connect", Kmz(New Object() {1, 0}.Concat(Enumerable.Range(0, 100).Cast(Of Object)()).ToArray()))
        Assert.True(RunUntil(Function() shown() IsNot Nothing))
        Assert.Equal(Enumerable.Range(0, 80), shown().Select(Function(v) CInt(v)))
        Dim first As UShort() = shown()
        Assert.True(RunUntil(Function() shown() IsNot first))
        Assert.Equal(Enumerable.Range(80, 20).Concat(Enumerable.Range(0, 60)), shown().Select(Function(v) CInt(v)))
        Click(form, "B_Connect")
        ' Stopping the replay must also stop its timer.
        Assert.False(CType(Field(form, "_Timer"), Timer).Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub ZeroSetMakesTheLastAverageReadZero()
        Dim form As MainForm = Start()
        ClickWithFile(form, "B_Load", Kmz(0.25, -1, 2, 4, 6, 8))
        Click(form, "B_Null")
        Ctl(Of RadioButton)(form, "R_ScAuto").Checked = True
        Assert.Equal("0,00", Ctl(Of Label)(form, "L_I").Text)
        ' Zero set moves the offset to -(5 * 0.25) = -1.25, the last mean times the step, so that
        ' mean now reads 0 A.
        Assert.Equal(-1.25, Field(form, "MWOff"))
        form.Close()
    End Sub

    <Fact>
    Public Sub SmoothingAndScaleRedrawTheFrame()
        Dim form As MainForm = Start()
        ' This is the plot's height minus 12 pixels; the zero line below sits 6 pixels further
        ' down than the plain proportion.
        Dim height As Integer = Ctl(Of PictureBox)(form, "P_I").Height - 12
        ' A replay stopped before its first frame leaves nothing to redraw.
        Ctl(Of ComboBox)(form, "C_COMPorts").SelectedIndex = 0
        ClickWithFile(form, "B_Connect", Kmz(1, 0, 5))
        Click(form, "B_Connect")
        ' Changing the smoothing with no frame shown must not fail.
        Ctl(Of TrackBar)(form, "S_Glaettung").Value = 1
        Ctl(Of TrackBar)(form, "S_Glaettung").Value = 0
        ClickWithFile(form, "B_Load", Kmz(1, -2, 10, 12, 14, 20, 30))
        ' The mean of 10, 12, 14, 20 and 30 is 17.2; with offset -2 that reads 15.2 A.
        Assert.Equal("15,20", Ctl(Of Label)(form, "L_I").Text)
        ' The fixed scale spans ADC 0..1023: -2 A .. 1021 A.
        Assert.Equal(height / 1023, CDbl(Field(form, "PixProYVal")), 9)
        ' Zero amperes lies at ADC 2, which is 1021 steps below the top of the scale.
        Assert.Equal(CInt(6 + height * 1021 / 1023), Field(form, "Ynull"))
        ' k = 2, ends extrapolated: ADC 10, 12.8, 17.2, 23.2, 30.8.
        Ctl(Of TrackBar)(form, "S_Glaettung").Value = 2
        ' The smoothed mean is 94 / 5 = 18.8, and subtracting the offset's 2 gives 16.8 A.
        Assert.Equal("16,80", Ctl(Of Label)(form, "L_I").Text)
        Ctl(Of RadioButton)(form, "R_ScAuto").Checked = True
        ' The automatic scale spans the range of the smoothed values, 30.8 - 10 = 20.8 steps.
        Assert.Equal(height / 20.8, CDbl(Field(form, "PixProYVal")), 9)
        form.Close()
    End Sub

    <Fact>
    Public Sub ALineThatIsNoSampleEndsInLesefehler()
        Dim form As MainForm = Start()
        ' 70000 exceeds the UShort maximum of 65535, and "x" is not a number; loading and replay
        ' both report the same message.
        Assert.Equal("Lesefehler", ClickForMessage(form, "B_Load", Kmz(1, 0, 5, 70000)))
        Ctl(Of ComboBox)(form, "C_COMPorts").SelectedIndex = 0
        Assert.Equal("Lesefehler", ClickForMessage(form, "B_Connect", Kmz(1, 0, 5, "x")))
        ' A replay that fails on its file leaves its timer stopped.
        Assert.False(CType(Field(form, "_Timer"), Timer).Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub ScaleLabelPicksPrefixAndDecimals()
        Dim form As New MainForm()
        ' ScaleLabel is private, so it is reached through reflection on a form that is never
        ' shown.
        Dim scaleLabel As Func(Of Double, Double, String) = Function(value, resolution) CStr(GetType(MainForm).GetMethod("ScaleLabel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {value, resolution}))
        Assert.Equal("40", scaleLabel(40, 20))
        Assert.Equal("0,5", scaleLabel(0.5, 0.5))
        Assert.Equal("50m", scaleLabel(0.05, 0.05))
        Assert.Equal("2,5K", scaleLabel(2500, 500))
        ' Zero gets no decimals even though its resolution is 0.5.
        Assert.Equal("0", scaleLabel(0, 0.5))
        form.Dispose()
    End Sub
End Class
