Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Starts one or two audio loops from a source to a sink. PerformTest reads its settings by
''' position, so the order of the Parameters.Add calls below is part of the contract.
''' </summary>
Public Class StartAudioLoopbackTest
    Inherits AudioLoopbackTest

    Public Sub New()
        MyBase.New("Audio Loopback Start")
        ' Indices are 0 source device, 1 source instance, 2 source channels, 3 sink device, 4
        ' sink instance, 5 sink channels.
        Parameters.Add(New TestParameter("Source Device", CType(StreamDevice.CODEC, UInt32), TestParameter.DataType.INT_DECIMAL, GetType(StreamDevice)))
        Parameters.Add(New TestParameter("Source Instance", CType(0, UInt32), TestParameter.DataType.INT_DECIMAL))
        Parameters.Add(New TestParameter("Source Channel(s)", CType(0, UInt32), TestParameter.DataType.INT_DECIMAL))
        Parameters.Add(New TestParameter("Sink Device", CType(StreamDevice.CODEC, UInt32), TestParameter.DataType.INT_DECIMAL, GetType(StreamDevice)))
        Parameters.Add(New TestParameter("Sink Instance", CType(0, UInt32), TestParameter.DataType.INT_DECIMAL))
        Parameters.Add(New TestParameter("Sink Channel(s)", CType(0, UInt32), TestParameter.DataType.INT_DECIMAL))
    End Sub

    Public Overrides Function PerformTest() As Integer

        Dim srcDev As StreamDevice = CType(Parameters.Item(0).Value, StreamDevice)
        Dim sinkDev As StreamDevice = CType(Parameters.Item(3).Value, StreamDevice)
        Dim sourceChannels As UShort = Parameters.Item(2).Value
        Dim sinkChannels As UShort = Parameters.Item(5).Value

        Dim testReturn As Integer = CheckChannelParam(srcDev, sourceChannels)
        If testReturn = PASS Then
            testReturn = CheckChannelParam(sinkDev, sinkChannels)
        End If

        ' Need special case for CODEC at L&R since may be loop back DAC through microphone path
        If testReturn = PASS Then
            If srcDev = StreamDevice.CODEC OrElse srcDev = StreamDevice.DIGITAL_MIC OrElse sinkDev = StreamDevice.CODEC OrElse sinkDev = StreamDevice.DIGITAL_MIC Then
                ' And binds tighter than OrElse, and Not applies to the comparison, so this
                ' fails only when exactly one side is 2. Source 2 with sink 0 fails; 2 with 2,
                ' or 0 with 1, passes.
                If sourceChannels = 2 And Not sinkChannels = 2 OrElse Not sourceChannels = 2 And sinkChannels = 2 Then
                    mReporter.Report(IReporter.ReportWindows.LIVE, String.Format("ERROR: When {0} or {1} devices are used, if the Source or Sink Channel(s) = 2 (L&R), both must = 2.", StreamDevice.CODEC.ToString(), StreamDevice.DIGITAL_MIC.ToString()))
                    Return FAIL
                End If
            End If
        End If

        ' Loops left from an earlier start are stopped first, and a failed stop aborts the new
        ' start. The 500 ms pause separates that teardown from the new requests.
        If testReturn = PASS AndAlso mAudioLoops.Count > 0 Then
            testReturn = StopLoopback()
            System.Threading.Thread.Sleep(500)
        End If

        Const MIC_BIAS_ID_0 As Integer = 0 ' Might need this to be an input from GUI, depends on chip
        Const ENABLE_MIC_BIAS As Integer = 1

        ' Mic bias 0 is enabled on every start, whatever source and sink are chosen.
        If testReturn = PASS Then
            testReturn = teAudioMicBiasConfigure(TestEngine.TestEngineHandle, MIC_BIAS_ID_0, 0, ENABLE_MIC_BIAS)

            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to enable mic bias.")
            End If
        End If

        If testReturn = PASS Then
            'Streaming stereo on CODEC will internally use both channels of the hardware. User only
            'needs to select "Left and Right" and everything will work.
            If sourceChannels = 2 Then
                mAudioLoops.Add(New AudioLoopData(0, 0))
                mAudioLoops.Add(New AudioLoopData(1, 1))
            Else
                mAudioLoops.Add(New AudioLoopData(sourceChannels, sinkChannels))
            End If

            ' Loops are opened in turn and the first failure ends the walk. Loops opened
            ' before it stay in mAudioLoops with their IDs set.
            For Each [loop] As AudioLoopData In mAudioLoops
                ' SourceId and SinkId are filled here, and every later call for this loop
                ' depends on them.
                testReturn = teAudioGetSource(TestEngine.TestEngineHandle, srcDev, Parameters.Item(1).Value, [loop].SourceChannelId, [loop].SourceId)
                If Not testReturn = PASS Then
                    mReporter.Report(IReporter.ReportWindows.LIVE, String.Format("ERROR: Failed to get audio source for channel {0}.", [loop].SourceChannelId))
                End If
                If testReturn = PASS Then
                    testReturn = teAudioGetSink(TestEngine.TestEngineHandle, sinkDev, Parameters.Item(4).Value, [loop].SinkChannelId, [loop].SinkId)
                    If Not testReturn = PASS Then
                        mReporter.Report(IReporter.ReportWindows.LIVE, String.Format("ERROR: Failed to get audio sink for channel {0}.", [loop].SinkChannelId))
                    End If
                End If

                ' On this family the path runs source, operator, sink. Other families connect
                ' source straight to sink in the Else branch.
                If TestEngine.ChipFamily = ChipFamilyType.CSRA68100 Then
                    Dim InputRateKey As UShort
                    ' A device with no entry in INPUT_RATE_KEYS keeps its current rate with no
                    ' error. The same holds for OUTPUT_RATE_KEYS below.
                    If testReturn = PASS AndAlso INPUT_RATE_KEYS.TryGetValue(srcDev, InputRateKey) Then
                        testReturn = teAudioConfigure(TestEngine.TestEngineHandle, [loop].SourceId, InputRateKey, QCOM_SAMPLE_RATE_48K)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to configure input rate.")
                        End If
                    End If

                    Dim OutputRateKey As UShort
                    If testReturn = PASS AndAlso OUTPUT_RATE_KEYS.TryGetValue(sinkDev, OutputRateKey) Then
                        testReturn = teAudioConfigure(TestEngine.TestEngineHandle, [loop].SinkId, OutputRateKey, QCOM_SAMPLE_RATE_48K)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to configure output rate.")
                        End If
                    End If

                    If testReturn = PASS Then
                        If srcDev = StreamDevice.CODEC OrElse srcDev = StreamDevice.DIGITAL_MIC Then
                            ' Only CODEC and DIGITAL_MIC sources get this setting.
                            testReturn = teAudioConfigure(TestEngine.TestEngineHandle, [loop].SourceId, STREAM_AUDIO_DIGITAL_GAIN_KEYID, 1800)
                            If Not testReturn = PASS Then
                                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to configure digital gain.")
                            End If
                        End If
                    End If

                    If testReturn = PASS Then
                        If sinkDev = StreamDevice.CODEC Then
                            ' Only a CODEC sink gets this setting. The tone test sends the
                            ' same key and value.
                            testReturn = teAudioConfigure(TestEngine.TestEngineHandle, [loop].SinkId, STREAM_CODEC_DAC_MODE_KEYID, STREAM_CODEC_DAC_MODE_CLASS_AB)
                            If Not testReturn = PASS Then
                                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to configure DAC mode.")
                            End If
                        End If
                    End If

                    If testReturn = PASS Then
                        testReturn = teAudioCreateOperator(TestEngine.TestEngineHandle, 1, [loop].OperatorId)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to create audio operator.")
                        End If
                    End If

                    If testReturn = PASS Then
                        ' The operator ID is offset to name its connection points: 40960 where
                        ' it takes the source, 8192 where it feeds the sink. With an operator
                        ' ID of 100 the source connects to 41060 and the sink is fed from
                        ' 8292. The sum must fit in a UShort or the conversion fails.
                        testReturn = teAudioConnect(TestEngine.TestEngineHandle, [loop].SourceId, CType([loop].OperatorId + 40960, UShort), [loop].TransformId0)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to connect audio.")
                        End If
                    End If

                    If testReturn = PASS Then
                        testReturn = teAudioConnect(TestEngine.TestEngineHandle, CType([loop].OperatorId + 8192, UShort), [loop].SinkId, [loop].TransformId1)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to connect audio 1.")
                        End If
                    End If

                    If testReturn = PASS Then
                        ' opIds(0) declares a one-element array, which matches the count of 1
                        ' passed below.
                        Dim opIds(0) As UShort
                        opIds(0) = [loop].OperatorId
                        testReturn = teAudioStartOperators(TestEngine.TestEngineHandle, opIds, 1)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to start audio operator.")
                        End If
                    End If
                Else
                    If testReturn = PASS Then
                        testReturn = teAudioConnect(TestEngine.TestEngineHandle, [loop].SourceId, [loop].SinkId, [loop].TransformId0)
                        If Not testReturn = PASS Then
                            mReporter.Report(IReporter.ReportWindows.LIVE, String.Format("ERROR: Failed to connect audio between source channel {0} and sink channel {1}.", [loop].SourceChannelId, [loop].SinkChannelId))
                        End If
                    End If
                End If
                ' Later loops are not attempted after a failure.
                If Not testReturn = PASS Then
                    Exit For
                End If
            Next
        End If

        Return testReturn

    End Function

