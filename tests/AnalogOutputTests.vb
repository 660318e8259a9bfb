''' <summary>
''' Tests check the analog output calls, verifying output through AO readback and through analog
''' input tasks that sample the AO0 and NAO1 signals. Each test opens a board and inits an AO task,
''' either on demand through OnDemandTask or finite with a soft trigger. It then writes volts or
''' codes, checks them, and releases its tasks before the board. The info, scaling and
''' parameter-record tests mirror the analog input ones.
''' </summary>
Public Class AnalogOutputTests

    ''' <summary>
    ''' The result of InitTask is returned so the caller asserts it; in ONE_DEMAND mode a write
    ''' takes effect without StartTask.
    ''' </summary>
    Private Shared Function OnDemandTask(h As IntPtr) As Boolean
        Dim p As USB3106A_AO_PARAM, ev As IntPtr
        Assert.True(USB3106A_AO_ResetParam(h, p))
        p.nSampleMode = USB3106A_AO_SAMPMODE_ONE_DEMAND
        Return USB3106A_AO_InitTask(h, p, ev)
    End Function

    <Fact>
    Public Sub WritesOnDemandAndReadsBackThroughTheLoopback()
        Dim h = USB3106A_DEV_Create(0, 0), written, avail, read As UInt32
        Assert.True(OnDemandTask(h))
        ' With both channels enabled after reset, one scan holds two values, so {1.5, -3.0} sets
        ' AO0 to 1.5 V and AO1 to -3.0 V and counts as 1 scan written.
        Assert.True(USB3106A_AO_WriteAnalog(h, {1.5, -3.0}, 1, written, avail, 0))
        Assert.Equal(1UI, written)
        Dim back(1) As Double
        Assert.True(USB3106A_AO_ReadbackAnalog(h, back))
        Assert.Equal(1.5, back(0), 3)
        Assert.Equal(-3.0, back(1), 3)
        Dim p As USB3106A_AI_PARAM, ev As IntPtr, volts(0) As Double
        Assert.True(USB3106A_AI_ResetParam(h, p))
        p.nSampleMode = USB3106A_AI_SAMPMODE_ONE_DEMAND
        ' NAO1 reads AO1 inverted, so the -3.0 V on AO1 reads as 3.0 V, while AO0 reads as
        ' written.
        For Each signal In {USB3106A_AI_SAMPSIGNAL_AO0, USB3106A_AI_SAMPSIGNAL_NAO1}
            p.nSampleSignal = signal
            ' InitTask is called again for each signal on the same handle without a release in
            ' between.
            Assert.True(USB3106A_AI_InitTask(h, p, ev))
            Assert.True(USB3106A_AI_ReadAnalog(h, volts, 1, read, avail, 0))
            Assert.Equal(If(signal = USB3106A_AI_SAMPSIGNAL_AO0, 1.5, 3.0), volts(0), 3)
        Next
        Assert.True(USB3106A_AI_ReleaseTask(h))
        Assert.True(USB3106A_AO_ReleaseTask(h))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub GivesInfoAndScalesBothWays()
        Dim h = USB3106A_DEV_Create(0, 0)
        ' The AO rate query fills the AI rate record type.
        Dim info As USB3106A_AO_MAIN_INFO, rate As USB3106A_AI_SAMP_RATE_INFO
        Dim range As USB3106A_AO_VOLT_RANGE_INFO, record As USB3106A_AI_VOLT_RANGE_INFO
        Assert.True(USB3106A_AO_GetMainInfo(h, info))
        Assert.Equal(CUInt(USB3106A_AO_MAX_CHANNELS), info.nChannelCount)
        Assert.True(USB3106A_AO_GetRateInfo(h, rate))
        Assert.InRange(rate.fMinRate, 0.000001, rate.fMaxRate)
        Assert.True(USB3106A_AO_GetVoltRangeInfo(h, 1, USB3106A_AO_SAMPRANGE_N10_P10V, range))
        Assert.Equal(-10.0, range.fMinVolt)
        Assert.Equal(10.0, range.fMaxVolt)
        ' Scaling below uses the AI ±10 V range record, while the tolerance uses the AO range's
        ' code width.
        Assert.True(USB3106A_AI_GetVoltRangeInfo(h, 0, USB3106A_AI_SAMPRANGE_N10_P10V, record))
        Dim volts = {-7.25, 0.5, 9.9}, codes(2) As Int16, back(2) As Double, scaled As UInt32
        Assert.True(USB3106A_AO_ScaleVoltToBin(record, codes, volts, 3, scaled))
        Assert.True(USB3106A_AO_ScaleBinToVolt(record, back, codes, 3, scaled))
        Assert.Equal(3UI, scaled)
        For i = 0 To 2
            Assert.InRange(back(i), volts(i) - range.fCodeWidth, volts(i) + range.fCodeWidth)
        Next
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub KeepsAndChecksParameterRecords()
        Dim h = USB3106A_DEV_Create(1, 0), p, loaded As USB3106A_AO_PARAM
        Assert.True(USB3106A_AO_ResetParam(h, p))
        Assert.True(USB3106A_AO_VerifyParam(h, p))
        ' Continuous mode with regeneration on is saved so the round trip covers non-default
        ' fields.
        p.nSampleMode = USB3106A_AO_SAMPMODE_CONTINUOUS
        p.bRegenModeEn = 1
        Assert.True(USB3106A_AO_SaveParam(h, p))
        Assert.True(USB3106A_AO_LoadParam(h, loaded))
        Assert.Equal(p, loaded)
        ' Range code 1 on channel 1 makes VerifyParam fail where the saved record passed.
        p.CHParam1.nSampleRange = 1
        Assert.False(USB3106A_AO_VerifyParam(h, p))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub FiniteTaskIsDoneOnlyAfterItsScansWentOutAtItsRate()
        Dim h = USB3106A_DEV_Create(0, 0), p As USB3106A_AO_PARAM, ev As IntPtr, written, avail As UInt32
        Assert.True(USB3106A_AO_ResetParam(h, p))
        ' With only AO0 enabled, each value is one scan, so the 50-value ramp is 50 scans.
        p.CHParam1.bChannelEn = 0
        p.nSampsPerChan = 50
        ' 50 scans at 500 per second take 0.1 s, which is the lower bound checked after the
        ' trigger.
        p.fSampleRate = 500
        p.bDTriggerEn = 1
        Assert.True(USB3106A_AO_InitTask(h, p, ev))
        ' The ramp runs 0.0, 0.1, … 4.9 V.
        Dim ramp = Enumerable.Range(0, 50).Select(Function(i) i / 10).ToArray()
        Assert.True(USB3106A_AO_WriteAnalog(h, ramp, 50, written, avail, 0))
        Assert.Equal(50UI, written)
        Assert.True(USB3106A_AO_StartTask(h))
        ' The task is armed but untriggered, so it cannot finish within 0.15 s.
        Assert.False(USB3106A_AO_WaitUntilTaskDone(h, 0.15))
        ' Timing starts just before the trigger, so it measures only the output phase.
        Dim clock = Stopwatch.StartNew(), status As USB3106A_AO_STATUS, back(1) As Double
        Assert.True(USB3106A_AO_SendSoftTrig(h))
        Assert.True(USB3106A_AO_WaitUntilTaskDone(h, 2))
        Assert.InRange(clock.Elapsed.TotalSeconds, 0.1, 2)
        Assert.True(USB3106A_AO_GetStatus(h, status))
        Assert.Equal(1UI, status.bTaskDone)
        Assert.Equal(50UL, status.nSampsPerChanAcquired)
        Assert.True(USB3106A_AO_ReadbackAnalog(h, back))
        ' The last ramp value, 49 / 10 = 4.9 V, stays on AO0 after the task is done.
        Assert.Equal(4.9, back(0), 3)
        Assert.True(USB3106A_AO_StopTask(h))
        Assert.True(USB3106A_AO_ReleaseTask(h))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub WrittenCodesReadBackAsTheirVolts()
        Dim h = USB3106A_DEV_Create(0, 0), written, avail As UInt32
        Assert.True(OnDemandTask(h))
        Assert.True(USB3106A_AO_WriteBinary(h, {1000S, -2000S}, 1, written, avail, 0))
        Dim codes(1) As Int16, volts(1) As Double
        Assert.True(USB3106A_AO_ReadbackBinary(h, codes))
        Assert.Equal({1000S, -2000S}, codes)
        Assert.True(USB3106A_AO_ReadbackAnalog(h, volts))
        ' Codes span 20 V over 65536 steps, so 1000 reads as 1000 × 20 / 65536 ≈ 0.305 V and -2000
        ' as ≈ -0.610 V; exact equality requires readback to use this same formula.
        Assert.Equal({1000 * 20 / 65536, -2000 * 20 / 65536}, volts)
        Assert.True(USB3106A_AO_ReleaseTask(h))
        USB3106A_DEV_Release(h)
    End Sub

End Class
