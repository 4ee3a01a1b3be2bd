' Frames each argument as a command, logs it to Comm.log as sent and checks it as a received frame.
Module Example

    Sub Main(ByVal args() As String)

        Dim written As Boolean = False

        For Each arg As String In args
            Dim errPos As Integer = InNonAsciiChar(arg)
            Console.WriteLine(arg & ": InNonAsciiChar " & errPos)
            If errPos >= 0 Then Continue For

            Dim body As String = Chr(2) & arg & Chr(3)
            Dim frame As String = body & Right("0" & Hex(CalcSum(body)), 2) & vbCr
            WriteCommLog(frame, False)
            written = True

            Dim cmdData As String = GetCmdData(frame)
            Console.WriteLine("  frame " & DispCtrlCode(frame))
            Console.WriteLine("  CheckSum " & CheckSum(frame))
            Console.WriteLine("  GetCmdData " & cmdData)
            Console.WriteLine("  IsAlphabet " & IsAlphabet(cmdData(0)))
        Next

        ' CloseCommLog shows an error box when no log is open.
        If written Then CloseCommLog()

    End Sub

End Module
