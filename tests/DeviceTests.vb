Partial Public Class MasterTests
    ''' <summary>
    ''' ReDim Preserve pads the bytes to 256 after their count has been saved as Length. Param(300,
    ''' 1, 2, 3) therefore sends three bytes, and Param(300) gives an empty request with a full
    ''' buffer to read into. SubIndex is always 1.
    ''' </summary>
    Private Shared Function Param(index As UShort, ParamArray bytes As Byte()) As TParameter
        Dim length = bytes.Length
        ReDim Preserve bytes(255)
        Return New TParameter With {.Result = bytes, .Index = index, .SubIndex = 1, .Length = length}
    End Function

    Private Function Mode(port As UInteger) As Byte
        Dim info As New TInfoEx
        IOL_GetModeEx(H, port, info, True)
        Return info.ActualMode
    End Function

    <Fact>
    Sub ReadReqReturnsWhatWriteReqKeptElseIndexNotAvailable()
        Dim p = Param(300)
        Assert.Equal(0, IOL_WriteReq(H, 1, Param(300, 1, 2, 3)))
        Assert.Equal(0, IOL_ReadReq(H, 1, p))
        ' The fourth byte stays 0 and Length is 3, so the read returns exactly what was written,
        ' with no error codes.
        Assert.Equal(New Byte() {1, 2, 3, 0, 3, 0, 0}, p.Result.Take(4).Concat({p.Length, p.ErrorCode, p.AdditionalCode}))
        p.SubIndex = 2
        Assert.Equal(0, IOL_ReadReq(H, 1, p))
        ' The call itself still returns 0 for a subindex that was never written; the failure is
        ' reported only through length 0 and codes &H80 &H11.
        Assert.Equal(New Byte() {0, &H80, &H11}, {p.Length, p.ErrorCode, p.AdditionalCode})
    End Sub

    <Fact>
    Sub PortChangesQueueEventsThatReadEventTakesOldestFirst()
        Dim first, last As New TEvent, status As UInteger
        Configure(1, 0)
        ' Drains the events left by earlier configuration so that only the changes below are
        ' counted.
        Do While IOL_ReadEvent(H, first, status) = 0 : Loop
        Configure(1, OPERATE)
        IOL_SetCommand(H, 1, PREOPERATE)
        Configure(1, 0)
        ' The three port changes queue exactly two events. After the first read, status reports
        ' one left, and the third read finds the queue empty.
        Assert.Equal(0, IOL_ReadEvent(H, first, status))
        Assert.Equal(1UI, status)
        Assert.Equal(0, IOL_ReadEvent(H, last, status))
        Assert.Equal(ERR_EMPTY, IOL_ReadEvent(H, last, status))
        Assert.Equal({1, &HFF21, 1, 1, 1, 1}, {first.Port, first.EventCode, first.Mode, first.Type, first.PDValid, first.LocalGenerated})
        ' Number rises by one between consecutive events, which shows they come out oldest first.
        Assert.Equal({1, &HFF22, 0, first.Number + 1}, {last.Port, last.EventCode, last.PDValid, last.Number})
    End Sub

    <Fact>
    Sub DownloadRestoresTheUploadedParameters()
        Dim p = Param(400)
        IOL_WriteReq(H, 0, Param(400, 5))
        ' The upload captures 5; writing 6 afterwards and then downloading must bring 5 back.
        Assert.Equal(0, IOL_DS_Command(H, 0, 1))
        IOL_WriteReq(H, 0, Param(400, 6))
        Assert.Equal(0, IOL_DS_Command(H, 0, 2))
        IOL_ReadReq(H, 0, p)
        Assert.Equal(5, p.Result(0))
        ' Only commands 1 and 2 are accepted.
        Assert.Equal(ERR_ARG, IOL_DS_Command(H, 0, 3))
    End Sub

    <Fact>
    Sub TransparentModeIsSetOnPort0OrTheGivenPort()
        Dim t As New TTransparentParameter With {.StartPatternLength = 16, .ReturnPatternLength = 32}
        Configure(0, 0)
        Configure(1, 0)
        ' The overload without a port changes port 0 and leaves port 1 in mode 0, while the
        ' overload with a port sets the port it is given.
        Assert.Equal(0, IOL_SetTransparentMode(H, t))
        Assert.Equal({TRANSPARENT, 0}, {Mode(0), Mode(1)})
        Assert.Equal(0, IOL_SetTransparentMode(H, 1, t))
        Assert.Equal(TRANSPARENT, Mode(1))
        ' 16 and 32 are the largest pattern lengths accepted, so 17, or a return length of 33,
        ' gives ERR_ARG.
        t.StartPatternLength = 17
        Assert.Equal(ERR_ARG, IOL_SetTransparentMode(H, t))
        Assert.Equal(ERR_ARG, IOL_SetTransparentMode(H, 1, New TTransparentParameter With {.ReturnPatternLength = 33}))
    End Sub

    <Fact>
    Sub CustomerDataOutlivesClosingTheMaster()
        Dim data As New TCustomerData With {.Data = Text.Encoding.ASCII.GetBytes("0123456789abcdef")}, back As New TCustomerData
        Assert.Equal(0, IOL_SetCustomerData(H, data))
        IOL_Destroy(H)
        ' After IOL_Destroy, the old handle is refused. A new handle to master "A" still reads the
        ' data, so the data is kept per master and not per handle.
        Assert.Equal(ERR_HANDLE, IOL_SetCustomerData(H, back))
        Dim again = IOL_Create("A")
        Assert.Equal(0, IOL_GetCustomerData(again, back))
        Assert.Equal(data.Data, back.Data)
    End Sub
End Class
