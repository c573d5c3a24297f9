' Stand-in for System.IO.Ports.SerialPort, compiled in only by the StandIn build. This machine has
' no serial line, and Mono's SerialPort can neither set ParityReplace nor open a pseudo-terminal, so
' this class carries Form1's bytes to the stand-in device on COM1 (Device.vb) and hands its replies
' back. COM2 is a port with nothing attached, so what is written there gets no reply. It has only
' the members that Form1 calls.
Namespace Global.System.IO.Ports
    Public Class SerialPort
        Private ReadOnly received As New List(Of Byte)
        Private opened As Boolean

        Public Property PortName As String = "COM1"
        Public Property BaudRate As Integer
        Public Property DataBits As Integer
        Public Property StopBits As StopBits
        Public Property Parity As Parity
        Public Property ReadBufferSize As Integer
        Public Property WriteBufferSize As Integer
        Public Property ParityReplace As Byte
        Public Property DiscardNull As Boolean
        Public Property RtsEnable As Boolean
        Public Property DtrEnable As Boolean
        Public Property NewLine As String

        Public Shared Function GetPortNames() As String()
            Return New String() {Global._3x3gyaku_gyouretsu.Device.PortName, "COM2"}
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return opened
            End Get
        End Property

        Public ReadOnly Property BytesToRead As Integer
            Get
                Return received.Count
            End Get
        End Property

        Public Sub Open()
            If opened Then Throw New InvalidOperationException("The port is already open.")
            If Array.IndexOf(GetPortNames(), PortName) < 0 Then
                Throw New IOException("The port '" & PortName & "' does not exist.")
            End If
            opened = True
        End Sub

        Public Sub Close()
            opened = False
        End Sub

        Public Sub DiscardInBuffer()
            received.Clear()
        End Sub

        ' Bytes go to the device as they are written, so nothing waits to be discarded.
        Public Sub DiscardOutBuffer()
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If PortName <> Global._3x3gyaku_gyouretsu.Device.PortName Then Return
            received.AddRange(Global._3x3gyaku_gyouretsu.Device.Receive(buffer.Skip(offset).Take(count)))
        End Sub

        Public Sub WriteLine(ByVal text As String)
            Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(text & NewLine)
            Write(bytes, 0, bytes.Length)
        End Sub

        Public Function ReadByte() As Integer
            Dim value As Byte = received(0)
            received.RemoveAt(0)
            Return value
        End Function

        Public Function ReadExisting() As String
            Dim text As String = System.Text.Encoding.ASCII.GetString(received.ToArray())
            received.Clear()
            Return text
        End Function
    End Class
End Namespace
