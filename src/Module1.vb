' Computes and checks one-byte checksums for frames that use ASCII control characters, renders
' control codes in readable form, and appends timestamped send and receive lines to a log file.
' WriteCommLog calls OpenCommLog on every write, formats the text with DispCtrlCode, and writes
' through the shared writer. The stream and writer fields stay open between calls until
' CloseCommLog clears them.
Imports System.IO
Imports System.Text

Module Module1

    ' 制御コード定数定義
    Private Const C_SOH As Integer = &H1
    Private Const C_STX As Integer = &H2
    Private Const C_ETX As Integer = &H3
    Private Const C_EOT As Integer = &H4
    Private Const C_ENQ As Integer = &H5
    Private Const C_ACK As Integer = &H6
    Private Const C_DLE As Integer = &H10
    Private Const C_NAK As Integer = &H15
    Private Const C_SYN As Integer = &H16
    Private Const C_ETB As Integer = &H17
    Private Const C_CR As Integer = &HD
    Private Const C_SUB As Integer = &H1A

    ' 通信/送受信ログファイル関連
    Private Const logFName = "Comm.log"
    Private fsCommLog As FileStream
    Private writerCommLog As StreamWriter

    ''' <summary>
    ''' チェックサム計算処理
    ''' </summary>
    ''' <param name="data">計算対象データバイト列</param>
    ''' <param name="len">計算バイト長</param>
    ''' <returns></returns>
    Public Function CalcSum(ByRef data() As Byte, ByVal len As Integer) As Integer

        Dim i As Integer
        Dim sumData As Integer = 0

        ' チェックサムの計算
        For i = 0 To len - 1
            sumData -= data(i)
        Next i

        sumData = sumData And &HFF
        Return sumData

    End Function

    ''' <summary>
    ''' チェックサム計算処理
    ''' </summary>
    ''' <param name="strCmd">計算対象文字列</param>
    ''' <returns></returns>
    Public Function CalcSum(ByRef strCmd As String) As Integer

        Dim i As Integer
        Dim sumData As Integer = 0

        ' チェックサムの計算
        For i = 0 To strCmd.Length - 1
            sumData -= Asc(strCmd(i))
        Next i

        sumData = sumData And &HFF
        Return sumData

    End Function

    ''' <summary>
    ''' チェックサム検査処理
    ''' </summary>
    ''' <param name="strCmd">検査対象文字列</param>
    ''' <returns>True:正常 / Flase:異常</returns>
    Public Function CheckSum(ByRef strCmd As String) As Boolean

        Dim i As Integer
        Dim sumData As Integer
        Dim chkFlg As Boolean = False

        sumData = 0

        ' チェックサムの計算, 検査
        For i = 0 To strCmd.Length - 1

            sumData -= Asc(strCmd(i))
            ' The sum deliberately includes the ETX itself, then stops there; anything after it is
            ' the transmitted checksum and is not summed.
            If strCmd(i) = Chr(C_ETX) Then
                ' Requires at least three characters after the ETX: the two hex checksum digits
                ' and one more. Shorter tails leave chkFlg False.
                If (i + 4 <= strCmd.Length) Then
                    sumData = sumData And &HFF
                    ' The two characters after ETX are parsed as hex through Val, so "7D" becomes
                    ' 125 and is compared with the masked sum.
                    If (sumData = Val("&H" & strCmd.Substring(i + 1, 2))) Then
                        chkFlg = True
                    End If
                End If
                Exit For
            End If

        Next i

        Return chkFlg

    End Function

    ''' <summary>
    ''' 受信データ取得処理
    ''' </summary>
    ''' <param name="strCmd">コマンド文字列</param>
    ''' <returns>コマンドデータ</returns>
    Public Function GetCmdData(ByRef strCmd As String) As String
        ' Drops the first 10 and the last 4 characters, so a 20-character frame yields 6
        ' characters. Input shorter than 14 characters throws.
        Return strCmd.Substring(10, strCmd.Length - 14)
    End Function

    ' 入力データ(OBR, RSP, SRなど)に不正文字が含まれるかのチェック
    ' 戻り値:
    '   -1     ==> 不正文字を含まない
    '   0以上 ==> 不正文字を含む(0始まりの不正文字位置)
    Public Function InNonAsciiChar(ByVal str As String) As Integer

        Dim i As Integer
        Dim c As Char
        Dim err_pos As Integer = -1

        If str.Length > 0 Then
            For i = 0 To str.Length - 1

                c = str.Chars(i)
                If Asc(c) < &H20 Or Asc(c) > &H7E Then
                    err_pos = i
                    Exit For
                End If

            Next i
        End If

        Return err_pos

    End Function

    Public Function IsAlphabet(ByVal c As Char) As Boolean

        Dim achar As Integer

        ' Uppercasing first makes lowercase letters count too, so only A–Z and a–z pass the range
        ' test.
        achar = Asc(CStr(c).ToUpper)
        If achar < &H41 Or achar > &H5A Then
            Return False
        End If

        Return True

    End Function

    Public Function DispCtrlCode(ByVal pbyData As String) As String

        Dim nLen As Integer
        Dim i As Integer
        Dim c As Char
        Dim str As String = ""

        ' Mid and Len are 1-based, hence the loop from 1 to nLen.
        nLen = Len(pbyData)
        For i = 1 To nLen

            c = CChar(Mid(pbyData, i, 1))

            If Asc(c) >= &H20 And Asc(c) <= &H7E Then
                str &= c
            Else

                Select Case Asc(c)
                    Case C_SOH
                        str &= "[SOH]"
                    Case C_STX
                        str &= "[STX]"
                    Case C_ETX
                        str &= "[ETX]"
                    Case C_EOT
                        str &= "[EOT]"
                    Case C_ENQ
                        str &= "[ENQ]"
                    Case C_ACK
                        str &= "[ACK]"
                    Case C_DLE
                        str &= "[DLE]"
                    Case C_NAK
                        str &= "[NAK]"
                    Case C_SYN
                        str &= "[SYN]"
                    Case C_ETB
                        str &= "[ETB]"
                    Case C_CR
                        ' CR is kept as a real carriage return rather than a bracketed tag.
                        str &= vbCr
                    Case C_SUB
                        str &= "[SUB]"
                    Case Else
                        ' Unnamed codes become two hex digits, and the "0" pads single digits, so
                        ' 0x07 becomes "07".
                        str &= Right("0" & Hex(Asc(Mid(pbyData, i, 1))), 2)
                End Select

            End If
        Next i

        Return str

    End Function

    Public Function OpenCommLog() As Boolean

        Try
            ' Each handle is created only while it is Nothing, so repeated calls reuse the open
            ' file. FileMode.Append creates the relative file in the current directory if it is
            ' missing.
            If (fsCommLog Is Nothing) Then
                fsCommLog = New FileStream(logFName, FileMode.Append)
            End If

            If (writerCommLog Is Nothing) Then
                writerCommLog = New StreamWriter(fsCommLog, Encoding.Default)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' Both fields are cleared on failure, so the next call retries from scratch.
            writerCommLog = Nothing
            fsCommLog = Nothing
            Return False
        End Try

        Return True

    End Function

    Public Function CloseCommLog() As Boolean

        Try
            ' Closing the StreamWriter also closes the FileStream beneath it. If the log was never
            ' opened, this throws, and the call returns False.
            writerCommLog.Close()
            writerCommLog = Nothing

            fsCommLog = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True

    End Function

    Public Function WriteCommLog(ByVal str As String, ByVal dirRecv As Boolean) As Boolean

        If OpenCommLog() Then

            Dim wtStr As String
            ' The timestamp has millisecond precision, and the direction marker is " < " for
            ' received data and " > " for sent data. For example, 2 and 3 around ABC are written
            ' as "[STX]ABC[ETX]".
            wtStr = Format(Now(), "yyyy/MM/dd HH:mm:ss.fff")

            If (dirRecv) Then
                wtStr &= " < "
            Else
                wtStr &= " > "
            End If
            wtStr &= DispCtrlCode(str)

            Try
                writerCommLog.WriteLine(wtStr)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

        Else
            Return False
        End If

        Return True

    End Function

End Module
