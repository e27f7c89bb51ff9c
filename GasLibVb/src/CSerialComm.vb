' Wraps one SerialPort and reports results as integer codes instead of exceptions: 1 for success,
' -1 for failure, and for reads a count or a string. The constructor stores the settings and
' builds the port. Open closes and reopens the port with a 3 second read timeout, and Close
' discards it so that the next Open rebuilds it. While Baudrate reopens an open port, isProcBusy
' makes the status queries report connected and GetBytesToRead report 0.
Imports System.IO.Ports
Imports System.Threading.Thread
Imports Microsoft.VisualBasic

Public Class CSerialComm


    Const DEFAULT_BAUDRATE = 9600
    Private PortName As String
    Private CommBaudrate As Integer
    Private PortParity As Parity
    Private hwHandshake As Boolean

    Private WithEvents ComPort As SerialPort

    Private isProcBusy As Boolean = False

    Public Sub New(ComPortName As String, Optional ComBaudRate As Integer = DEFAULT_BAUDRATE, Optional parity As System.IO.Ports.Parity = System.IO.Ports.Parity.None, Optional hardwareHandshaking As Boolean = False)
        PortName = ComPortName
        CommBaudrate = ComBaudRate
        PortParity = parity
        If PortName Is Nothing Then PortName = ""
        hwHandshake = hardwareHandshaking

        InitComPort()
    End Sub

    ''' <summary>
    ''' Any existing port is discarded first. If construction fails, a message box is shown and
    ''' ComPort stays Nothing. Handshaking here means asserting the RTS and DTR lines. ReadExisting
    ''' throws on a port that is not yet open, and the Catch absorbs that.
    ''' </summary>
    Private Sub InitComPort()
        If ComPort IsNot Nothing Then
            Me.Close()
        End If

        Try
            ComPort = New SerialPort(PortName, CommBaudrate, PortParity, 8, StopBits.One)
        Catch ex As Exception
            MsgBox("Could not open communication port: " & PortName & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try

        If hwHandshake Then
            ComPort.RtsEnable = True
            ComPort.DtrEnable = True
        End If

        Try
            ComPort.ReadExisting()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' If closing an open port throws, the port is rebuilt from the stored settings before the open
    ''' attempt. Failure shows a message box and returns -1.
    ''' </summary>
    Public Function Open() As Integer
        If ComPort Is Nothing Then
            InitComPort()
        End If

        Try

            'Close any existing comm connection
            If ComPort.IsOpen Then
                ComPort.Close()
            End If

        Catch ex As Exception
            Me.Close()
            InitComPort()
        End Try

        Try
            ComPort.Open()
        Catch ex As Exception
            MsgBox("Could not open port '" & PortName & "' for communication." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Return -1
        End Try

        ComPort.ReadTimeout = 3000

        Return 1
    End Function

    Public Sub Close()
        If ComPort IsNot Nothing Then
            Try
                ComPort.Close()
                ComPort = Nothing
            Catch ex As Exception

            End Try

        End If
    End Sub

    Public Function Send(ByRef Str As String) As Integer
        Try
            ComPort.Write(Str)
        Catch ex As Exception
            Return -1
        End Try
        Return 1
    End Function

    Public Function Send(ByRef bytes() As Byte, ByVal Count As Integer) As Integer
        Try
            ComPort.Write(bytes, 0, Count)
        Catch ex As Exception
            Return -1
        End Try
        Return 1
    End Function

    Public Function Receive() As String

        Try
            Return ComPort.ReadExisting
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Reads up to the &gt; prompt. ReadTo drops the delimiter, so it is added back. A timeout
    ''' closes the port and returns the text Timeout, and Open is then needed to rebuild it. Other
    ''' errors and empty reads return an empty string.
    ''' </summary>
    Public Function ReceiveOBD() As String
        Try
            Dim tmpStr As String = ""
            Try
                tmpStr = ComPort.ReadTo(">")
            Catch ex As TimeoutException
                Me.Close()
                Return "Timeout"
            End Try

            If tmpStr.Length > 0 Then
                Return tmpStr & ">"
            End If
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns the number of bytes read into buffer from Ptr. It returns 0 when nothing is waiting
    ''' or the port is busy or closed, and -1 on a runtime error. The count is clamped to the space
    ''' left: with a 256-byte buffer, Ptr 250 and 10 bytes waiting, 6 are read.
    ''' </summary>
    Public Function ReadBytes(ByRef buffer() As Byte, ByVal Ptr As Integer) As Integer
        Dim count As Integer
        Dim rtn As Integer

        On Error GoTo ex

        count = GetBytesToRead()
        If count > 0 Then
            ' Ensures we don't over read buffer
            ' Short reads are fine as we will just 
            ' process remaining data on subsequent 
            ' listener tick interval
            If Ptr + count >= buffer.Length Then
                count = buffer.Length - Ptr
            End If

            rtn = ComPort.Read(buffer, Ptr, count)
            Return rtn
        End If

        Return 0

ex:
        Return -1
    End Function

    Public Function GetBytesToRead() As Integer

        On Error GoTo L0

        If isProcBusy Then
            Return 0
        End If

        If ComPort IsNot Nothing AndAlso ComPort.IsOpen Then

            Return ComPort.BytesToRead

        End If

L0:
        Return -1
    End Function

    Public Function IsClientConnected() As Boolean
        If isProcBusy Then Return True

        If ComPort IsNot Nothing Then
            Try
                Return ComPort.IsOpen

            Catch ex As Exception

            End Try

        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the carrier-detect line. With no port, or if reading it throws, control reaches End
    ''' Function and the Boolean default False is returned.
    ''' </summary>
    Public Function IsCarrierConnected() As Boolean
        If isProcBusy Then Return True

        If ComPort IsNot Nothing Then
            Try
                Return ComPort.CDHolding
            Catch ex As Exception

            End Try
        End If

    End Function

    Public Function IsRunning() As Boolean
        If isProcBusy Then Return True

        If ComPort IsNot Nothing Then
            Try
                Return ComPort.IsOpen
            Catch ex As Exception

            End Try

        End If

        Return False
    End Function

    Public Shared Function GetAvailablePorts() As String()
        On Error Resume Next

        Return SerialPort.GetPortNames()
    End Function

    ''' <summary>
    ''' For an open port, the setter closes it, applies the rate and reopens it with pauses, and the
    ''' Finally clears isProcBusy even if reopening throws. A missing port only updates the stored
    ''' rate, which the next InitComPort uses.
    ''' </summary>
    Public Property Baudrate As Integer
        Get
            Return CommBaudrate
        End Get
        Set(value As Integer)
            CommBaudrate = value

            If ComPort IsNot Nothing Then
                isProcBusy = True
                Try
                    If ComPort.IsOpen Then
                        ComPort.Close()
                        Sleep(40)
                        ComPort.BaudRate = value
                        Sleep(40)
                        ComPort.Open()
                        Sleep(500)
                    Else
                        ComPort.BaudRate = value
                    End If
                Finally
                    isProcBusy = False
                End Try
            End If
        End Set
    End Property

    Private Sub ComPort_Disposed(sender As Object, e As EventArgs) Handles ComPort.Disposed
        DebugOut(NameOf(ComPort), "Disposed")
    End Sub

    Private Sub ComPort_ErrorReceived(sender As Object, e As SerialErrorReceivedEventArgs) Handles ComPort.ErrorReceived
        DebugOut(NameOf(ComPort), "Error")
    End Sub

    Private Sub ComPort_PinChanged(sender As Object, e As SerialPinChangedEventArgs) Handles ComPort.PinChanged
        Dim changeType As SerialPinChange
        changeType = e.EventType
    End Sub

    ''' <summary>
    ''' Non-DEBUG builds return at once. Otherwise one tab-separated line is written, with line
    ''' breaks in msg replaced by spaces.
    ''' </summary>
    Private Sub DebugOut(header As String, Optional msg As String = "")
#If Not DEBUG Then
        Return
#End If

        On Error Resume Next

        If header Is Nothing Then header = ""
        msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")

        msg = String.Concat("CSerialPort", vbTab, header, vbTab, msg)
        Debug.WriteLine(msg)
    End Sub


End Class
