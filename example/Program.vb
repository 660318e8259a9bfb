' Sets AO0 of board 0 to the voltage given on the command line (0 V when none is given), samples it
' back through the AO0 loopback with a FINITE analog input task, and prints the volts read.
Module Program

    Function Main(args As String()) As Integer
        Dim volts = If(args.Length > 0, Double.Parse(args(0), Globalization.CultureInfo.InvariantCulture), 0.0)
        Dim h = USB3106A_DEV_Create(0, 0)
        If h = New IntPtr(-1) Then
            Console.Error.WriteLine("No USB3106A board found.")
            Return 1
        End If
        Dim ao As USB3106A_AO_PARAM, ai As USB3106A_AI_PARAM, ev As IntPtr, count, avail As UInt32
        USB3106A_AO_ResetParam(h, ao)
        ao.CHParam1.bChannelEn = 0
        ao.nSampleMode = USB3106A_AO_SAMPMODE_ONE_DEMAND
        USB3106A_AI_ResetParam(h, ai)
        ai.nSampleSignal = USB3106A_AI_SAMPSIGNAL_AO0
        ai.nSampleMode = USB3106A_AI_SAMPMODE_FINITE
        ai.nSampsPerChan = 100
        Dim samples(99) As Double
        Dim ok = USB3106A_AO_InitTask(h, ao, ev) AndAlso USB3106A_AO_WriteAnalog(h, {volts}, 1, count, avail, 1) AndAlso
            USB3106A_AI_InitTask(h, ai, ev) AndAlso USB3106A_AI_StartTask(h) AndAlso
            USB3106A_AI_ReadAnalog(h, samples, 100, count, avail, 1)
        If ok Then Console.WriteLine("AO0 set to {0} V, read back {1:0.000} V", volts, samples.Average())
        If Not ok Then Console.Error.WriteLine("The board failed, error {0:X8}.", Err.LastDllError)
        USB3106A_AI_StopTask(h)
        USB3106A_AI_ReleaseTask(h)
        USB3106A_AO_ReleaseTask(h)
        USB3106A_DEV_Release(h)
        Return If(ok, 0, 1)
    End Function

End Module
