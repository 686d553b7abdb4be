' Base classes for tests driven through TestBase. Test maps RunTest onto PerformTest and gives
' subclasses the shared Device. AudioTest adds the stream device list, the NVM rate-key maps and
' per-device channel limits. AudioLoopbackTest keeps one list of audio loops shared by all
' loopback tests, and StopLoopback tears each one down step by step and then empties the list.
Imports System.Collections.Generic
Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class Test
    Inherits TestBase

#Region "Variables"
    ''' <summary>
    ''' Set by subclasses and read through RequiresHq.
    ''' </summary>
    Protected mRequiresHq As Boolean

    ' Results of the native calls and of PerformTest.
    Public Const Passed As Integer = 1
    Public Const Failed As Integer = 0
    Protected Const PASS As Integer = 1
    Protected Const FAIL As Integer = 0
    ' Audio sample rates, in Hz, as teAudioConfigure takes them.
    Protected Const QCOM_SAMPLE_RATE_48K As UInteger = 48000
    Protected Const QCOM_SAMPLE_RATE_8K As UInteger = 8000

    ''' <summary>Chip families as teGetChipFamily reports them.</summary>
    Public Enum ChipFamilyType As Byte
        ''' <summary>
        ''' Only family 5 is named; StopLoopback uses it to pick the operator steps.
        ''' </summary>
        CSRA68100 = 5
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Casts the shared mDeviceControl to Device, which throws InvalidCastException if it holds
    ''' another type. The name hides the native TestEngine module inside these classes, which is why
    ''' StopLoopback calls it as Global.TestEngine.
    ''' </summary>
    Protected Shared ReadOnly Property TestEngine() As Device
        Get
            Return CType(mDeviceControl, Device)
        End Get
    End Property

    Public ReadOnly Property RequiresHq() As Boolean
        Get
            Return mRequiresHq
        End Get
    End Property

#End Region

#Region "TestBase Overridable Overriden"
    Protected Overrides Function GetReport() As String
        ' Leaves a {0} placeholder after the test name.
        Return MyBase.Name & " {0}"
    End Function

    ''' <summary>
    ''' The report is built after PerformTest returns; aErrorString is left untouched.
    ''' </summary>
    Public Overrides Function RunTest(ByRef aReport As String, Optional ByRef aErrorString As String = Nothing) As Integer
        Dim lRes As Integer
        lRes = PerformTest()
        aReport = GetReport()
        Return lRes
    End Function

    Public Overrides Function GetExecuteValidity() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns 0, the Failed value.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Return (0)
    End Function

#End Region

#Region "Constructor"
    Public Sub New(aName As String)
        MyBase.New(aName)
    End Sub
#End Region
End Class

Public MustInherit Class AudioTest
    Inherits Test

#Region "Constants"
    ''' <summary>
    ''' The channel limit for CODEC and digital mic streams.
    ''' </summary>
    Protected Const MAX_CHANNEL_VALUE As UShort = 2
    ''' <summary>
    ''' PCM and I2S use one key for both input and output rate, while CODEC has separate input and
    ''' output keys.
    ''' </summary>
    Private Const STREAM_PCM_SYNC_RATE_KEYID As UShort = &H100
    Private Const STREAM_I2S_SYNC_RATE_KEYID As UShort = &H200
    Private Const STREAM_CODEC_INPUT_RATE_KEYID As UShort = &H300
    Private Const STREAM_CODEC_OUTPUT_RATE_KEYID As UShort = &H301
    Private Const STREAM_SPDIF_OUTPUT_RATE_KEYID As UShort = &H500
    Private Const STREAM_DIGITAL_MIC_INPUT_RATE_KEYID As UShort = &H600
    Protected Const STREAM_CODEC_DAC_MODE_KEYID As UShort = &H322
    Protected Const STREAM_CODEC_DAC_MODE_CLASS_AB As UShort = &H0
    Protected Const STREAM_AUDIO_DIGITAL_GAIN_KEYID As UShort = &H721

    ' Map QUI device names with Input Rate keys of Stream device in NVM
    Protected Shared ReadOnly INPUT_RATE_KEYS As New Dictionary(Of StreamDevice, UShort)() From
            {
                {StreamDevice.PCM, STREAM_PCM_SYNC_RATE_KEYID},
                {StreamDevice.I2S, STREAM_I2S_SYNC_RATE_KEYID},
                {StreamDevice.CODEC, STREAM_CODEC_INPUT_RATE_KEYID},
                {StreamDevice.DIGITAL_MIC, STREAM_DIGITAL_MIC_INPUT_RATE_KEYID}
            }

    ' Map QUI device names with Output Rate keys of Stream device in NVM
    Protected Shared ReadOnly OUTPUT_RATE_KEYS As New Dictionary(Of StreamDevice, UShort)() From
            {
                {StreamDevice.PCM, STREAM_PCM_SYNC_RATE_KEYID},
                {StreamDevice.I2S, STREAM_I2S_SYNC_RATE_KEYID},
                {StreamDevice.CODEC, STREAM_CODEC_OUTPUT_RATE_KEYID},
                {StreamDevice.SPDIF, STREAM_SPDIF_OUTPUT_RATE_KEYID}
            }

  ''' <summary>
  ''' There is no value 4. SPDIF appears only in the output map and DIGITAL_MIC only in the input
  ''' map.
  ''' </summary>
  Protected Enum StreamDevice As UShort
    <ComponentModel.Description("PCM")> PCM = 1
    <ComponentModel.Description("I2S")> I2S
    <ComponentModel.Description("CODEC")> CODEC
    <ComponentModel.Description("SPDIF")> SPDIF = 5
    <ComponentModel.Description("Digital mic")> DIGITAL_MIC = 6
  End Enum
