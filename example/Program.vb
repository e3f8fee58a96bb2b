' Does a caller's part: runs each job through clsTMGIOLUSBIF20_DLL and prints what came back.
Module Program
    ' A structure's fields, Char arrays as text.
    Function Fields(value As Object) As String
        ' Reflects over the public fields of the structure and writes each one as "name value",
        ' joined by commas. A Char() field becomes a string with its trailing NUL padding trimmed,
        ' and any other value is formatted by the interpolation.
        Return String.Join(", ", value.GetType().GetFields().Select(Function(f) $"{f.Name} {If(TypeOf f.GetValue(value) Is Char(), New String(CType(f.GetValue(value), Char())).TrimEnd(Chr(0)), f.GetValue(value))}"))
    End Function

    Sub Main()
        Dim list As New TDeviceIdentification, info As New TInfoEx, length, status As UInteger
        ' IOL_GetUSBDevices returns the number of masters, and Entries holds one 64-byte name slot
        ' per master, so entry i starts at byte i * 64 (entry 1 covers bytes 64 to 127). If no
        ' master is listed, names is empty and names(0) below throws.
        Dim names = Enumerable.Range(0, IOL_GetUSBDevices(list, 31)).Select(Function(i) Encoding.ASCII.GetString(list.Entries, i * 64, 64).TrimEnd(Chr(0))).ToArray()
        ' The tests expect handle 0 for a name that is not in the list, which is why a zero result
        ' here is reported as a failure.
        WriteLine($"Masters: {String.Join(", ", names)}{vbLf}Opening ""X"": IOL_Create returned {IOL_Create("X")}, it failed")
        ' The handle h is passed to every call that follows until IOL_Destroy on the last line,
        ' while IOL_GetDLLInfo takes no handle.
        Dim h = IOL_Create(names(0)), dll As New TDllInfo, master As New TMasterInfo, hw As New THardwareInfo
        IOL_GetDLLInfo(dll)
        IOL_GetMasterInfo(h, master)
        IOL_GetHWInfo(h, hw)
        WriteLine($"Opened {names(0)}: handle {h}{vbLf}DLL: {Fields(dll)}{vbLf}Master: {Fields(master)}{vbLf}Hardware: {Fields(hw)}")

        ' Target mode 1 is PREOPERATE and command 2 is OPERATE, matching the constants in the
        ' tests, so the two prints show the mode changing.
        IOL_SetPortConfig(h, 0, New TPortConfiguration With {.TargetMode = 1})
        IOL_GetModeEx(h, 0, info, True)
        Write($"Port 0 configured: mode {info.ActualMode}")
        IOL_SetCommand(h, 0, 2)
        IOL_GetModeEx(h, 0, info, True)
        WriteLine($", after the command to operate: mode {info.ActualMode}")

        ' The TProcessDataAll buffer takes 576 bytes, the most IOL_WriteAllOutputs accepts.
        ' TProcessData takes 32, so pd copies just the first 32 random bytes.
        Dim all As New TProcessDataAll With {.ProcessData = New Byte(575) {}}
        Random.Shared.NextBytes(all.ProcessData)
        Dim pd As New TProcessData With {.ProcessData = all.ProcessData.Take(32).ToArray()}
        IOL_WriteOutputs(h, 0, pd, 3)
        ' The inputs echo the outputs, and length comes back as the count written (3 here), so
        ' BitConverter prints only those bytes.
        IOL_ReadInputs(h, 0, pd, length, status)
        WriteLine($"Wrote 3 bytes, inputs: {BitConverter.ToString(pd.ProcessData, 0, length)}, status {status}")
        IOL_WriteAllOutputs(h, 0, all, 40)
        IOL_ReadAllInputs(h, 0, all, length, status)
        WriteLine($"Wrote 40 bytes, inputs: {BitConverter.ToString(all.ProcessData, 0, length)}")

        ' sampleTime is passed by reference and may come back raised, because the tests see a
        ' request of 1 returned as 10.
        Dim file = IO.Path.GetTempFileName(), sampleTime As UInteger = 25
        IOL_StartDataLogging(h, 0, file, sampleTime)
        ' At a 25 ms sample time, the 80 ms wait leaves room for a few logged lines before logging
        ' stops and the file is read.
        Threading.Thread.Sleep(80)
        IOL_StopDataLogging(h)
        WriteLine($"Logged into {file}:{vbLf}{IO.File.ReadAllText(file)}")

        ' ReadReq fills Result, Length and the two error codes. A missing index still returns 0,
        ' reports length 0 and sets the error code to 80 and the additional code to 11, shown in
        ' hex.
        Dim read = Function(index As UShort)
                       Dim back As New TParameter With {.Index = index}
                       IOL_ReadReq(h, 0, back)
                       Return $"index {index}: {BitConverter.ToString(back.Result, 0, back.Length)}, error {back.ErrorCode:X} {back.AdditionalCode:X}"
                   End Function
        ' Result is the full 256-byte buffer, and Length 1 sends only Result(0).
        Dim p As New TParameter With {.Result = New Byte(255) {}, .Index = 24, .Length = 1}
        p.Result(0) = 42
        IOL_WriteReq(h, 0, p)
        ' Command 1 uploads the stored parameters and command 2 downloads them back. After 42 is
        ' uploaded and 7 written, the download brings index 24 back to 42.
        IOL_DS_Command(h, 0, 1)
        WriteLine($"Wrote and uploaded {read(24)}")
        p.Result(0) = 7
        IOL_WriteReq(h, 0, p)
        WriteLine($"Wrote {read(24)}")
        IOL_DS_Command(h, 0, 2)
        WriteLine($"Downloaded {read(24)}; never written {read(99)}")

        ' The overload without a port applies to port 0 only.
        IOL_SetTransparentMode(h, New TTransparentParameter)
        IOL_GetModeEx(h, 0, info, True)
        WriteLine($"Port 0 after IOL_SetTransparentMode: mode {info.ActualMode}")
        Dim e As New TEvent
        ' ReadEvent returns 0 while it takes an event and sets status to the number still queued,
        ' so the loop drains the queue.
        Do While IOL_ReadEvent(h, e, status) = 0
            WriteLine($"Event: {Fields(e)}; {status} left")
        Loop

        ' Sixteen ASCII bytes, which is the size the tests store and read back.
        Dim customer As New TCustomerData With {.Data = Encoding.ASCII.GetBytes("customer data 16")}
        IOL_SetCustomerData(h, customer)
        IOL_GetCustomerData(h, customer)
        WriteLine($"Customer data: {Encoding.ASCII.GetString(customer.Data)}{vbLf}Closed: {IOL_Destroy(h)}")
    End Sub
End Module
