''' <summary>
''' Tests the frame helpers in Module1: checksum calculation and checking, command extraction,
''' character checks, control-code display and the Comm.log writer. The log test uses Comm.log in
''' the working folder. It ends by swapping the file for a folder, which it removes again in
''' Finally.
''' </summary>
Public Class Module1Tests

    Private Shared ReadOnly STX As String = Chr(2)
    Private Shared ReadOnly ETX As String = Chr(3)

    <Fact>
    Public Sub CalcSumOfBytesIsLowByteOfNegatedSum()
        Dim data() As Byte = {&H1, &H2}
        ' The sum 1 + 2 = 3 negated is -3, and its low byte is &HFD.
        Assert.Equal(&HFD, Module1.CalcSum(data, 2))
    End Sub

    <Fact>
    Public Sub CalcSumFormsAgreeOnAsciiText()
        Dim text As String = STX & "123456789OBR" & ETX
        Dim data() As Byte = Encoding.ASCII.GetBytes(text)
        Assert.Equal(Module1.CalcSum(data, data.Length), Module1.CalcSum(text))
    End Sub

    <Fact>
    Public Sub CheckSumAcceptsMatchingFrame()
        ' A plus ETX is &H41 + &H03 = &H44, and the low byte of its negation is &HBC, so the
        ' digits BC match.
        Assert.True(Module1.CheckSum("A" & ETX & "BC" & vbCr))
    End Sub

    <Fact>
    Public Sub CheckSumRejectsMissingEtxShortTailAndWrongSum()
        Assert.False(Module1.CheckSum("ABC" & vbCr))
        Assert.False(Module1.CheckSum("A" & ETX & "BC"))
        Assert.False(Module1.CheckSum("A" & ETX & "BD" & vbCr))
    End Sub

    <Fact>
    Public Sub GetCmdDataTakesArgumentLessFirstNineCharacters()
        ' The nine characters after STX are skipped and the text stops at ETX, which leaves OBR.
        Assert.Equal("OBR", Module1.GetCmdData(STX & "123456789OBR" & ETX & "3B" & vbCr))
    End Sub

    <Fact>
    Public Sub InNonAsciiCharFindsIllegalCharacterOrMinusOne()
        ' The index is zero-based and points at Chr(1), the first illegal character, even though
        ' the accented letter after it is illegal too.
        Assert.Equal(2, Module1.InNonAsciiChar("AB" & Chr(1) & "C" & ChrW(&HE9)))
        Assert.Equal(-1, Module1.InNonAsciiChar("OBR 01~"))
    End Sub

    <Fact>
    Public Sub IsAlphabetTakesLettersOfBothCases()
        Assert.True(Module1.IsAlphabet("a"c))
        Assert.True(Module1.IsAlphabet("Z"c))
        Assert.False(Module1.IsAlphabet("1"c))
    End Sub

    <Fact>
    Public Sub DispCtrlCodeNamesControlCodes()
        Assert.Equal("[STX]A[ETX]", Module1.DispCtrlCode(STX & "A" & ETX))
    End Sub

    <Fact>
    Public Sub DispCtrlCodeKeepsCrAndShowsOtherCodesAsHex()
        ' CR is kept as it is, while LF and &H1F become two hex digits each.
        Assert.Equal("A" & vbCr & "0A1F", Module1.DispCtrlCode("A" & vbCr & vbLf & Chr(&H1F)))
    End Sub

    <Fact>
    Public Sub WriteCommLogAppendsSentAndReceivedLines()
        ' The writer appends, so the old log is removed to get exactly two lines.
        File.Delete("Comm.log")
        Assert.True(Module1.WriteCommLog(STX & "OBR" & ETX, False))
        Assert.True(Module1.WriteCommLog("RSP" & ETX, True))
        Assert.True(Module1.CloseCommLog())
        Dim lines() As String = File.ReadAllLines("Comm.log")
        Assert.Equal(2, lines.Length)
        ' '>' marks a sent frame and '<' a received one.
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3} > \[STX\]OBR\[ETX\]$", lines(0))
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3} < RSP\[ETX\]$", lines(1))

        ' A folder in the log's place keeps it from opening; a timer closes the error box.
        File.Delete("Comm.log")
        Directory.CreateDirectory("Comm.log")
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
        ' Closing the first open form dismisses the error box, which would otherwise block the
        ' test.
        AddHandler closer.Tick, Sub() System.Windows.Forms.Application.OpenForms(0).Close()
        closer.Start()
        Try
            Assert.False(Module1.WriteCommLog("OBR", False))
        Finally
            closer.Dispose()
            Directory.Delete("Comm.log")
        End Try
    End Sub

End Class
