''' <summary>
''' Tests check the digital ports, lines and counters on a board where ports 0 and 1 are looped to
''' each other. Levels driven on one port's output lines can therefore be read on the other port.
''' Lines builds a port record from a bit mask. Each test inits DIO tasks, and counter tasks where
''' needed, drives levels, checks the readings and releases every task before the board.
''' </summary>
Public Class DigitalTests

    ' A port whose line k is an output where bit k of outputs is set.
    Private Shared Function Lines(outputs As Integer) As USB3106A_DIO_PARAM
        Dim p As USB3106A_DIO_PARAM
        p.bOutputEn0 = outputs And 1 : p.bOutputEn1 = outputs >> 1 And 1
        p.bOutputEn2 = outputs >> 2 And 1 : p.bOutputEn3 = outputs >> 3 And 1
        p.bOutputEn4 = outputs >> 4 And 1 : p.bOutputEn5 = outputs >> 5 And 1
        p.bOutputEn6 = outputs >> 6 And 1 : p.bOutputEn7 = outputs >> 7 And 1
        Return p
    End Function

    <Fact>
    Public Sub WritesOnePortAndReadsTheOtherThroughTheLoopback()
        Dim h = USB3106A_DEV_Create(0, 0), data As UInt32, levels(7) As UInt32
        ' Port 0 drives all lines and port 1 only listens, so &HA5 written to port 0 reads back
        ' unchanged on port 1.
        Assert.True(USB3106A_DIO_InitTask(h, 0, Lines(&HFF)))
        Assert.True(USB3106A_DIO_InitTask(h, 1, Lines(0)))
        Assert.True(USB3106A_DIO_WritePort(h, 0, &HA5))
        Assert.True(USB3106A_DIO_ReadPort(h, 1, data))
        Assert.Equal(&HA5UI, data)
        Assert.True(USB3106A_DIO_WriteLines(h, 0, {1, 1, 0, 0, 0, 0, 0, 1}))
        Assert.True(USB3106A_DIO_ReadLines(h, 1, levels))
        Assert.Equal({1UI, 1UI, 0UI, 0UI, 0UI, 0UI, 0UI, 1UI}, levels)
        Assert.True(USB3106A_DIO_WriteLine(h, 0, 3, 1))
        Assert.True(USB3106A_DIO_ReadLine(h, 1, 3, data))
        Assert.Equal(1UI, data)
        Assert.True(USB3106A_DIO_ReleaseTask(h, 0))
        Assert.True(USB3106A_DIO_ReleaseTask(h, 1))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub WritesDriveOnlyThePortsOutputLines()
        Dim h = USB3106A_DEV_Create(0, 0), data As UInt32, p As USB3106A_DIO_PARAM
        Assert.True(USB3106A_DIO_InitTask(h, 0, Lines(&HF)))
        Assert.True(USB3106A_DIO_InitTask(h, 1, Lines(&HF0)))
        Assert.True(USB3106A_DIO_GetParam(h, 0, p))
        Assert.Equal(Lines(&HF), p)
        Assert.True(USB3106A_DIO_WritePort(h, 1, &HFF))
        Assert.True(USB3106A_DIO_WritePort(h, 0, 0))
        Assert.True(USB3106A_DIO_ReadPort(h, 0, data))
        Assert.Equal(&HF0UI, data)
        Assert.True(USB3106A_DIO_ReleaseTask(h, 1))
        Assert.True(USB3106A_DIO_ReadPort(h, 0, data))
        ' Once port 1's task is released, its lines stop driving high, so port 0 reads 0.
        Assert.Equal(0UI, data)
        Assert.True(USB3106A_DIO_ReleaseTask(h, 0))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub CountsEdgesOnlyWhileStarted()
        Dim h = USB3106A_DEV_Create(1, 0), count As UInt32
        ' bInitReset = 1 starts the count at zero when the task is set up.
        Dim rising As New USB3106A_CTR_PARAM With {.nPulseDir = USB3106A_CTR_PULSEDIR_RISING, .bInitReset = 1}
        Assert.True(USB3106A_DIO_InitTask(h, 0, Lines(1)))
        Assert.True(USB3106A_CTR_InitTask(h, 0, rising))
        Assert.True(USB3106A_CTR_StartTask(h, 0))
        ' The levels 0, 1, 0, 1 contain two 0-to-1 transitions, giving the count of 2.
        For Each level In {0, 1, 0, 1}
            Assert.True(USB3106A_DIO_WriteLine(h, 0, 0, level))
        Next
        Assert.True(USB3106A_CTR_ReadCounter(h, 0, count))
        Assert.Equal(2UI, count)
        Assert.True(USB3106A_CTR_StopTask(h, 0))
        ' After StopTask, a further rising edge leaves the count at 2.
        Assert.True(USB3106A_DIO_WriteLine(h, 0, 0, 0))
        Assert.True(USB3106A_DIO_WriteLine(h, 0, 0, 1))
        Assert.True(USB3106A_CTR_ReadCounter(h, 0, count))
        Assert.Equal(2UI, count)
        Assert.True(USB3106A_CTR_ReleaseTask(h, 0))
        Assert.True(USB3106A_DIO_ReleaseTask(h, 0))
        USB3106A_DEV_Release(h)
    End Sub

    <Fact>
    Public Sub CountsRisingEdgesApartFromChanges()
        Dim h = USB3106A_DEV_Create(1, 0), rises, changes As UInt32
        Dim rising As New USB3106A_CTR_PARAM With {.nPulseDir = USB3106A_CTR_PULSEDIR_RISING, .bInitReset = 1}
        Dim change As New USB3106A_CTR_PARAM With {.nPulseDir = USB3106A_CTR_PULSEDIR_CHANGE, .bInitReset = 1}
        Assert.True(USB3106A_DIO_InitTask(h, 1, Lines(3)))
        ' Both output lines start low, so the first write of 3 is a rise.
        Assert.True(USB3106A_DIO_WritePort(h, 1, 0))
        Assert.True(USB3106A_CTR_InitTask(h, 0, rising))
        Assert.True(USB3106A_CTR_InitTask(h, 1, change))
        Assert.True(USB3106A_CTR_StartTask(h, 0))
        Assert.True(USB3106A_CTR_StartTask(h, 1))
        ' Going 0 → 3 → 0 → 3 gives two rises for the rising counter and three level changes for
        ' the change counter.
        For Each wires In {3UI, 0UI, 3UI}
            Assert.True(USB3106A_DIO_WritePort(h, 1, wires))
        Next
        Assert.True(USB3106A_CTR_ReadCounter(h, 0, rises))
        Assert.True(USB3106A_CTR_ReadCounter(h, 1, changes))
        Assert.Equal(2UI, rises)
        Assert.Equal(3UI, changes)
        USB3106A_CTR_ReleaseTask(h, 0)
        USB3106A_CTR_ReleaseTask(h, 1)
        USB3106A_DIO_ReleaseTask(h, 1)
        USB3106A_DEV_Release(h)
    End Sub

End Class
