''' <summary>
''' Each test writes the drawers of the HID stand-in (stubs/hid.c) to drawers.txt, makes one call
''' on a new clsDrw and checks what comes back and what the drawers hold after. One class, so the
''' tests never share drawers.txt at the same time.
''' </summary>
Public Class clsDrwTests

    ''' <summary>
    ''' Several tests compare drawers.txt against these lines afterwards, to show that a call left a
    ''' drawer as it was.
    ''' </summary>
    Private Const A As String = "0102030405060708 02 00"
    Private Const B As String = "1112131415161718 05 01"

    Private Shared Sub SetDrawers(ParamArray lines() As String)
        File.WriteAllLines("drawers.txt", lines)
    End Sub

    Private Shared Function Drawers() As String()
        Return File.ReadAllLines("drawers.txt")
    End Function

    <Fact>
    Public Sub DrwIDSeNoGetGivesEveryDrawersIDAndSerial()
        ' The first call sees different drawers, so the asserts show what that call leaves behind
        ' for the second call on the same instance.
        Dim drw As New clsDrw
        Dim ids(1) As Integer, seNo(1) As String, exitCode As Integer
        SetDrawers(A, "A0B0C0D0E0F00010 05 00")
        drw.DrwIDSeNoGet(ids, seNo, exitCode)
        SetDrawers(B, A)
        drw.DrwIDSeNoGet(ids, seNo, exitCode)
        Assert.Equal(0, exitCode)
        Assert.Equal({5, 2}, ids)
        Assert.Equal({"1718192021222324", "12345678"}, seNo)
        ' Each call adds one entry to lstIDSeNo, and entry 0 still holds the first call's serials.
        Assert.Equal({"12345678", "160176192208224240016"}, drw.lstIDSeNo(0).SeNo)
        Assert.Equal(2, drw.lstIDSeNo.Count)
    End Sub

    <Fact>
    Public Sub DrwOpenStatOpensTheDrawerWithTheIDAndGivesItsStatus()
        Dim exitCode As Integer
        SetDrawers(A, "1112131415161718 05 00")
        ' The expected lines show only the first drawer rewritten, with a frame appended; the
        ' second line stays as written.
        Call New clsDrw().DrwOpenStat(3, 0, exitCode)
        Assert.Equal(1, exitCode)
        Assert.Equal({"0102030405060708 02 01 01010203040506070802", "1112131415161718 05 00"}, Drawers())
    End Sub

    <Fact>
    Public Sub DrwOpenStatWithStFlgGivesTheStatusOnly()
        Dim exitCode As Integer
        SetDrawers(A, B)
        ' With 1 as the second argument, the call gives the same exitCode 1, but drawers.txt is
        ' unchanged, so nothing was written.
        Call New clsDrw().DrwOpenStat(6, 1, exitCode)
        Assert.Equal(1, exitCode)
        Assert.Equal({A, B}, Drawers())
    End Sub

    <Fact>
    Public Sub DrwIDSetWritesANewIDIntoTheOnlyDrawer()
        Dim exitCode As Integer
        SetDrawers(A)
        ' This succeeds with exactly one drawer; DrwIDSetGives9AndChangesNothingWithTwoDrawers
        ' makes the same call against two.
        Call New clsDrw().DrwIDSet(3, 7, exitCode)
        Assert.Equal(0, exitCode)
        Assert.Equal({"0102030405060708 06 00 00010203040506070806"}, Drawers())
    End Sub

    <Fact>
    Public Sub MsgDrawerOpensDrawerN()
        SetDrawers(A, "1112131415161718 05 00")
        ' The argument counts drawers from zero, so "1" changes only the second line.
        Call New clsDrw().MsgDrawer("1")
        Assert.Equal({A, "1112131415161718 05 01 01010000000000000100"}, Drawers())
    End Sub

    <Fact>
    Public Sub MsgStatusGivesDrawerNsReportAsText()
        Dim text As String = ""
        SetDrawers(A, B)
        Call New clsDrw().MsgStatus("1", text, 0, 0)
        ' The expected text holds eleven bytes, the leading 00 included, joined by dashes.
        Assert.Equal("00-01-11-12-13-14-15-16-17-18-05", text)
    End Sub

    <Fact>
    Public Sub MsgDrwOptSendsTheOptionFrameToDrawerN()
        SetDrawers(A, B)
        ' "0" targets the first line, which only gains the appended frame.
        Call New clsDrw().MsgDrwOpt("0", 0)
        Assert.Equal({A & " 03010000000000000100", B}, Drawers())
    End Sub

    <Fact>
    Public Sub DrwOpenStatGives9WithoutADrawerOrForAnUnknownID()
        Dim exitCode As Integer
        ' With no file there are no drawers at all.
        File.Delete("drawers.txt")
        Call New clsDrw().DrwOpenStat(3, 0, exitCode)
        Assert.Equal(9, exitCode)
        ' Resetting to 0 shows that the next 9 comes from the second call itself.
        exitCode = 0
        SetDrawers(A)
        Call New clsDrw().DrwOpenStat(4, 0, exitCode)
        Assert.Equal(9, exitCode)
        Assert.Equal({A}, Drawers())
    End Sub

    <Fact>
    Public Sub DrwIDSetGives9AndChangesNothingWithTwoDrawers()
        Dim exitCode As Integer
        SetDrawers(A, A)
        Call New clsDrw().DrwIDSet(3, 7, exitCode)
        Assert.Equal(9, exitCode)
        Assert.Equal({A, A}, Drawers())
    End Sub

    <Fact>
    Public Sub MsgDrawerThrowsOnANumberThatIsNoNumber()
        ' A non-numeric argument surfaces as a FormatException instead of an exit code.
        Assert.Throws(Of FormatException)(Sub() Call New clsDrw().MsgDrawer("x"))
    End Sub

End Class
