''' <summary>
''' Tests drive the analog input calls against board handles from USB3106A_DEV_Create, and each test
''' opens, configures and releases its own board. Most build a two-entry FINITE task with FiniteTask
''' and follow init, start, wait or read, stop and release in that order. The internal signal
''' choices (2.5 V, 0 V, -2.5 V) feed known inputs, so volts and codes can be compared exactly.
''' Failures are checked through the code left in Err.LastDllError.
''' </summary>
Public Class AnalogInputTests

    ' A FINITE task over two scan-list entries, the second at gain code 1 (2x).
    Private Shared Function FiniteTask(h As IntPtr, signal As Integer, scans As UInt32) As USB3106A_AI_PARAM
        ' ResetParam fills p before the overrides below, so every field not set here keeps its
        ' reset value.
        Dim p As USB3106A_AI_PARAM
        Assert.True(USB3106A_AI_ResetParam(h, p))
        ' Two scan-list entries make each scan yield two interleaved samples, so a read of N scans
        ' fills 2N slots; this is why the tests size buffers at twice the scan count or more.
        p.nSampChanCount = 2
        p.CHParam1.nSampleGain = USB3106A_AI_SAMPGAIN_2MULT
        p.nSampleSignal = signal
        p.nSampleMode = USB3106A_AI_SAMPMODE_FINITE
        p.nSampsPerChan = scans
        ' At 1000 scans per second, the 20 scans of the longest task need about 20 ms, well inside
        ' the one-second waits.
        p.fSampleRate = 1000
        Return p
    End Function

    <Fact>
    Public Sub AcquiresAFiniteTaskInVoltsAndCodes()
        Dim h = USB3106A_DEV_Create(0, 0), p = FiniteTask(h, USB3106A_AI_SAMPSIGNAL_2D5V, 20), ev As IntPtr
        Assert.True(USB3106A_AI_InitTask(h, p, ev))
        Assert.True(USB3106A_AI_StartTask(h))
        ' The one-second timeout lets WaitUntilTaskDone return True once all 20 scans are in.
        Assert.True(USB3106A_AI_WaitUntilTaskDone(h, 1))
        Dim status As USB3106A_AI_STATUS
        Assert.True(USB3106A_AI_GetStatus(h, status))
        Assert.Equal(1UI, status.bTaskDone)
        Assert.Equal(20L, status.nSampsPerChanAcquired)
        ' Before any read, all 20 acquired scans are still buffered and counted as available.
        Assert.Equal(20UI, status.nAvailSampsPerChan)
        Dim volts(19) As Double, codes(19) As Int16, read, avail As UInt32
        ' Reading 10 scans fills all 20 slots of volts, two per scan, and leaves 10 scans
        ' available, which avail reports.
        Assert.True(USB3106A_AI_ReadAnalog(h, volts, 10, read, avail, 1))
        Assert.Equal(10UI, read)
        Assert.Equal(10UI, avail)
        ' Both entries read 2.5 V even though entry 1 has 2x gain, so volts come back with the
        ' gain removed; the gain shows only in the codes.
        Assert.All(volts, Sub(v) Assert.Equal(2.5, v, 9))
        Assert.True(USB3106A_AI_ReadBinary(h, codes, 10, read, avail, 1))
        For s = 0 To 9
            ' Index 2s holds entry 0 and index 2s+1 holds entry 1, and the 2x gain doubles the
            ' same 2.5 V from code 8192 to 16384.
            Assert.Equal(8192S, codes(2 * s))
            Assert.Equal(16384S, codes(2 * s + 1))
        Next
        Assert.True(USB3106A_AI_StopTask(h))
        Assert.True(USB3106A_AI_ReleaseTask(h))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub GivesInfoAndScalesBothWays()
        Dim h = USB3106A_DEV_Create(0, 0)
        Dim info As USB3106A_AI_MAIN_INFO, rate As USB3106A_AI_SAMP_RATE_INFO, range As USB3106A_AI_VOLT_RANGE_INFO
        Assert.True(USB3106A_AI_GetMainInfo(h, info))
        Assert.Equal(CUInt(USB3106A_AI_MAX_CHANNELS), info.nChannelCount)
        ' 65536 codes means a 16-bit converter.
        Assert.Equal(65536UI, info.nSampCodeCount)
        Assert.True(USB3106A_AI_GetRateInfo(h, rate))
        Assert.InRange(rate.fMinRate, 0.000001, rate.fMaxRate)
        Assert.True(USB3106A_AI_GetVoltRangeInfo(h, 0, USB3106A_AI_SAMPRANGE_0_P10V, range))
        Assert.Equal(0.0, range.fMinVolt)
        Assert.Equal(10.0, range.fMaxVolt)
        ' Code width is span over code count: 10 V / 65536 ≈ 0.000153 V per code.
        Assert.Equal(10 / 65536, range.fCodeWidth)
        Assert.Equal(CUInt(USB3106A_AI_POLAR_UNIPOLAR), range.nPolarity)
        Dim volts = {0.0, 3.3, 9.99, 12.0, -1.0}, codes(4) As Int16, back(4) As Double, scaled As UInt32
        Assert.True(USB3106A_AI_ScaleVoltToBin(range, IntPtr.Zero, codes, volts, 5, scaled))
        Assert.Equal(5UI, scaled)
        Assert.True(USB3106A_AI_ScaleBinToVolt(range, IntPtr.Zero, back, codes, 5, scaled))
        For i = 0 To 2
            ' Only the first three volts lie inside 0..10 V, so only they must come back within
            ' one code width after the round trip.
            Assert.InRange(back(i), volts(i) - range.fCodeWidth, volts(i) + range.fCodeWidth)
        Next
        ' 12 V lies above the unipolar range and clamps to the top code, and -1 V lies below it
        ' and clamps to the bottom code.
        Assert.Equal(CShort(range.nMaxCode), codes(3))
        Assert.Equal(CShort(range.nMinCode), codes(4))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub KeepsAndChecksParameterRecords()
        Dim h = USB3106A_DEV_Create(1, 0), p, loaded As USB3106A_AI_PARAM
        Assert.True(USB3106A_AI_ResetParam(h, p))
        Assert.True(USB3106A_AI_VerifyParam(h, p))
        p.nSampsPerChan = 77
        p.CHParam0.nSampleGain = USB3106A_AI_SAMPGAIN_8MULT
        Assert.True(USB3106A_AI_SaveParam(h, p))
        Assert.True(USB3106A_AI_LoadParam(h, loaded))
        ' Structure equality compares every field, so SaveParam then LoadParam must keep all of
        ' them, including the two edited ones.
        Assert.Equal(p, loaded)
        p.CHParam0.nSampleGain = 8
        ' The reset record passed VerifyParam, while gain code 8 makes it fail, so the check looks
        ' at field values.
        Assert.False(USB3106A_AI_VerifyParam(h, p))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub RefusesARateBeyondTheRateInfo()
        Dim h = USB3106A_DEV_Create(0, 0), p = FiniteTask(h, USB3106A_AI_SAMPSIGNAL_AI, 10), ev As IntPtr
        Dim rate As USB3106A_AI_SAMP_RATE_INFO
        Assert.True(USB3106A_AI_GetRateInfo(h, rate))
        p.fSampleRate = rate.fMaxRate * 2
        ' A rate of twice the reported maximum makes InitTask refuse the task and set
        ' ERROR_RATE_OVER_RANGE.
        Assert.False(USB3106A_AI_InitTask(h, p, ev))
        Assert.Equal(ERROR_RATE_OVER_RANGE, Err.LastDllError)
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub ReportsReadsThatGetTooFewScans()
        Dim h = USB3106A_DEV_Create(0, 0), p = FiniteTask(h, USB3106A_AI_SAMPSIGNAL_0V, 10), ev As IntPtr
        Dim volts(39) As Double, read, avail As UInt32
        ' Reading before any InitTask fails at once with ERROR_TASK_FAIL, since the timeout is 0.
        Assert.False(USB3106A_AI_ReadAnalog(h, volts, 1, read, avail, 0))
        Assert.Equal(ERROR_TASK_FAIL, Err.LastDllError)
        Assert.True(USB3106A_AI_InitTask(h, p, ev))
        Assert.True(USB3106A_AI_StartTask(h))
        ' A 10-scan finite task can never supply 15 scans, so the read gives up after 0.2 s with
        ' ERROR_NO_AVAILABLE_SAMPS, yet read still reports the 10 scans it delivered.
        Assert.False(USB3106A_AI_ReadAnalog(h, volts, 15, read, avail, 0.2))
        Assert.Equal(ERROR_NO_AVAILABLE_SAMPS, Err.LastDllError)
        Assert.Equal(10UI, read)
        Dim status As USB3106A_AI_STATUS
        Assert.True(USB3106A_AI_GetStatus(h, status))
        Assert.Equal(10L, status.nSampsPerChanAcquired)
        USB3106A_AI_ReleaseTask(h)
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub ClipsASignalAtTheEndOfItsRange()
        Dim h = USB3106A_DEV_Create(0, 0), p = FiniteTask(h, USB3106A_AI_SAMPSIGNAL_N2D5V, 1), ev As IntPtr
        ' ONE_DEMAND mode needs no StartTask, and each read takes one fresh scan.
        p.nSampleMode = USB3106A_AI_SAMPMODE_ONE_DEMAND
        p.nSampleRange = USB3106A_AI_SAMPRANGE_N2D5_P2D5V
        Assert.True(USB3106A_AI_InitTask(h, p, ev))
        Dim volts(1) As Double, codes(1) As Int16, read, avail As UInt32
        Assert.True(USB3106A_AI_ReadBinary(h, codes, 1, read, avail, 0))
        ' -2.5 V is the bottom of the ±2.5 V range, so entry 0 gives the minimum code; entry 1
        ' with 2x gain would need -5 V and is clipped to the same code.
        Assert.Equal({Short.MinValue, Short.MinValue}, codes)
        Assert.True(USB3106A_AI_ReadAnalog(h, volts, 1, read, avail, 0))
        ' Entry 1 reads -1.25 V, which is the clipped minimum of -2.5 V divided by its gain of 2.
        Assert.Equal({-2.5, -1.25}, volts)
        USB3106A_AI_ReleaseTask(h)
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub WaitsForTheSoftTriggerBeforeAcquiring()
        Dim h = USB3106A_DEV_Create(0, 0), p = FiniteTask(h, USB3106A_AI_SAMPSIGNAL_0V, 5), ev As IntPtr
        ' With the trigger enabled, StartTask only arms the task, and no scans arrive until a
        ' trigger.
        p.bDTriggerEn = 1
        Assert.True(USB3106A_AI_InitTask(h, p, ev))
        Assert.True(USB3106A_AI_StartTask(h))
        Dim volts(9) As Double, read, avail As UInt32, status As USB3106A_AI_STATUS
        ' Before the trigger, a 0.1 s read fails with nothing read and bTriggered still 0.
        Assert.False(USB3106A_AI_ReadAnalog(h, volts, 5, read, avail, 0.1))
        Assert.Equal(0UI, read)
        Assert.True(USB3106A_AI_GetStatus(h, status))
        Assert.Equal(0UI, status.bTriggered)
        ' The soft trigger starts acquisition, so the next read gets all 5 scans.
        Assert.True(USB3106A_AI_SendSoftTrig(h))
        Assert.True(USB3106A_AI_ReadAnalog(h, volts, 5, read, avail, 1))
        Assert.Equal(5UI, read)
        USB3106A_AI_ReleaseTask(h)
        USB3106A_DEV_Release(h)
    End Sub

End Class
