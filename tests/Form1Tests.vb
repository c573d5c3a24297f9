' Each job run through Form1 as the program shows it, against the stand-in device in stubs/. The
' tests share the device and the startup folder, so they stay in this one class and run in turn.
Public Class Form1Tests
    Implements IDisposable

    Private Shared ReadOnly Addresses() As Integer = {&H0, &H40, &HAEA, &H14AA, &H154C}
    Private ReadOnly startup As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly forms As New List(Of Form1)

    Public Sub New()
        Environment.CurrentDirectory = startup
        IO.File.Delete("comsetting.txt")
        Device.Memory.Clear()
        Device.HasSignal = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form In forms.Where(Function(f) Not f.IsDisposed)
            form.Close()
        Next
        Environment.CurrentDirectory = startup
    End Sub

    Private Function Open() As Form1
        Dim form As New Form1
        forms.Add(form)
        form.Show()
        Return form
    End Function

    ' Clicks the button as a user would. A timer, whose ticks run inside the modal loop, answers
    ' each window that the job opens: the first file dialog gets the path and is accepted, any other
    ' window is closed.
    Private Sub Click(ByVal button As Button, Optional ByVal path As String = Nothing)
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick,
            Sub()
                For Each window In Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f IsNot Form1).ToArray()
                    If path IsNot Nothing AndAlso TypeOf window.ActiveControl Is ComboBox Then
                        window.ActiveControl.Text = path
                        path = Nothing
                        CType(window.AcceptButton, Button).PerformClick()
                    Else
                        window.Close()
                    End If
                Next
            End Sub
        answer.Start()
        button.Enabled = True
        Try
            button.PerformClick()
        Finally
            answer.Stop()
        End Try
    End Sub

    ' The port is free again when the next job can open it.
    Private Sub AssertPortFreed(ByVal form As Form1)
        Device.Uad = Nothing
        Click(form.Button_cedia)
        Assert.Equal("1", Device.Uad)
    End Sub

    ' The five-record layout of default.txt and of a saved file, with value(record, index) as data.
    Private Shared Function Blocks(ByVal value As Func(Of Integer, Integer, Byte)) As String
        Dim text As New System.Text.StringBuilder
        For record = 0 To 4
            text.Append("Address" & vbCrLf & Addresses(record).ToString("X4") & vbCrLf & "Data" & vbCrLf)
            For index = 0 To 255
                text.Append(value(record, index).ToString("X2") & vbCrLf)
            Next
        Next
        Return text.ToString()
    End Function

    Private Shared Function DeviceBlocks() As String
        Return Blocks(Function(record, index) Device.Block(Addresses(record))(index))
    End Function

    Private Shared Function Pattern(ByVal record As Integer, ByVal index As Integer) As Byte
        Return CByte((record * 37 + index) Mod 256)
    End Function

    <Fact>
    Public Sub StartListsThePortsAndTakesThePortFromComsetting()
        Dim form = Open()
        Assert.Equal(Enumerable.Range(1, 19).Select(Function(n) "COM" & n), form.cmbPortName.Items.Cast(Of String))
        Assert.Equal("COM1", form.cmbPortName.Text)
        form.Close()
        IO.File.WriteAllText("comsetting.txt", "COM7")
        Assert.Equal("COM7", Open().cmbPortName.Text)
    End Sub

    <Fact>
    Public Sub ClosingWritesThePortToComsettingInTheStartupFolder()
        Dim form = Open()
        form.cmbPortName.Text = "COM5"
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        form.Close()
        Assert.Equal("COM5", IO.File.ReadAllText(IO.Path.Combine(startup, "comsetting.txt")))
    End Sub

    <Fact>
    Public Sub WriteDefaultWritesDefaultTxtAndSendsUad()
        Device.Uad = Nothing
        Click(Open().Button_WriteDefault)
        Assert.Equal(IO.File.ReadAllText("default.txt"), DeviceBlocks())
        Assert.Equal("1", Device.Uad)
    End Sub

    ' default.txt missing, with a short address line, then with an address the device refuses. After
    ' each click the next default.txt is written, which fails while a reader still holds the file;
    ' the last one is the original.
    <Fact>
    Public Sub WriteDefaultStopsOnAWrongDefaultTxtAndFreesPortAndFile()
        Dim original = IO.File.ReadAllText("default.txt")
        IO.File.Delete("default.txt")
        For Each content In {original.Replace("0040", "40"), original.Replace("0AEA", "0AEX"), original}
            Dim form = Open()
            Click(form.Button_WriteDefault)
            AssertPortFreed(form)
            IO.File.WriteAllText("default.txt", content)
        Next
    End Sub

    <Fact>
    Public Sub WriteDefaultWritesNothingWithoutSignal()
        Device.HasSignal = False
        Dim before = DeviceBlocks()
        Click(Open().Button_WriteDefault)
        Assert.Equal(before, DeviceBlocks())
    End Sub

    <Fact>
    Public Sub WriteSendsTheFileBlocks()
        Dim path = IO.Path.GetFullPath("write.txt")
        IO.File.WriteAllText(path, Blocks(AddressOf Pattern))
        Click(Open().Button_Write, path)
        Assert.Equal(Blocks(AddressOf Pattern), DeviceBlocks())
    End Sub

    ' A port with no device, then an address the device refuses, after which nothing more is written.
    <Fact>
    Public Sub WriteStopsWhenTheDeviceFailsAndFreesThePort()
        Dim path = IO.Path.GetFullPath("refused.txt")
        IO.File.WriteAllText(path, Blocks(AddressOf Pattern).Replace("0AEA", "0AEX"))
        Dim form = Open()
        form.cmbPortName.Text = "COM2"
        Click(form.Button_Write, path)
        form.cmbPortName.Text = "COM1"
        AssertPortFreed(form)
        Click(form.Button_Write, path)
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 256), Device.Block(&H14AA))
        AssertPortFreed(form)
    End Sub

    <Fact>
    Public Sub WriteSendsNothingFromAMalformedFile()
        Dim path = IO.Path.GetFullPath("wrong.txt")
        IO.File.WriteAllText(path, Blocks(AddressOf Pattern).Replace("Data", "Date"))
        Dim form = Open()
        Click(form.Button_Write, path)
        Assert.DoesNotContain("[SEND]", form.txtMessage.Text)
        Assert.Equal(Blocks(Function(record, index) &HFF), DeviceBlocks())
    End Sub

    <Fact>
    Public Sub ReadSavesTheDeviceBlocks()
        For record = 0 To 4
            For index = 0 To 255
                Device.Block(Addresses(record))(index) = Pattern(record, index)
            Next
        Next
        Dim path = IO.Path.GetFullPath("read.txt")
        IO.File.Delete(path)
        Click(Open().Button_Read, path)
        Assert.Equal(Blocks(AddressOf Pattern), IO.File.ReadAllText(path))
    End Sub

    <Fact>
    Public Sub ReadWithoutStartAddressReadsNothing()
        Dim form = Open()
        form.TextBox_add.Text = ""
        Click(form.Button_Read)
        Assert.DoesNotContain("[SEND]", form.txtMessage.Text)
        AssertPortFreed(form)
    End Sub

    <Fact>
    Public Sub CediaSendsUad()
        Device.Uad = Nothing
        Click(Open().Button_cedia)
        Assert.Equal("1", Device.Uad)
    End Sub

    <Fact>
    Public Sub CompatibleSetsCompatibleMode()
        Device.Compatible = False
        Click(Open().Button_compatible)
        Assert.True(Device.Compatible)
    End Sub
End Class
