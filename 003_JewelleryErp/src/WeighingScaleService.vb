' Reads weights from a serial-port scale and raises each one with a stability flag. LoadSettings
' and SaveSettings copy the port settings between these properties and the current user's
' registry. Start opens the port and runs a 3-second timer that detects a lost port and retries
' the connection until Stop. Received text is buffered and split into lines, and the first number
' on each line is checked against the last five accepted readings. Most events come from the
' serial port's or the timer's background threads.
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Timers
Imports Microsoft.Win32

Public Class WeighingScaleService : Implements IDisposable


#Region "Events"
    ' Event to raise when weight is read
    Public Event WeightChanged(weight As Decimal, isStable As Boolean)
    ''' <summary>
    ''' Fires when the connection state changes (connected / disconnected / failed).
    ''' In the UI, marshal back to the Dispatcher thread before touching controls.
    ''' </summary>
    Public Event ConnectionStatusChanged(isConnected As Boolean)

    ''' <summary>
    ''' Fires when a non-fatal error occurs (e.g. port not found). Handy for
    ''' writing to a log window without stopping the service.
    ''' </summary>
    Public Event ErrorOccurred(message As String)
#End Region

#Region "Private Fields"
    Private _serialPort As SerialPort
    ''' <summary>
    ''' Holds text received since the last line break, so a partial line waits here until the rest
    ''' arrives.
    ''' </summary>
    Private _buffer As String = ""
    Private _reconnectTimer As System.Timers.Timer
    ''' <summary>
    ''' True between Start and Stop; the timer reads it to decide whether to reconnect.
    ''' </summary>
    Private _isStarted As Boolean = False
#End Region


#Region "Properties"
    Public Property ComPort As String = "COM1"
    Public Property BaudRate As Integer = 9600
    Public Property DataBits As Integer = 8
    Public Property ParityValue As Parity = Parity.None
    Public Property StopBitsValue As StopBits = StopBits.One
    Public Property ScaleName As String = "Standard Scale"
    Public Property IsConnected As Boolean = False
#End Region

    ' Recent readings used to decide whether the weight is stable
    Private _lastWeights As New List(Of Decimal)

#Region "Constructor"
    Public Sub New()
        ' Timer that retries the connection while the service is started
        _reconnectTimer = New System.Timers.Timer(3000)
        AddHandler _reconnectTimer.Elapsed, AddressOf ReconnectTimer_Elapsed
    End Sub
#End Region

#Region "Settings"
    Public Sub LoadSettings()
        Try
            ' Opened read-only; when the key does not exist, the properties keep their current
            ' values.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\TalneRa\ScaleSettings", False)
                If key IsNot Nothing Then
                    Dim comPortValue As Object = key.GetValue("ComPort")
                    ComPort = If(comPortValue IsNot Nothing, comPortValue.ToString(), "COM1")
                    Dim baudRateValue As Object = key.GetValue("BaudRate")
                    BaudRate = If(baudRateValue IsNot Nothing, Convert.ToInt32(baudRateValue), 9600)
                    Dim dataBitsValue As Object = key.GetValue("DataBits")
                    DataBits = If(dataBitsValue IsNot Nothing, Convert.ToInt32(dataBitsValue), 8)
                    Dim parityObj As Object = key.GetValue("Parity")
                    Dim parityText As String = If(parityObj IsNot Nothing, parityObj.ToString(), "None")
                    ' Enum.Parse throws on text that is not a Parity name. The catch then reports
                    ' it, and ComPort, BaudRate and DataBits, already assigned above, keep their
                    ' new values.
                    ParityValue = CType([Enum].Parse(GetType(Parity), parityText), Parity)
                    Dim stopBitsObj As Object = key.GetValue("StopBits")
                    Dim stopBitsText As String = If(stopBitsObj IsNot Nothing, stopBitsObj.ToString(), "One")
                    StopBitsValue = CType([Enum].Parse(GetType(StopBits), stopBitsText), StopBits)
                    Dim scaleNameValue As Object = key.GetValue("ScaleName")
                    ScaleName = If(scaleNameValue IsNot Nothing, scaleNameValue.ToString(), "Standard Scale")
                End If
            End Using
        Catch ex As Exception
            RaiseEvent ErrorOccurred("Failed to load settings: " & ex.Message)
        End Try
    End Sub

    Public Sub SaveSettings()
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\TalneRa\ScaleSettings", True)
                If key IsNot Nothing Then
                    key.SetValue("ComPort", ComPort)
                    key.SetValue("BaudRate", BaudRate)
                    key.SetValue("DataBits", DataBits)
                    ' Enums are stored by name so that LoadSettings can read them back with
                    ' Enum.Parse.
                    key.SetValue("Parity", ParityValue.ToString())
                    key.SetValue("StopBits", StopBitsValue.ToString())
                    key.SetValue("ScaleName", ScaleName)
                End If
            End Using
        Catch ex As Exception
            RaiseEvent ErrorOccurred("Failed to save settings: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Connection"
    Public Sub Start()
        ' Set before the timer starts, so the first tick already retries if this first Connect
        ' fails.
        _isStarted = True
        Connect()
        _reconnectTimer.Start()
    End Sub

    Public Sub [Stop]()
        ' Cleared first, so a timer tick running now sees the service as stopped and releases any
        ' port it opens.
        _isStarted = False
        _reconnectTimer.Stop()
        Disconnect()
    End Sub

    Private Sub Connect()
        ' Does nothing while connected. A failed attempt leaves IsConnected False, so each timer
        ' tick tries again and raises ConnectionStatusChanged(False) and ErrorOccurred again.
        If Not IsConnected Then
            Try
                If _serialPort IsNot Nothing Then
                    Disconnect()
                End If
                _serialPort = New SerialPort(ComPort, BaudRate, ParityValue, DataBits, StopBitsValue)
                AddHandler _serialPort.DataReceived, AddressOf SerialPort_DataReceived
                _serialPort.ReadTimeout = 1500
                _serialPort.WriteTimeout = 1500
                _serialPort.Open()
                IsConnected = True
                RaiseEvent ConnectionStatusChanged(True)
            Catch ex As Exception
                IsConnected = False
                RaiseEvent ConnectionStatusChanged(False)
                RaiseEvent ErrorOccurred("Connection failed: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub Disconnect()
        Try
            If _serialPort IsNot Nothing Then
                ' Detached before closing, so no more data events from this port reach the
                ' service.
                RemoveHandler _serialPort.DataReceived, AddressOf SerialPort_DataReceived
                If _serialPort.IsOpen Then
                    _serialPort.Close()
                End If
                _serialPort.Dispose()
                _serialPort = Nothing
            End If
        Catch ex As Exception
            RaiseEvent ErrorOccurred("Disconnect failed: " & ex.Message)
            Try
                If _serialPort IsNot Nothing Then _serialPort.Dispose()
            Catch
            End Try
        Finally
            ' Runs on both paths, so the field is always cleared and
            ' ConnectionStatusChanged(False) is raised only if the service was connected.
            _serialPort = Nothing
            If IsConnected Then
                IsConnected = False
                RaiseEvent ConnectionStatusChanged(False)
            End If
        End Try
    End Sub

    Private Sub ReconnectTimer_Elapsed(sender As Object, e As ElapsedEventArgs)
        ' A port that is closed or no longer present (cable unplugged) counts as disconnected.
        If _isStarted AndAlso IsConnected AndAlso
            (_serialPort Is Nothing OrElse Not _serialPort.IsOpen OrElse
             Not (Array.Exists(SerialPort.GetPortNames(), Function(p) String.Equals(p, ComPort, StringComparison.OrdinalIgnoreCase)) OrElse IO.File.Exists(ComPort))) Then
            ' Reached when the service is connected but the port object is gone, closed, or its
            ' name is neither among the system's port names nor an existing file path.
            Disconnect()
        End If
        ' Runs after a disconnect in the same tick, so a lost port gets its first reopen attempt
        ' at once.
        If _isStarted AndAlso Not IsConnected Then
            Connect()
            ' A Stop that ran during this attempt has already disconnected, so the port opened
            ' here is released again.
            If Not _isStarted Then Disconnect()
        End If
    End Sub
#End Region

#Region "Data Parsing"
    Private Sub SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        Try
            If _serialPort IsNot Nothing AndAlso _serialPort.IsOpen Then
                Dim data As String = _serialPort.ReadExisting()
                _buffer &= data
                ' CR is preferred, and LF is used only when there is no CR in the buffer. For
                ' "12.50" followed by CR LF, the line "12.50" is taken, and the LF left over then
                ' gives an empty line, which is skipped.
                Dim lineEnd As Integer = _buffer.IndexOf(vbCr)
                If lineEnd = -1 Then
                    lineEnd = _buffer.IndexOf(vbLf)
                End If
                While lineEnd >= 0
                    Dim line As String = _buffer.Substring(0, lineEnd).Trim()
                    ' The text after the break stays buffered, and text with no break at all is
                    ' kept for the next event.
                    _buffer = _buffer.Substring(lineEnd + 1)
                    If Not String.IsNullOrEmpty(line) Then
                        ParseScaleLine(line)
                    End If
                    lineEnd = _buffer.IndexOf(vbCr)
                    If lineEnd = -1 Then
                        lineEnd = _buffer.IndexOf(vbLf)
                    End If
                End While
            End If
        Catch ex As Exception
            ' Failures here occur on the serial port's thread, so they are reported through the
            ' event and not thrown.
            RaiseEvent ErrorOccurred("Data reception failed: " & ex.Message)
        End Try
    End Sub

    Private Sub ParseScaleLine(line As String)
        Try
            ' Takes the first run of digits, with an optional minus and decimal point: in
            ' "ST,GS,+0012.345 g" the match is "0012.345", and a plus sign is never captured.
            Dim numberMatch As Match = Regex.Match(line, "(-?\d+\.?\d*)")
            If numberMatch.Success Then
                Dim weight As Decimal
                If Decimal.TryParse(numberMatch.Value, weight) Then
                    Dim isStable As Boolean = True
                    Dim firstWeight As Decimal
                    ' Any line that contains a capital U is reported as unstable and is not added
                    ' to the history, so it does not affect later checks.
                    If line.Contains("US") OrElse line.Contains("UT") OrElse line.Contains("U") Then
                        isStable = False
                    Else
                        _lastWeights.Add(weight)
                        ' Keeps a sliding window of the five most recent accepted readings.
                        If _lastWeights.Count > 5 Then
                            _lastWeights.RemoveAt(0)
                        End If
                        If _lastWeights.Count = 5 Then
                            firstWeight = _lastWeights(0)
                            For i As Integer = 1 To 4
                                ' Stable only when all four later readings are within 0.002 of the
                                ' oldest. For example, 10.000, 10.001, 9.999, 10.002, 10.001 is
                                ' stable, but a 10.003 in the window is not. With fewer than five
                                ' readings the weight is unstable.
                                If Math.Abs(_lastWeights(i) - firstWeight) > 0.002D Then
                                    isStable = False
                                    Exit For
                                End If
                            Next
                        Else
                            isStable = False
                        End If
                    End If
                    ' Raised for every parsed reading, stable or not.
                    RaiseEvent WeightChanged(weight, isStable)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "IDisposable"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops first, so the port is closed and reconnecting has ended before the timer is
        ' released.
        [Stop]()
        If _reconnectTimer IsNot Nothing Then
            RemoveHandler _reconnectTimer.Elapsed, AddressOf ReconnectTimer_Elapsed
            _reconnectTimer.Dispose()
            _reconnectTimer = Nothing
        End If
    End Sub
#End Region

End Class
