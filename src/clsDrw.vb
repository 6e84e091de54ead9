''' <summary>
''' Sends fixed command buffers to numbered HID devices and reads their replies through one shared
''' clsHid instance. MsgDrawer and MsgDrwOpt send a ten-byte command to a device number parsed from
''' text, and MsgStatus reads into StatusText. DrwOpenStat, DrwIDSet and DrwIDSeNoGet first call
''' FindHidDevice to fill a device table, count its non-negative entries, and then query each index.
''' Byte 10 of each reply is treated as the device's zero-based ID, and bytes from 2 onward are
''' joined into a digit string. Results return through exitCode, where 9 marks a failure or any
''' caught exception.
''' </summary>
Public Class clsDrw

    ''' <summary>
    ''' There is one clsHid per clsDrw, so values written to it, such as tSleep in MsgStatus and
    ''' DevANumB in DrwOpenStat, carry over to later calls on the same object.
    ''' </summary>
    Private myHid As New clsHid
    ''' <summary>
    ''' Each DrwIDSeNoGet call that reaches the end adds one snapshot here, and nothing in this
    ''' class clears it.
    ''' </summary>
    Public lstIDSeNo As New List(Of clsIDSeNo)

    Public Sub MsgDrawer(ByVal USBNo As String)
        Dim cmdlength, k As Integer
        Dim cmd(9) As Byte
        Dim MS As String = ""
        k = 0
        Dim timeout As Integer = 0
        Dim DevANum As Integer = 0

        ' The command has 1 at positions 0, 1 and 8; MsgDrwOpt uses the same layout but starts
        ' with 3.
        cmd(0) = 1
        cmd(1) = 1
        cmd(2) = 0
        cmd(3) = 0
        cmd(4) = 0
        cmd(5) = 0
        cmd(6) = 0
        cmd(7) = 0
        cmd(8) = 1
        cmd(9) = 0
        ' Integer.Parse throws on non-numeric text, and nothing here catches it, so the exception
        ' reaches the caller.
        k = Integer.Parse(USBNo)
        myHid.RWHid(cmd, 0, MS, cmdlength, k, timeout, DevANum)
    End Sub

    Public Sub MsgStatus(ByVal USBNo As String, ByRef StatusText As String, ByVal stFlag As Integer, ByVal tSleep As Integer)
        Dim k, cmdlength As Integer
        Dim cmd(12) As Byte
        k = 0
        Dim DevANum As Integer = 0

        cmd(0) = 0

        k = Integer.Parse(USBNo)
        ' This is set before RWHid so the pause is in place for this read, and it stays set on
        ' myHid afterward.
        myHid.tSleep = tSleep
        ' Mode 1 is used with command byte 0, and stFlag fills the slot where MsgDrawer passes its
        ' timeout. StatusText is ByRef, so whatever RWHid writes there reaches the caller.
        myHid.RWHid(cmd, 1, StatusText, cmdlength, k, stFlag, DevANum)
    End Sub

    Public Sub MsgDrwOpt(ByVal USBNo As String, ByVal stFlag As Integer)
        Dim cmdlength, k As Integer
        Dim cmd(9) As Byte
        Dim MS As String = ""
        k = 0
        Dim DevANum As Integer = 0

        cmd(0) = 3
        cmd(1) = 1
        cmd(2) = 0
        cmd(3) = 0
        cmd(4) = 0
        cmd(5) = 0
        cmd(6) = 0
        cmd(7) = 0
        cmd(8) = 1
        cmd(9) = 0
        k = Integer.Parse(USBNo)
        ' Unlike MsgDrawer, which passes a zero timeout, this method passes the caller's stFlag in
        ' that slot.
        myHid.RWHid(cmd, 0, MS, cmdlength, k, stFlag, DevANum)
    End Sub

    Public Sub DrwOpenStat(ByVal ID As Integer, ByVal StFlg As Integer, ByRef exitCode As Integer)
        Dim cmdlength As Integer
        Dim hNum(15) As Integer
        Dim cmd(10) As Byte
        Dim DevM(9) As Byte
        Dim MS As String = ""
        Dim hNum1(128) As Integer
        Dim SeNo(15) As String
        Dim i, j, Cnt, k1 As Integer
        Dim CntHid As IntPtr
        Dim bNum(15) As Integer
        Dim bNum1(15) As Integer
        Dim SeNoCnt As Integer
        ' 255 marks an unqueried slot, so such a slot never matches a caller ID from 1 to 255 (ID
        ' - 1 of 0 to 254).
        bNum(0) = 255
        bNum(1) = 255
        bNum(2) = 255
        bNum(3) = 255
        bNum(4) = 255
        bNum(5) = 255
        bNum(6) = 255
        bNum(7) = 255
        bNum(8) = 255
        bNum(9) = 255
        bNum(10) = 255
        bNum(11) = 255
        bNum(12) = 255
        bNum(13) = 255
        bNum(14) = 255
        bNum(15) = 255
        bNum1(0) = 255
        bNum1(1) = 255
        bNum1(2) = 255
        bNum1(3) = 255
        bNum1(4) = 255
        bNum1(5) = 255
        bNum1(6) = 255
        bNum1(7) = 255
        bNum1(8) = 255
        bNum1(9) = 255
        bNum1(10) = 255
        bNum1(11) = 255
        bNum1(12) = 255
        bNum1(13) = 255
        bNum1(14) = 255
        bNum1(15) = 255

        Dim timeout As Integer = 9
        Dim ChkCnt As Integer = -1
        Dim ck As Integer
        Dim DevID(5) As Integer
        Dim CntIDNo As Integer = 0
        Try
            myHid.FindHidDevice(CntHid, cmdlength, hNum1)
            myHid.DevANumB = hNum1
            ' This counts non-negative entries in the first 128 slots. ChkCnt ends one below that
            ' count, so it is the highest index queried, and -1 means nothing was found.
            For i = 0 To &H7F
                If hNum1(i) >= 0 Then
                    ChkCnt = ChkCnt + 1
                End If
                Console.WriteLine("k=" + i.ToString() + "  " & hNum1(i))
            Next
            If ChkCnt < 0 Then
                exitCode = 9
                Exit Sub
            End If
            ' Queries are limited to indexes 0 to 5, which matches the six slots of DevID.
            If ChkCnt >= 6 Then
                ChkCnt = 5
            End If
            For j = 0 To ChkCnt

                ' exitCode is ByRef and is also handed to RWHid, so a 9 from an earlier query, or
                ' one passed in by the caller, stops the scan. If no device matched by then, the
                ' method returns 9.
                If exitCode = 9 Then
                    Exit For
                End If
                myHid.RWHid(cmd, 1, MS, cmdlength, j, hNum(j), exitCode)
                For Cnt = 0 To 8
                    SeNo(j) = SeNo(j) + cmd(Cnt + 2).ToString
                Next
                ' Byte 10 holds the stored ID in zero-based form, so a caller ID of 3 matches a
                ' reply byte of 2.
                bNum1(j) = cmd(10)
                bNum(j) = cmd(10)
                'ID
                If ID - 1 = bNum1(j) Then
                    CntIDNo = CntIDNo + 1
                End If
            Next
            If CntIDNo = 0 Then
                exitCode = 9
                Exit Sub
            End If
            Array.Sort(bNum)
            SeNoCnt = 0
            ' Matching indexes are collected in query order from bNum1, because bNum was sorted in
            ' place.
            For k1 = 0 To 5
                'ID
                If bNum1(k1) = ID - 1 Then
                    DevID(SeNoCnt) = k1
                    SeNoCnt = SeNoCnt + 1
                End If
            Next
            ' With StFlg 0, each matching device gets its own reply bytes 2 to 10 sent back behind
            ' a leading 1. The code then waits 400 ms and rereads the status. When several devices
            ' match, the last one's status is the result.
            If StFlg = 0 Then
                For ck = 0 To SeNoCnt - 1
                    myHid.RWHid(cmd, 1, MS, cmdlength, DevID(ck), hNum(DevID(ck)), exitCode)
                    DevM(0) = 1
                    DevM(1) = cmd(2)
                    DevM(2) = cmd(3)
                    DevM(3) = cmd(4)
                    DevM(4) = cmd(5)
                    DevM(5) = cmd(6)
                    DevM(6) = cmd(7)
                    DevM(7) = cmd(8)
                    DevM(8) = cmd(9)
                    DevM(9) = cmd(10)
                    myHid.RWHid(DevM, 0, MS, cmdlength, DevID(ck), hNum(DevID(ck)), exitCode)
                    System.Threading.Thread.Sleep(400)
                    If exitCode = 9 Then
                        Exit Sub
                    End If
                    ' Here timeout goes in the last slot instead of exitCode, so the result comes
                    ' from cmd(1) alone.
                    myHid.RWHid(cmd, 1, MS, cmdlength, DevID(ck), hNum(DevID(ck)), timeout)
                    ' Reply byte 1 maps 0 to 0, 1 to 1, and any other value to 9.
                    If cmd(1) = 0 Then
                        exitCode = 0
                    ElseIf cmd(1) = 1 Then
                        exitCode = 1
                    Else
                        exitCode = 9
                    End If
                Next
            Else

                ' Any nonzero StFlg only reads the first matching device, with no write.
                myHid.RWHid(cmd, 1, MS, cmdlength, DevID(0), hNum(DevID(0)), exitCode)
                If cmd(1) = 0 Then
                    exitCode = 0
                ElseIf cmd(1) = 1 Then
                    exitCode = 1
                Else
                    exitCode = 9
                End If
                ' A result of 0 still becomes 9 when myHid._lstDevHid has no entries.
                If myHid._lstDevHid.Count < 1 And exitCode = 0 Then
                    exitCode = 9
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            exitCode = 9
        End Try
    End Sub

    ''' <summary>
    ''' This writes a new ID into the device whose current ID byte equals UsbNo - 1.
    ''' </summary>
    Public Sub DrwIDSet(ByVal UsbNo As Integer, ByVal ID As Integer, ByRef exitCode As Integer)
        Dim cmdlength, k As Integer
        Dim hNum(4) As Integer
        Dim cmd(10) As Byte
        Dim DevM(9) As Byte
        Dim MS As String = ""
        Dim hNum1(128) As Integer
        Dim SeNo(15) As String
        Dim i, j, Cnt, CntIDNo, DevNo As Integer
        Dim CntHid As IntPtr
        Dim bNum(15) As Integer
        Dim bNum1(15) As Integer
        bNum(0) = 255
        bNum(1) = 255
        bNum(2) = 255
        bNum(3) = 255
        bNum(4) = 255
        bNum(5) = 255
        bNum(6) = 255
        bNum(7) = 255
        bNum(8) = 255
        bNum(9) = 255
        bNum(10) = 255
        bNum(11) = 255
        bNum(12) = 255
        bNum(13) = 255
        bNum(14) = 255
        bNum(15) = 255
        bNum1(0) = 255
        bNum1(1) = 255
        bNum1(2) = 255
        bNum1(3) = 255
        bNum1(4) = 255
        bNum1(5) = 255
        bNum1(6) = 255
        bNum1(7) = 255
        bNum1(8) = 255
        bNum1(9) = 255
        bNum1(10) = 255
        bNum1(11) = 255
        bNum1(12) = 255
        bNum1(13) = 255
        bNum1(14) = 255
        bNum1(15) = 255
        Dim ChkCnt As Integer = -1
        CntIDNo = 0
        Try
            myHid.FindHidDevice(CntHid, cmdlength, hNum1)
            'ID
            For i = 0 To &H7F
                If hNum1(i) >= 0 Then
                    ChkCnt = ChkCnt + 1
                End If
            Next
            ' ChkCnt is not capped here. hNum has five slots, so a sixth device index throws, and
            ' the catch turns that into 9.
            For j = 0 To ChkCnt

                If exitCode = 9 Then
                    Exit For
                End If
                myHid.RWHid(cmd, 1, MS, cmdlength, j, hNum(j), exitCode)
                For Cnt = 0 To 8
                    SeNo(j) = SeNo(j) + cmd(Cnt + 2).ToString
                Next
                bNum1(j) = cmd(10)
                bNum(j) = cmd(10)

                If UsbNo - 1 = bNum1(j) Then
                    CntIDNo = CntIDNo + 1
                End If
            Next
            If CntIDNo = 0 Then
                exitCode = 9
                Exit Sub
            End If
            'ID
            If ChkCnt >= 1 Then
                exitCode = 9
                Exit Sub
            End If
            Array.Sort(bNum)
            For k = 0 To ChkCnt
                If bNum1(k) = UsbNo - 1 Then
                    DevNo = k
                End If
            Next
            myHid.RWHid(cmd, 1, MS, cmdlength, DevNo, hNum(DevNo), exitCode)
            ' The write buffer starts with 0, unlike the 1 used in DrwOpenStat, and then copies
            ' reply bytes 2 to 10.
            DevM(0) = 0
            DevM(1) = cmd(2)
            DevM(2) = cmd(3)
            DevM(3) = cmd(4)
            DevM(4) = cmd(5)
            DevM(5) = cmd(6)
            DevM(6) = cmd(7)
            DevM(7) = cmd(8)
            DevM(8) = cmd(9)
            DevM(9) = cmd(10)
            'ID
            DevM(9) = CByte(ID - 1)
            myHid.RWHid(DevM, 0, MS, cmdlength, DevNo, hNum(0), exitCode)
        Catch ex As Exception
            exitCode = 9
        End Try
    End Sub

    ''' <summary>
    ''' This fills the caller's IDNo and SeNo, one entry per device index, and appends a snapshot to
    ''' lstIDSeNo. Both arrays need at least as many slots as there are devices, or the index error
    ''' ends as 9.
    ''' </summary>
    Public Sub DrwIDSeNoGet(ByRef IDNo() As Integer, ByRef SeNo() As String, ByRef exitCode As Integer)

        Dim cmdlength As Integer
        Dim hNum(15) As Integer
        Dim cmd(10) As Byte
        Dim MS As String = ""

        Dim hNum1(128) As Integer
        Dim i As Integer
        Dim CntHid As IntPtr
        Dim bNum1(15) As Integer
        bNum1(0) = 255
        bNum1(1) = 255
        bNum1(2) = 255
        bNum1(3) = 255
        bNum1(4) = 255
        bNum1(5) = 255
        bNum1(6) = 255
        bNum1(7) = 255
        bNum1(8) = 255
        bNum1(9) = 255
        bNum1(10) = 255
        bNum1(11) = 255
        bNum1(12) = 255
        bNum1(13) = 255
        bNum1(14) = 255
        bNum1(15) = 255

        Dim ChkCnt As Integer = -1
        Try
            myHid.FindHidDevice(CntHid, cmdlength, hNum1)
            For i = 0 To &H7F
                If hNum1(i) >= 0 Then
                    ChkCnt = ChkCnt + 1
                End If

            Next
            Dim j, Cnt As Integer
            For j = 0 To ChkCnt

                If exitCode = 9 Then
                    Exit For
                End If

                myHid.RWHid(cmd, 1, MS, cmdlength, j, hNum(j), exitCode)
                SeNo(j) = ""
                ' Only bytes 2 to 9 are used here, one fewer than the other methods. Each byte's
                ' decimal text is joined without separators, so bytes 1 and 23 give "123".
                For Cnt = 0 To 7
                    SeNo(j) = SeNo(j) + cmd(Cnt + 2).ToString
                Next

                bNum1(j) = cmd(10)
                IDNo(j) = cmd(10)
            Next
            Dim IDSeNo As New clsIDSeNo
            ' bNum1 and hNum1 are new arrays on every call. SeNo is cloned, so later changes the
            ' caller makes to its own array do not alter the snapshot.
            IDSeNo.ID = bNum1
            IDSeNo.SeNo = SeNo.Clone()
            IDSeNo.DevANum = hNum1
            Me.lstIDSeNo.Add(IDSeNo)
        Catch ex As Exception
            exitCode = 9
        End Try
    End Sub

End Class

''' <summary>
''' Holds one DrwIDSeNoGet result. ID keeps 255 in slots past the last device found, SeNo holds the
''' digit strings, and DevANum holds the table that FindHidDevice filled.
''' </summary>
Public Class clsIDSeNo
    Public ID() As Integer
    Public SeNo() As String
    Public DevANum() As Integer
End Class
