' Drives a device on a serial port from a Windows form: the chosen port name is kept in
' comsetting.txt, and each button handler opens _com with the same 19200-baud 8N1 settings and
' closes it before returning. Byte frames go out through nwhostbyte, which logs the frame, waits
' for a reply, resends on timeout and leaves the reply bytes in ackdata; text lines go out through
' chrcom. Callers must open the port first and set readtime before every nwhostbyte call, then
' judge ackdata themselves, because nwhostbyte reports only whether any reply arrived. The write
' handlers send five address records of 256 hex bytes each from a text file. The read handler
' saves five blocks in that same file layout, and the default-write handler writes the records,
' reads them back and compares them.
Imports System.Text

Public Class Form1
    ''' <summary>
    ''' Shared by every handler; each one sets the port properties, opens the port, and closes it on
    ''' every exit once it has opened it.
    ''' </summary>
    Private WithEvents _com As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Set to 1 while chrcom or nwhostbyte runs and back to 0 on each of their return paths; the
    ''' handlers also reset it when the port fails to open.
    ''' </summary>
    Dim comstts As Integer = 0
    ''' <summary>
    ''' Settle time in milliseconds that nwhostbyte waits after the first reply byte before reading
    ''' everything; callers set 300, 3000 or 3050 according to the reply size they expect.
    ''' </summary>
    Dim readtime As Integer
    ''' <summary>
    ''' Startup directory, captured once so that comsetting.txt and default.txt are found there
    ''' later whatever the current directory is at that time.
    ''' </summary>
    Dim moto_dy As String
    ''' <summary>
    ''' Bytes of the most recent reply, resized by nwhostbyte to the exact count read; a "ng" return
    ''' leaves the previous contents in place.
    ''' </summary>
    Dim ackdata(1023) As Byte


    ''' <summary>
    ''' Offers COM1 to COM19 in the list, then restores the last port name saved on close, or COM1
    ''' when no file exists yet.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With cmbPortName.Items
            .Clear()
            .Add("COM1")
            .Add("COM2")
            .Add("COM3")
            .Add("COM4")
            .Add("COM5")
            .Add("COM6")
            .Add("COM7")
            .Add("COM8")
            .Add("COM9")
            .Add("COM10")
            .Add("COM11")
            .Add("COM12")
            .Add("COM13")
            .Add("COM14")
            .Add("COM15")
            .Add("COM16")
            .Add("COM17")
            .Add("COM18")
            .Add("COM19")
        End With
        moto_dy = My.Computer.FileSystem.CurrentDirectory
        If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CurrentDirectory & "\comsetting.txt") = False Then
            cmbPortName.Text = "COM1"
        Else
            ' The whole file content becomes the port text, so the round trip with the write in
            ' Form1_FormClosed is exact as long as nothing else edits the file.
            cmbPortName.Text = My.Computer.FileSystem.ReadAllText(My.Computer.FileSystem.CurrentDirectory & "\comsetting.txt")
        End If

    End Sub
    'closingが動いてくれない
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Overwrites the file (append is False) with the current text, which may be a name typed
        ' by hand rather than a list entry.
        My.Computer.FileSystem.WriteAllText(moto_dy & "\comsetting.txt", cmbPortName.Text, False)

        If _com.IsOpen Then _com.Close()
    End Sub

    'txtMessage に文字列を表示する
    Private Sub AddMessage(ByVal str As String)
        ' Prepends, so the newest line is on top, e.g. "14:02:07 [SND]@1 0" above older lines.
        txtMessage.Text = DateTime.Now.ToString("HH:mm:ss") & " " & _
            str & vbCrLf & txtMessage.Text
    End Sub


    Public Function chrcom(ByVal ParamArray sendcommand() As String) As String
        Me.Cursor = Cursors.WaitCursor
        comstts = 1
        Dim k As String
        Dim itm As String
        Dim j, p As Integer
        j = 0
        p = 0
        Dim r As Integer = 0
        Dim g As Integer = 0
        Dim t As Integer = 0
        Dim s As Integer = 0
        k = "9999"

        For j = 0 To sendcommand.Length - 1
            ' Drops stale bytes so the reply read below belongs to this command.
            _com.DiscardInBuffer()
            _com.DiscardOutBuffer()
            r = 0
            g = 0

            Try
                _com.WriteLine(sendcommand(j))
                AddMessage("[SND]" & sendcommand(j))
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                comstts = 0
                Me.Cursor = Cursors.Default
                Return "ng"
            End Try

            t = My.Computer.Clock.TickCount
            p = 0
            Dim t_timeout As Integer = 4000
            If sendcommand(j) = "!1 UFF [()]" Then
                t_timeout = 18000
            End If

            ' Returns before any reply is awaited, and any commands after this one in the array
            ' are never sent; e.g. chrcom("@1 0") writes the line and returns "ok" at once.
            If sendcommand(j) = "@1 0" Then
                comstts = 0
                Me.Cursor = Cursors.Default
                Return "ok"
            End If


            Do

                ' TickCount is in milliseconds, so the difference is the time elapsed since the
                ' write.
                If My.Computer.Clock.TickCount - t > t_timeout Then
                    AddMessage("Communication Error !")
                    itm = Nothing
                    comstts = 0
                    Me.Cursor = Cursors.Default
                    Return "ng"
                End If

                If _com.BytesToRead > 0 Then
                    s = My.Computer.Clock.TickCount
                    Do While True

                        ' Busy-waits 30 ms after the first byte so the rest of the reply can
                        ' arrive before ReadExisting takes everything buffered; the UI thread is
                        ' blocked meanwhile.
                        If My.Computer.Clock.TickCount - s >= 30 Then
                            itm = _com.ReadExisting()
                            AddMessage("[RCV]" & itm & vbCrLf)
                            Exit Do

                        End If
                    Loop
                    Exit Do
                End If

            Loop

            ' Only the last command's reply survives, because k is overwritten each pass.
            k = itm
            itm = Nothing
        Next

        comstts = 0
        Me.Cursor = Cursors.Default
        Return k

    End Function

    ''' <summary>
    ''' Sends one binary frame and waits for its reply. It fails early with "ng" if the combo text
    ''' is not among the port names the system reports. It resends on timeout, and once bytes arrive
    ''' it waits readtime ms, copies all buffered bytes into ackdata and logs them as hex. It
    ''' returns "ok" whenever any reply arrived, whatever it contained, and "ng" otherwise.
    ''' </summary>
    Private Function nwhostbyte(ByVal ParamArray sendcommandbyte() As Byte) As String
        Me.Cursor = Cursors.WaitCursor
        comstts = 1
        Dim k As String
        Dim itm As String
        Dim ackstr As String = "9999"

        Dim q As Integer = 0
        Dim t As Integer = 0
        Dim u As String = " "
        Dim s As Integer
        Dim m As Integer
        itm = "9999"
        Dim portnames As String() = System.IO.Ports.SerialPort.GetPortNames()
        Dim y, a As Integer
        For y = 0 To portnames.Length - 1
            ' The comparison is exact and case-sensitive, so "com3" does not match a reported
            ' "COM3" and the call fails with "Not found port.".
            If portnames(y) = cmbPortName.Text Then a = 1
        Next
        If a = 0 Then

            AddMessage("Not found port.")

            comstts = 0
            Me.Cursor = Cursors.Default
            Return "ng"
        End If


        ' Builds the log text; Hex drops leading zeros, so one-digit values get a "0" prefix, e.g.
        ' &HD becomes " 0D".
        For s = 0 To sendcommandbyte.Length - 1
            If Hex(sendcommandbyte(s)).Length = 2 Then
                u = u & " " & Hex(sendcommandbyte(s))
            Else
                u = u & " 0" & Hex(sendcommandbyte(s))
            End If
        Next
        ' Runs once; the frame is sent a single time here, and further sends happen only on the
        ' timeout retries below.
        For i As Integer = 0 To 0
            _com.DiscardInBuffer()
            _com.DiscardOutBuffer()
            q = 0
            t = 0


            Try
                _com.Write(sendcommandbyte, 0, sendcommandbyte.Length)
                AddMessage("[SEND]" & u)
            Catch ex As Exception
                AddMessage("Communication error(32).")
                ackstr = "ng"
                comstts = 0
                Me.Cursor = Cursors.Default
                Return ackstr
            End Try


            s = My.Computer.Clock.TickCount
            m = 0
            Dim s_time As Integer
            Dim i_retry As Integer
            i_retry = 0
            s_time = 2000
            Dim i_firstbyte As Integer = 0
            While True

                ' The deadline counts from the first send and grows by 500 ms per retry. Trace: no
                ' reply by 2000 ms gives resend 1 and deadline 2500; no reply by 2500 gives resend
                ' 2 and deadline 3000; no reply by 3000 with i_retry = 2 fails. So there are at
                ' most three sends in about three seconds.
                If My.Computer.Clock.TickCount - s > s_time Then
                    AddMessage("Time Out")
                    If i_retry < 2 Then
                        s_time += 500
                        i_retry += 1
                        AddMessage("retry sending command-----------------")
                        ' Clears the buffers before resending so a late partial reply to the
                        ' earlier send is not mixed into the new one.
                        _com.DiscardInBuffer()
                        _com.DiscardOutBuffer()
                        q = 0
                        t = 0
                        Try
                            _com.Write(sendcommandbyte, 0, sendcommandbyte.Length)
                        Catch ex As Exception
                            ackstr = "ng"

                            AddMessage(" --- " & _com.PortName & "close")
                            comstts = 0
                            Me.Cursor = Cursors.Default
                            Return ackstr
                        End Try
                    Else
                        itm = Nothing
                        AddMessage("Communication error.")
                        ackstr = "ng"
                        comstts = 0
                        Me.Cursor = Cursors.Default
                        AddMessage(" --- " & _com.PortName & "close")
                        Return ackstr
                    End If
                End If

                If _com.BytesToRead > 0 Then
                    Dim vv As Integer
                    m = My.Computer.Clock.TickCount
                    Do While True

                        ' The reply is whatever arrived within readtime ms of the first byte. At
                        ' 19200 baud with 10 bits per byte about 1.9 bytes arrive per millisecond,
                        ' so a 261-byte block needs roughly 136 ms on the line.
                        If m + readtime < My.Computer.Clock.TickCount Then Exit Do

                        If _com.BytesToRead > 50 And i_firstbyte = 0 Then i_firstbyte = My.Computer.Clock.TickCount - m

                    Loop


                    itm = Nothing
                    ' Sizes ackdata to the bytes buffered at this moment, so callers can test
                    ' ackdata.Length against the reply length they expect.
                    ReDim ackdata(_com.BytesToRead - 1)
                    For vv = 1 To _com.BytesToRead
                        ackdata(vv - 1) = _com.ReadByte()
                        Dim backcom As String
                        backcom = Hex(ackdata(vv - 1))
                        ' Pads to two digits by taking the last two characters: "D" gives
                        ' "00D".Substring(1, 2) = "0D", and "4F" gives "004F".Substring(2, 2) =
                        ' "4F".
                        itm = itm & ("00" & backcom).Substring(backcom.Length, 2) & " "

                    Next
                    AddMessage("[RCV]" & itm)

                    Exit While

                End If
            End While
            k = itm
            itm = Nothing
        Next
        comstts = 0
        Me.Cursor = Cursors.Default
        ' Success means only that a reply arrived; the caller checks ackdata for the expected
        ' header.
        Return "ok"

    End Function


    Sub write()

    End Sub

    ''' <summary>
    ''' Loads five address records from a chosen text file and checks them all before the port is
    ''' opened, so a bad file never touches the device. Each record then goes out as a 12-byte
    ''' address frame; only if the reply starts with the expected five bytes are the 256 data bytes
    ''' sent. The first failure closes the port and stops the loop.
    ''' </summary>
    Private Sub Button_Write_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Write.Click
        txtMessage.Text = Nothing

        Dim addList() As String
        Dim chrdata As String
        Dim wr_byte As Byte
        Dim add As Integer = 0
        Dim data As Integer = 0
        OpenFileDialog1.FileName = Nothing
        OpenFileDialog1.Filter = "txtファイル|*.txt"
        OpenFileDialog1.ShowDialog()
        ' Cancelling leaves FileName empty, and VB string comparison treats an empty string as
        ' equal to Nothing.
        If OpenFileDialog1.FileName = Nothing Then
            Exit Sub
        End If

        Dim truepath As String = OpenFileDialog1.FileName()
        Dim sr As New System.IO.StreamReader( _
            truepath, System.Text.Encoding.Default)
        ' Indexed (byte, record); only record columns 0 to 4 are filled.
        Dim Filedata(255, 16) As String
        ReDim addList(4)
        chrdata = Nothing

        ' The file must hold five records, each made of an "Address" line, an address line of four
        ' or more characters, a "Data" line, and 256 hex lines. Any deviation stops before the port
        ' is opened.
        For add = 0 To 4
            chrdata = sr.ReadLine
            If chrdata <> "Address" Then
                MsgBox("Wrong File.")
                sr.Close()
                Exit Sub
            End If
            chrdata = sr.ReadLine
            addList(add) = chrdata
            chrdata = sr.ReadLine

            ' Len of Nothing is 0, so a missing address line also counts as a wrong file; Or
            ' evaluates both sides, which is harmless here.
            If chrdata <> "Data" Or Len(addList(add)) < 4 Then
                MsgBox("Wrong File.")
                sr.Close()
                Exit Sub
            End If
            For data = 0 To 255

                Try
                    chrdata = sr.ReadLine
                    ' Used only to validate: each line must parse as hex in 0 to FF, e.g. "1A"
                    ' passes and "100" overflows into the catch; the original text is kept.
                    wr_byte = Convert.ToByte(chrdata, 16)
                    Filedata(data, add) = chrdata
                Catch ex As Exception
                    MsgBox("Wrong File(2).")
                    sr.Close()
                    Exit Sub
                End Try

            Next

        Next
        sr.Close()

        Try
            With _com
                ' The same property block appears in all five handlers that open the port, so a
                ' settings change must be made in each.
                .PortName = cmbPortName.Text         ' 通信ポート
                .DataBits = 8           ' データビット
                .StopBits = System.IO.Ports.StopBits.One ' ストップビット
                .ReadBufferSize = 1024  ' 受信バッファサイズ
                .WriteBufferSize = 512  ' 送信バッファサイズ
                .ParityReplace = Encoding.GetEncoding("Shift_JIS").GetBytes("?")(0) 'パリティエラー時の文字
                .DiscardNull = False    ' Nullバイト破棄
                .RtsEnable = False      ' 送信要求フラグ
                .DtrEnable = True       ' データ端末レディフラグ
                .NewLine = vbCr         ' 改行コード
                .BaudRate = 19200       ' ポート速度
                .Parity = System.IO.Ports.Parity.None ' パリティなし
                .Open()
                AddMessage(" --- " & .PortName & "open")

            End With
        Catch ex As Exception
            ' Opening fails if the name is invalid or the port is busy; the handler leaves before
            ' anything is sent.
            AddMessage(_com.PortName & " is closed. (1)")
            comstts = 0
            Exit Sub
        End Try

        If _com.IsOpen = False Then
            AddMessage(_com.PortName & " is closed.")
            comstts = 0
            Exit Sub
        End If
        Dim sendcommandbyte(8) As Byte
        ProgressBar1.Maximum = 4
        For add = 0 To 4
            chrdata = addList(add)

            ' Every address frame is 12 bytes: seven fixed bytes, four address characters, and
            ' &HD, the same byte as the port's vbCr line ending.
            sendcommandbyte = New Byte(12 - 1) {}
            sendcommandbyte(0) = &H21
            sendcommandbyte(1) = &H31
            sendcommandbyte(2) = &H20
            sendcommandbyte(3) = &H53
            sendcommandbyte(4) = &H46
            sendcommandbyte(5) = &H31
            sendcommandbyte(6) = &H20
            ' Bytes 7 to 10 carry the first four characters of the address line. A shorter line was
            ' refused as a wrong file.
            sendcommandbyte(7) = CByte(Asc(chrdata.Substring(0, 1)))
            sendcommandbyte(8) = CByte(Asc(chrdata.Substring(1, 1)))
            sendcommandbyte(9) = CByte(Asc(chrdata.Substring(2, 1)))
            sendcommandbyte(10) = CByte(Asc(chrdata.Substring(3, 1)))
            sendcommandbyte(11) = &HD
            ' A short settle time suffices because only the short acknowledgement is expected
            ' here.
            readtime = 300


            chrdata = nwhostbyte(sendcommandbyte)
            If chrdata = "ok" Then
                ' The data block is sent only after this exact five-byte header. Any other reply is a
                ' failure, and nothing more is sent.
                If ackdata.Length >= 5 AndAlso (ackdata(0) = &H40 And ackdata(1) = &H31 And ackdata(2) = &H20 And ackdata(3) = &H30 And ackdata(4) = &HD) Then

                    ' The data frame is the 256 raw bytes with no prefix or terminator.
                    ReDim sendcommandbyte(255)
                    For data = 0 To 255

                        sendcommandbyte(data) = Convert.ToByte(Filedata(data, add), 16)
                    Next
                    ' Longer settle time to let the device finish handling a full block before its
                    ' reply is read.
                    readtime = 3050
                    ' Only a missing reply counts as failure here; the content of the reply to the
                    ' data block is not inspected.
                    chrdata = nwhostbyte(sendcommandbyte)
                    If chrdata = "ng" Then
                        MsgBox("Failed")
                        _com.Close()
                        AddMessage(" --- " & _com.PortName & "close")
                        Exit Sub
                    End If
                Else
                    MsgBox("Failed")
                    _com.Close()
                    AddMessage(" --- " & _com.PortName & "close")
                    Exit Sub
                End If

            ElseIf chrdata = "ng" Then
                MsgBox("Failed")
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            End If

            ' With Maximum set to 4, the bar reaches full when record index 4 is done.
            ProgressBar1.Value = add
        Next
        _com.Close()
        AddMessage(" --- " & _com.PortName & "close")
        MsgBox("Success")
        ProgressBar1.Value = 0
    End Sub


    ''' <summary>
    ''' Reads five 256-byte blocks from fixed addresses and saves them in the same Address/Data
    ''' layout that the write handlers parse. Each reply must start with the expected five-byte
    ''' header and hold at least 261 bytes. The port is opened before the address box is checked, so
    ''' the early exits close it again.
    ''' </summary>
    Private Sub Button_Read_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Read.Click


        txtMessage.Text = Nothing
        Dim sd_add As String
        Dim sendcommandbyte(8) As Byte
        Dim rd_data(255, 16) As String
        Dim add, data As Integer
        Dim rd As String
        add = 0
        data = 0
        Try
            With _com
                .PortName = cmbPortName.Text         ' 通信ポート
                .DataBits = 8           ' データビット
                .StopBits = System.IO.Ports.StopBits.One ' ストップビット
                .ReadBufferSize = 1024  ' 受信バッファサイズ
                .WriteBufferSize = 512  ' 送信バッファサイズ
                .ParityReplace = Encoding.GetEncoding("Shift_JIS").GetBytes("?")(0) 'パリティエラー時の文字
                .DiscardNull = False    ' Nullバイト破棄
                .RtsEnable = False      ' 送信要求フラグ
                .DtrEnable = True       ' データ端末レディフラグ
                .NewLine = vbCr         ' 改行コード
                .BaudRate = 19200       ' ポート速度
                .Parity = System.IO.Ports.Parity.None ' パリティなし
                .Open()
                AddMessage(" --- " & .PortName & "open")

            End With
        Catch ex As Exception
            AddMessage(_com.PortName & " is closed. (1)")
            comstts = 0
            Exit Sub
        End Try

        If _com.IsOpen = False Then
            AddMessage(_com.PortName & " is closed.")
            comstts = 0
            Exit Sub
        End If
        Dim i As Integer

        ProgressBar1.Maximum = 4

        ' The five addresses written into the saved file, in this order.
        Dim add_def(4) As String
        add_def(0) = "0000"
        add_def(1) = "0040"
        add_def(2) = "0AEA"
        add_def(3) = "14AA"
        add_def(4) = "154C"

        sd_add = TextBox_add.Text
        ' A value of one to four characters is accepted and left-padded, e.g. "12" becomes "0012";
        ' an empty box or "12345" stops the read. The loop below then sets sd_add to each entry of
        ' add_def in turn.
        If sd_add.Length = 0 Or sd_add.Length > 4 Then
            MsgBox("Address Errer")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        Else
            sd_add = sd_add.PadLeft(4, "0"c)
        End If

        Dim rcv_data As String = Nothing
        For add = 0 To 4
            sd_add = add_def(add)
            sendcommandbyte = New Byte(12 - 1) {}
            ' Same 12-byte shape as the address frame in Button_Write_Click, but with a different
            ' first byte.
            sendcommandbyte(0) = &H3F
            sendcommandbyte(1) = &H31
            sendcommandbyte(2) = &H20
            sendcommandbyte(3) = &H53
            sendcommandbyte(4) = &H46
            sendcommandbyte(5) = &H31
            sendcommandbyte(6) = &H20
            sendcommandbyte(7) = CByte(Asc(sd_add.Substring(0, 1)))
            sendcommandbyte(8) = CByte(Asc(sd_add.Substring(1, 1)))
            sendcommandbyte(9) = CByte(Asc(sd_add.Substring(2, 1)))
            sendcommandbyte(10) = CByte(Asc(sd_add.Substring(3, 1)))
            sendcommandbyte(11) = &HD
            readtime = 3000
            rd = nwhostbyte(sendcommandbyte)
            If rd = "ng" Then
                MsgBox("Failed")
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            ElseIf rd = "ok" Then
                If ackdata.Length >= 5 AndAlso (ackdata(0) = &H40 And ackdata(1) = &H31 And ackdata(2) = &H20 And ackdata(3) = &H30 And ackdata(4) = &HD) Then
                    ' Sent after a good header; chrcom returns as soon as this line is written.
                    chrcom("@1 0")
                Else
                    MsgBox("Failed")
                    ProgressBar1.Value = 0
                    _com.Close()
                    AddMessage(" --- " & _com.PortName & "close")
                    Exit Sub

                End If
            End If
            'データ取得

            For i = 5 To 260
                ' Skips the five header bytes: reply indexes 5 to 260 are the 256 data bytes, so
                ' the reply must be at least 261 bytes long. Padding works as in nwhostbyte,
                ' giving two uppercase hex digits.
                rd_data(i - 5, add) = ("00" & Hex(ackdata(i))).Substring(Hex(ackdata(i)).Length, 2)
            Next

            ' Builds one record per address: "Address", the address, "Data", then 256 hex lines.
            rcv_data = rcv_data & "Address" & vbCrLf & sd_add & vbCrLf & "Data" & vbCrLf

            For i = 0 To 255
                rcv_data = rcv_data & rd_data(i, add) & vbCrLf
            Next
            ProgressBar1.Value = add
        Next
        SaveFileDialog1.FileName = Nothing
        SaveFileDialog1.Filter = "txtファイル|*.txt"
        SaveFileDialog1.ShowDialog()
        If SaveFileDialog1.FileName = Nothing Then
            ' Cancelling the save discards the bytes already read and closes the port.
            MsgBox("kkkkk")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        End If
        Dim sw As System.IO.StreamWriter
        Dim truepath As String = SaveFileDialog1.FileName

        ' Creating and closing the file first empties it, so the append below writes into a fresh
        ' file.
        sw = System.IO.File.CreateText(truepath)
        sw.Close()

        sw = System.IO.File.AppendText(truepath)
        sw.Write(rcv_data)
        sw.Close()
        ProgressBar1.Value = 0
        _com.Close()
        AddMessage(" --- " & _com.PortName & "close")

    End Sub

    ''' <summary>
    ''' Opens the port, sends one text command through chrcom without checking its reply, and closes
    ''' the port again.
    ''' </summary>
    Private Sub Button_cedia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_cedia.Click

        Try
            With _com
                .PortName = cmbPortName.Text         ' 通信ポート
                .DataBits = 8           ' データビット
                .StopBits = System.IO.Ports.StopBits.One ' ストップビット
                .ReadBufferSize = 1024  ' 受信バッファサイズ
                .WriteBufferSize = 512  ' 送信バッファサイズ
                .ParityReplace = Encoding.GetEncoding("Shift_JIS").GetBytes("?")(0) 'パリティエラー時の文字
                .DiscardNull = False    ' Nullバイト破棄
                .RtsEnable = False      ' 送信要求フラグ
                .DtrEnable = True       ' データ端末レディフラグ
                .NewLine = vbCr         ' 改行コード
                .BaudRate = 19200       ' ポート速度
                .Parity = System.IO.Ports.Parity.None ' パリティなし
                .Open()
                AddMessage(" --- " & .PortName & "open")

            End With
        Catch ex As Exception
            AddMessage(_com.PortName & " is closed. (1)")
            comstts = 0
            Exit Sub
        End Try

        If _com.IsOpen = False Then
            AddMessage(_com.PortName & " is closed.")
            comstts = 0
            Exit Sub
        End If
        chrcom("!1 UAD 1")
        _com.Close()
        AddMessage(" --- " & _com.PortName & "close")

    End Sub

    ''' <summary>
    ''' Sends one fixed 9-byte frame that ends with &amp;HA instead of &amp;HD, ignores the reply,
    ''' and closes the port. Button_WriteDefault_Click sends the same frame as one of its steps.
    ''' </summary>
    Private Sub Button_compatible_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_compatible.Click
        Dim chr_FD() As Byte
        Dim ackstr As String
        Try
            With _com
                .PortName = cmbPortName.Text         ' 通信ポート
                .DataBits = 8           ' データビット
                .StopBits = System.IO.Ports.StopBits.One ' ストップビット
                .ReadBufferSize = 1024  ' 受信バッファサイズ
                .WriteBufferSize = 512  ' 送信バッファサイズ
                .ParityReplace = Encoding.GetEncoding("Shift_JIS").GetBytes("?")(0) 'パリティエラー時の文字
                .DiscardNull = False    ' Nullバイト破棄
                .RtsEnable = False      ' 送信要求フラグ
                .DtrEnable = True       ' データ端末レディフラグ
                .NewLine = vbCr         ' 改行コード
                .BaudRate = 19200       ' ポート速度
                .Parity = System.IO.Ports.Parity.None ' パリティなし
                .Open()
                AddMessage(" --- " & .PortName & "open")

            End With
        Catch ex As Exception
            AddMessage(_com.PortName & " is closed. (1)")
            comstts = 0
            Exit Sub
        End Try

        If _com.IsOpen = False Then
            AddMessage(_com.PortName & " is closed.")
            comstts = 0
            Exit Sub
        End If

        chr_FD = New Byte(9 - 1) {}
        chr_FD(0) = &H21
        chr_FD(1) = &H89
        chr_FD(2) = &H1
        chr_FD(3) = &H53
        chr_FD(4) = &H55
        chr_FD(5) = &H52
        chr_FD(6) = &H53
        chr_FD(7) = &H31
        chr_FD(8) = &HA
        readtime = 300
        ackstr = nwhostbyte(chr_FD)
        _com.Close()
        AddMessage(" --- " & _com.PortName & "close")


    End Sub

    Private Sub Label_add_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label_add.Click

    End Sub

    ''' <summary>
    ''' Writes default.txt from the startup directory in these steps: open the port, load and check
    ''' the file, query the device, send the same frame as Button_compatible_Click, wait 2 s, read
    ''' address "0000" for a header check, and wait 2 s. It then writes the five records, reads each
    ''' back, and compares the text. Any failure closes the port and stops. Success ends with the
    ''' same text command as Button_cedia_Click.
    ''' </summary>
    Private Sub Button_WriteDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_WriteDefault.Click

        Dim addList() As String
        Dim chrdata As String
        Dim wr_byte As Byte
        Dim add As Integer
        Dim data As Integer

        Dim truepath As String
        Dim chr_FD() As Byte
        Dim ackstr As String
        Try
            With _com
                .PortName = cmbPortName.Text         ' 通信ポート
                .DataBits = 8           ' データビット
                .StopBits = System.IO.Ports.StopBits.One ' ストップビット
                .ReadBufferSize = 1024  ' 受信バッファサイズ
                .WriteBufferSize = 512  ' 送信バッファサイズ
                .ParityReplace = Encoding.GetEncoding("Shift_JIS").GetBytes("?")(0) 'パリティエラー時の文字
                .DiscardNull = False    ' Nullバイト破棄
                .RtsEnable = False      ' 送信要求フラグ
                .DtrEnable = True       ' データ端末レディフラグ
                .NewLine = vbCr         ' 改行コード
                .BaudRate = 19200       ' ポート速度
                .Parity = System.IO.Ports.Parity.None ' パリティなし
                .Open()
                AddMessage(" --- " & .PortName & "open")

            End With
        Catch ex As Exception
            AddMessage(_com.PortName & " is closed. (1)")
            comstts = 0
            Exit Sub
        End Try

        If _com.IsOpen = False Then
            AddMessage(_com.PortName & " is closed.")
            comstts = 0
            Exit Sub
        End If

        ' The port is already open, so every exit from here on closes it as well.
        txtMessage.Text = Nothing
        add = 0
        data = 0

        truepath = moto_dy & "\default.txt"
        If My.Computer.FileSystem.FileExists(truepath) = False Then
            MsgBox("Not found default.txt.")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        End If
        Dim sr As New System.IO.StreamReader( _
            truepath, System.Text.Encoding.Default)
        Dim Filedata(255, 16) As String
        ReDim addList(4)
        chrdata = Nothing

        For add = 0 To 4
            chrdata = sr.ReadLine
            If chrdata <> "Address" Then
                MsgBox("Wrong File.")
                sr.Close()
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            End If
            chrdata = sr.ReadLine
            addList(add) = chrdata
            chrdata = sr.ReadLine

            If chrdata <> "Data" Or Len(addList(add)) < 4 Then
                MsgBox("Wrong File.")
                sr.Close()
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            End If
            For data = 0 To 255

                Try
                    chrdata = sr.ReadLine
                    wr_byte = Convert.ToByte(chrdata, 16)
                    Filedata(data, add) = chrdata
                Catch ex As Exception
                    MsgBox("Wrong File(2).")
                    sr.Close()
                    _com.Close()
                    AddMessage(" --- " & _com.PortName & "close")
                    Exit Sub
                End Try

            Next

        Next
        sr.Close()

        chr_FD = New Byte(6 - 1) {}
        chr_FD(0) = &H3F
        chr_FD(1) = &H89
        chr_FD(2) = &H1
        chr_FD(3) = &H53
        chr_FD(4) = &H43
        chr_FD(5) = &HA
        readtime = 300
        ackstr = nwhostbyte(chr_FD)
        ' Only a 13-byte reply is accepted; ackstr is not checked, so the length alone decides.
        If ackdata.Length <> 13 Then
            MsgBox("Failed")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        End If
        ' The twelfth of the 13 bytes decides whether the device reports the condition shown as
        ' "No Signal!".
        If ackdata(11) = &H30 Then
            ' Shrinks ackdata to one byte so the stale reply cannot satisfy a later header check.
            ReDim ackdata(0)
            MsgBox("Failed." + vbCrLf + "No Signal!")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        End If

        chr_FD = New Byte(9 - 1) {}
        chr_FD(0) = &H21
        chr_FD(1) = &H89
        chr_FD(2) = &H1
        chr_FD(3) = &H53
        chr_FD(4) = &H55
        chr_FD(5) = &H52
        chr_FD(6) = &H53
        chr_FD(7) = &H31
        chr_FD(8) = &HA
        readtime = 300
        ackstr = nwhostbyte(chr_FD)

        If ackstr = "ng" Then
            MsgBox("Failed")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        End If

        ' Blocks the UI thread for 2000 ms, giving the device time before the next frame.
        Dim lasttime = My.Computer.Clock.TickCount()
        While True
            If My.Computer.Clock.TickCount > lasttime + 2000 Then
                Exit While
            End If
        End While

        chr_FD = New Byte(12 - 1) {}
        chr_FD(0) = &H3F
        chr_FD(1) = &H31
        chr_FD(2) = &H20
        chr_FD(3) = &H53
        chr_FD(4) = &H46
        chr_FD(5) = &H31
        chr_FD(6) = &H20
        chr_FD(7) = &H30
        chr_FD(8) = &H30
        chr_FD(9) = &H30
        chr_FD(10) = &H30
        chr_FD(11) = &HD
        readtime = 3000
        ' Only the header of this reply is checked; its data bytes are not used.
        ackstr = nwhostbyte(chr_FD)
        If ackstr = "ng" Then
            MsgBox("Failed")
            _com.Close()
            AddMessage(" --- " & _com.PortName & "close")
            Exit Sub
        End If
        If ackstr = "ok" Then
            If ackdata.Length >= 5 AndAlso (ackdata(0) = &H40 And ackdata(1) = &H31 And ackdata(2) = &H20 And ackdata(3) = &H30 And ackdata(4) = &HD) Then
                chrcom("@1 0")
            Else
                MsgBox("Failed")
                ProgressBar1.Value = 0
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            End If

        End If

        lasttime = My.Computer.Clock.TickCount()
        While True
            If My.Computer.Clock.TickCount > lasttime + 2000 Then
                Exit While
            End If
        End While

        ' Replaced at the top of every loop pass, so this 9-byte array is never sent.
        chr_FD = New Byte(9 - 1) {}
        Dim ComChk(255, 16) As String
        ProgressBar1.Maximum = 4
        For add = 0 To 4
            chrdata = addList(add)
            chr_FD = New Byte(12 - 1) {}
            chr_FD(0) = &H21
            chr_FD(1) = &H31
            chr_FD(2) = &H20
            chr_FD(3) = &H53
            chr_FD(4) = &H46
            chr_FD(5) = &H31
            chr_FD(6) = &H20
            chr_FD(7) = CByte(Asc(chrdata.Substring(0, 1)))
            chr_FD(8) = CByte(Asc(chrdata.Substring(1, 1)))
            chr_FD(9) = CByte(Asc(chrdata.Substring(2, 1)))
            chr_FD(10) = CByte(Asc(chrdata.Substring(3, 1)))
            chr_FD(11) = &HD
            readtime = 300

            ackstr = nwhostbyte(chr_FD)
            If ackstr = "ok" Then
                ' Unlike Button_Write_Click, a different header skips this record without a
                ' message; the comparison after the read-back then fails for it unless the device
                ' already holds that data.
                If ackdata.Length >= 5 AndAlso (ackdata(0) = &H40 And ackdata(1) = &H31 And ackdata(2) = &H20 And ackdata(3) = &H30 And ackdata(4) = &HD) Then

                    ReDim chr_FD(255)
                    For data = 0 To 255

                        chr_FD(data) = Convert.ToByte(Filedata(data, add), 16)
                    Next
                    readtime = 3050
                    ackstr = nwhostbyte(chr_FD)
                    If ackstr = "ng" Then
                        MsgBox("Failed")
                        _com.Close()
                        AddMessage(" --- " & _com.PortName & "close")
                        Exit Sub
                    End If
                End If

            ElseIf ackstr = "ng" Then
                MsgBox("Failed")
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            End If

            ProgressBar1.Value = add
        Next
        ProgressBar1.Value = 0

        ' Reads back every written address with the same frame and header check as
        ' Button_Read_Click, storing the hex text in ComChk.
        For add = 0 To 4
            chrdata = addList(add)
            chr_FD = New Byte(12 - 1) {}
            chr_FD(0) = &H3F
            chr_FD(1) = &H31
            chr_FD(2) = &H20
            chr_FD(3) = &H53
            chr_FD(4) = &H46
            chr_FD(5) = &H31
            chr_FD(6) = &H20
            chr_FD(7) = CByte(Asc(chrdata.Substring(0, 1)))
            chr_FD(8) = CByte(Asc(chrdata.Substring(1, 1)))
            chr_FD(9) = CByte(Asc(chrdata.Substring(2, 1)))
            chr_FD(10) = CByte(Asc(chrdata.Substring(3, 1)))
            chr_FD(11) = &HD
            readtime = 3000
            ackstr = nwhostbyte(chr_FD)
            If ackstr = "ng" Then
                MsgBox("Failed")
                _com.Close()
                AddMessage(" --- " & _com.PortName & "close")
                Exit Sub
            End If
            If ackstr = "ok" Then
                If ackdata.Length >= 5 AndAlso (ackdata(0) = &H40 And ackdata(1) = &H31 And ackdata(2) = &H20 And ackdata(3) = &H30 And ackdata(4) = &HD) Then
                    chrcom("@1 0")
                Else
                    MsgBox("Failed")
                    ProgressBar1.Value = 0
                    _com.Close()
                    AddMessage(" --- " & _com.PortName & "close")
                    Exit Sub
                End If

            End If
            'データ取得
            Dim add_t As Integer
            For add_t = 5 To 260
                ' Produces two uppercase hex digits, so the text comparison below passes only when
                ' file lines use that form; "1a" or "A" in default.txt would fail against "1A" or
                ' "0A".
                ComChk(add_t - 5, add) = ("00" & Hex(ackdata(add_t))).Substring(Hex(ackdata(add_t)).Length, 2)
            Next

            ProgressBar1.Value = add
        Next

        ' Any single differing byte in any record fails the whole run.
        For add = 0 To 4


            For add_t As Integer = 0 To 255
                If ComChk(add_t, add) <> Filedata(add_t, add) Then
                    MsgBox("Failed")
                    _com.Close()
                    AddMessage(" --- " & _com.PortName & "close")
                    Exit Sub
                End If
            Next
        Next
        ' Sent only after all five records match.
        chrcom("!1 UAD 1")
        _com.Close()
        AddMessage(" --- " & _com.PortName & "close")
        MsgBox("Success")
        ProgressBar1.Value = 0
    End Sub
End Class