End Class

Public Class StopAudioLoopbackTest
    Inherits AudioLoopbackTest

    Public Sub New()
        MyBase.New("Audio Loopback Stop")
    End Sub

    Public Overrides Function PerformTest() As Integer

        Return StopLoopback()

    End Function

End Class

'------------------------------------------------------------
Public MustInherit Class AudioToneTest
    Inherits AudioTest

    '==================================================================================
    ' Protected shared members
    '==================================================================================

    'Config data
    Protected Shared mSinkId As UShort
    ''' <summary>
    ''' These fields are Shared, so the start and stop tone tests see the same sink, transform
    ''' and operator. Only one tone can be tracked at a time, and a new start overwrites the
    ''' IDs.
    ''' </summary>
    Protected Shared mTransformId As UShort

    ''' <summary>
    ''' mOperatorIds(0) declares a one-element array, so every Length passed below is 1.
    ''' </summary>
    Protected Shared mOperatorIds(0) As UShort

    'test control data
    Protected Shared mRunningToneTest As Boolean = False

    Public Sub New(ByRef aName As String)
        MyBase.New(aName)
    End Sub

    ''' <summary>
    ''' Only the stored IDs and the running flag are cleared. No stop, disconnect or close call
    ''' is made.
    ''' </summary>
    Public Overrides Sub Reset()

        MyBase.Reset()

        mSinkId = 0
        mTransformId = 0
        mOperatorIds(0) = 0

        mRunningToneTest = False

    End Sub

    ''' <summary>
    ''' Leaves mRunningToneTest unchanged; StopAndDisconnect clears it.
    ''' </summary>
    Protected Function StopTone() As Integer

        Dim ret As Integer = teAudioStopOperators(TestEngine.TestEngineHandle, mOperatorIds, CUShort(mOperatorIds.Length))

        'Let the test return handler do the reporting if it failed on last call
        If Not ret = PASS Then
            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to stop audio operator.")
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Resources are released in the reverse of the order ConnectAudio creates them:
    ''' connection, operator, then sink. Each step runs only if the previous one passed, so a
    ''' failure leaves the later resources open.
    ''' </summary>
    Private Function DisconnectAudio() As Integer

        'Let the test return handler do the reporting if it failed on last call
        Dim testReturn As Integer = teAudioDisconnect(TestEngine.TestEngineHandle, mTransformId)
        If Not testReturn = PASS Then
            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to disconnect audio.")
        End If

        If testReturn = PASS Then
            testReturn = teAudioDestroyOperators(TestEngine.TestEngineHandle, mOperatorIds, CUShort(mOperatorIds.Length))

            'Let the test return handler do the reporting if it failed on last call
            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to destroy audio operator.")
            End If
        End If

        If testReturn = PASS Then
            testReturn = teAudioCloseSink(TestEngine.TestEngineHandle, mSinkId)

            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to close audio sink.")
            End If
        End If

        Return testReturn

    End Function

    Protected Function StopAndDisconnect() As Integer

        Dim testReturn As Integer = StopTone()
        If testReturn = PASS Then
            testReturn = DisconnectAudio()
            ' The flag is cleared once the stop passes, even if the disconnect then fails, so
            ' the next start will not retry the disconnect.
            mRunningToneTest = False
        End If

        Return testReturn

    End Function