#End Region

#Region "Protected"
    ''' <summary>
    ''' Returns 0 and reports an error when the channel is over the limit for the device: 2 for
    ''' CODEC and digital mic, 3 for PCM, and 1 for I2S and SPDIF. Example: PCM channel 4 gives 0,
    ''' and I2S channel 1 gives 1.
    ''' </summary>
    Protected Function CheckChannelParam(aDevice As StreamDevice, aChannel As UShort) As Integer
        Dim lRes As Integer = 1
        If (aDevice = StreamDevice.CODEC OrElse aDevice = StreamDevice.DIGITAL_MIC) Then
            If (aChannel > MAX_CHANNEL_VALUE) Then
                lRes = 0
                mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Channel(s) must be <= {0} for {1}.", MAX_CHANNEL_VALUE, aDevice.ToString()))
            End If
        ElseIf (aDevice = StreamDevice.PCM) Then
            If (aChannel > 3) Then
                lRes = 0
                mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Channel(s) (timeslot) must be <= {0} for {1}.", 3, aDevice.ToString()))
            End If
        Else
            If (aChannel > 1) Then
                lRes = 0
                mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Channel(s) (timeslot) must be <= {0} for {1}.", 1, aDevice.ToString()))
            End If
        End If

        Return lRes
    End Function
#End Region

#Region "Constructor"
    Protected Sub New(aTestName As String)
        MyBase.New(aTestName)
    End Sub
#End Region
End Class

Public MustInherit Class AudioLoopbackTest
    Inherits AudioTest

#Region "Variables"
    ''' <summary>
    ''' Shared, so one list spans every loopback test instance, and StopLoopback tears down loops
    ''' added by any of them.
    ''' </summary>
    Protected Shared mAudioLoops As New List(Of AudioLoopData)()
#End Region

#Region "Constructor"
    Protected Sub New(aTestName As String)
        MyBase.New(aTestName)
    End Sub
#End Region

#Region "Protected"
    ''' <summary>
    ''' An ID left at zero means that part was never created, and StopLoopback skips its step.
    ''' </summary>
    Protected Class AudioLoopData
        Public SourceChannelId As UShort
        Public SinkChannelId As UShort
        Public SourceId As UShort
        Public SinkId As UShort
        Public TransformId0 As UShort
        Public TransformId1 As UShort
        Public OperatorId As UShort

        Public Sub New(aSourceChannelId As UShort, aSinkChannelId As UShort)
            SourceChannelId = aSourceChannelId
            SinkChannelId = aSinkChannelId
            SourceId = 0
            SinkId = 0
            TransformId0 = 0
            TransformId1 = 0
            OperatorId = 0
        End Sub
    End Class

    ''' <summary>
    ''' For each loop, in order: stop the operator (family 5), disconnect TransformId0, then on
    ''' family 5 disconnect TransformId1 and destroy the operator, close the source, close the sink.
    ''' Each step after the first runs only while every step so far has succeeded. The first failure
    ''' ends the loop, the list is cleared on return, and the last result is returned.
    ''' </summary>
    Protected Function StopLoopback() As Integer
        Dim lRes As Integer = 1
        For Each lAudioLoop In mAudioLoops
            If (TestEngine.ChipFamily = ChipFamilyType.CSRA68100 AndAlso lAudioLoop.OperatorId > 0) Then
                Dim lOperatorIds As UShort() = {lAudioLoop.OperatorId}
                lRes = Global.TestEngine.teAudioStopOperators(TestEngine.TestEngineHandle, lOperatorIds, 1)
                If (lRes <> 1) Then
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, "ERROR: Failed to stop audio operator.")
                End If
            End If

            If (lRes = 1 AndAlso lAudioLoop.TransformId0 > 0) Then
                lRes = Global.TestEngine.teAudioDisconnect(TestEngine.TestEngineHandle, lAudioLoop.TransformId0)
                If (lRes <> 1) Then
                    ' The wording follows the family: on family 5 TransformId0 links the source to
                    ' the passthrough operator, otherwise it links source and sink directly.
                    If (TestEngine.ChipFamily = ChipFamilyType.CSRA68100) Then
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Failed to disconnect audio between source channel {0} and passthrough operator.", lAudioLoop.SourceChannelId))
                    Else
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Failed to disconnect audio between source channel {0} and sink channel {1}.", lAudioLoop.SourceChannelId, lAudioLoop.SinkChannelId))
                    End If
                End If
            End If

            If (TestEngine.ChipFamily = ChipFamilyType.CSRA68100) Then
                If (lRes = 1 AndAlso lAudioLoop.TransformId1 > 0) Then
                    lRes = Global.TestEngine.teAudioDisconnect(TestEngine.TestEngineHandle, lAudioLoop.TransformId1)
                    If (lRes <> 1) Then
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Failed to disconnect audio between passthrough operator and sink channel {0}.", lAudioLoop.SinkChannelId))
                    End If
                End If

                If (lRes = 1 AndAlso lAudioLoop.OperatorId > 0) Then
                    Dim lOperatorIds As UShort() = {lAudioLoop.OperatorId}
                    lRes = Global.TestEngine.teAudioDestroyOperators(TestEngine.TestEngineHandle, lOperatorIds, 1)
                    If (lRes <> 1) Then
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, "ERROR: Failed to destroy audio operator.")
                    End If
                End If
            End If

            If (lRes = 1 AndAlso lAudioLoop.SourceId > 0) Then
                lRes = Global.TestEngine.teAudioCloseSource(TestEngine.TestEngineHandle, lAudioLoop.SourceId)
                If (lRes <> 1) Then
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Failed to close audio source for channel {0}.", lAudioLoop.SourceChannelId))
                End If
            End If

            If (lRes = 1 AndAlso lAudioLoop.SinkId > 0) Then
                lRes = Global.TestEngine.teAudioCloseSink(TestEngine.TestEngineHandle, lAudioLoop.SinkId)
                If (lRes <> 1) Then
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("ERROR: Failed to close audio sink for channel {0}.", lAudioLoop.SinkChannelId))
                End If
            End If

            If (lRes <> 1) Then
                Exit For
            End If
        Next

        mAudioLoops.Clear()
        Return lRes
    End Function
#End Region
End Class
