''' <summary>
''' Tests check the file calls and the timing helpers. File tests work in a fresh temp directory
''' deleted in Finally, and move data through unmanaged buffers from Marshal.AllocHGlobal, since the
''' file calls take raw pointers. Timing tests read CPU time with a unit code, and the unit name
''' comes back as zero-terminated ASCII bytes.
''' </summary>
Public Class FileAndConsoleTests

    Private Shared Function UnitName(bytes As Byte()) As String
        ' Decodes bytes up to the first zero byte.
        Return Text.Encoding.ASCII.GetString(bytes, 0, Array.IndexOf(bytes, CByte(0)))
    End Function

    <Fact>
    Public Sub WritesAndReadsBackAFile()
        Dim folder = IO.Directory.CreateTempSubdirectory().FullName, name = IO.Path.Combine(folder, "data.bin")
        Try
            Dim f = USB3106A_FILE_Create(name, USB3106A_FILE_OPTMODE_CREATE_ALWAYS)
            Assert.NotEqual(New IntPtr(-1), f)
            Dim data As Byte() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}, back(15) As Byte
            Dim buffer = Marshal.AllocHGlobal(16)
            Marshal.Copy(data, 0, buffer, 16)
            Assert.Equal(16UI, USB3106A_FILE_Write(f, buffer, 16))
            Assert.Equal(16UL, USB3106A_FILE_GetLength(f))
            Assert.True(USB3106A_FILE_SetOffset(f, 0, USB3106A_FILE_BASEMODE_BEGIN))
            ' Zeroing the buffer first means the later comparison proves that FILE_Read filled it.
            Marshal.Copy(back, 0, buffer, 16)
            Assert.Equal(16UI, USB3106A_FILE_Read(f, buffer, 16))
            Marshal.Copy(buffer, back, 0, 16)
            Marshal.FreeHGlobal(buffer)
            Assert.Equal(data, back)
            Assert.InRange(USB3106A_FILE_GetDiskFreeBytes(folder), 1UL, UInt64.MaxValue)
            Assert.True(USB3106A_FILE_Release(f))
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenModesAndOffsetsFollowTheFile()
        Dim folder = IO.Directory.CreateTempSubdirectory().FullName, name = IO.Path.Combine(folder, "data.bin")
        Try
            Dim missing = IO.Path.Combine(folder, "missing.bin")
            ' OPEN_EXISTING fails on a missing file, and CREATE_NEW fails on an existing one.
            Assert.Equal(New IntPtr(-1), USB3106A_FILE_Create(missing, USB3106A_FILE_OPTMODE_OPEN_EXISTING))
            IO.File.WriteAllBytes(name, {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12})
            Assert.Equal(New IntPtr(-1), USB3106A_FILE_Create(name, USB3106A_FILE_OPTMODE_CREATE_NEW))
            Dim f = USB3106A_FILE_Create(name, USB3106A_FILE_OPTMODE_OPEN_EXISTING), tail = Marshal.AllocHGlobal(8)
            ' 8 bytes back from the end of a 12-byte file is offset 4, so the read gets bytes 5 to
            ' 12.
            Assert.True(USB3106A_FILE_SetOffset(f, -8, USB3106A_FILE_BASEMODE_END))
            Assert.Equal(8UI, USB3106A_FILE_Read(f, tail, 8))
            ' Read little-endian, bytes 05 … 0C form &H0C0B0A0908070605.
            Assert.Equal(&HC0B0A0908070605, Marshal.ReadInt64(tail))
            Marshal.FreeHGlobal(tail)
            Assert.True(USB3106A_FILE_Release(f))
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TimesADelayInMilliseconds()
        Dim unit As Int32, name(7) As Byte
        Dim before = USB3106A_AUX_GetCPUTime(USB3106A_UNIT_TYPE_MS, unit, name)
        Assert.True(USB3106A_AUX_DelayTime(20000))
        Dim after = USB3106A_AUX_GetCPUTime(USB3106A_UNIT_TYPE_MS, unit, name)
        ' The check expects DelayTime(20000) to last at least 20 ms and under one second.
        Assert.InRange(after - before, 20.0, 1000.0)
        Assert.Equal(USB3106A_UNIT_TYPE_MS, unit)
        Assert.Equal("ms", UnitName(name))
    End Sub

    <Fact>
    Public Sub AutoPicksTheLargestUnitOfAtLeastOne()
        Dim unit, larger As Int32, name(7) As Byte, largerName(7) As Byte
        Dim time = USB3106A_AUX_GetCPUTime(USB3106A_UNIT_TYPE_AUTO, unit, name)
        Assert.InRange(unit, USB3106A_UNIT_TYPE_NS, USB3106A_UNIT_TYPE_D)
        ' Unit codes index the names in order from ns to d.
        Assert.Equal({"ns", "us", "ms", "s", "m", "h", "d"}(unit), UnitName(name))
        Assert.True(time >= 1)
        If unit < USB3106A_UNIT_TYPE_D Then
            ' AUTO picks the largest unit whose value is at least 1, so the next larger unit must
            ' give less than 1.
            Assert.True(USB3106A_AUX_GetCPUTime(unit + 1, larger, largerName) < 1)
        End If
    End Sub

End Class
