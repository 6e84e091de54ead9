''' <summary>
''' The HID layer of clsDrw: finds the drawers among the HID interfaces and moves one report at a
''' time to or from a drawer, through the Windows HID API.
''' </summary>
Public Class clsHid

    ' The drawer's vendor and product ID. A placeholder pair: set the real drawer's here.
    Public Const DrwVendorID As Integer = &H1234
    Public Const DrwProductID As Integer = &H5678
    ' Report ID 0, then 10 bytes.
    Private Const ReportLength As Integer = 11

    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const FILE_SHARE_READ_WRITE As Integer = &H3
    Private Const OPEN_EXISTING As Integer = 3
    Private ReadOnly INVALID_HANDLE_VALUE As New IntPtr(-1)

    ''' <summary>Milliseconds RWHid waits before a read.</summary>
    Public tSleep As Integer
    Public DevANumB() As Integer
    ''' <summary>Device paths of the drawers found, in order: drawer n is item n.</summary>
    Public _lstDevHid As New List(Of String)

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As Guid
        Public Flags As Integer
        Public Reserved As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As UShort
        Public ProductID As UShort
        Public VersionNumber As UShort
    End Structure

    Private Declare Sub HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As Guid)
    Private Declare Function HidD_GetAttributes Lib "hid.dll" (ByVal HidDeviceObject As IntPtr, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    Private Declare Function SetupDiGetClassDevsA Lib "setupapi.dll" (ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
    Private Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    Private Declare Function SetupDiGetDeviceInterfaceDetailA Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As IntPtr) As Boolean
    Private Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr) As Boolean
    Private Declare Function CreateFileA Lib "kernel32.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    Private Declare Function WriteFile Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Private Declare Function ReadFile Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Walks the HID interfaces and lists the drawers in _lstDevHid. Every slot of DevANum becomes
    ''' -1, then slot n the interface index of drawer n. CntHid: the interfaces seen; cmdlength:
    ''' the report length.
    ''' </summary>
    Public Sub FindHidDevice(ByRef CntHid As IntPtr, ByRef cmdlength As Integer, ByRef DevANum() As Integer)
        Dim hidGuid As Guid
        Dim ifData As New SP_DEVICE_INTERFACE_DATA
        Dim i, detailSize As Integer
        HidD_GetHidGuid(hidGuid)
        Dim devInfo As IntPtr = SetupDiGetClassDevsA(hidGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        _lstDevHid = New List(Of String)
        For i = 0 To DevANum.Length - 1
            DevANum(i) = -1
        Next
        ifData.cbSize = Marshal.SizeOf(ifData)
        i = 0
        While SetupDiEnumDeviceInterfaces(devInfo, IntPtr.Zero, hidGuid, i, ifData)
            SetupDiGetDeviceInterfaceDetailA(devInfo, ifData, IntPtr.Zero, 0, detailSize, IntPtr.Zero)
            Dim detail As IntPtr = Marshal.AllocHGlobal(detailSize)
            Marshal.WriteInt32(detail, If(IntPtr.Size = 8, 8, 5))
            If SetupDiGetDeviceInterfaceDetailA(devInfo, ifData, detail, detailSize, detailSize, IntPtr.Zero) Then
                Dim path As String = Marshal.PtrToStringAnsi(detail + 4)
                If IsDrawer(path) Then
                    DevANum(_lstDevHid.Count) = i
                    _lstDevHid.Add(path)
                End If
            End If
            Marshal.FreeHGlobal(detail)
            i = i + 1
        End While
        SetupDiDestroyDeviceInfoList(devInfo)
        CntHid = New IntPtr(i)
        cmdlength = ReportLength
    End Sub

    Private Function IsDrawer(ByVal path As String) As Boolean
        Dim attr As New HIDD_ATTRIBUTES
        Dim h As IntPtr = CreateFileA(path, 0, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If h = INVALID_HANDLE_VALUE Then Return False
        attr.Size = Marshal.SizeOf(attr)
        IsDrawer = HidD_GetAttributes(h, attr) AndAlso attr.VendorID = DrwVendorID AndAlso attr.ProductID = DrwProductID
        CloseHandle(h)
    End Function

    ''' <summary>
    ''' Talks to drawer DevNo. RW 0 writes report ID 0 and cmd's 10 bytes; RW 1 waits tSleep ms,
    ''' reads one report into cmd, as far as cmd holds it, and into MS as text. cmdlength: the
    ''' bytes moved. exitCode becomes 9 when the drawer is not there or the transfer fails, and
    ''' stays as it was otherwise. stFlag is not used.
    ''' </summary>
    Public Sub RWHid(ByRef cmd() As Byte, ByVal RW As Integer, ByRef MS As String, ByRef cmdlength As Integer, ByVal DevNo As Integer, ByRef stFlag As Integer, ByRef exitCode As Integer)
        Dim report(ReportLength - 1) As Byte
        Dim ok As Boolean
        If _lstDevHid.Count = 0 Then
            FindHidDevice(IntPtr.Zero, cmdlength, New Integer(128) {})
        End If
        If DevNo < 0 Or DevNo >= _lstDevHid.Count Then
            exitCode = 9
            Exit Sub
        End If
        Dim h As IntPtr = CreateFileA(_lstDevHid(DevNo), GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        If h = INVALID_HANDLE_VALUE Then
            exitCode = 9
            Exit Sub
        End If
        If RW = 0 Then
            Array.Copy(cmd, 0, report, 1, Math.Min(cmd.Length, ReportLength - 1))
            ok = WriteFile(h, report, ReportLength, cmdlength, IntPtr.Zero)
        Else
            System.Threading.Thread.Sleep(tSleep)
            ok = ReadFile(h, report, ReportLength, cmdlength, IntPtr.Zero)
            If ok Then
                Array.Copy(report, cmd, Math.Min(cmd.Length, ReportLength))
                MS = BitConverter.ToString(report)
            End If
        End If
        CloseHandle(h)
        If Not ok Then
            exitCode = 9
        End If
    End Sub

End Class
