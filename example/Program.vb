''' <summary>Makes one clsDrw call, named on the command line, and prints what comes back.</summary>
Module Program

    Sub Main(args() As String)
        Dim drw As New clsDrw
        Dim exitCode As Integer
        ' With no argument cmd is "", which falls through to Case Else and prints the usage line.
        Dim cmd As String = If(args.Length > 0, args(0), "")
        Select Case cmd
            Case "ids"
                ' There are 128 slots, indexed 0 to 127. A slot whose serial stays Nothing after
                ' the call is not printed, so only filled slots appear.
                Dim ids(127) As Integer, seNo(127) As String
                drw.DrwIDSeNoGet(ids, seNo, exitCode)
                For n = 0 To 127
                    If seNo(n) IsNot Nothing Then Console.WriteLine(n & " ID " & ids(n) & " serial " & seNo(n))
                Next
            Case "open", "stat"
                ' "open" passes 0 and "stat" passes 1 as the second argument. If args(1) is
                ' missing, the lookup throws; if it is not a number, CInt throws.
                drw.DrwOpenStat(CInt(args(1)), If(cmd = "open", 0, 1), exitCode)
            Case "setid"
                drw.DrwIDSet(CInt(args(1)), CInt(args(2)), exitCode)
            Case "drawer"
                ' The Msg calls report no exit code, so their branches return before the final
                ' print.
                drw.MsgDrawer(args(1))
                Return
            Case "opt"
                drw.MsgDrwOpt(args(1), If(args.Length > 2, CInt(args(2)), 0))
                Return
            Case "status"
                Dim text As String = ""
                drw.MsgStatus(args(1), text, If(args.Length > 2, CInt(args(2)), 0), If(args.Length > 3, CInt(args(3)), 0))
                Console.WriteLine(text)
                Return
            Case Else
                Console.WriteLine("commands: ids | open ID | stat ID | setid USBNO ID | drawer N | opt N [stFlag] | status N [stFlag] [tSleep]")
                Return
        End Select
        ' Only ids, open, stat and setid reach this line.
        Console.WriteLine("exitCode " & exitCode)
    End Sub

End Module
