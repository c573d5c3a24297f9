' Stand-in for the device behind the serial line, compiled in only by the StandIn build. It is
' attached to COM1 and answers the frames that Form1 sends: the status query, the compatible-mode
' frame, block reads ("?1 SF1 hhhh"), block writes ("!1 SF1 hhhh" and then 256 raw bytes) and
' "!1 UAD n"; a block command whose address is not hex is refused. Its memory holds a 256-byte
' block at every four-hex-digit address (the addresses that Form1 uses lie closer than 256 apart,
' and it verifies each block on its own), starts filled with &HFF and keeps what it holds for as
' long as the program runs.
Public Module Device
    Public Const PortName As String = "COM1"
    Public ReadOnly Memory As New Dictionary(Of Integer, Byte())
    Public HasSignal As Boolean = True
    Public Compatible As Boolean
    Public Uad As String

    Private ReadOnly Ack() As Byte = System.Text.Encoding.ASCII.GetBytes("@1 0" & vbCr)
    Private ReadOnly frame As New List(Of Byte)
    Private writeAddress As Integer = -1

    ' The block at the address; one that was never written holds &HFF.
    Public Function Block(ByVal address As Integer) As Byte()
        If Not Memory.ContainsKey(address) Then Memory(address) = Enumerable.Repeat(CByte(&HFF), 256).ToArray()
        Return Memory(address)
    End Function

    ' Takes the bytes that arrive on the line and returns the device's reply to them. A frame ends
    ' with CR or LF, except the 256 bytes after a block write, which are taken as they are.
    Public Function Receive(ByVal bytes As IEnumerable(Of Byte)) As Byte()
        Dim reply As New List(Of Byte)
        For Each value As Byte In bytes
            frame.Add(value)
            If writeAddress >= 0 Then
                If frame.Count = 256 Then
                    frame.CopyTo(Block(writeAddress))
                    writeAddress = -1
                    frame.Clear()
                    reply.AddRange(Ack)
                End If
            ElseIf value = &HD Or value = &HA Then
                reply.AddRange(Answer(frame.ToArray()))
                frame.Clear()
            End If
        Next
        Return reply.ToArray()
    End Function

    Private Function Answer(ByVal command() As Byte) As Byte()
        Select Case BitConverter.ToString(command)
            Case "3F-89-01-53-43-0A"
                ' Status: byte 11 is &H30 when the device has no signal.
                Dim status(12) As Byte
                status(11) = If(HasSignal, &H31, &H30)
                Return status
            Case "21-89-01-53-55-52-53-31-0A"
                Compatible = True
                Return Ack
        End Select
        Dim text As String = System.Text.Encoding.ASCII.GetString(command).TrimEnd(ControlChars.Cr)
        Dim address As Integer
        If text.StartsWith("?1 SF1 ") Or text.StartsWith("!1 SF1 ") Then
            ' A block command whose address is not hex is refused with a single NAK byte.
            If Not Integer.TryParse(text.Substring(7), Globalization.NumberStyles.AllowHexSpecifier, Nothing, address) Then Return New Byte() {&H15}
        End If
        If text.StartsWith("?1 SF1 ") Then
            Return Ack.Concat(Block(address)).ToArray()
        ElseIf text.StartsWith("!1 SF1 ") Then
            writeAddress = address
            Return Ack
        ElseIf text.StartsWith("!1 UAD ") Then
            Uad = text.Substring(7)
            Return Ack
        End If
        ' "@1 0", Form1's acknowledgement of a block it read, gets no reply.
        Return New Byte() {}
    End Function
End Module
