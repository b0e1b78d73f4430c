' Runs RalroRenCls against the stand-ins in stubs/ (LD_LIBRARY_PATH). The stand-in holds one
' device per process, so these tests stay in one class and run one after another.
Public Class RalroRenClsTests
    ''' <summary>
    ''' Every test calls into the analyzer through this one instance and asserts on its integer
    ''' return codes, where zero means success.
    ''' </summary>
    Private ReadOnly Analyzer As New RalroRenCls

    Private Function Connect(Signals As String) As Byte()
        ' Passing Nothing removes the variable, so the device starts with no configured signal;
        ' otherwise the string lists frequency, level and tone, as in "1350000:-40:1000".
        Environment.SetEnvironmentVariable("PELSAVAN_SIGNALS", Signals)
        ' Gives a 101-byte buffer that the connect call fills; the first four bytes, read as
        ' Int32, must come back nonzero.
        Dim Connection(100) As Byte
        Assert.Equal(0, Analyzer.VbshConnectDefault(Connection))
        Return Connection
    End Function

    Private Function DefaultParameters() As RalroRenCls.shSaParameters_t
        Dim Parameters As New RalroRenCls.shSaParameters_t
        ' Both six-element arrays are allocated before the init call fills them; in the defaults
        ' no counter is enabled.
        Parameters.Counters.CountersEnable = New Boolean(5) {}
        Parameters.Counters.CountersFrequency = New Double(5) {}
        Analyzer.VbshSaParametersInit(Parameters)
        Return Parameters
    End Function

    Private Function NewSweep() As RalroRenCls.shSaData_t
        Dim Data As New RalroRenCls.shSaData_t
        ' 705 points, indexes 0 to 704, so index 352 is the centre point that the assertions
        ' check.
        Data.FreqData = New Double(704) {}
        Data.TimeData = New Single(704) {}
        Data.SweepData = New Single(704) {}
        Return Data
    End Function

    Private Sub StartAndRead(Connection() As Byte, Parameters As RalroRenCls.shSaParameters_t, ByRef Data As RalroRenCls.shSaData_t)
        Assert.Equal(0, Analyzer.VbshSaStart(Connection, Parameters))
        ' Start must come before GetData; reading without a running measurement fails, as
        ' GetDataBeforeStartFailsWithItsMessage checks.
        Assert.Equal(0, Analyzer.VbshSaGetData(Connection, Data, 100))
    End Sub

    ' One block of the demod signal measurement at 1350 kHz, as DemodSignal reads it.
    Private Function ReadDemodBlock(Signals As String) As RalroRenCls.shSaDemodData_t
        Dim Connection = Connect(Signals)
        Dim Parameters = DefaultParameters()
        Parameters.MeasureId = RalroRenCls.shSaMeasureId.SaDemodSignalId
        Parameters.SaConfigParameters.CenterFrequency = 1350000.0
        Parameters.SaConfigParameters.FrequencySpan = 10000.0
        Dim Demod As New RalroRenCls.shSaDemodData_t
        ' A buffer of 20001 samples, larger than the 4800 that one block returns.
        Demod.DemodData = New Short(20000) {}
        Assert.Equal(0, Analyzer.VbshSaStart(Connection, Parameters))
        Assert.Equal(0, Analyzer.VbshSaGetDemodData(Connection, Demod, 100))
        ' Disconnects here, so callers get only the samples and hold no open connection.
        Analyzer.VbshDisconnect(Connection)
        Return Demod
    End Function

    <Fact>
    Public Sub SessionConnectsInitializesAndDisconnects()
        Dim Connection = Connect(Nothing)
        ' A successful connect writes a nonzero handle into the first four bytes of the buffer.
        Assert.NotEqual(0, BitConverter.ToInt32(Connection, 0))
        Assert.Equal(0, Analyzer.VbshInitialize())
        Assert.Equal(0, Analyzer.VbshSaStart(Connection, DefaultParameters()))
        Assert.Equal(0, Analyzer.VbshSaStop(Connection, 100))
        Assert.Equal(0, Analyzer.VbshDisconnect(Connection))
        ' After disconnect the same buffer no longer opens a session, so both start and a second
        ' disconnect return nonzero codes.
        Assert.NotEqual(0, Analyzer.VbshSaStart(Connection, DefaultParameters()))
        Assert.NotEqual(0, Analyzer.VbshDisconnect(Connection))
    End Sub

    <Fact>
    Public Sub ParametersDecodeDefaultsAndCarryCentreAndSpanToTheSweep()
        Dim Connection = Connect(Nothing)
        Dim Parameters = DefaultParameters()
        Assert.Equal(RalroRenCls.shSaMeasureId.SaSpecAnId, Parameters.MeasureId)
        Assert.Equal(1000000000.0, Parameters.SaConfigParameters.CenterFrequency)
        Assert.Equal(100000000.0, Parameters.SaConfigParameters.FrequencySpan)
        Assert.Equal(RalroRenCls.shSaPreampAttenSettings.PreampOffAtten00dB, Parameters.SaConfigParameters.PreampAttenuation)
        Assert.Equal(99.0F, Parameters.OccupiedBandwidth.OccupiedBandwidthLevel)
        Assert.Equal(2000000.0, Parameters.AdjacentChannel.ChannelSpacing)
        Assert.Equal(10S, Parameters.ZeroSpan.SweepTime)
        Assert.DoesNotContain(True, Parameters.Counters.CountersEnable)
        Assert.Equal(RalroRenCls.shSaDemodBands.AM_Modulation, Parameters.DemodSignal.ModulationType)

        ' Above 2^32 Hz the fifth byte of each frequency is used.
        Parameters.SaConfigParameters.CenterFrequency = 2400000000.0
        Parameters.SaConfigParameters.FrequencySpan = 704000.0
        Dim Data = NewSweep()
        StartAndRead(Connection, Parameters, Data)
        ' With 705 points over 704000 Hz the step is 1000 Hz, so index 0 is 2400000000 - 352 *
        ' 1000 = 2399648000 and index 704 is 2400352000.
        Assert.Equal(2399648000.0, Data.FreqData(0))
        Assert.Equal(2400000000.0, Data.FreqData(352))
        Assert.Equal(2400352000.0, Data.FreqData(704))
        ' A remainder of 255.5 or more in the lowest byte carries into the next.
        Parameters.SaConfigParameters.CenterFrequency = 2399999999.6
        StartAndRead(Connection, Parameters, Data)
        Assert.Equal(2400000000.0, Data.FreqData(352))
        Analyzer.VbshDisconnect(Connection)
    End Sub

    <Fact>
    Public Sub SweepDataFillsTimesForZeroSpanAndFrequenciesForSpectrum()
        Dim Connection = Connect("5000000:-30:1000")
        Dim Parameters = DefaultParameters()
        Parameters.MeasureId = RalroRenCls.shSaMeasureId.SaZeroSpanId
        Parameters.SaConfigParameters.CenterFrequency = 5000000.0
        Parameters.ZeroSpan.SweepTime = 2
        Dim Data = NewSweep()
        StartAndRead(Connection, Parameters, Data)
        Assert.Equal(0, Analyzer.VbshSaGetData(Connection, Data, 100))
        Assert.Equal(RalroRenCls.shSaMeasureId.SaZeroSpanId, Data.MeasureId)
        ' Two GetData calls have run since start, so the count is 2.
        Assert.Equal(2S, Data.SweepCount)
        Assert.Equal(2.0F, Data.TimeData(704))
        Assert.All(Data.SweepData, Sub(Level) Assert.Equal(-30.0F, Level))
        ' In zero span the frequency array is left at the zeros that NewSweep allocated.
        Assert.All(Data.FreqData, Sub(Frequency) Assert.Equal(0.0, Frequency))

        Parameters.MeasureId = RalroRenCls.shSaMeasureId.SaSpecAnId
        Parameters.SaConfigParameters.FrequencySpan = 1000000.0
        StartAndRead(Connection, Parameters, Data)
        Assert.Equal(RalroRenCls.shSaMeasureId.SaSpecAnId, Data.MeasureId)
        Assert.Equal(5000000.0, Data.FreqData(352))
        Assert.Equal(-30.0F, Data.SweepData(352))
        ' Index 0 lies 500 kHz below the 5 MHz tone, where the sweep reads the -100 floor.
        Assert.Equal(-100.0F, Data.SweepData(0))
        Assert.Equal(2.0F, Data.TimeData(704))
        Analyzer.VbshDisconnect(Connection)
    End Sub

    <Fact>
    Public Sub DemodDataCarriesTheStationsTone()
        Dim Demod = ReadDemodBlock("1350000:-40:1000")
        Assert.Equal(4800S, Demod.DemodDataCount)
        Dim Rising = 0
        ' Counts upward zero crossings: a sample below zero followed by one at or above zero.
        For I = 1 To Demod.DemodDataCount - 1
            If Demod.DemodData(I - 1) < 0 AndAlso Demod.DemodData(I) >= 0 Then Rising += 1
        Next
        ' 1000 Hz for a tenth of a second, at -40 dBm of a 0 dBm full scale.
        Assert.InRange(Rising, 99, 100)
        ' -40 dBm is 0.01 of full scale, and 0.01 * 32767 is about 327.67, which rounds to a peak
        ' of 328.
        Assert.Equal(328S, Demod.DemodData.Max())
    End Sub

    <Fact>
    Public Sub GetDataBeforeStartFailsWithItsMessage()
        Dim Connection = Connect(Nothing)
        Dim LastError As New RalroRenCls.shErrorData
        LastError.ErrorCode = Analyzer.VbshSaGetData(Connection, NewSweep(), 100)
        ' The 256-byte message buffer is allocated before VbshGetLastError fills it; the trailing
        ' NUL padding is trimmed before comparing.
        LastError.ErrorMessage = New Byte(255) {}
        Analyzer.VbshGetLastError(LastError)
        Assert.Equal("No measurement is running", Text.Encoding.ASCII.GetString(LastError.ErrorMessage).TrimEnd(Chr(0)))
        Analyzer.VbshDisconnect(Connection)
    End Sub

    <Fact>
    Public Sub AudioWritesPlayedSamplesScaledByTheVolume()
        Dim WaveFile = IO.Path.GetTempFileName()
        ' The wave path is set before audio is opened.
        Environment.SetEnvironmentVariable("PELSAVAN_WAVE_FILE", WaveFile)
        Dim Demod = ReadDemodBlock("1350000:-40:1000")
        ' Playing before VbshOpenAudio returns a nonzero error.
        Assert.NotEqual(0, Analyzer.VbshPlayAudioData(Demod))
        Assert.Equal(0, Analyzer.VbshOpenAudio())
        Assert.Equal(0, Analyzer.VbshSetVolume(50))
        Assert.Equal(0, Analyzer.VbshPlayAudioData(Demod))
        Assert.Equal(0, Analyzer.VbshCloseAudio())
        Dim Wave = IO.File.ReadAllBytes(WaveFile)
        IO.File.Delete(WaveFile)
        ' A 44-byte header plus 4800 samples of two bytes each, 9644 bytes in all.
        Assert.Equal(44 + 4800 * 2, Wave.Length)
        For I = 0 To 4799
            ' At volume 50 each sample is halved by integer division, which truncates toward zero:
            ' 328 becomes 164 and -327 becomes -163.
            Assert.Equal(Demod.DemodData(I) * 50 \ 100, BitConverter.ToInt16(Wave, 44 + I * 2))
        Next
    End Sub
End Class
