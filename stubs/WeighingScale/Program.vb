' Stand-in for the weighing scale on a serial port that WeighingScaleService reads (ScaleSettings'
' COM port; the tag creation window). Linux only: it opens a pseudo-terminal and, like a scale in
' continuous mode, writes one frame per interval for the weight on the pan:
'   "ST,GS,   12.345g" CR LF   a settled reading
'   "US,GS,   12.345g" CR LF   the pan still moving (the first --settle frames after the weight changes)
' WeighingScaleService takes the first number of each line and reads "US" as unstable.
' The slave side's path is what ScaleSettings' port names: SerialPort opens it as a serial port.
' Start: dotnet WeighingScale.dll [--weight 12.345] [--interval 100] [--settle 3]
' Prints "Scale on /dev/pts/N" when ready. Each line on standard input puts a new weight on the pan
' (a number; "-1.5" too); "quit" stops it (at the end of input it goes on until it is ended). Frames
' are sent only while a program has the port open, so one that opens it later gets the current
' weight, not a backlog; whatever a program sends to the scale is read and ignored.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading

Module Program

    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const O_NONBLOCK As Integer = &H800
    Private Const F_SETFL As Integer = 4
    Private Const POLLIN As Short = 1
    Private Const POLLOUT As Short = 4
    Private Const POLLHUP As Short = 16

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public REvents As Short
    End Structure

    <DllImport("libc", SetLastError:=True)>
    Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function ptsname_r(fd As Integer, buf As Byte(), buflen As IntPtr) As Integer
    End Function
    <DllImport("libc", SetLastError:=True, CharSet:=CharSet.Ansi)>
    Private Function open(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function close(fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function fcntl(fd As Integer, cmd As Integer, arg As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function poll(ByRef fds As PollFd, nfds As UInteger, timeout As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function read(fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function write(fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    End Function

    Private ReadOnly Gate As New Object()
    Private _weight As Decimal
    Private _unsettledFrames As Integer

    Function Main(args As String()) As Integer
        Dim weight As Decimal = 0D
        Dim interval As Integer = 100
        Dim settle As Integer = 3
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--weight" : weight = Decimal.Parse(args(i + 1), CultureInfo.InvariantCulture)
                Case "--interval" : interval = Integer.Parse(args(i + 1))
                Case "--settle" : settle = Integer.Parse(args(i + 1))
            End Select
        Next

        Dim master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Console.Error.WriteLine($"WeighingScale: cannot open a pseudo-terminal (errno {Marshal.GetLastPInvokeError()}).")
            Return 2
        End If
        Dim nameBuf(255) As Byte
        If ptsname_r(master, nameBuf, CType(nameBuf.Length, IntPtr)) <> 0 Then
            Console.Error.WriteLine("WeighingScale: ptsname failed.")
            Return 2
        End If
        Dim portPath = Text.Encoding.ASCII.GetString(nameBuf, 0, Array.IndexOf(nameBuf, CByte(0)))
        fcntl(master, F_SETFL, O_RDWR Or O_NONBLOCK)

        ' The line reads as hung up (POLLHUP) while no program has the port open, but only once it
        ' has been opened and closed: do that once, so nothing is queued before the first reader.
        Dim probe = open(portPath, O_RDWR Or O_NOCTTY)
        If probe < 0 Then
            Console.Error.WriteLine($"WeighingScale: cannot open {portPath} (errno {Marshal.GetLastPInvokeError()}).")
            Return 2
        End If
        close(probe)

        _weight = weight
        _unsettledFrames = 0
        Dim stopped As New ManualResetEventSlim(False)
        Dim writer As New Thread(Sub()
                                     Dim sink(255) As Byte
                                     While Not stopped.IsSet
                                         Dim pfd As New PollFd With {.Fd = master, .Events = POLLIN Or POLLOUT}
                                         poll(pfd, 1, 0)
                                         If (pfd.REvents And POLLHUP) = 0 Then
                                             ' What the program sends to the scale is not used.
                                             If (pfd.REvents And POLLIN) <> 0 Then read(master, sink, CType(sink.Length, IntPtr))
                                             Dim frame As String
                                             SyncLock Gate
                                                 frame = String.Format(CultureInfo.InvariantCulture, "{0},GS,{1,10:0.000}g" & vbCrLf,
                                                                       If(_unsettledFrames > 0, "US", "ST"), _weight)
                                                 If _unsettledFrames > 0 Then _unsettledFrames -= 1
                                             End SyncLock
                                             Dim bytes = Text.Encoding.ASCII.GetBytes(frame)
                                             write(master, bytes, CType(bytes.Length, IntPtr))
                                         End If
                                         stopped.Wait(interval)
                                     End While
                                 End Sub) With {.IsBackground = True}
        writer.Start()

        Console.WriteLine($"Scale on {portPath}")
        Console.Out.Flush()

        Dim line = Console.ReadLine()
        While line IsNot Nothing AndAlso Not line.Trim().Equals("quit", StringComparison.OrdinalIgnoreCase)
            Dim value As Decimal
            If Decimal.TryParse(line.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, value) Then
                SyncLock Gate
                    _weight = value
                    _unsettledFrames = settle
                End SyncLock
                Console.WriteLine($"Weight {value.ToString("0.000", CultureInfo.InvariantCulture)}")
            ElseIf line.Trim() <> "" Then
                Console.WriteLine($"Not a weight: {line.Trim()}")
            End If
            Console.Out.Flush()
            line = Console.ReadLine()
        End While
        If line Is Nothing Then stopped.Wait()
        stopped.Set()
        writer.Join()
        Return 0
    End Function

End Module
