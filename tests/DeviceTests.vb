' The stand-in's boards are process-wide, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DeviceTests

    <Fact>
    Public Sub FindsOpensAndReleasesBoards()
        ' Two boards, logical 0 and 1, are present; HandlesThatNoBoardHasFail relies on index 2
        ' being absent.
        Assert.Equal(2UI, USB3106A_DEV_GetCount())
        Dim h = USB3106A_DEV_Create(1, 0)
        ' An IntPtr of -1 is the failure handle.
        Assert.NotEqual(New IntPtr(-1), h)
        Dim lgc(1), phys(1), used(1) As Int32, found As UInt32
        Assert.True(USB3106A_DEV_Find(lgc, phys, used, 2, found))
        Assert.Equal(2UI, found)
        Assert.Equal({0, 1}, lgc)
        ' used flags board 1 as open through h and board 0 as free, and the flag clears again
        ' after Release.
        Assert.Equal({0, 1}, used)
        Dim lgcIdx, physIdx As UInt32
        Assert.True(USB3106A_DEV_GetCurrentIdx(h, lgcIdx, physIdx))
        Assert.Equal(1UI, lgcIdx)
        Assert.Equal(1UI, physIdx)
        Assert.True(USB3106A_DEV_ConfigDialog(h))
        Assert.True(USB3106A_DEV_Release(h))
        Assert.True(USB3106A_DEV_Find(lgc, phys, used, 2, found))
        Assert.Equal({0, 0}, used)
    End Sub

    <Fact>
    Public Sub ReadsAndSetsBoardIdentity()
        Dim h0 = USB3106A_DEV_Create(0, 0), h1 = USB3106A_DEV_Create(1, 0)
        Dim speed, dllVer, driverVer, fwVer, serial0, serial1, power, phys, pid As UInt32
        Assert.True(USB3106A_DEV_GetSpeed(h0, speed))
        Assert.True(USB3106A_DEV_GetVersion(h0, dllVer, driverVer, fwVer))
        Assert.True(USB3106A_DEV_GetPowerMode(h0, power))
        Assert.True(USB3106A_DEV_GetSerialNum(h0, serial0))
        Assert.True(USB3106A_DEV_GetSerialNum(h1, serial1))
        Assert.NotEqual(serial0, serial1)
        Assert.True(USB3106A_DEV_SetUserPID(h0, 4242))
        Assert.True(USB3106A_DEV_GetUserPID(h0, pid))
        Assert.Equal(4242UI, pid)
        Assert.True(USB3106A_DEV_SetPhysIdx(h0, 7))
        Assert.True(USB3106A_DEV_GetPhysIdx(h0, phys))
        Assert.Equal(7UI, phys)
        ' The physical index goes back to 0 because board state outlasts the test, and other tests
        ' create boards by index.
        Assert.True(USB3106A_DEV_SetPhysIdx(h0, 0))
        USB3106A_DEV_Release(h0)
        USB3106A_DEV_Release(h1)
    End Sub

    <Fact>
    Public Sub SelfCalibrationMarksTheBoardCalibrated()
        Dim h = USB3106A_DEV_Create(0, 0), aiCaled, aoCaled As Int32
        Assert.True(USB3106A_AI_IsCaled(h, aiCaled))
        Assert.True(USB3106A_AO_IsCaled(h, aoCaled))
        ' The sum of 0 expects neither part to be calibrated on a fresh board.
        Assert.Equal(0, aiCaled + aoCaled)
        Assert.True(USB3106A_AI_SelfCal(h))
        Assert.True(USB3106A_AI_IsCaled(h, aiCaled))
        Assert.True(USB3106A_AO_IsCaled(h, aoCaled))
        Assert.Equal(1, aiCaled)
        ' AI self-calibration marks only the AI part, so AO stays uncalibrated until its own
        ' self-calibration.
        Assert.Equal(0, aoCaled)
        Assert.True(USB3106A_AO_SelfCal(h))
        Assert.True(USB3106A_AO_IsCaled(h, aoCaled))
        Assert.Equal(1, aoCaled)
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub HandlesThatNoBoardHasFail()
        Assert.Equal(New IntPtr(-1), USB3106A_DEV_Create(2, 0))
        Dim h = USB3106A_DEV_Create(0, 0), speed As UInt32
        Assert.True(USB3106A_DEV_Release(h))
        ' A released handle is rejected by later calls, including a second Release.
        Assert.False(USB3106A_DEV_GetSpeed(h, speed))
        Assert.False(USB3106A_DEV_Release(h))
    End Sub

    <Fact>
    Public Sub CreateByPhysicalIndexFollowsSetPhysIdx()
        Dim h = USB3106A_DEV_Create(1, 0)
        Assert.True(USB3106A_DEV_SetPhysIdx(h, 9))
        Assert.True(USB3106A_DEV_Release(h))
        ' A second argument of 1 selects by physical index, so after the change to 9 no board
        ' answers to physical index 1.
        Assert.Equal(New IntPtr(-1), USB3106A_DEV_Create(1, 1))
        h = USB3106A_DEV_Create(9, 1)
        Dim lgcIdx, physIdx As UInt32
        Assert.True(USB3106A_DEV_GetCurrentIdx(h, lgcIdx, physIdx))
        Assert.Equal(1UI, lgcIdx)
        Assert.Equal(9UI, physIdx)
        ' Restores physical index 1 so later tests still find the board there.
        USB3106A_DEV_SetPhysIdx(h, 1)
        USB3106A_DEV_Release(h)
    End Sub

End Class
