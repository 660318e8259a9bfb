' Declares the interop layer for a USB3106A acquisition device: integer code constants, structures
' that mirror the native parameter, status and info blocks, and Declare functions bound to
' USB3106A.dll. Control starts at USB3106A_DEV_Create, which returns an IntPtr handle that every
' later device call takes as its first argument. That handle then drives the analog input, analog
' output, counter and digital I/O calls, and ends with USB3106A_DEV_Release. Structures cross the
' boundary ByRef, so the library reads and fills the caller's copy in place. Sample arrays are
' passed as blittable arrays that the marshaller pins, so the library reads or writes them
' directly. No logic runs here, so correctness rests entirely on field order, field types and
' argument order matching the library.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System

''' <summary>
''' Members of a Module are implicitly Shared and visible across the project without qualification,
''' so other code can call USB3106A_AI_StartTask or read these constants by bare name.
''' </summary>
Module USB3106A

    '///////////////////////////////////////////////////////////////////////////////
    ' Related Constants 
    '/////////////////////////////////////////////////////////////////////////////// 	

    Public Const USB3106A_AI_MAX_CHANNELS As Integer = 22 'Max. Channel Count independence of Single End and Differential Mode
    ''' <summary>
    ''' Matches the two channel slots, CHParam0 and CHParam1, laid out in USB3106A_AO_PARAM.
    ''' </summary>
    Public Const USB3106A_AO_MAX_CHANNELS As Integer = 2 'Max. Channel Count is 2
    ''' <summary>
    ''' Ports are numbered 0 and 1, the nPort range noted above the DIO declarations.
    ''' </summary>
    Public Const USB3106A_DIO_MAX_PORTS As Integer = 2 'Max. Port Count  is 2
    ''' <summary>
    ''' USB3106A_DIO_PARAM carries eight output-enable bytes, the same count as these per-port line
    ''' constants.
    ''' </summary>
    Public Const USB3106A_DIO_PORT0_MAX_LINES As Integer = 8
    Public Const USB3106A_DIO_PORT1_MAX_LINES As Integer = 8

    '///////////////////////////////////////////////////////////////////////////////
    ' AI Related 
    '///////////////////////////////////////////////////////////////////////////////
    '--  Sample Gain 	
    Public Const USB3106A_AI_SAMPGAIN_1MULT As Integer = 0
    ''' <summary>
    ''' Gain codes run consecutively from 0 and go into nSampleGain of each USB3106A_AI_CH_PARAM
    ''' slot.
    ''' </summary>
    Public Const USB3106A_AI_SAMPGAIN_2MULT As Integer = 1
    Public Const USB3106A_AI_SAMPGAIN_4MULT As Integer = 2
    Public Const USB3106A_AI_SAMPGAIN_8MULT As Integer = 3

    '--  Reference Ground
    Public Const USB3106A_AI_REFGND_RSE As Integer = 0
    ''' <summary>
    ''' Reference-ground codes go into nRefGround of each channel slot, so the ground mode can
    ''' differ per slot.
    ''' </summary>
    Public Const USB3106A_AI_REFGND_NRSE As Integer = 1
    Public Const USB3106A_AI_REFGND_DIFF As Integer = 2

    '--  Sample Signal
    Public Const USB3106A_AI_SAMPSIGNAL_AI As Integer = 0
    ''' <summary>
    ''' Signal codes go into nSampleSignal, a single field of USB3106A_AI_PARAM rather than a
    ''' per-channel one, so one choice applies to the whole task.
    ''' </summary>
    Public Const USB3106A_AI_SAMPSIGNAL_0V As Integer = 1
    Public Const USB3106A_AI_SAMPSIGNAL_2D5V As Integer = 2
    Public Const USB3106A_AI_SAMPSIGNAL_N2D5V As Integer = 3
    Public Const USB3106A_AI_SAMPSIGNAL_AO0 As Integer = 4
    Public Const USB3106A_AI_SAMPSIGNAL_NAO0 As Integer = 5
    Public Const USB3106A_AI_SAMPSIGNAL_AO1 As Integer = 6
    Public Const USB3106A_AI_SAMPSIGNAL_NAO1 As Integer = 7

    '--  Sample Range
    Public Const USB3106A_AI_SAMPRANGE_N10_P10V As Integer = 0
    ''' <summary>
    ''' Range codes fill nSampleRange of USB3106A_AI_PARAM. They are also the nSampleRange argument
    ''' of USB3106A_AI_GetVoltRangeInfo, which returns the voltage and code limits for that code.
    ''' </summary>
    Public Const USB3106A_AI_SAMPRANGE_N5_P5V As Integer = 1
    Public Const USB3106A_AI_SAMPRANGE_N2D5_P2D5V As Integer = 2
    Public Const USB3106A_AI_SAMPRANGE_0_P10V As Integer = 3

    '--  Sample Mode
    Public Const USB3106A_AI_SAMPMODE_ONE_DEMAND As Integer = 0
    ''' <summary>
    ''' No AI mode has the value 1. The AO set uses 1 for ONE_HWTIMED, so the two sets share
    ''' numbering but not membership.
    ''' </summary>
    Public Const USB3106A_AI_SAMPMODE_FINITE As Integer = 2
    Public Const USB3106A_AI_SAMPMODE_CONTINUOUS As Integer = 3

    '--  Clock Source
    Public Const USB3106A_AI_CLKSRC_LOCAL As Integer = 0
    ''' <summary>
    ''' Written into nClockSource of USB3106A_AI_PARAM.
    ''' </summary>
    Public Const USB3106A_AI_CLKSRC_CLKIN As Integer = 1

    '--  Digital Trigger Direction
    '--  Analog Trigger Direction
    Public Const USB3106A_AI_TRIGDIR_FALLING As Integer = 0
    ''' <summary>
    ''' These values go into both nDTriggerDir and nATriggerDir. The AO trigger and counter
    ''' pulse-direction sets use the same 0, 1, 2 numbering.
    ''' </summary>
    Public Const USB3106A_AI_TRIGDIR_RISING As Integer = 1
    Public Const USB3106A_AI_TRIGDIR_CHANGE As Integer = 2

    '--  Sample Polariry
    Public Const USB3106A_AI_POLAR_BIPOLAR As Integer = 0
    Public Const USB3106A_AI_POLAR_UNIPOLAR As Integer = 1

    '--  Error Code
    '--  Analog input
    Public Const ERROR_NO_AVAILABLE_SAMPS As Integer = -536870911 '0xE0000001
    ''' <summary>
    ''' Declared as signed Int32 because the hex value has its top bit set. Every function below
    ''' returns Boolean, so these codes are not the return values of any call declared here.
    ''' </summary>
    Public Const ERROR_TASK_FAIL As Integer = -536870910 '0xE0000002
    Public Const ERROR_RATE_OVER_RANGE As Integer = -536870909 '0xE0000003

    '///////////////////////////////////////////////////////////////////////////////
    ' AO Related 
    '///////////////////////////////////////////////////////////////////////////////
    '--  Arbe Sample Range
    Public Const USB3106A_AO_SAMPRANGE_N10_P10V As Integer = 0

    '--  Arbe Sample Mode
    Public Const USB3106A_AO_SAMPMODE_ONE_DEMAND As Integer = 0
    ''' <summary>
    ''' Fills the value-1 slot that the AI sample modes leave unused.
    ''' </summary>
    Public Const USB3106A_AO_SAMPMODE_ONE_HWTIMED As Integer = 1
    Public Const USB3106A_AO_SAMPMODE_FINITE As Integer = 2
    Public Const USB3106A_AO_SAMPMODE_CONTINUOUS As Integer = 3

    '--  Arbe Clock Source
    Public Const USB3106A_AO_CLKSRC_LOCAL As Integer = 0
    ''' <summary>
    ''' Written into nClockSource of USB3106A_AO_PARAM.
    ''' </summary>
    Public Const USB3106A_AO_CLKSRC_CLKIN As Integer = 1

    '--  Arbe Digital Trigger Direction
    '--  Arbe Analog Trigger Direction
    Public Const USB3106A_AO_TRIGDIR_FALLING As Integer = 0
    ''' <summary>
    ''' USB3106A_AO_PARAM has only the digital trigger fields, bDTriggerEn and nDTriggerDir, so
    ''' these values go into nDTriggerDir.
    ''' </summary>
    Public Const USB3106A_AO_TRIGDIR_RISING As Integer = 1
    Public Const USB3106A_AO_TRIGDIR_CHANGE As Integer = 2

    '--  Arbe Polariry
    Public Const USB3106A_AO_POLAR_BIPOLAR As Integer = 0
    Public Const USB3106A_AO_POLAR_UNIPOLAR As Integer = 1


    '///////////////////////////////////////////////////////////////////////////////
    ' Counter Related 
    '///////////////////////////////////////////////////////////////////////////////
    '--  Pulse Direction
    Public Const USB3106A_CTR_PULSEDIR_FALLING As Integer = 0
    ''' <summary>
    ''' Written into nPulseDir of USB3106A_CTR_PARAM before USB3106A_CTR_InitTask.
    ''' </summary>
    Public Const USB3106A_CTR_PULSEDIR_RISING As Integer = 1
    Public Const USB3106A_CTR_PULSEDIR_CHANGE As Integer = 2

    '/////////////////////////////////////////////////////////////////////////////// 
    '  Related Data Types Definition       
    '/////////////////////////////////////////////////////////////////////////////// 
    Public Structure USB3106A_AI_CH_PARAM
        ''' <summary>
        ''' Six UInt32 fields make this 24 bytes. USB3106A_AI_PARAM embeds sixteen copies inline, so
        ''' any added or removed field here, reserved ones included, shifts every later offset in
        ''' that structure.
        ''' </summary>
        Dim nChannel As UInt32
        ''' <summary>
        ''' Takes a USB3106A_AI_SAMPGAIN_* code.
        ''' </summary>
        Dim nSampleGain As UInt32
        ''' <summary>
        ''' Takes a USB3106A_AI_REFGND_* code.
        ''' </summary>
        Dim nRefGround As UInt32
        ''' <summary>
        ''' The reserved fields count toward the 24-byte size and must stay in place.
        ''' </summary>
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
    End Structure

    Public Structure USB3106A_AI_MAIN_INFO
        ''' <summary>
        ''' Filled in place by USB3106A_AI_GetMainInfo. Fourteen UInt32 fields give 56 bytes with no
        ''' padding.
        ''' </summary>
        Dim nChannelCount As UInt32
        Dim nSampRangeCount As UInt32
        Dim nSampGainCount As UInt32
        Dim nCouplingCount As UInt32
        Dim nImpedanceCount As UInt32
        Dim nDepthOfMemory As UInt32
        Dim nSampResolution As UInt32
        Dim nSampCodeCount As UInt32
        Dim nTrigLvlResolution As UInt32
        Dim nTrigLvlCodeCount As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
    End Structure 'USB3106A_AI_MAIN_INFO

    Public Structure USB3106A_AI_PARAM
        ' Channel Related
        Dim nSampChanCount As UInt32
        ''' <summary>
        ''' A VB array field would be a reference with no inline storage unless given marshalling
        ''' attributes, so the sixteen slots are spelled out as separate fields. Trace:
        ''' nSampChanCount sits at offset 0, CHParam0 at 4, and CHParam15 ends at 4 + 16 × 24 = 388.
        ''' </summary>
        Dim CHParam0 As USB3106A_AI_CH_PARAM
        Dim CHParam1 As USB3106A_AI_CH_PARAM
        Dim CHParam2 As USB3106A_AI_CH_PARAM
        Dim CHParam3 As USB3106A_AI_CH_PARAM
        Dim CHParam4 As USB3106A_AI_CH_PARAM
        Dim CHParam5 As USB3106A_AI_CH_PARAM
        Dim CHParam6 As USB3106A_AI_CH_PARAM
        Dim CHParam7 As USB3106A_AI_CH_PARAM
        Dim CHParam8 As USB3106A_AI_CH_PARAM
        Dim CHParam9 As USB3106A_AI_CH_PARAM
        Dim CHParam10 As USB3106A_AI_CH_PARAM
        Dim CHParam11 As USB3106A_AI_CH_PARAM
        Dim CHParam12 As USB3106A_AI_CH_PARAM
        Dim CHParam13 As USB3106A_AI_CH_PARAM
        Dim CHParam14 As USB3106A_AI_CH_PARAM
        Dim CHParam15 As USB3106A_AI_CH_PARAM
        ''' <summary>
        ''' nSampleSignal, nSampleRange and nReserved0 sit at offsets 388, 392 and 396. nSampleMode
        ''' and nSampsPerChan follow at 400 and 404.
        ''' </summary>
        Dim nSampleSignal As UInt32
        Dim nSampleRange As UInt32
        Dim nReserved0 As UInt32
        ' Sample Clock Related
        Dim nSampleMode As UInt32
        Dim nSampsPerChan As UInt32
        ''' <summary>
        ''' Lands at offset 408, already a multiple of 8, so sequential layout inserts no padding
        ''' before this Double.
        ''' </summary>
        Dim fSampleRate As Double
        Dim nClockSource As UInt32
        ''' <summary>
        ''' Flags with a b prefix are UInt32 rather than Boolean, so each occupies exactly four
        ''' bytes and holds 0 or nonzero as written.
        ''' </summary>
        Dim bClockOutput As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        'Trigger Related
        Dim bDTriggerEn As UInt32
        Dim nDTriggerDir As UInt32
        Dim bATriggerEn As UInt32
        Dim nATriggerDir As UInt32
        Dim nATrigChannel As UInt32
        ''' <summary>
        ''' Single, not Double. Widening it would change this field to eight bytes and move the
        ''' fields after it.
        ''' </summary>
        Dim fTriggerLevel As Single
        Dim nTriggerSens As UInt32
        Dim nDelaySamps As UInt32
        'Reserved 
        Dim nReserved3 As UInt32
        Dim nReserved4 As UInt32
        Dim nReserved5 As UInt32
        Dim nReserved6 As UInt32
        Dim nReserved7 As UInt32
        Dim nReserved8 As UInt32
    End Structure 'USB3106A_AI_PARAM

    Public Structure USB3106A_AI_SAMP_RATE_INFO
        ''' <summary>
        ''' Three Doubles at offsets 0, 8 and 16, then four UInt32 fields, for 40 bytes.
        ''' USB3106A_AI_GetRateInfo fills it, and USB3106A_AO_GetRateInfo declares its output with
        ''' this same type.
        ''' </summary>
        Dim fMaxRate As Double
        Dim fMinRate As Double
        Dim fTimerBase As Double
        Dim nDivideMode As UInt32
        Dim nRateType As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
    End Structure 'USB3106A_AI_SAMP_RATE_INFO

    Public Structure USB3106A_AI_STATUS
        ''' <summary>
        ''' Filled in place by USB3106A_AI_GetStatus. The Init/Release/Start/Stop counters tally the
        ''' matching task calls.
        ''' </summary>
        Dim bTaskDone As UInt32
        Dim bTriggered As UInt32
        Dim nTaskState As UInt32
        Dim nAvailSampsPerChan As UInt32
        Dim nMaxAvailSampsPerChan As UInt32
        Dim nBufSampsPerChan As UInt32
        ''' <summary>
        ''' Six UInt32 fields end at offset 24, so this Int64 starts 8-aligned without padding.
        ''' </summary>
        Dim nSampsPerChanAcquired As Int64
        Dim nHardOverflowCnt As UInt32
        Dim nSoftOverflowCnt As UInt32
        Dim nInitTaskCnt As UInt32
        Dim nReleaseTaskCnt As UInt32
        Dim nStartTaskCnt As UInt32
        Dim nStopTaskCnt As UInt32
        Dim nTransRate As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
        Dim nReserved4 As UInt32
    End Structure 'USB3106A_AI_STATUS

    Public Structure USB3106A_AI_VOLT_RANGE_INFO
        ''' <summary>
        ''' Filled by USB3106A_AI_GetVoltRangeInfo for one channel and range code, then passed ByRef
        ''' to the AI and AO scale functions.
        ''' </summary>
        Dim nSampleRange As UInt32
        Dim nReserved0 As UInt32
        ''' <summary>
        ''' With nSampleRange and nReserved0 taking offsets 0 to 7, the seven Doubles occupy offsets
        ''' 8 through 63.
        ''' </summary>
        Dim fMaxVolt As Double
        Dim fMinVolt As Double
        Dim fAmplitude As Double
        Dim fHalfOfAmp As Double
        Dim fCodeWidth As Double
        Dim fOffsetVolt As Double
        Dim fOffsetCode As Double
        ''' <summary>
        ''' Sixteen single-byte fields form an inline byte block at offsets 64 to 79. They are read
        ''' as a byte sequence, since a VB array field would not be stored inline.
        ''' </summary>
        Dim strDesc0 As Byte
        Dim strDesc1 As Byte
        Dim strDesc2 As Byte
        Dim strDesc3 As Byte
        Dim strDesc4 As Byte
        Dim strDesc5 As Byte
        Dim strDesc6 As Byte
        Dim strDesc7 As Byte
        Dim strDesc8 As Byte
        Dim strDesc9 As Byte
        Dim strDesc10 As Byte
        Dim strDesc11 As Byte
        Dim strDesc12 As Byte
        Dim strDesc13 As Byte
        Dim strDesc14 As Byte
        Dim strDesc15 As Byte
        ''' <summary>
        ''' Follows the byte block at offset 80, 4-aligned, so no padding is needed.
        ''' </summary>
        Dim nPolarity As UInt32
        Dim nCodeCount As UInt32
        ''' <summary>
        ''' The code limits are signed Int32, while the sample arrays in the read, write and scale
        ''' calls use Int16.
        ''' </summary>
        Dim nMaxCode As Int32
        Dim nMinCode As Int32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
        Dim nReserved4 As UInt32
    End Structure 'USB3106A_AI_VOLT_RANGE_INFO

    '--> AO PARAM

    Public Structure USB3106A_AO_CH_PARAM
        ''' <summary>
        ''' A UInt32 enable flag per AO channel. Six fields make 24 bytes, the same size as the AI
        ''' channel slot.
        ''' </summary>
        Dim bChannelEn As UInt32
        Dim nSampleRange As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
    End Structure 'USB3106A_AO_CH_PARAM

    Public Structure USB3106A_AO_MAIN_INFO
        ''' <summary>
        ''' Field for field the same types and order as USB3106A_AI_MAIN_INFO, filled by
        ''' USB3106A_AO_GetMainInfo.
        ''' </summary>
        Dim nChannelCount As UInt32
        Dim nSampRangeCount As UInt32
        Dim nSampGainCount As UInt32
        Dim nCouplingCount As UInt32
        Dim nImpedanceCount As UInt32
        Dim nDepthOfMemory As UInt32
        Dim nSampResolution As UInt32
        Dim nSampCodeCount As UInt32
        Dim nTrigLvlResolution As UInt32
        Dim nTrigLvlCodeCount As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
    End Structure 'USB3106A_AO_MAIN_INFO

    Public Structure USB3106A_AO_PARAM
        ' Channel Related
        Dim CHParam0 As USB3106A_AO_CH_PARAM
        ''' <summary>
        ''' CHParam0 sits at offset 0 and CHParam1 at 24. nSampleMode follows at 48, nSampsPerChan
        ''' at 52, and fSampleRate at 56, which is 8-aligned.
        ''' </summary>
        Dim CHParam1 As USB3106A_AO_CH_PARAM
        'Sample Clock Related
        Dim nSampleMode As UInt32
        Dim nSampsPerChan As UInt32
        Dim fSampleRate As Double
        Dim nClockSource As UInt32
        Dim bClockOutput As UInt32
        Dim bRegenModeEn As UInt32
        Dim nReserved0 As UInt32
        'Trigger Related
        Dim bDTriggerEn As UInt32
        Dim nDTriggerDir As UInt32
        Dim nTriggerSens As UInt32
        Dim nDelaySamps As UInt32
        'Reserved 
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
        Dim nReserved4 As UInt32
        Dim nReserved5 As UInt32
        Dim nReserved6 As UInt32
    End Structure 'USB3106A_AO_PARAM

    Public Structure USB3106A_AO_SAMP_RATE_INFO
        ''' <summary>
        ''' Same field types and order as USB3106A_AI_SAMP_RATE_INFO, so both have the same 40-byte
        ''' layout.
        ''' </summary>
        Dim fMaxRate As Double
        Dim fMinRate As Double
        Dim fTimerBase As Double
        Dim nDivideMode As UInt32
        Dim nRateType As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
    End Structure 'USB3106A_AO_SAMP_RATE_INFO


    Public Structure USB3106A_AO_STATUS
        ''' <summary>
        ''' Filled by USB3106A_AO_GetStatus. Its Int64-sized count is UInt64 here and sits at offset
        ''' 24, like the AI one.
        ''' </summary>
        Dim bTaskDone As UInt32
        Dim bTriggered As UInt32
        Dim nTaskState As UInt32
        Dim nAvailSampsPerChan As UInt32
        Dim nMaxAvailSampsPerChan As UInt32
        Dim nBufSampsPerChan As UInt32
        Dim nSampsPerChanAcquired As UInt64
        ''' <summary>
        ''' Underflow counters occupy the positions the AI status uses for overflow counters.
        ''' </summary>
        Dim nHardUnderflowCnt As UInt32
        Dim nSoftUnderflowCnt As UInt32
        Dim nInitTaskCnt As UInt32
        Dim nReleaseTaskCnt As UInt32
        Dim nStartTaskCnt As UInt32
        Dim nStopTaskCnt As UInt32
        Dim nTransRate As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
        Dim nReserved4 As UInt32
    End Structure 'USB3106A_AO_STATUS

    Public Structure USB3106A_AO_VOLT_RANGE_INFO
        ''' <summary>
        ''' Identical field types and order to USB3106A_AI_VOLT_RANGE_INFO.
        ''' USB3106A_AO_ScaleBinToVolt and USB3106A_AO_ScaleVoltToBin are declared with the AI type,
        ''' whose layout matches this one byte for byte.
        ''' </summary>
        Dim nSampleRange As UInt32
        Dim nReserved0 As UInt32
        Dim fMaxVolt As Double
        Dim fMinVolt As Double
        Dim fAmplitude As Double
        Dim fHalfOfAmp As Double
        Dim fCodeWidth As Double
        Dim fOffsetVolt As Double
        Dim fOffsetCode As Double
        Dim strDesc0 As Byte
        Dim strDesc1 As Byte
        Dim strDesc2 As Byte
        Dim strDesc3 As Byte
        Dim strDesc4 As Byte
        Dim strDesc5 As Byte
        Dim strDesc6 As Byte
        Dim strDesc7 As Byte
        Dim strDesc8 As Byte
        Dim strDesc9 As Byte
        Dim strDesc10 As Byte
        Dim strDesc11 As Byte
        Dim strDesc12 As Byte
        Dim strDesc13 As Byte
        Dim strDesc14 As Byte
        Dim strDesc15 As Byte
        Dim nPolarity As UInt32
        Dim nCodeCount As UInt32
        Dim nMaxCode As Int32
        Dim nMinCode As Int32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
        Dim nReserved3 As UInt32
        Dim nReserved4 As UInt32
    End Structure 'USB3106A_AO_VOLT_RANGE_INFO

    Public Structure USB3106A_CTR_PARAM
        ''' <summary>
        ''' Passed per channel to USB3106A_CTR_InitTask, with nPulseDir taking a
        ''' USB3106A_CTR_PULSEDIR_* code.
        ''' </summary>
        Dim nPulseDir As UInt32
        Dim bInitReset As UInt32
        Dim bFullReset As UInt32
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
    End Structure 'USB3106A_CTR_PARAM

    Public Structure USB3106A_DIO_PARAM
        ''' <summary>
        ''' Eight Byte flags fill offsets 0 to 7, so the reserved UInt32 fields begin at offset 8
        ''' with no padding.
        ''' </summary>
        Dim bOutputEn0 As Byte
        Dim bOutputEn1 As Byte
        Dim bOutputEn2 As Byte
        Dim bOutputEn3 As Byte
        Dim bOutputEn4 As Byte
        Dim bOutputEn5 As Byte
        Dim bOutputEn6 As Byte
        Dim bOutputEn7 As Byte
        Dim nReserved0 As UInt32
        Dim nReserved1 As UInt32
        Dim nReserved2 As UInt32
    End Structure 'USB3106A_DIO_PARAM

    '/////////////////////////////////////////////////////////////////////////////// 
    ' Function Delcare   
    '/////////////////////////////////////////////////////////////////////////////// 
    ''' <summary>
    ''' [_USB3106A__API] Device Create
    ''' </summary>
    Public Declare Function USB3106A_DEV_Create Lib "USB3106A.dll" (ByVal nDeviceIdx As UInt32, ByVal bUsePhysIdx As Integer) As IntPtr
    ''' <summary>
    ''' The returned count bounds the nDeviceIdx values meaningful to USB3106A_DEV_Create.
    ''' </summary>
    Public Declare Function USB3106A_DEV_GetCount Lib "USB3106A.dll" () As UInt32
    ''' <summary>
    ''' Both indexes come back through ByRef UInt32 outputs. The Boolean result reports whether the
    ''' call succeeded.
    ''' </summary>
    Public Declare Function USB3106A_DEV_GetCurrentIdx Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pLgcIdx As UInt32, ByRef pPhysIdx As UInt32) As Boolean
    ''' <summary>
    ''' The speed value is returned through the ByRef argument as a raw UInt32.
    ''' </summary>
    Public Declare Function USB3106A_DEV_GetSpeed Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pSpeed As UInt32) As Boolean
    ''' <summary>
    ''' Ends the handle obtained from USB3106A_DEV_Create. Every call below takes that handle, so
    ''' none of them should run after this.
    ''' </summary>
    Public Declare Function USB3106A_DEV_Release Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean

    '////////////////////////'
    '   Analog Input Task    '
    '                        '
    '////////////////////////'
    Public Declare Function USB3106A_AI_InitTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAIParam As USB3106A_AI_PARAM, ByRef pSampEvent As IntPtr) As Boolean
    ''' <summary>
    ''' The AI calls are declared in lifecycle order: InitTask with a filled USB3106A_AI_PARAM,
    ''' which also hands back an event handle through pSampEvent, then StartTask, optional
    ''' SendSoftTrig, status polling and reads, then StopTask and ReleaseTask.
    ''' </summary>
    Public Declare Function USB3106A_AI_StartTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    Public Declare Function USB3106A_AI_SendSoftTrig Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    ''' <summary>
    ''' The status structure is filled in place. nAvailSampsPerChan shows how many samples per
    ''' channel can be read without waiting.
    ''' </summary>
    Public Declare Function USB3106A_AI_GetStatus Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAIStatus As USB3106A_AI_STATUS) As Boolean
    ''' <summary>
    ''' Blocks up to fTimeout. The Boolean result distinguishes completion from failure or timeout.
    ''' </summary>
    Public Declare Function USB3106A_AI_WaitUntilTaskDone Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal fTimeout As Double) As Boolean
    ''' <summary>
    ''' A Double() passed ByVal is blittable, so the marshaller pins it and passes its address. The
    ''' library writes samples straight into the caller's array, which the caller must allocate.
    ''' pSampsPerChanRead and pAvailSampsPerChan come back ByRef.
    ''' </summary>
    Public Declare Function USB3106A_AI_ReadAnalog Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal fAnlgArray As Double(), ByVal nReadSampsPerChan As UInt32, ByRef pSampsPerChanRead As UInt32, ByRef pAvailSampsPerChan As UInt32, ByVal fTimeout As Double) As Boolean
    ''' <summary>
    ''' Returns raw Int16 codes in the caller's pinned array. Pair them with
    ''' USB3106A_AI_ScaleBinToVolt and the range info to get volts.
    ''' </summary>
    Public Declare Function USB3106A_AI_ReadBinary Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nBinArray As Int16(), ByVal nReadSampsPerChan As UInt32, ByRef pSampsPerChanRead As UInt32, ByRef pAvailSampsPerChan As UInt32, ByVal fTimeout As Double) As Boolean
    ''' <summary>
    ''' StopTask precedes ReleaseTask in the lifecycle, and each call increments its counter in
    ''' USB3106A_AI_STATUS.
    ''' </summary>
    Public Declare Function USB3106A_AI_StopTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    Public Declare Function USB3106A_AI_ReleaseTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean

    '////////////////////////'
    '   Analog Input Ctrl    '
    '                        '
    '////////////////////////'

    Public Declare Function USB3106A_AI_GetMainInfo Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pMainInfo As USB3106A_AI_MAIN_INFO) As Boolean
    ''' <summary>
    ''' Range info depends on both channel and range code, so fetch it again whenever either
    ''' changes.
    ''' </summary>
    Public Declare Function USB3106A_AI_GetVoltRangeInfo Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByVal nSampleRange As UInt32, ByRef pRangeInfo As USB3106A_AI_VOLT_RANGE_INFO) As Boolean
    ''' <summary>
    ''' Fills the 40-byte rate structure with the maximum and minimum rates and the timer base,
    ''' useful for checking fSampleRate before InitTask.
    ''' </summary>
    Public Declare Function USB3106A_AI_GetRateInfo Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pRateInfo As USB3106A_AI_SAMP_RATE_INFO) As Boolean
    ''' <summary>
    ''' The destination comes first: fVoltArray receives results converted from nBinArray, and
    ''' pSampsScaled reports how many were converted out of nScaleSamps.
    ''' </summary>
    Public Declare Function USB3106A_AI_ScaleBinToVolt Lib "USB3106A.dll" (ByRef pRangeInfo As USB3106A_AI_VOLT_RANGE_INFO, ByVal pGainInfo As IntPtr, ByVal fVoltArray As Double(), ByVal nBinArray As Int16(), ByVal nScaleSamps As UInt32, ByRef pSampsScaled As UInt32) As Boolean
    ''' <summary>
    ''' The argument order is reversed here, with nBinArray as destination and fVoltArray as source.
    ''' </summary>
    Public Declare Function USB3106A_AI_ScaleVoltToBin Lib "USB3106A.dll" (ByRef pRangeInfo As USB3106A_AI_VOLT_RANGE_INFO, ByVal pGainInfo As IntPtr, ByVal nBinArray As Int16(), ByVal fVoltArray As Double(), ByVal nScaleSamps As UInt32, ByRef pSampsScaled As UInt32) As Boolean

    '////////////////////////'
    '   Analog Input Param   '
    '                        '
    '////////////////////////'

    Public Declare Function USB3106A_AI_VerifyParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAIParam As USB3106A_AI_PARAM) As Boolean
    ''' <summary>
    ''' Verify, Load, Save and Reset all take the parameter block ByRef, so the library can read it
    ''' or overwrite the caller's copy in place.
    ''' </summary>
    Public Declare Function USB3106A_AI_LoadParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAIParam As USB3106A_AI_PARAM) As Boolean
    Public Declare Function USB3106A_AI_SaveParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAIParam As USB3106A_AI_PARAM) As Boolean
    Public Declare Function USB3106A_AI_ResetParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAIParam As USB3106A_AI_PARAM) As Boolean

    '//////////////////////'
    '   Analog Output Task '
    '                      '
    '//////////////////////'

    Public Declare Function USB3106A_AO_InitTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAOParam As USB3106A_AO_PARAM, ByRef pSampEvent As IntPtr) As Boolean
    ''' <summary>
    ''' The AO calls mirror the AI lifecycle, with InitTask also returning an event handle through
    ''' pSampEvent.
    ''' </summary>
    Public Declare Function USB3106A_AO_StartTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    Public Declare Function USB3106A_AO_SendSoftTrig Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    ''' <summary>
    ''' Fills USB3106A_AO_STATUS in place.
    ''' </summary>
    Public Declare Function USB3106A_AO_GetStatus Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAOStatus As USB3106A_AO_STATUS) As Boolean
    Public Declare Function USB3106A_AO_WaitUntilTaskDone Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal fTimeout As Double) As Boolean
    ''' <summary>
    ''' The pinned Double array is read by the library. pSampsPerChanWritten and pAvailSampsPerChan
    ''' are returned ByRef.
    ''' </summary>
    Public Declare Function USB3106A_AO_WriteAnalog Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal fAnlgArray As Double(), ByVal nWriteSampsPerChan As UInt32, ByRef pSampsPerChanWritten As UInt32, ByRef pAvailSampsPerChan As UInt32, ByVal fTimeout As Double) As Boolean
    ''' <summary>
    ''' Writes raw Int16 codes. USB3106A_AO_ScaleVoltToBin can produce them from volts.
    ''' </summary>
    Public Declare Function USB3106A_AO_WriteBinary Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nBinArray As Int16(), ByVal nWriteSampsPerChan As UInt32, ByRef pSampsPerChanWritten As UInt32, ByRef pAvailSampsPerChan As UInt32, ByVal fTimeout As Double) As Boolean
    ''' <summary>
    ''' The readback calls pass only the array, with no count, so the caller's array must be large
    ''' enough for whatever the library writes.
    ''' </summary>
    Public Declare Function USB3106A_AO_ReadbackAnalog Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal fAnlgArray As Double()) As Boolean
    Public Declare Function USB3106A_AO_ReadbackBinary Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nBinArray As Int16()) As Boolean
    Public Declare Function USB3106A_AO_StopTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean
    ''' <summary>
    ''' Pairs with USB3106A_AO_InitTask as USB3106A_AI_ReleaseTask does with USB3106A_AI_InitTask.
    ''' </summary>
    Public Declare Function USB3106A_AO_ReleaseTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr) As Boolean

    '//////////////////////'
    '   Analog Output Ctrl '
    '                      '
    '//////////////////////'

    Public Declare Function USB3106A_AO_GetMainInfo Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pMainInfo As USB3106A_AO_MAIN_INFO) As Boolean
    ''' <summary>
    ''' Same shape as the AI call, filling the AO range structure for one channel and range code.
    ''' </summary>
    Public Declare Function USB3106A_AO_GetVoltRangeInfo Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByVal nSampleRange As UInt32, ByRef pRangeInfo As USB3106A_AO_VOLT_RANGE_INFO) As Boolean
    ''' <summary>
    ''' The output is declared as the AI rate structure, which has the same layout as the AO one.
    ''' </summary>
    Public Declare Function USB3106A_AO_GetRateInfo Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pRateInfo As USB3106A_AI_SAMP_RATE_INFO) As Boolean
    ''' <summary>
    ''' Unlike the AI version, this takes no pGainInfo argument, so the remaining arguments shift
    ''' one place left.
    ''' </summary>
    Public Declare Function USB3106A_AO_ScaleBinToVolt Lib "USB3106A.dll" (ByRef pRangeInfo As USB3106A_AI_VOLT_RANGE_INFO, ByVal fVoltArray As Double(), ByVal nBinArray As Int16(), ByVal nScaleSamps As UInt32, ByRef pSampsScaled As UInt32) As Boolean
    ''' <summary>
    ''' The binary array comes before the volt array, the same order as the AI version.
    ''' </summary>
    Public Declare Function USB3106A_AO_ScaleVoltToBin Lib "USB3106A.dll" (ByRef pRangeInfo As USB3106A_AI_VOLT_RANGE_INFO, ByVal nBinArray As Int16(), ByVal fVoltArray As Double(), ByVal nScaleSamps As UInt32, ByRef pSampsScaled As UInt32) As Boolean

    '//////////////////////'
    '   Analog Output Param'
    '                      '
    '//////////////////////'

    Public Declare Function USB3106A_AO_VerifyParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAOParam As USB3106A_AO_PARAM) As Boolean
    ''' <summary>
    ''' Same ByRef in-place pattern as the AI parameter functions.
    ''' </summary>
    Public Declare Function USB3106A_AO_LoadParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAOParam As USB3106A_AO_PARAM) As Boolean
    Public Declare Function USB3106A_AO_SaveParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAOParam As USB3106A_AO_PARAM) As Boolean
    Public Declare Function USB3106A_AO_ResetParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByRef pAOParam As USB3106A_AO_PARAM) As Boolean

    '/////////////////////////////////////////////////////////////////////////////// 
    ' Counter Ctrl  
    ' nChannel 		= 0~1
    '/////////////////////////////////////////////////////////////////////////////// 

    Public Declare Function USB3106A_CTR_InitTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByRef pCTRParam As USB3106A_CTR_PARAM) As Boolean
    ''' <summary>
    ''' Each counter channel, 0 or 1, runs its own InitTask, StartTask, ReadCounter, StopTask and
    ''' ReleaseTask sequence.
    ''' </summary>
    Public Declare Function USB3106A_CTR_StartTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32) As Boolean
    ''' <summary>
    ''' The count is returned through a ByRef UInt32.
    ''' </summary>
    Public Declare Function USB3106A_CTR_ReadCounter Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32, ByRef pCountVal As UInt32) As Boolean
    Public Declare Function USB3106A_CTR_StopTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32) As Boolean
    Public Declare Function USB3106A_CTR_ReleaseTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nChannel As UInt32) As Boolean

    '/////////////////////////////////////////////////////////////////////////////// 
    ' DIO Ctrl  
    ' nPort 		= 0~1
    '/////////////////////////////////////////////////////////////////////////////// 
    Public Declare Function USB3106A_DIO_InitTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByRef pDIOParam As USB3106A_DIO_PARAM) As Boolean
    Public Declare Function USB3106A_DIO_GetParam Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByRef pDIOParam As USB3106A_DIO_PARAM) As Boolean
    ''' <summary>
    ''' Reads the whole port as one UInt32 value.
    ''' </summary>
    Public Declare Function USB3106A_DIO_ReadPort Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByRef pPortData As UInt32) As Boolean
    ''' <summary>
    ''' The port value is passed by value, unlike ReadPort's ByRef output.
    ''' </summary>
    Public Declare Function USB3106A_DIO_WritePort Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByVal nPortData As UInt32) As Boolean
    ''' <summary>
    ''' The UInt32 array is pinned and filled per line by the library, so the caller allocates it.
    ''' </summary>
    Public Declare Function USB3106A_DIO_ReadLines Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByVal bLineDataArray As UInt32()) As Boolean
    ''' <summary>
    ''' The library reads the per-line values from the caller's pinned UInt32 array.
    ''' </summary>
    Public Declare Function USB3106A_DIO_WriteLines Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByVal bLineDataArray As UInt32()) As Boolean
    ''' <summary>
    ''' Reads a single line into a ByRef UInt32.
    ''' </summary>
    Public Declare Function USB3106A_DIO_ReadLine Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByVal nLine As UInt32, ByRef pLineData As UInt32) As Boolean
    Public Declare Function USB3106A_DIO_WriteLine Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32, ByVal nLine As UInt32, ByVal bLineData As UInt32) As Boolean
    ''' <summary>
    ''' Ends a port set up by USB3106A_DIO_InitTask.
    ''' </summary>
    Public Declare Function USB3106A_DIO_ReleaseTask Lib "USB3106A.dll" (ByVal hDevice As IntPtr, ByVal nPort As UInt32) As Boolean

End Module
