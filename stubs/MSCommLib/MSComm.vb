' Stand-in for the MSComm serial control (MSCOMM32.OCX), a Windows ActiveX control that has no
' COM to live in here. It offers only the members that MainForm uses and does the real work on
' the line named "COM" & CommPort in the working folder (under Linux a link to a serial device or
' a pseudo-terminal), read and written as a file and set up with stty.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Interface MSComm
    Event OnComm()
    Property CommPort As Short
    Property Settings As String
    Property RThreshold As Short
    Property InputLen As Short
    Property PortOpen As Boolean
    WriteOnly Property Output As String
    ReadOnly Property Input As String
    ReadOnly Property CommEvent As Short
End Interface

Public Class MSCommClass
    Implements MSComm

    Const comEvReceive As Short = 2
    Public Event OnComm() Implements MSComm.OnComm
    Public Property CommPort As Short Implements MSComm.CommPort
    Public Property Settings As String = "9600,N,8,1" Implements MSComm.Settings
    Public Property RThreshold As Short Implements MSComm.RThreshold
    Public Property InputLen As Short Implements MSComm.InputLen
    Public ReadOnly Property CommEvent As Short Implements MSComm.CommEvent

    Dim line, writer As FileStream
    Dim received As New List(Of Byte)
    ' The control raises its events through the window's message loop.
    WithEvents Poll As New System.Windows.Forms.Timer With {.Interval = 10}

    Public Property PortOpen As Boolean Implements MSComm.PortOpen
        Get
            Return line IsNot Nothing
        End Get
        Set(value As Boolean)
            If value Then
                Dim name As String = "COM" & CommPort
                ' "19200,N,8,1": baud rate, parity, data bits, stop bits; reads return after
                ' 0.1 s even when nothing arrives, so the reader notices a close.
                Dim s As String() = Settings.Split(","c)
                Dim parity As String = If(s(1) = "N", "-parenb", If(s(1) = "O", "parenb parodd", "parenb -parodd"))
                Dim stty As Process = Process.Start(New ProcessStartInfo("stty",
                    $"-F {name} {s(0)} {parity} cs{s(2)} {If(s(3) = "2", "", "-")}cstopb raw -echo min 0 time 1") With {.UseShellExecute = False})
                stty.WaitForExit()
                If stty.ExitCode <> 0 Then Throw New IOException("cannot set up " & name)
                line = New FileStream(name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
                writer = New FileStream(name, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
                Dim reader As New Thread(AddressOf Receive) With {.IsBackground = True}
                reader.Start(line)
                Poll.Start()
            Else
                Poll.Stop()
                SyncLock received
                    line.Close()
                    writer.Close()
                    line = Nothing
                    received.Clear()
                End SyncLock
            End If
        End Set
    End Property

    Private Sub Receive(ByVal stream As Object)
        Dim buffer(4095) As Byte
        Do
            Dim n As Integer
            Try
                n = CType(stream, FileStream).Read(buffer, 0, buffer.Length)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            SyncLock received
                If line IsNot stream Then Return
                For i As Integer = 0 To n - 1
                    received.Add(buffer(i))
                Next
            End SyncLock
        Loop
    End Sub

    Private Sub Poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Poll.Tick
        Dim waiting As Integer
        SyncLock received
            waiting = received.Count
        End SyncLock
        If RThreshold > 0 AndAlso waiting >= RThreshold Then
            _CommEvent = comEvReceive
            RaiseEvent OnComm()
        End If
    End Sub

    ' Bytes and characters correspond as in the control's ANSI conversion: Encoding.Default.
    Public ReadOnly Property Input As String Implements MSComm.Input
        Get
            SyncLock received
                Dim n As Integer = If(InputLen = 0, received.Count, Math.Min(InputLen, received.Count))
                Dim text As String = Encoding.Default.GetString(received.GetRange(0, n).ToArray())
                received.RemoveRange(0, n)
                Return text
            End SyncLock
        End Get
    End Property

    Public WriteOnly Property Output As String Implements MSComm.Output
        Set(value As String)
            Dim bytes As Byte() = Encoding.Default.GetBytes(value)
            writer.Write(bytes, 0, bytes.Length)
            writer.Flush()
        End Set
    End Property
End Class
