' Stand-in for the clamp meter, a device. It sends what the meter sends: a current of
' DC + AC * sin(2 pi 50 Hz t) amperes (DC and AC from the arguments, defaults 2 and 5), one
' sample every 1.25 ms in real time, each as the 10-bit ADC value of the range in force, encoded
' as the byte pair 128 + (value >> 7), value And 127, on standard output. A command byte on
' standard input switches the range: 0 -> 0, 32 -> 1, 16 -> 2, 48 -> 3. socat gives it a serial
' line: see stubs/clampmeter.sh.
Imports System.IO
Imports System.Threading

Module ClampMeter
    ' Amperes per ADC step and offset of each range, as in MainForm.
    ReadOnly Steps As Double() = {0.025, 0.03861003861003861, 0.10101010101010101, 0.14705882352941177}
    ReadOnly Offsets As Double() = {-12.8, -19.8, -6.6, -7.8}
    Const SampleRate As Double = 1.25 'ms
    Dim range As Integer

    Sub Main(ByVal args As String())
        Dim dc As Double = If(args.Length > 0, Double.Parse(args(0), Globalization.CultureInfo.InvariantCulture), 2)
        Dim ac As Double = If(args.Length > 1, Double.Parse(args(1), Globalization.CultureInfo.InvariantCulture), 5)
        Dim commands As New Thread(AddressOf ReadCommands) With {.IsBackground = True}
        commands.Start()
        Dim output As Stream = Console.OpenStandardOutput()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim sent As Long = 0
        Do
            Dim due As Long = CLng(Math.Floor(clock.Elapsed.TotalMilliseconds / SampleRate))
            Dim frame As New MemoryStream()
            Do While sent < due
                Dim current As Double = dc + ac * Math.Sin(2 * Math.PI * 50 * sent * SampleRate / 1000)
                Dim r As Integer = range
                Dim value As Integer = CInt(Math.Max(0, Math.Min(1023, Math.Round((current - Offsets(r)) / Steps(r)))))
                frame.WriteByte(CByte(128 + (value >> 7)))
                frame.WriteByte(CByte(value And 127))
                sent += 1
            Loop
            Try
                output.Write(frame.GetBuffer(), 0, CInt(frame.Length))
                output.Flush()
            Catch ex As IOException
                Return
            End Try
            Thread.Sleep(100)
        Loop
    End Sub

    Private Sub ReadCommands()
        Dim input As Stream = Console.OpenStandardInput()
        Do
            Dim b As Integer = input.ReadByte()
            If b < 0 Then Environment.Exit(0)
            range = If((b And 32) <> 0, 1, 0) + If((b And 16) <> 0, 2, 0)
        Loop
    End Sub
End Module
