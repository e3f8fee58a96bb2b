' The tests share the stand-in's state, so they stay in one class, run one test at a time.
Partial Public Class MasterTests
    Implements IDisposable
    ' The stand-in's return codes and port modes (stubs/TMGIOLUSBIF20.c).
    Const ERR_HANDLE = 1, ERR_PORT = 2, ERR_ARG = 3, ERR_EMPTY = 4, ERR_FILE = 5
    Const PREOPERATE As Byte = 1, OPERATE As Byte = 2, TRANSPARENT As Byte = 3
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test opens its own handle to "A" and
    ''' Dispose closes it.
    ''' </summary>
    ReadOnly H As Integer = IOL_Create("A")

    Sub Dispose() Implements IDisposable.Dispose
        IOL_Destroy(H)
    End Sub

    ''' <summary>
    ''' The text fields are fixed-size arrays padded with NUL characters.
    ''' </summary>
    Private Shared Function AsText(chars As Char()) As String
        Return New String(chars).TrimEnd(Chr(0))
    End Function

    <Fact>
    Sub GetUSBDevicesListsTheMastersOfTheSettingUpToTheMaximum()
        Dim list, one As New TDeviceIdentification
        Assert.Equal(2, IOL_GetUSBDevices(list, 31))
        ' The count is the number of masters present even when the maximum is 1, but only one slot
        ' is filled, so the second slot of one stays empty.
        Assert.Equal(2, IOL_GetUSBDevices(one, 1))
        Dim entry = Function(l As TDeviceIdentification, i As Integer) AsText(Text.Encoding.ASCII.GetChars(l.Entries, i * 64, 64))
        Assert.Equal({"A", "B", "", "A", ""}, {entry(list, 0), entry(list, 1), entry(list, 2), entry(one, 0), entry(one, 1)})
    End Sub

    <Fact>
    Sub CreateOpensListedMastersAndDestroyClosesTheHandle()
        Dim other = IOL_Create("B"), info As New THardwareInfo
        ' A name that is not listed gives handle 0.
        Assert.Equal(0, IOL_Create("C"))
        Assert.Equal(0, IOL_Destroy(other))
        ' Closing other invalidates only that handle, and H keeps working. An unknown number is
        ' refused with ERR_HANDLE before its Nothing argument matters.
        Assert.Equal(ERR_HANDLE, IOL_GetHWInfo(other, info))
        Assert.Equal(0, IOL_GetHWInfo(H, info))
        Assert.Equal(ERR_HANDLE, IOL_GetMasterInfo(12345, Nothing))
    End Sub

    <Fact>
    Sub IdentifyFillsEveryFieldAtItsOffset()
        Dim dll As New TDllInfo, master As New TMasterInfo, hw As New THardwareInfo
        IOL_GetDLLInfo(dll)
        ' Text fields are compared after trimming, so any misplaced offset would shift or cut the
        ' expected strings.
        Assert.Equal({"stub build 7", "15.12.2026", "0.3.0-stand-in"}, {AsText(dll.Build), AsText(dll.Datum), AsText(dll.Version)})
        IOL_GetMasterInfo(H, master)
        Assert.Equal("STAND-IN-2.5b", AsText(master.Version))
        Assert.Equal(New Byte() {2, 5, 11, 1, 13, 77}, {master.Major, master.Minor, master.Build,
            master.MajorRevisionIOLStack, master.MinorRevisionIOLStack, master.BuildRevisionIOLStack})
        IOL_GetHWInfo(H, hw)
        Assert.Equal(New UInteger() {3, 1, 500}, {hw.InfoVersion, hw.PowerSource, hw.PowerLevel})
    End Sub
End Class
