''' <summary>
''' A form that reads and writes PLC registers through ModCom1, over the TCP connection that
''' OpenPortBtn opens with TCPconnect. Each read takes the start address from TextBox5 and the count
''' from TextBox6, then shows array slots 1 to 4 in TextBox1 to TextBox4. Each write takes the
''' address from Text1 and its first value from Text4. Every read and write reports into the shared
''' Label11, and only a return code of -1 counts as "Good resp".
''' </summary>
Public Class SimpleModbusSyncReadWrite
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub SimpleModbusSyncReadWrite_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The count comes from TextBox6 by implicit String-to-Short conversion, so text that is not
    ''' numeric throws InvalidCastException before the read is made.
    ''' </summary>
    Private Sub ReadPLC()
        Dim _RegAddress As String
        Dim _NumReg As Short
        Dim returncode As Short
        Dim ReadReg(10) As Int32

        _NumReg = TextBox6.Text
        _RegAddress = TextBox5.Text

        ' The status is cleared before the call, so if the call throws, the label stays empty
        ' rather than showing the last result.
        Label11.Text = ""
        returncode = ModCom1.ReadPLCtcp(_RegAddress, ReadReg, _NumReg)

        ' Only slots 1 to 4 of the 11-slot array (0 to 10) are shown, whatever count was asked
        ' for, and slot 0 is never displayed.
        TextBox1.Text = ReadReg(1)
        TextBox2.Text = ReadReg(2)
        TextBox3.Text = ReadReg(3)
        TextBox4.Text = ReadReg(4)
        If returncode = -1 Then
            Label11.Text = "Good resp"
        Else
            Label11.Text = "Bad resp"
        End If

    End Sub

    Private Sub ReadPLCbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadPLCbtn.Click

        ReadPLC()

    End Sub

    Private Sub WritePLCbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WritePLCbtn.Click
        WritePLC()
    End Sub

    Private Sub WritePLC()

        Dim _NumReg As Short
        Dim _RegAddress As String
        Dim _writeregs(10) As Int32
        Dim returncode As Short

        ' The write count is fixed at 1 here, and the first value is the Text4 text converted to
        ' Int32.
        _NumReg = 1
        _RegAddress = Text1.Text
        _writeregs(1) = Text4.Text
        _writeregs(2) = &H5678

        returncode = ModCom1.WritePLCtcp(_RegAddress, _writeregs, _NumReg)
        If returncode <> -1 Then
            Label11.Text = "Bad resp"
        Else
            Label11.Text = "Good resp"
        End If
    End Sub
    Private Sub WriteFloat()

        Dim _NumReg As Short
        Dim _RegAddress As String
        Dim _writeregsfloat(10) As Single
        Dim returncode As Short

        _NumReg = 1
        _RegAddress = Text1.Text
        ' Text4 is converted to Single, and a second value of 7.89 goes in slot 2.
        _writeregsfloat(1) = Text4.Text
        _writeregsfloat(2) = 7.89
        ' This replaces the 1 set above, so the count actually sent comes from TextBox7.
        _NumReg = TextBox7.Text

        returncode = ModCom1.WritePLCtcp(_RegAddress, _writeregsfloat, _NumReg)
        If returncode <> -1 Then
            Label11.Text = "Bad resp"
        Else
            Label11.Text = "Good resp"
        End If
    End Sub
    Private Sub WriteString()

        Dim _NumChar As Short
        Dim _RegAddress As String
        Dim _writeregsstring As String
        Dim returncode As Short

        ' The string write always passes a fixed length of 4 characters, whatever the length of
        ' the Text4 text.
        _NumChar = 4
        _RegAddress = Text1.Text
        _writeregsstring = Text4.Text

        returncode = ModCom1.WritePLCtcp(_RegAddress, _writeregsstring, _NumChar)
        If returncode <> -1 Then
            Label11.Text = "Bad resp"
        Else
            Label11.Text = "Good resp"
        End If
    End Sub

    Private Sub ReadFloat()
        Dim _RegAddress As String
        Dim _NumReg As Short
        Dim ReadReg(10) As Double
        Dim returncode As Short
        Dim ReadWordOrder As Short

        ' Unlike the other reads, this one uses a Double array and calls ReadPLC with an explicit
        ' word order, ioFloatLowByteFirst, instead of ReadPLCtcp.
        ReadWordOrder = ModCom1.WordOrder.ioFloatLowByteFirst

        _NumReg = TextBox6.Text
        _RegAddress = TextBox5.Text

        Label11.Text = ""
        returncode = ModCom1.ReadPLC(_RegAddress, ReadReg, _NumReg, ReadWordOrder)

        TextBox1.Text = ReadReg(1)
        TextBox2.Text = ReadReg(2)
        TextBox3.Text = ReadReg(3)
        TextBox4.Text = ReadReg(4)
        If returncode = -1 Then
            Label11.Text = "Good resp"
        Else
            Label11.Text = "Bad resp"
        End If

    End Sub

    Private Sub ReadString()
        Dim _RegAddress As String
        Dim _NumReg As Short
        ' The buffer starts as an empty string, and the text read back is shown only in TextBox1.
        Dim ReadReg As String = ""
        Dim returncode As Short

        _NumReg = TextBox6.Text
        _RegAddress = TextBox5.Text

        Label11.Text = ""
        returncode = ModCom1.ReadPLCtcp(_RegAddress, ReadReg, _NumReg)

        TextBox1.Text = ReadReg
        If returncode = -1 Then
            Label11.Text = "Good resp"
        Else
            Label11.Text = "Bad resp"
        End If

    End Sub

    Private Sub OpenPortBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenPortBtn.Click

        ModCom1.TCPconnect()

    End Sub

    Private Sub ReadFloatbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadFloatbtn.Click
        ' This repeats ReadPLC's steps with a Single array, so the four boxes show floating-point
        ' values.
        Dim _RegAddress As String
        Dim _NumReg As Short
        Dim ReadReg(10) As Single
        Dim returncode As Short

        _NumReg = TextBox6.Text
        _RegAddress = TextBox5.Text

        Label11.Text = ""
        returncode = ModCom1.ReadPLCtcp(_RegAddress, ReadReg, _NumReg)

        TextBox1.Text = ReadReg(1)
        TextBox2.Text = ReadReg(2)
        TextBox3.Text = ReadReg(3)
        TextBox4.Text = ReadReg(4)
        If returncode = -1 Then
            Label11.Text = "Good resp"
        Else
            Label11.Text = "Bad resp"
        End If
    End Sub

    Private Sub ReadStrBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadStrBtn.Click
        ReadString()

    End Sub

    Private Sub WriteFloatbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteFloatbtn.Click
        WriteFloat()
    End Sub

    Private Sub WriteStrbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteStrbtn.Click

        WriteString()
    End Sub
End Class
