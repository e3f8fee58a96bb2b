' The stand-in's state is shared by all tests, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Partial Public Class MasterTests
    Implements IDisposable
    ' The stand-in's return codes (stubs/TMGIOLUSBIF20.c).
    Public Const ERR_HANDLE = 1, ERR_PORT = 2, ERR_ARG = 3, ERR_EMPTY = 4, ERR_FILE = 5
    Public Const PREOPERATE As Byte = 1, OPERATE As Byte = 2, TRANSPARENT As Byte = 3
    Protected ReadOnly H As Integer = IOL_Create("A")

    Public Sub Dispose() Implements IDisposable.Dispose
        IOL_Destroy(H)
    End Sub

    Private Shared Function Entry(list As TDeviceIdentification, i As Integer) As String
        Return Text.Encoding.ASCII.GetString(list.Entries, i * 64, 64).TrimEnd(Chr(0))
    End Function

    <Fact>
    Sub GetUSBDevicesListsTheMastersOfTheSettingUpToTheMaximum()
        Dim list As TDeviceIdentification
        Assert.Equal(2, IOL_GetUSBDevices(list, 31))
        Assert.Equal({"A", "B", ""}, {Entry(list, 0), Entry(list, 1), Entry(list, 2)})
        list = New TDeviceIdentification
        Assert.Equal(2, IOL_GetUSBDevices(list, 1))
        Assert.Equal({"A", ""}, {Entry(list, 0), Entry(list, 1)})
    End Sub

    <Fact>
    Sub CreateOpensListedMastersAndDestroyClosesTheHandle()
        Dim info As New THardwareInfo
        Assert.NotEqual(0, H)
        Assert.Equal(0, IOL_Create("C"))
        Dim other = IOL_Create("B")
        Assert.Equal(0, IOL_Destroy(other))
        Assert.Equal(ERR_HANDLE, IOL_GetHWInfo(other, info))
        Assert.Equal(ERR_HANDLE, IOL_Destroy(other))
        Assert.Equal(ERR_HANDLE, IOL_GetMasterInfo(12345, Nothing))
    End Sub

    <Fact>
    Sub IdentifyFillsEveryFieldAtItsOffset()
        Dim dll As New TDllInfo, master As New TMasterInfo, hw As New THardwareInfo
        Assert.Equal(0, IOL_GetDLLInfo(dll))
        Assert.Equal("stub build 7", New String(dll.Build).TrimEnd(Chr(0)))
        Assert.Equal("15.12.2026", New String(dll.Datum).TrimEnd(Chr(0)))
        Assert.Equal("0.3.0-stand-in", New String(dll.Version).TrimEnd(Chr(0)))
        Assert.Equal(0, IOL_GetMasterInfo(H, master))
        Assert.Equal("STAND-IN-2.5b", New String(master.Version))
        Assert.Equal(New Byte() {2, 5, 11, 1, 13, 77}, {master.Major, master.Minor, master.Build,
            master.MajorRevisionIOLStack, master.MinorRevisionIOLStack, master.BuildRevisionIOLStack})
        Assert.Equal(0, IOL_GetHWInfo(H, hw))
        Assert.Equal(New UInteger() {3, 1, 500}, {hw.InfoVersion, hw.PowerSource, hw.PowerLevel})
    End Sub
End Class
