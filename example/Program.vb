' Does a caller's part: runs each job through clsTMGIOLUSBIF20_DLL and prints what came back.
Module Program
    Function AsText(chars As Char()) As String
        Return New String(chars).TrimEnd(Chr(0))
    End Function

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

        Console.WriteLine($"IOL_Destroy = {IOL_Destroy(h)}")
    End Sub
End Module
