''' <summary>
''' Wraps the native PelsaVanWinc.dll spectrum-analyzer library and the PelsaVanWave.dll audio
''' library for managed callers, passing all data across the boundary as flat byte buffers. Each
''' public Vbsh method allocates a fixed-size buffer, calls the matching Private Declare entry
''' point, and translates between those bytes and the structures and enums declared here. Parameters
''' go out through ConvertParamsToBytes and come back through ConvertBytesToParams. Measurement,
''' demodulated and error data are decoded inline with ReadDouble and BitConverter. Multi-byte
''' integers are handled low byte first, and the connection buffer filled through VbshConnectDefault
''' is what callers hand to the start, data, stop and disconnect wrappers.
''' </summary>
Public Class RalroRenCls
    '
    '*******************************************************
    ' Constants for maximum array values
    '*******************************************************
    '
    Private MaxDemodCount As Integer = 20000
    ''' <summary>
    ''' The error buffer is declared with this upper bound, so it holds 261 bytes: a 4-byte error
    ''' code at offset 0 followed by message bytes, of which VbshGetLastError copies 256 (offsets 4
    ''' to 259).
    ''' </summary>
    Private MaxErrorLn As Integer = 260
    ''' <summary>
    ''' Byte widths of the C types in the DLL buffers; every offset in this class advances by these,
    ''' so changing one shifts each later field in every layout that uses it.
    ''' </summary>
    Private MaxIntLn As Integer = 4
    Private MaxShortLn As Integer = 2
    Private MaxSingleLn As Integer = 4
    Private MaxDoubleLn As Integer = 8
    ''' <summary>
    ''' Points per sweep in the data buffer: the frequency block takes 705 x 8 = 5640 bytes and each
    ''' Single block takes 705 x 4 = 2820 bytes.
    ''' </summary>
    Private MaxSaDataPts As Integer = 705
    ''' <summary>
    ''' Number of counter slots; the parameter layout reserves six enable bytes plus six eight-byte
    ''' frequencies for them.
    ''' </summary>
    Private MaxCounters As Integer = 6
    Private MaxBoolSize As Integer = 1
    ''' <summary>
    ''' 20000 samples x 2 bytes plus 4 + 4 gives 40008, and arrays declared with this bound hold one
    ''' more byte; the demod buffer uses 2 bytes for the count and up to 40000 for samples.
    ''' </summary>
    Private MaxDemodDataLn As Integer = (MaxDemodCount * MaxShortLn) + MaxIntLn + 4
    ''' <summary>
    ''' Upper bound of the sweep buffer (11301 bytes); the layout read by VbshSaGetData ends at
    ''' offset 8476 + 704 x 4 + 3 = 11295.
    ''' </summary>
    Private MaxSaDataLn As Integer = 11300
    ''' <summary>
    ''' Upper bound of the parameter buffer (169 bytes); the layout used by both conversion routines
    ''' ends with the modulation type at offsets 160 to 163.
    ''' </summary>
    Private MaxParamsLn As Integer = 168

    Public Structure VbConnection
        Dim Device As Integer
    End Structure
    '
    ' Structure for the getting the error code and message
    '
    Public Structure shErrorData
        ''' <summary>
        ''' Filled by VbshGetLastError from bytes 0 to 3 of the DLL's error buffer.
        ''' </summary>
        Dim ErrorCode As Int32
        ''' <summary>
        ''' Must already hold at least 256 elements; VbshGetLastError writes indexes 0 to 255
        ''' without resizing.
        ''' </summary>
        Dim ErrorMessage() As Byte
    End Structure

    '
    Public Structure shDllProperties_t
        Dim PelsaVanVersion() As Byte
    End Structure

    '
    '------------------------------------------------
    '
    Public Enum shSaDetectorModes
        ''' <summary>
        ''' These numbers, like those of the other enums here, are written into and read from the
        ''' DLL buffers as plain integers, so they have to match the values the DLL uses.
        ''' </summary>
        DetectorAverage = 0
        DetectorSample = 1
        DetectorMin = 2
        DetectorMax = 3
    End Enum
    '
    Public Enum shSaOccupiedBWType
        OccBWPercent = 0
        OccBWdBc = 1
    End Enum

    '
    Public Enum shSaTriggerModes
        TriggerModeFreeSingle = 0
        TriggerModeExtSingle = 1
        TriggerModeVideoSingle = 2
        TriggerModeFreeRep = 3
        TriggerModeExtRep = 4
        TriggerModeVideoRep = 5
    End Enum
    '
    Public Enum shSaTriggerEvents
        TriggerEventHigh = 0
        TriggerEventLow = 1
        TriggerEventRise = 2
        TriggerEventFall = 3
        TriggerEventAnyEdge = 4
    End Enum
    '
    Public Enum shSaBwSettings
        ''' <summary>
        ''' Index 0 is the widest bandwidth and 10 the narrowest; BwAuto follows them at 11.
        ''' </summary>
        Bw1MHz = 0
        Bw300KHz = 1
        Bw100KHz = 2
        Bw30KHz = 3
        Bw10KHz = 4
        Bw3KHz = 5
        Bw1KHz = 6
        Bw300Hz = 7
        Bw100Hz = 8
        Bw30Hz = 9
        Bw10Hz = 10
        BwAuto = 11
    End Enum

    Public Enum shSaPreampAttenSettings
        PreampOnAtten00dB = 0
        PreampOffAtten00dB = 1
        PreampOffAtten10dB = 2
        PreampOffAtten20dB = 3
        PreampOffAtten30dB = 4
    End Enum
    '
    Public Enum shSaMeasureId
        ''' <summary>
        ''' Read back from byte 0 of the sweep buffer; SaZeroSpanId switches VbshSaGetData from
        ''' filling FreqData to filling TimeData.
        ''' </summary>
        SaSpecAnId = 0
        SaOccupiedBandwidthId = 1
        SaChannelPowerId = 2
        SaAdjacentChannelId = 3
        SaZeroSpanId = 4
        SaCountersId = 5
        SaDemodSignalId = 6
    End Enum
    '-------------------------------------------------
    Public Structure shSaTriggerParameters
        ''' <summary>
        ''' TriggerMode and TriggerEvent sit at offsets 40 and 44 of the parameter buffer,
        ''' PowerLevel and GateDelay at 48 and 52 as raw Single bits.
        ''' </summary>
        Dim TriggerMode As shSaTriggerModes
        Dim TriggerEvent As shSaTriggerEvents
        Dim PowerLevel As Single                                        '---------- Level for Arming Zero Span
        Dim GateDelay As Single                                       '---------- Trigger Delay defined in MicroSeconds
    End Structure
    '
    Public Structure shSaConfigParameters
        ''' <summary>
        ''' Frequencies pass through WriteBytes and ReadDouble, so they travel as whole Hertz and
        ''' must stay below 2^40.
        ''' </summary>
        Dim CenterFrequency As Double                                '----------Center frequency of span in Hertz
        Dim FrequencySpan As Double                                '----------Displayed Span in Hertz
        Dim VideoBandwidth As shSaBwSettings                   '---------- Video Bandwidth setting
        Dim ResolutionBandwidth As shSaBwSettings           '---------- Resolution Bandwidth setting
        Dim DetectorMode As shSaDetectorModes             '----------Sampling Detection Type
        Dim PreampAttenuation As shSaPreampAttenSettings  '---------- Preamp and Attenuator settings
    End Structure
    '
    '-----------------------------------------------
    Public Structure shSaOccupiedBandwidthConfig
        Dim OccupiedBandwidthType As shSaOccupiedBWType
        Dim OccupiedBandwidthLevel As Single '================ level in dB for dBc bandwidth 
    End Structure
    '
    Public Structure shSaChannelConfig
        Dim ChannelWidth As Double
    End Structure
    '
    Public Structure shSaAdjacentChannelConfig
        ''' <summary>
        ''' Like every Double field in the parameter layout, these widths and the spacing are
        ''' rounded to whole numbers when sent.
        ''' </summary>
        Dim ChannelWidth As Double
        Dim AdjacentChannelWidth As Double
        Dim ChannelSpacing As Double
    End Structure
    '
    Public Structure shSaZeroSpanConfig
        ''' <summary>
        ''' Stored in an 8-byte slot at offset 96 even though it is a Short, and converted back with
        ''' CShort when read.
        ''' </summary>
        Dim SweepTime As Short
    End Structure
    '
    Public Structure shSaCountersConfig
        ''' <summary>
        ''' Both arrays need at least six elements before either conversion routine runs, since
        ''' those routines index them directly.
        ''' </summary>
        Dim CountersEnable() As Boolean
        Dim CountersFrequency() As Double
    End Structure
    '
    Public Enum shSaDemodBands
        ''' <summary>
        ''' Numbering starts at 1, so a freshly declared structure holds ModulationType 0, which
        ''' names no member.
        ''' </summary>
        AM_Modulation = 1
        Wideband_FM_Modulation = 2
        Narrowband_FM_Modulation = 3
    End Enum
    '
    Public Structure shSaDemodSignalConfig
        Dim ModulationType As shSaDemodBands
    End Structure
    '
    Public Structure shSaParameters_t
        ''' <summary>
        ''' ConvertParamsToBytes serializes every group in this structure on each call, whatever
        ''' MeasureId selects.
        ''' </summary>
        Dim MeasureId As shSaMeasureId
        Dim SaConfigParameters As shSaConfigParameters
        Dim SaTriggerParameters As shSaTriggerParameters
        Dim OccupiedBandwidth As shSaOccupiedBandwidthConfig
        Dim ChannelPower As shSaChannelConfig
        Dim AdjacentChannel As shSaAdjacentChannelConfig
        Dim ZeroSpan As shSaZeroSpanConfig
        Dim Counters As shSaCountersConfig
        Dim DemodSignal As shSaDemodSignalConfig
    End Structure
    '
    '-----------------------------------------------
    Public Structure shSaOccupiedBandwidthData
        Dim OccupiedBandwidth As Double                            '================ Occupied Bandwidth
    End Structure
    '
    Public Structure shSaChannelData
        Dim ChannelPower As Single                                   '================ Channel Power
    End Structure
    '
    Public Structure shSaAdjacentChannelData
        Dim ChannelPower As Single                                   '================ Channel Power
        Dim AdjacentUpperPower As Single
        Dim AdjacentLowerPower As Single
        Dim AdjacentUpperRatio As Single
        Dim AdjacentLowerRatio As Single
    End Structure
    '
    Public Structure shSaCountersData
        Dim CountersEnabled() As Boolean
        Dim CountersFrequency() As Double
        Dim CountersPower() As Single
    End Structure
    '
    Public Structure shSaData_t
        ''' <summary>
        ''' Decoded from the first 9 bytes of the sweep buffer; the point arrays start at the fixed
        ''' offset 16.
        ''' </summary>
        Dim MeasureId As shSaMeasureId
        Dim SweepCount As Short
        Dim AdcSaturation As Boolean
        Dim ExtraMeasurementValid As Boolean
        Dim CountersEnabled As Boolean
        ''' <summary>
        ''' FreqData and SweepData, or TimeData in zero span, must hold at least 705 elements before
        ''' VbshSaGetData is called.
        ''' </summary>
        Dim FreqData() As Double
        Dim TimeData() As Single
        Dim SweepData() As Single
        Dim OccupiedBandwidthData As shSaOccupiedBandwidthData
        Dim ChannelData As shSaChannelData
        Dim AdjacentChannelData As shSaAdjacentChannelData
        Dim CountersData As shSaCountersData
    End Structure

    Public Structure shSaDemodData_t
        Dim DemodDataCount As Short
        Dim DemodData() As Short
    End Structure

    '=========================================================================================
    '---------------------------------------PelsaVanCLib Interfaces------------------------------
    '      Begin Declares ------------------------------------------
    '

    'Initialization - must be called first
    Private Declare Function shInitialize Lib "PelsaVanWinc.dll" () As Integer

    'Creates a connection to Sa device
    Private Declare Function shGetDeviceList Lib "PelsaVanWinc.dll" () As Integer

    Private Declare Function shConnect Lib "PelsaVanWinc.dll" () As Integer

    ''' <summary>
    ''' Connection is filled by the DLL here and then passed unchanged to shSaStart, shSaGetData,
    ''' shSaGetDemodData, shSaStop and shDisconnect.
    ''' </summary>
    Private Declare Function shConnectDefault Lib "PelsaVanWinc.dll" (ByVal Connection As Byte()) As Integer
    '
    'Spectrum Analyzer functions
    Private Declare Function shSaParametersInit Lib "PelsaVanWinc.dll" (ByVal Parameters As Byte()) As Integer

    ''' <summary>
    ''' SaParameters must follow the byte layout produced by ConvertParamsToBytes.
    ''' </summary>
    Private Declare Function shSaStart Lib "PelsaVanWinc.dll" (ByVal Connection As Byte(), ByVal SaParameters As Byte()) As Integer

    ''' <summary>
    ''' Timeout is a Short, so the longest wait that can be requested is 32767 in the DLL's units.
    ''' </summary>
    Private Declare Function shSaGetData Lib "PelsaVanWinc.dll" (ByVal Connection As Byte(), ByVal SaData As Byte(), ByVal Timeout As Short) As Integer

    Private Declare Function shSaGetDemodData Lib "PelsaVanWinc.dll" (ByVal Connection As Byte(), ByVal SaData As Byte(), ByVal Timeout As Short) As Integer

    Private Declare Function shSaStop Lib "PelsaVanWinc.dll" (ByVal Connection As Byte(), ByVal Timeout As Short) As Integer

    ' Terminates the connection to Sa device
    Private Declare Function shDisconnect Lib "PelsaVanWinc.dll" (ByVal Connection As Byte()) As Integer

    ' Finalization - must be called before exit
    Private Declare Function shFinalize Lib "PelsaVanWinc.dll" () As Integer

    'Get library identification information
    Private Declare Function shGetLastError Lib "PelsaVanWinc.dll" (ByVal LastError As Byte()) As Integer

    Private Declare Function shGetDllProperties Lib "PelsaVanWinc.dll" () As Integer

    'Audio functions -------------------------
    Private Declare Function shOpenAudio Lib "PelsaVanWave.dll" () As Integer

    Private Declare Function shSetVolume Lib "PelsaVanWave.dll" (ByVal Volume As Short) As Integer

    ''' <summary>
    ''' SampleCount counts 16-bit samples, not bytes; the buffer holds 2 bytes per sample.
    ''' </summary>
    Private Declare Function shPlayAudioData Lib "PelsaVanWave.dll" (ByVal AudioData As Byte(), ByVal SampleCount As Short) As Integer

    Private Declare Function shCloseAudio Lib "PelsaVanWave.dll" () As Integer

    Private Declare Sub InitCommonControls Lib "comctl32.dll" ()

    Private Sub Form_Initialize()
        ' Registers the comctl32 common-control window classes.
        InitCommonControls()
    End Sub
    '
    'End Declares ------------------------------------------
    '********************************************************
    ' Initialization - must be called first
    '********************************************************
    '
    Public Function VbshInitialize() As Integer
        ' Returns the DLL status unchanged; the other wrappers treat any nonzero status as
        ' failure.
        Return shInitialize()
    End Function

    '*****************************************************************************************
    '---------------------------------------Connection functions-----------------------
    '

    Public Function VbshConnectDefault(ByRef Connection As Byte()) As Integer
        ' ByRef passes only the array reference; the DLL writes into the caller's existing array,
        ' so that array has to be allocated before the call.
        Return shConnectDefault(Connection)
    End Function


    '*****************************************************************************************
    '---------------------------------------Spectrum Analyzer Interfaces--------------------------------------
    '
    Public Function VbshSaParametersInit(ByRef SaParameters As shSaParameters_t) As Integer
        ' New Byte(168) makes 169 zeroed bytes, enough for the 164 bytes the parameter layout
        ' uses.
        Dim sPar As Byte() = New Byte(MaxParamsLn) {}
        Dim Status As Integer = 0
        Status = shSaParametersInit(sPar)
        ' A nonzero status returns early and leaves SaParameters as it was; only a zero status
        ' leads to decoding.
        If Status Then Return Status
        ' The counter arrays in SaParameters must already have six elements, since the decoder
        ' writes into them by index.
        ConvertBytesToParams(sPar, SaParameters) '//--translates the array of Bytes into the Parameters
        Return Status
    End Function
    '
    Public Function VbshSaStart(ByVal Connection() As Byte, ByVal SaParameters As shSaParameters_t) As Integer
        ' Every byte starts at zero, so the gaps the encoder skips (offsets 1 to 7 after MeasureId
        ' and 110 to 111 before the counter frequencies) go out as zero.
        Dim Params(MaxParamsLn) As Byte
        ' The encoder's status is discarded, so a value that WriteBytes rejects leaves zeros in
        ' its slot and the start call still goes ahead.
        ConvertParamsToBytes(Params, SaParameters) '//--Translates the Parameters into the array of Bytes
        Return shSaStart(Connection, Params) '//--Unmanaged function call to the DLL
    End Function
    '
    Public Function VbshSaStop(ByVal Connection() As Byte, ByVal TimeOut As Short) As Integer
        Return shSaStop(Connection, TimeOut)  ' Unmanaged function call to the DLL
    End Function
    '
    Public Function VbshDisconnect(ByVal Connection() As Byte) As Integer
        Return shDisconnect(Connection)    '--DLL Call to disconnect from the device
    End Function
    '
    Public Function VbshSaGetData(ByVal Connection() As Byte, ByRef MySaData As shSaData_t, ByVal TimeOut As Short) As Integer
        ' Sweep buffer layout: MeasureId at 0, SweepCount at 4, three flag bytes at 6 to 8,
        ' frequencies as 8-byte fields from 16, zero-span times as Singles from 5656, and sweep
        ' values as Singles from 8476.
        Dim DllData(MaxSaDataLn) As Byte
        Dim Index As Integer = 0
        Dim Status As Integer = 0
        Dim I, J, K As Integer

        Status = shSaGetData(Connection, DllData, TimeOut)
        ' A nonzero status returns before any field of MySaData is touched.
        If Status Then Return Status
        ' Only the low 2 bytes of the 4-byte MeasureId slot are read; Index then moves past all
        ' four.
        MySaData.MeasureId = CType(Int(ReadDouble(DllData, Index, MaxShortLn)), shSaMeasureId)
        Index += MaxIntLn
        MySaData.SweepCount = CType(Int(ReadDouble(DllData, Index, MaxShortLn)), Short)
        Index += MaxShortLn
        ' Any nonzero byte converts to True.
        MySaData.AdcSaturation = CType(DllData(Index), Boolean)
        Index += MaxBoolSize
        MySaData.ExtraMeasurementValid = CType(DllData(Index), Boolean)
        Index += MaxBoolSize
        MySaData.CountersEnabled = CType(DllData(Index), Boolean)
        Index += MaxBoolSize
        '//-----------------------End Data info--------------------------------------------------
        '//--_________________-Data points arrays________________________________________________
        '//--Copy the Frequency data into the array-----------------------
        Index = 16
        ' K = 16 + 705 x 8 = 5656, the start of the zero-span time Singles.
        K = Index + (MaxSaDataPts * MaxDoubleLn)
        ' J = 5656 + 705 x 4 = 8476, the start of the sweep Singles; the last one is read at 8476
        ' + 704 x 4 = 11292.
        J = K + (MaxSaDataPts * MaxSingleLn)
        For I = 0 To MaxSaDataPts - 1
            ' Zero span fills TimeData and leaves FreqData untouched; every other measurement
            ' fills FreqData and leaves TimeData untouched; SweepData is filled in both cases.
            If MySaData.MeasureId = shSaMeasureId.SaZeroSpanId Then
                MySaData.TimeData(I) = BitConverter.ToSingle(DllData, K + (I * MaxSingleLn))
            Else
                ' ReadDouble with 8 bytes builds the value from the low five bytes only, so point
                ' 0 comes from offsets 16 to 20 and the result is a whole, non-negative number.
                MySaData.FreqData(I) = ReadDouble(DllData, Index + (I * MaxDoubleLn), MaxDoubleLn)
            End If
            MySaData.SweepData(I) = BitConverter.ToSingle(DllData, J + (I * MaxSingleLn))
        Next I
        '//--Skips counter info now
        Return Status
        '
    End Function

    Public Function VbshSaGetDemodData(ByVal connection() As Byte, ByRef MySaDemodData As shSaDemodData_t, ByVal TimeOut As Short) As Integer
        ' DllData(40008) gives 40009 bytes: a 2-byte count at offset 0, then 16-bit samples from
        ' offset 2.
        Dim DllData(MaxDemodDataLn) As Byte
        Dim I As Integer
        ' Samples start right after the 2-byte count.
        Dim Index As Integer = MaxShortLn
        Dim Status As Integer = 0
        Status = shSaGetDemodData(connection, DllData, TimeOut)
        If Status Then Return Status
        ' The count is read unsigned from bytes 0 and 1, low byte first; bytes E8 03 give 1000
        ' samples, read from offsets 2 to 2001.
        MySaDemodData.DemodDataCount = CType(Int(ReadDouble(DllData, 0, MaxShortLn)), Short)
        ' The count is capped at 20000 so reads stay inside the 40009-byte buffer. The highest
        ' index read is 2 + 19999*2 + 1 = 40001.
        If MySaDemodData.DemodDataCount > MaxDemodCount Then
            MySaDemodData.DemodDataCount = MaxDemodCount
        End If
        ' The loop copies DemodDataCount samples, so DemodData must hold at least that many, up
        ' to 20000.
        For I = 0 To MySaDemodData.DemodDataCount - 1
            ' Each sample is taken as a signed 16-bit value, unlike the count, which goes through
            ' the unsigned ReadDouble.
            MySaDemodData.DemodData(I) = BitConverter.ToInt16(DllData, Index + (I * MaxShortLn))
        Next
        Return Status
    End Function

    '*****************************************************************************************
    '---------------------------------------Audio Interfaces------------------
    '
    Public Function VbshOpenAudio() As Integer
        Return shOpenAudio()
    End Function
    '
    Public Function VbshSetVolume(ByVal Volume As Short) As Integer
        Return shSetVolume(Volume) 'Set Volume dll call
    End Function
    '
    Public Function VbshPlayAudioData(ByVal DemodData As shSaDemodData_t) As Integer
        Dim AudioData(MaxDemodDataLn) As Byte ' Create the Wav buffer as an array of bytes
        Dim I As Short
        ' DemodData is passed ByVal, so capping its count here changes only the local copy; the
        ' caller's DemodDataCount keeps its value.
        If DemodData.DemodDataCount > MaxDemodCount Then
            DemodData.DemodDataCount = MaxDemodCount
        End If
        For I = 0 To DemodData.DemodDataCount - 1
            WriteBytesFromShort(AudioData, DemodData.DemodData(I), I * MaxShortLn)
        Next
        ' The capped count is passed, so the count the DLL receives matches the bytes written into
        ' AudioData.
        Return shPlayAudioData(AudioData, DemodData.DemodDataCount)
    End Function
    '
    Public Function VbshCloseAudio() As Integer
        Return shCloseAudio()
    End Function
    '
    '*****************************************************************************************
    '---------------------------------------Get Error information----------
    '
    Public Function VbshGetLastError(ByRef LastError As shErrorData)
        ' 261 zeroed bytes: the code goes in at offset 0 and the DLL's message follows from offset
        ' 4.
        Dim ErrorMessage(MaxErrorLn) As Byte
        Dim I As Integer
        ' The caller's current ErrorCode is placed in bytes 0 to 3 before the call, through
        ' WriteBytes, which works with whole non-negative values.
        WriteBytes(ErrorMessage, LastError.ErrorCode, 0, MaxIntLn) 'load the byte array to pass to the unmanaged function
        ' The DLL's return value is ignored; the method returns 0 on every path that completes.
        shGetLastError(ErrorMessage) ' Call the dll passing the first four bytes
        ' Bytes 0 to 3 are read back unsigned, low byte first.
        LastError.ErrorCode = CType(Int(ReadDouble(ErrorMessage, 0, MaxIntLn)), Int32) 'extract int error code
        For I = 0 To MaxErrorLn - MaxIntLn - 1
            LastError.ErrorMessage(I) = ErrorMessage(I + MaxIntLn)
        Next I
        Return 0
    End Function
    '
    '*****************************************************************************************
    'This structure allows all code to be kept in managed code, while the DLLs
    'handle only data in byte arrays. They do not deal with structures of
    'the types, so we are passing strings of bytes back and forth.  The strings
    'must be formatted exactly as shown in the DLLs C interface file.
    '
    '*****************************************************************************************
    Private Function ConvertBytesToParams(ByVal ShSaParameters() As Byte, ByRef SaParameters As shSaParameters_t) As Object
        ' Offsets follow the C layout: MeasureId 0, center frequency 8, span 16, the four setting
        ' enums 24 to 36, trigger fields 40 to 52, occupied bandwidth 56 and 60, channel and
        ' adjacent widths 64 to 88, sweep time 96, counters 104 to 159, and modulation type 160.
        Dim CurrentPos As Integer = 0
        Dim Status As Integer = 0
        '
        '    '//-------------------Reading Start Params from bytes---------------
        '
        SaParameters.MeasureId = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaMeasureId)
        ' MeasureId is read as 4 bytes, but its slot is 8 bytes wide, so the cursor jumps to 8.
        CurrentPos += MaxDoubleLn                  '//------Passing the Double values as stream of bytes
        '
        '    '//------------------ shSaConfigParams-------------
        ' 
        SaParameters.SaConfigParameters.CenterFrequency = ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        SaParameters.SaConfigParameters.FrequencySpan = ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        SaParameters.SaConfigParameters.VideoBandwidth = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaBwSettings)
        CurrentPos += MaxIntLn
        SaParameters.SaConfigParameters.ResolutionBandwidth = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaBwSettings)
        CurrentPos += MaxIntLn
        SaParameters.SaConfigParameters.DetectorMode = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaDetectorModes)
        CurrentPos += MaxIntLn
        SaParameters.SaConfigParameters.PreampAttenuation = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaPreampAttenSettings)
        CurrentPos += MaxIntLn
        '
        '//----------------------shSaTriggerParams--------------------
        '
        SaParameters.SaTriggerParameters.TriggerMode = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaTriggerModes)
        CurrentPos += MaxIntLn
        SaParameters.SaTriggerParameters.TriggerEvent = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaTriggerEvents)
        CurrentPos += MaxIntLn
        ' Single fields are taken as raw IEEE bits through BitConverter rather than through
        ' ReadDouble, so they keep their sign and fraction.
        SaParameters.SaTriggerParameters.PowerLevel = BitConverter.ToSingle(ShSaParameters, CurrentPos)
        CurrentPos += MaxSingleLn
        SaParameters.SaTriggerParameters.GateDelay = BitConverter.ToSingle(ShSaParameters, CurrentPos)
        CurrentPos += MaxSingleLn
        '
        '//----------------------shSaOcBw Params---------------------
        '
        SaParameters.OccupiedBandwidth.OccupiedBandwidthType = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaOccupiedBWType)
        CurrentPos += MaxIntLn
        SaParameters.OccupiedBandwidth.OccupiedBandwidthLevel = BitConverter.ToSingle(ShSaParameters, CurrentPos)
        CurrentPos += MaxSingleLn
        '
        '//----------------------shSaChPowerConfig-------------------
        '
        SaParameters.ChannelPower.ChannelWidth = ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '
        '//..............shSaAdjacentChConfig..........................
        '
        SaParameters.AdjacentChannel.ChannelWidth = ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        SaParameters.AdjacentChannel.AdjacentChannelWidth = ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        SaParameters.AdjacentChannel.ChannelSpacing = ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '

        '//-------------------shSaZeroSpan-------------------------
        '
        SaParameters.ZeroSpan.SweepTime = CShort(ReadDouble(ShSaParameters, CurrentPos, MaxDoubleLn))
        CurrentPos += MaxDoubleLn
        '
        '//---------------------shSaCountersConfig-----------------------
        '
        Dim I As Integer
        ' Counter I's enable flag is the byte at 104 + I, and its frequency is the 8 bytes at 112
        ' + 8I; for I = 5 these are byte 109 and offsets 152 to 159.
        For I = 0 To MaxCounters - 1
            SaParameters.Counters.CountersEnable(I) = CType(ShSaParameters(CurrentPos + I), Boolean)
            SaParameters.Counters.CountersFrequency(I) = ReadDouble(ShSaParameters, CurrentPos + MaxDoubleLn + (I * MaxDoubleLn), MaxDoubleLn)
        Next I
        ' Advances by 6 x 8 + 8 = 56, from 104 to 160: one 8-byte block holds the six enable
        ' bytes, followed by six 8-byte frequencies.
        CurrentPos += (MaxDoubleLn * MaxCounters) + MaxDoubleLn
        '------------------------------------------------
        SaParameters.DemodSignal.ModulationType = CType(Int(ReadDouble(ShSaParameters, CurrentPos, MaxIntLn)), shSaDemodBands)
        ' Returns 0 on every call; Status is never changed in this routine.
        Return Status
    End Function
    '
    '//---------------------------End Counters Params-----------------------------------
    '
    Private Function ConvertParamsToBytes(ByRef ShSaParameters() As Byte, ByVal SaParameters As shSaParameters_t) As Object
        ' Mirrors ConvertBytesToParams with the same offsets, writing only each field's own bytes,
        ' so the gaps between fields keep whatever the buffer already held.
        Dim CurrentPos As Integer = 0
        Dim Status As Integer = 0
        '
        '//------------------------------------------//
        '//------------------SA Params---------------
        '//------------------------------------------
        '//ShSaParameters Definition
        '
        ShSaParameters(0) = CType(SaParameters.MeasureId, Byte)     'Int8 '//---- enums are always returned as an Int32
        CurrentPos += MaxDoubleLn                  '//------Passing the Double values as stream of bytes
        '
        '//-------------- shConfigParams-------------
        '
        '//'set desired center frequency in Hertz
        '
        Status = WriteBytes(ShSaParameters, SaParameters.SaConfigParameters.CenterFrequency, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '//'set desired span in Hertz
        Status = WriteBytes(ShSaParameters, SaParameters.SaConfigParameters.FrequencySpan, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '//' //'set video bandwidth; note that this parameter is passed as shSaBwSettings type
        Status = WriteBytes(ShSaParameters, SaParameters.SaConfigParameters.VideoBandwidth, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//'set resolution bandwidth; note that this parameter is passed as shSaBwSettings type
        Status = WriteBytes(ShSaParameters, SaParameters.SaConfigParameters.ResolutionBandwidth, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//'set detector mode; note that this parameter is passed as shSaDetectorModes type
        Status = WriteBytes(ShSaParameters, SaParameters.SaConfigParameters.DetectorMode, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//'set pre-amp and attenuator values; note that this parameter is passed as shSaPreampAttenSettings type
        Status = WriteBytes(ShSaParameters, SaParameters.SaConfigParameters.PreampAttenuation, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//---------------shSaTriggerParams------------------------
        '//'set trigger mode; note that this parameter is passed as shSaTriggerModes type
        Status = WriteBytes(ShSaParameters, SaParameters.SaTriggerParameters.TriggerMode, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//'set event mode; note that this parameter is passed as shSaTriggerEvents type
        Status = WriteBytes(ShSaParameters, SaParameters.SaTriggerParameters.TriggerEvent, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//'set external trigger power level
        Status = WriteBytesFromSingle(ShSaParameters, SaParameters.SaTriggerParameters.PowerLevel, CurrentPos, MaxSingleLn)
        CurrentPos += MaxSingleLn
        '//'set trigger delay
        Status = WriteBytesFromSingle(ShSaParameters, SaParameters.SaTriggerParameters.GateDelay, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//--------------shSaOccBwConfig--------------------------
        '//'set occupied bandwidth parameters
        Status = WriteBytes(ShSaParameters, SaParameters.OccupiedBandwidth.OccupiedBandwidthType, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        Status = WriteBytesFromSingle(ShSaParameters, SaParameters.OccupiedBandwidth.OccupiedBandwidthLevel, CurrentPos, MaxIntLn)
        CurrentPos += MaxIntLn
        '//-----------------shSaChPowerConfig-----------------------
        '//'set channel power parameters
        '
        Status = WriteBytes(ShSaParameters, SaParameters.ChannelPower.ChannelWidth, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '//---------------shSaAdjacentChConfig-----------------------
        '//'set adjacent channel parameters
        Status = WriteBytes(ShSaParameters, SaParameters.AdjacentChannel.ChannelWidth, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        Status = WriteBytes(ShSaParameters, SaParameters.AdjacentChannel.AdjacentChannelWidth, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        Status = WriteBytes(ShSaParameters, SaParameters.AdjacentChannel.ChannelSpacing, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '//---------------shSaZeroSpanConfig-----------------------
        '//'set zero span parameters
        Status = WriteBytes(ShSaParameters, SaParameters.ZeroSpan.SweepTime, CurrentPos, MaxDoubleLn)
        CurrentPos += MaxDoubleLn
        '//--------------------shCountersConfig-------------------
        '//'set counters parameters
        Dim I As Integer
        For I = 0 To MaxCounters - 1
            ' Enable flags go out as 1 or 0 in bytes 104 to 109; bytes 110 and 111 are not
            ' written.
            ShSaParameters(CurrentPos + I) = CByte(If(SaParameters.Counters.CountersEnable(I), 1, 0))
            Status = WriteBytes(ShSaParameters, SaParameters.Counters.CountersFrequency(I), CurrentPos + MaxDoubleLn + (I * MaxDoubleLn), MaxDoubleLn)
        Next I
        ' Lands on 160, the same position the decoder reaches.
        CurrentPos += (MaxDoubleLn * MaxCounters) + MaxDoubleLn
        '
        '//--------------------shSaDemodSignalConfig-------------------
        '//'set modulation type parameters
        Status = WriteBytes(ShSaParameters, SaParameters.DemodSignal.ModulationType, CurrentPos, MaxIntLn)

        ' Status holds only the result of the final WriteBytes call, since each earlier assignment
        ' replaced it.
        Return Status
    End Function
    '
    '********************************************** Read bytes ***************************
    Private Function ReadDouble(ByVal bytes() As Byte, ByVal StartIndex As Integer, ByVal NumBytes As Integer) As Double
        ' Builds an unsigned whole number, low byte first: NumBytes 2 reads bytes 0 to 1, 4 reads
        ' bytes 0 to 3, and any larger count reads bytes 0 to 4, ignoring bytes 5 to 7 of an
        ' 8-byte field. The result lies between 0 and 2^40 - 1 and is never negative, even when
        ' the bytes hold a signed value.
        Dim Byte0 As Integer = 0
        Dim Byte1 As Integer = 0
        Dim Byte2 As Integer = 0
        Dim HighByte As Double = 0
        Dim Byte3Value As Double = 0
        Dim Byte2Value As Double = 0
        Dim Byte4Value As Double = 0
        ' Example: 00 CA 9A 3B with NumBytes 4 gives 0 + 202 x 256 + 154 x 65536 + 59 x 16777216 =
        ' 1,000,000,000.
        Byte0 = bytes(StartIndex)
        Byte1 = bytes(StartIndex + 1)
        ' HighByte is reused for byte 3 just below, so byte 4 must be scaled into Byte4Value here,
        ' before that reuse.
        If NumBytes > 4 Then
            HighByte = bytes(StartIndex + 4)
            Byte4Value = HighByte * (&H100000000L)
        End If
        If NumBytes > 2 Then
            Byte2 = bytes(StartIndex + 2)
            HighByte = bytes(StartIndex + 3)
            Byte2Value = Byte2 * &H10000
            Byte3Value = HighByte * &H1000000
        End If
        ' Byte1 is an Integer, so the largest product, 255 x 256 = 65280, fits without overflow.
        Byte1 *= &H100
        Return Byte4Value + Byte3Value + Byte2Value + Byte1 + Byte0
    End Function
    '
    Private Function WriteBytesFromShort(ByVal Bytes() As Byte, ByVal ShortValue As Short, ByVal StartIndex As Integer) As Integer
        ' Bytes is ByVal, but arrays are references, so these writes land in the caller's buffer.
        Dim Status As Integer = 0
        ' BitConverter uses the machine's byte order, which puts the low byte first on a
        ' little-endian host, the same order ReadDouble assumes.
        Dim Temp As Byte() = BitConverter.GetBytes(ShortValue)
        Bytes(StartIndex) = Temp(0)
        Bytes(StartIndex + 1) = Temp(1)
        Return Status
    End Function
    '
    Private Function WriteBytes(ByVal bytes() As Byte, ByVal DoubleValue As Double, ByVal StartIndex As Integer, ByVal NumBytes As Integer) As Integer
        ' Splits a non-negative whole number into bytes by dividing in turn by 2^32, 2^24, 2^16
        ' and 2^8, subtracting each quotient's share before the next step.
        Dim Byte0 As Integer = 0
        Dim Byte1 As Double = 0
        Dim Byte4 As Double = 0
        Dim Byte2 As Double = 0
        Dim Byte3 As Double = 0
        Dim UBnd As UInt64 = &H10000000000&
        ' Byte4Scale is 2^32, so Byte4 is the fifth byte; the 2^40 bound keeps it at 255 or less.
        Dim Byte4Scale As Long = 4294967296
        Dim Byte3Scale As Integer = 16777216
        Dim Byte2Scale As Integer = 65536
        Dim Byte1Scale As Integer = 256
        ' The value is first rounded to a whole number, so a fraction carries into the higher
        ' bytes. The limit is 2^40 (1099511627776). Larger values return 1 and write nothing, so
        ' the target bytes keep their old contents.
        DoubleValue = Math.Round(DoubleValue)
        If DoubleValue < UBnd Then
            Byte4 = Int(DoubleValue / Byte4Scale)
            If Byte4 > Byte1Scale Then Return 1
            DoubleValue -= Byte4 * Byte4Scale
            Byte3 = Int(DoubleValue / Byte3Scale)
            If Byte3 > Byte1Scale Then Return 1
            DoubleValue -= Byte3 * Byte3Scale
            Byte2 = Int(DoubleValue / Byte2Scale)
            If Byte2 > Byte1Scale Then Return 1
            DoubleValue -= Byte2 * Byte2Scale
            Byte1 = Int(DoubleValue / Byte1Scale)
            If Byte1 > Byte1Scale Then Return 1
            ' Example: 1000.7 is rounded to 1001, giving 3 in byte 1 and 233 in byte 0; 511.7
            ' becomes 512, giving 2 in byte 1 and 0 in byte 0.
            Byte0 = DoubleValue - (Byte1 * Byte1Scale)
            If Byte0 > Byte1Scale Then Return 1
            bytes(StartIndex) = CType(Byte0, Byte)
            bytes(StartIndex + 1) = CType(Byte1, Byte)
            ' NumBytes 2 writes bytes 0 to 1, 4 writes bytes 0 to 3, and any larger count writes
            ' bytes 0 to 4 plus zeros in bytes 5 to 7.
            If NumBytes > 2 Then
                bytes(StartIndex + 2) = CType(Byte2, Byte)
                bytes(StartIndex + 3) = CType(Byte3, Byte)
                If NumBytes > 4 Then
                    bytes(StartIndex + 4) = CType(Byte4, Byte)
                    bytes(StartIndex + 5) = 0
                    bytes(StartIndex + 6) = 0
                    bytes(StartIndex + 7) = 0
                End If
            End If
            Return 0
        Else
            Return 1
        End If
    End Function
    '
    Private Function WriteBytesFromSingle(ByVal Bytes() As Byte, ByVal SingleValue As Single, ByVal StartIndex As Integer, ByVal NumBytes As Integer) As Integer
        Dim Status As Integer = 0
        ' NumBytes is ignored; four raw bytes are written in BitConverter order.
        Dim temp As Byte() = BitConverter.GetBytes(SingleValue)
        Bytes(StartIndex) = temp(0)
        Bytes(StartIndex + 1) = temp(1)
        Bytes(StartIndex + 2) = temp(2)
        Bytes(StartIndex + 3) = temp(3)
        Return Status
    End Function
    '
    Private Function ReverseBytes(ByVal inArray() As Byte) As Byte()
        Dim byteCount As Integer = inArray.Length - 1
        Dim I As Integer
        Dim tmp As Byte
        For I = 0 To byteCount \ 2
            tmp = inArray(I)
            inArray(I) = inArray(byteCount)
            inArray(byteCount) = tmp
            byteCount -= 1
        Next I
        ' The reversal happens in place; the returned array is the same object that was passed in.
        Return inArray
    End Function


End Class
