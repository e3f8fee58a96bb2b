Partial Public Class MasterTests
    Private Function Configure(port As UInteger, mode As Byte) As Integer
        ' The vendor, device and function IDs reappear in order in the direct parameter page at
        ' bytes 7 to 13.
        Return IOL_SetPortConfig(H, port, New TPortConfiguration With {.TargetMode = mode,
            .VendorID = {&H12, &H34}, .DeviceID = {&H56, &H78, &H9A}, .FunctionID = {&HBC, &HDE}})
    End Function

    Private Shared Function Data(ParamArray bytes As Byte()) As TProcessData
        ' Pads to the 32-byte TProcessData buffer, keeping the given bytes at the front.
        ReDim Preserve bytes(31)
        Return New TProcessData With {.ProcessData = bytes}
    End Function

    <Fact>
    Sub PortConfigAndCommandSetTheModeThatGetModeExReports()
        Dim info As New TInfoEx
        Assert.Equal(0, Configure(0, PREOPERATE))
        ' With False, CurrentBaudrate is filled in (2). With True, the value set by the caller
        ' (99) is left as it was.
        IOL_GetModeEx(H, 0, info, False)
        Assert.Equal({PREOPERATE, 0, 2}, {info.ActualMode, info.DeviceStatus, info.CurrentBaudrate})
        Assert.Equal("COM2", Text.Encoding.ASCII.GetString(info.COM).TrimEnd(Chr(0)))
        Assert.Equal(New Byte() {&H12, &H34, &H56, &H78, &H9A, &HBC, &HDE}, info.DirectParameterPage.Skip(7).Take(7))
        info.CurrentBaudrate = 99
        Assert.Equal(0, IOL_SetCommand(H, 0, OPERATE))
        IOL_GetModeEx(H, 0, info, True)
        Assert.Equal({OPERATE, 99}, {info.ActualMode, info.CurrentBaudrate})
        ' Mode 4 is rejected by the configuration, and TRANSPARENT is rejected as a command.
        Assert.Equal(ERR_ARG, Configure(0, 4))
        Assert.Equal(ERR_ARG, IOL_SetCommand(H, 0, TRANSPARENT))
        ' Port 2 is out of range.
        Assert.Equal(ERR_PORT, IOL_GetModeEx(H, 2, info, True))
    End Sub

    <Fact>
    Sub ProcessDataComesBackAsInputsValidInOperateOnly()
        Dim pd As New TProcessData, length, status As UInteger
        Configure(1, OPERATE)
        Assert.Equal(0, IOL_WriteOutputs(H, 1, Data(1, 2, 3), 3))
        Assert.Equal(0, IOL_ReadInputs(H, 1, pd, length, status))
        Assert.Equal(New Byte() {1, 2, 3, 0}, pd.ProcessData.Take(4))
        ' Status 1 marks the inputs as valid, which happens only in OPERATE.
        Assert.Equal({3UI, 1UI}, {length, status})
        IOL_ReadOutputs(H, 1, pd, length, status)
        Assert.Equal(3, pd.ProcessData(2))
        IOL_SetCommand(H, 1, PREOPERATE)
        Assert.Equal(0, IOL_TransferProcessData(H, 1, Data(9, 8), 2, pd, length, status))
        ' The two-byte transfer replaces only the first two bytes, so 3 survives at index 2. In
        ' PREOPERATE, status is 0.
        Assert.Equal(New Byte() {9, 8, 3}, pd.ProcessData.Take(3))
        Assert.Equal({2UI, 0UI}, {length, status})
    End Sub

    <Fact>
    Sub AllOutputsCarryMoreThan32BytesUpTo576()
        ' Values repeat every 251 bytes, so a shift at any 256-byte boundary would change the
        ' compared bytes.
        Dim all As New TProcessDataAll With {.ProcessData = Enumerable.Range(0, 576).Select(Function(i) CByte(i Mod 251)).ToArray()}
        Dim back As New TProcessDataAll, length, status As UInteger
        Assert.Equal(0, IOL_WriteAllOutputs(H, 0, all, 100))
        Assert.Equal(0, IOL_ReadAllInputs(H, 0, back, length, status))
        ' The returned length is the 100 bytes written.
        Assert.Equal(all.ProcessData.Take(100), back.ProcessData.Take(length))
        ' 577 exceeds the 576-byte buffer.
        Assert.Equal(ERR_ARG, IOL_WriteAllOutputs(H, 0, all, 577))
    End Sub

    <Fact>
    Sub DataLoggingWritesTheInputsToTheFileEverySampleTime()
        Dim file = IO.Path.GetTempFileName(), sampleTime As UInteger = 1
        IOL_WriteOutputs(H, 1, Data(&HA5, 7), 2)
        Assert.Equal(0, IOL_StartDataLogging(H, 1, file, sampleTime))
        ' A sample time below 10 is raised to 10 and written back through the ByRef argument.
        Assert.Equal(10UI, sampleTime)
        Assert.Equal(ERR_ARG, IOL_StartDataLogging(H, 0, file, sampleTime))
        Threading.Thread.Sleep(60)
        Assert.Equal(0, IOL_StopDataLogging(H))
        Dim lines = IO.File.ReadAllLines(file)
        ' 60 ms at 10 ms per sample gives about six lines, and the range allows for timer jitter.
        Assert.InRange(lines.Length, 2, 8)
        Assert.Equal("0 A5 07", lines(0))
        ' Each line is a count starting at 0, followed by the input bytes in hex.
        Assert.All(lines, Sub(line) Assert.Matches("^\d+ A5 07$", line))
        ' An unwritable path gives ERR_FILE once the earlier logging has stopped.
        Assert.Equal(ERR_FILE, IOL_StartDataLogging(H, 1, "/no/such/folder", sampleTime))
    End Sub
End Class
