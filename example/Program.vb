' Does a caller's part: runs each job through clsTMGIOLUSBIF20_DLL and prints what came back.
Module Program
    Function AsText(chars As Char()) As String
        Return New String(chars).TrimEnd(Chr(0))
    End Function

    Sub ShowMode(h As Integer, port As UInteger)
        Dim info As New TInfoEx
        IOL_GetModeEx(h, port, info, False)
        Console.WriteLine($"Port {port}: mode {info.ActualMode}, {System.Text.Encoding.ASCII.GetString(info.COM).TrimEnd(Chr(0))} (baud rate {info.CurrentBaudrate}), direct parameter page 1: {BitConverter.ToString(info.DirectParameterPage)}")
    End Sub

    Sub Main()
        Dim list As New TDeviceIdentification
        Dim count = IOL_GetUSBDevices(list, 31)
        Dim names = Enumerable.Range(0, count).Select(Function(i) AsText(System.Text.Encoding.ASCII.GetChars(list.Entries, i * 64, 64))).ToArray()
        Console.WriteLine($"{count} master(s): {String.Join(", ", names)}")
        Console.WriteLine($"IOL_Create(""no such master"") = {IOL_Create("no such master")}: opening it failed")
        Dim h = IOL_Create(names(0))
        Console.WriteLine($"IOL_Create(""{names(0)}"") = {h}")

        Dim dll As New TDllInfo, master As New TMasterInfo, hw As New THardwareInfo
        IOL_GetDLLInfo(dll)
        Console.WriteLine($"DLL: build {AsText(dll.Build)}, date {AsText(dll.Datum)}, version {AsText(dll.Version)}")
        IOL_GetMasterInfo(h, master)
        Console.WriteLine($"Master: version {AsText(master.Version)} {master.Major}.{master.Minor}.{master.Build}, IO-Link stack {master.MajorRevisionIOLStack}.{master.MinorRevisionIOLStack}.{master.BuildRevisionIOLStack}")
        IOL_GetHWInfo(h, hw)
        Console.WriteLine($"Hardware: info version {hw.InfoVersion}, power source {hw.PowerSource}, power level {hw.PowerLevel}")

        Dim length, status As UInteger
        Dim config As New TPortConfiguration With {.TargetMode = 1, .VendorID = {1, 2}, .DeviceID = {3, 4, 5}, .FunctionID = {6, 7}}
        Console.WriteLine($"IOL_SetPortConfig(port 0, preoperate) = {IOL_SetPortConfig(h, 0, config)}")
        ShowMode(h, 0)
        Console.WriteLine($"IOL_SetCommand(port 0, operate) = {IOL_SetCommand(h, 0, 2)}")
        ShowMode(h, 0)

        Dim pd As New TProcessData With {.ProcessData = Enumerable.Range(&H11, 32).Select(Function(i) CByte(i Mod 256)).ToArray()}
        IOL_WriteOutputs(h, 0, pd, 2)
        IOL_ReadInputs(h, 0, pd, length, status)
        Console.WriteLine($"Wrote 11-12, inputs: {BitConverter.ToString(pd.ProcessData, 0, length)} (status {status})")
        Dim all As New TProcessDataAll With {.ProcessData = Enumerable.Range(0, 576).Select(Function(i) CByte(i Mod 256)).ToArray()}
        IOL_WriteAllOutputs(h, 0, all, 40)
        IOL_ReadAllInputs(h, 0, all, length, status)
        Console.WriteLine($"Wrote 40 bytes, inputs: {BitConverter.ToString(all.ProcessData, 0, length)}")

        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "jalvario-example.log"), sampleTime As UInteger = 25
        Console.WriteLine($"IOL_StartDataLogging({file}, 25 ms) = {IOL_StartDataLogging(h, 0, file, sampleTime)}")
        Threading.Thread.Sleep(80)
        Console.WriteLine($"IOL_StopDataLogging = {IOL_StopDataLogging(h)}; the file holds:")
        Console.WriteLine(IO.File.ReadAllText(file))

        Console.WriteLine($"IOL_Destroy = {IOL_Destroy(h)}")
    End Sub
End Module