End Class

Public Class StartAudioToneTest
    Inherits AudioToneTest

    Private Const RINGTONE_GENERATOR_CAPABILITY As UShort = &H37
    Private Const STREAM_CODEC_OUTPUT_RATE_HZ As UShort = &H1F40

    Private ReadOnly RINGTONE_MESSAGE As UShort()

    ''' <summary>
    ''' 50000 ms is 50 seconds between replays in continuous mode.
    ''' </summary>
    Private Const REPEAT_PERIOD_MS As UShort = 50000

    ''' <summary>
    ''' PerformTest reads 0 sink device, 1 instance, 2 channel. The tone restarts every
    ''' REPEAT_PERIOD_MS while it runs.
    ''' </summary>
    Public Sub New()
        MyBase.New("Audio Tone Start")
        ContinuousEnabled = True
        Parameters.Add(New TestParameter("Sink Device", CType(StreamDevice.CODEC, UInt32), TestParameter.DataType.INT_DECIMAL, GetType(StreamDevice)))
        Parameters.Add(New TestParameter("Sink Instance", CType(0, UInt32), TestParameter.DataType.INT_DECIMAL))
        Parameters.Add(New TestParameter("Sink Channel", CType(0, UInt32), TestParameter.DataType.INT_DECIMAL))
        ' Tone message: message id 1, then (frequency Hz, duration ms) pairs, ended by 0.
        RINGTONE_MESSAGE = New UShort() {1, 880, 200, 659, 200, 880, 400, 0}
    End Sub

    Public Overrides Function PerformTest() As Integer

        Dim streamDevId As StreamDevice = CType(Parameters.Item(0).Value, StreamDevice)
        Dim channel As UShort = Parameters.Item(2).Value

        'Check that the device channel settings are reasonable
        Dim testReturn As Integer = CheckChannelParam(streamDevId, channel)

        ' On this family only channel 0 or 1 is accepted for the tone, on top of
        ' CheckChannelParam.
        If testReturn = PASS AndAlso TestEngine.ChipFamily = ChipFamilyType.CSRA68100 AndAlso channel > 1 Then
            testReturn = FAIL
            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Channel(s) must be 0 or 1 for this device.")
        End If

        'Stop any in-progress tone.
        If testReturn = PASS Then
            ' The shared IDs are about to be overwritten, so a tone still marked running is
            ' stopped and released first. A failure there aborts the start.
            If mRunningToneTest Then
                testReturn = StopAndDisconnect()
            End If
        End If

        'Connect the audio sink
        If testReturn = PASS Then
            testReturn = ConnectAudio(CType(streamDevId, UShort), Parameters.Item(1).Value, channel)
            If testReturn = PASS Then
                ' The flag is set once the sink, operator and connection are in place, so a
                ' later start or stop releases them even if the tone then fails to play.
                mRunningToneTest = True
            End If
        End If

        'Send operator message
        If testReturn = PASS Then
            testReturn = PlayOperatorMessage()
        End If

        Return testReturn

    End Function

    '============================================================
    ' Continuous Test Support

    Public Overrides Function GetContinuousTestPeriod() As Integer

        Return REPEAT_PERIOD_MS

    End Function

    ''' <summary>
    ''' Restarts the tone from its beginning by stopping, resetting and replaying, each step
    ''' only if the last one passed.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer

        'Stop the tone if it is currently running.  If it is not 
        'running then no operators would be returned from the core
        'and the API call would not complain.  So this is ok.
        Dim testReturn As Integer = StopTone()

        'Reset the operator to get the core tone reset to the beginning.
        If testReturn = PASS Then
            testReturn = teAudioResetOperators(TestEngine.TestEngineHandle, mOperatorIds, CUShort(mOperatorIds.Length))

            'Let the test return handler do the reporting if it failed on last call
            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to reset audio operator.")
            End If
        End If

        'Replay the tone by sending the message to the operator
        If testReturn = PASS Then
            testReturn = PlayOperatorMessage()
        End If

        Return testReturn

    End Function

    '============================================================
    ' Support Functions

    Private Function ConnectAudio(ByVal aSinkDevice As UShort, ByVal aHwInstance As UShort, ByVal aChannel As UShort) As Integer

        Dim testReturn As Integer

        testReturn = teAudioGetSink(TestEngine.TestEngineHandle, aSinkDevice, aHwInstance, aChannel, mSinkId)

        'Let the test return handler do the reporting if it failed on last call
        If Not testReturn = PASS Then
            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to connect audio sink.")
        End If

        If testReturn = PASS Then
            ' The CODEC rate key is used whatever sink device was chosen, and the rate is the
            ' 8K constant, not the 48K used for loopback.
            testReturn = teAudioConfigure(TestEngine.TestEngineHandle, mSinkId, OUTPUT_RATE_KEYS.Item(StreamDevice.CODEC), QCOM_SAMPLE_RATE_8K)

            'Let the test return handler do the reporting if it failed on last call
            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to configure audio codec output rate.")
            End If
        End If

        If testReturn = PASS AndAlso TestEngine.ChipFamily = ChipFamilyType.CSRA68100 Then

            ' Same DAC mode setting as the loopback test, applied only on this family.
            testReturn = teAudioConfigure(TestEngine.TestEngineHandle, mSinkId, STREAM_CODEC_DAC_MODE_KEYID, STREAM_CODEC_DAC_MODE_CLASS_AB)

            'Let the test return handler do the reporting if it failed on last call
            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to configure DAC mode.")
            End If

        End If

        If testReturn = PASS Then
            testReturn = teAudioCreateOperator(TestEngine.TestEngineHandle, RINGTONE_GENERATOR_CAPABILITY, mOperatorIds(0))

            'Let the test return handler do the reporting if it failed on last call
            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to create audio operator.")
            End If
        End If

        If testReturn = PASS Then
            ' Adding 8192 to the operator ID gives the point it feeds the sink from, as in the
            ' loopback test. An ID of 100 gives 8292.
            Dim inputPort As UShort = CUShort(mOperatorIds(0) + 8192)
            testReturn = teAudioConnect(TestEngine.TestEngineHandle, inputPort, mSinkId, mTransformId)

            'Let the test return handler do the reporting if it failed on last call
            If Not testReturn = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to connect audio.")
            End If
        End If

        Return testReturn

    End Function

    Private Function PlayOperatorMessage() As Integer

        ' The message is sent before the operator is started. PerformContinuousTest resends it
        ' after each reset.
        Dim testSuccess As Integer = teAudioOperatorMessage(TestEngine.TestEngineHandle, mOperatorIds(0), RINGTONE_MESSAGE, CUShort(RINGTONE_MESSAGE.Length))

        'Let the test return handler do the reporting if it failed on last call
        If Not testSuccess = PASS Then
            mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Audio operator message failed.")
        End If

        If testSuccess = PASS Then
            testSuccess = teAudioStartOperators(TestEngine.TestEngineHandle, mOperatorIds, CUShort(mOperatorIds.Length))

            'Let the test return handler do the reporting if it failed on last call
            If Not testSuccess = PASS Then
                mReporter.Report(IReporter.ReportWindows.LIVE, "ERROR: Failed to start audio operator.")
            End If
        End If

        Return testSuccess

    End Function

End Class

''' <summary>
''' Works only through the shared IDs set by a StartAudioToneTest.
''' </summary>
Public Class StopAudioToneTest
    Inherits AudioToneTest

    Public Sub New()
        MyBase.New("Audio Tone Stop")
    End Sub

    Public Overrides Function PerformTest() As Integer

        Return StopAndDisconnect()

    End Function

End Class
