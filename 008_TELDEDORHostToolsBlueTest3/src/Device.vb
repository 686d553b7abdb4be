' Wraps one native test-engine handle for a single device and keeps the chip facts that the rest
' of the tool branches on. Connect opens the handle over the transport the caller set, probes HQ
' support and the chip family, and starts a background fault poller when HQ is enabled.
' GetChipVersion then fills the chip type, multi-core and QHCI flags through XapHelper, stores the
' display name and logs firmware build IDs. DisableApp, PrintDeviceFirmwareInfo and Reset read
' those flags, so GetChipVersion should run after a successful Connect. Native calls return 1 on
' success, and methods pass that code back to callers; Close aborts the poller and closes the
' handle.
Imports TELDEDOR.HostTools.Common
Imports TELDEDOR.HostTools.Common.Transport
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports System.Collections.Generic
Imports System.Threading

Public Class Device
    Implements IDeviceControl
#Region "Constants"
    ''' <summary>
    ''' Pause between fault polls in FaultChecker; Reset also reuses it as the settle delay after a
    ''' multi-core chip reset.
    ''' </summary>
    Private Const FAULT_TIMER_DURATION_MS As Integer = 1000
    ''' <summary>
    ''' FaultChecker passes this both as the poll timeout and, cast to UShort, as the maximum number
    ''' of reports to fetch.
    ''' </summary>
    Private Const FAULT_POLL_TIMEOUT_MS As Integer = 10
#End Region

#Region "Variables"
    ''' <summary>
    ''' Created only when Connect finds HQ enabled, which is why Close checks it for Nothing.
    ''' </summary>
    Private mFaultThread As Thread

    ''' <summary>
    ''' Receives every status and error message; it is set once in the constructor.
    ''' </summary>
    Private ReadOnly mReporter As IReporter
#End Region

#Region "IDeviceControl"
    Public ReadOnly Property Connected As Boolean Implements IDeviceControl.Connected
        Get
            Return mConnected
        End Get
    End Property

    Public ReadOnly Property ChipName() As String Implements IDeviceControl.ChipName
        Get
            Return mChipName
        End Get
    End Property

    ''' <summary>
    ''' Reads the chip ID and family, derives the chip type and flags through XapHelper, stores the
    ''' display name and logs firmware versions. It returns the first native result other than 1,
    ''' otherwise the result of PrintDeviceFirmwareInfo.
    ''' </summary>
    Public Function GetChipVersion() As Integer Implements IDeviceControl.GetChipVersion
        Dim lChipId As UInteger
        Dim lRes As Integer = TestEngine.teGetChipId(mHandle, lChipId)
        Dim lChipFamily As Byte
        Dim lDevID As UShort

        If lRes <> 1 Then
            mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Failed call to teGetChipId")
            Return lRes
        Else
            lRes = TestEngine.teGetChipFamily(mHandle, lChipFamily)
            If lRes <> 1 Then
                mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Failed call to teGetChipFamily")
                Return lRes
            Else
                Dim lXapHelper As XapHelperClr.XapHelper = Nothing
                ' Family 5 hands XapHelper the full 32-bit ID; other families split it into a low
                ' and a high 16-bit half.
                If lChipFamily = 5 Then
                    lXapHelper = New XapHelperClr.XapHelper(lChipId)
                Else
                    ' Upper half of the ID, falling back to the lower half when the upper is zero;
                    ' it is used only in the log line below. Example: 0x12345678 gives 0x1234, and
                    ' 0x0000ABCD gives 0xABCD.
                    lDevID = (lChipId And &HFFFF0000) >> 16
                    If lDevID = 0 Then
                        lDevID = lChipId And &HFFFF
                    End If
                    ' Low half first, then high half, whatever the fallback above chose.
                    lXapHelper = New XapHelperClr.XapHelper(lChipId And &HFFFF, (lChipId And &HFFFF0000) >> 16)
                End If

                ' These three fields drive the branches in DisableApp, Reset,
                ' PrintDeviceFirmwareInfo and LeDutTe.
                mChipType = lXapHelper.ChipType
                mChipUsesQHci = lXapHelper.UsesQHci
                mChipIsMulti = lXapHelper.IsMulti

                Dim lChipName As New System.Text.StringBuilder(128)
                ' The builder's capacity is passed as the buffer size for the name.
                lRes = TestEngine.teGetChipDisplayName(TestEngineHandle, CUInt(lChipName.Capacity), lChipName)
                If lRes <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Failed call to teGetChipDisplayName")
                    Return lRes
                Else
                    mChipName = lChipName.ToString()
                    ' Family 5 logs the full ID as eight hex digits; others log lDevID as four.
                    If lChipFamily = 5 Then
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Chip Family {0} (Family ID 0x{1:X8}).", mChipName, lChipId))
                    Else
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Chip Family {0} (Family ID 0x{1:X4}).", mChipName, lDevID))
                    End If

                    ' Success here also depends on reading the firmware build IDs.
                    lRes = PrintDeviceFirmwareInfo()
                    Return lRes
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns True at once if already connected, otherwise picks the open call from the transport.
    ''' SPITRANS=TRB and SPITRANS=USBDBG strings use the SPIPORT number, DEBUG passes the transport
    ''' string whole, and anything else passes the transport type and baud rate. Every call uses a
    ''' 1000 ms timeout.
    ''' </summary>
    Public Function Connect() As Boolean Implements IDeviceControl.Connect
        If Connected Then
            Return True
        End If

        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Opening {0}.", mTransport.Port))

        Dim lIsEnabled As Byte

        ' The string tests come before the Type test, so an SPI transport string wins even when
        ' the type is DEBUG.
        If mTransport.Trans.Contains("SPITRANS=TRB") Then
            Dim spi = GetDebugPortNumber(mTransport.Trans)
            mHandle = TestEngine.openTestEngine(128, spi.ToString(), 0, 0, 1000)
        ElseIf mTransport.Trans.Contains("SPITRANS=USBDBG") Then
            Dim usbdbgAdd = GetDebugPortNumber(mTransport.Trans)
            mHandle = TestEngine.openTestEngine(256, usbdbgAdd.ToString(), 0, 0, 1000)
        ElseIf mTransport.Type = TransportTypes.DEBUG Then
            mHandle = TestEngine.openTestEngineDebugTrans(mTransport.Trans, 1000)
        Else
            mHandle = TestEngine.openTestEngine(CInt(mTransport.Type), mTransport.Trans, mTransport.BaudRate, 0, 1000)
        End If

        ' A zero handle means the open failed.
        mConnected = (mHandle <> 0)

        If mConnected Then
            ' The poller starts only when the query succeeds and reports HQ enabled; a successful
            ' query with HQ off still goes on to the family read.
            Dim lRes = TestEngine.teSupportsHq(mHandle, lIsEnabled)
            If lRes = 1 AndAlso lIsEnabled = 1 Then
                mHqSupported = True
                mFaultThread = New Thread(AddressOf FaultChecker)
                mFaultThread.Start()
            End If
            If lRes = 1 Then
                lRes = TestEngine.teGetChipFamily(mHandle, mChipFamily)
            End If
            ' Connected only if the family read succeeded and gave a nonzero family.
            mConnected = lRes = 1 And mChipFamily <> 0
        End If

        Return mConnected
    End Function

    Public Sub Disconnect() Implements IDeviceControl.Disconnect
        Close()
    End Sub

    Public Property Transport() As ITransport Implements IDeviceControl.Transport
        Set(ByVal value As ITransport)
            mTransport = value
        End Set
        Get
            Return mTransport
        End Get
    End Property

    ''' <summary>
    ''' Aborts the poller if one was started, closes the handle and clears the connected flag.
    ''' </summary>
    Public Sub Close() Implements IDeviceControl.Close
        If mFaultThread IsNot Nothing Then
            mFaultThread.Abort()
        End If
        TestEngine.closeTestEngine(mHandle)
        mConnected = False
    End Sub

#End Region

#Region "Private"
    Private mConnected As Boolean
    Private mChipName As String
    Private mTransport As ITransport

    ''' <summary>
    ''' Zero until Connect opens an engine.
    ''' </summary>
    Private mHandle As UInt32 = 0
    Private mChipFamily As Byte = 0
    ''' <summary>
    ''' Holds this default until GetChipVersion runs.
    ''' </summary>
    Private mChipType As XapHelperClr.XapHelper.ChipTypes = XapHelperClr.XapHelper.ChipTypes.Bc3 '0
    Private mHqSupported As Boolean
    Private mChipUsesQHci As Boolean
    Private mChipIsMulti As Boolean
    ''' <summary>
    ''' Set by a successful DisableApp and cleared by the multi-core branch of Reset.
    ''' </summary>
    Private mAppDisabled As Boolean
#End Region

#Region "TestEngine Things"
    ''' <summary>
    ''' Exposed so LeDutTe and the tests can call the native API directly with the same handle.
    ''' </summary>
    Public ReadOnly Property TestEngineHandle() As UInt32
        Get
            Return mHandle
        End Get
    End Property

    Public ReadOnly Property ChipFamily() As Byte
        Get
            Return mChipFamily
        End Get
    End Property
    Public ReadOnly Property ChipType() As XapHelperClr.XapHelper.ChipTypes
        Get
            Return mChipType
        End Get
    End Property

    Public ReadOnly Property ChipSupportsHq() As Boolean
        Get
            Return mHqSupported
        End Get
    End Property

    Public ReadOnly Property ChipUsesQHci() As Boolean
        Get
            Return mChipUsesQHci
        End Get
    End Property

    Public ReadOnly Property ChipIsMulti() As Boolean
        Get
            Return mChipIsMulti
        End Get
    End Property
    Public ReadOnly Property AppDisabled() As Boolean
        Get
            Return mAppDisabled
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns 1 without a native call when the application is already disabled or the chip is not
    ''' multi-core. Otherwise it calls teAppDisable and records whether it succeeded; all messages
    ''' go to the error window.
    ''' </summary>
    Public Function DisableApp() As Integer
        Dim lRes As Integer = 1
        Dim lDeadKey As UShort
        If Not AppDisabled Then
            If Not ChipIsMulti Then
                mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Disabling device application not applicable to device")
            Else
                If ChipFamily = 5 Then
                    mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Disabling device application (this can take a while)...")
                Else
                    mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Disabling device application...")
                End If
                lRes = TestEngine.teAppDisable(TestEngineHandle, lDeadKey)

                mAppDisabled = (lRes = 1)

                ' The outcome is reported only while the device is still marked connected.
                If Connected Then
                    If mAppDisabled Then
                        mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Device application disabled")
                    Else
                        mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "ERROR: Failed to disable device application")
                    End If
                End If
            End If
        End If

        Return lRes
    End Function
    ''' <summary>
    ''' Returns -1 for Nothing and -2 when there is no SPIPORT or no '=' after it; otherwise it
    ''' returns the integer up to the next space. Example: "SPITRANS=TRB SPIPORT=3 X" gives "3 X",
    ''' cut at the space to 3. A non-numeric or empty value makes Convert.ToInt32 throw
    ''' FormatException.
    ''' </summary>
    Public Function GetDebugPortNumber(aDbgTransOpts As String) As Integer
        Dim comPort As Integer = -2
        If aDbgTransOpts Is Nothing Then
            Return -1
        End If

        Dim idx As Integer = aDbgTransOpts.IndexOf("SPIPORT")
        If idx <> -1 Then
            idx = aDbgTransOpts.IndexOf("="c, idx) + 1
            ' IndexOf returning -1 becomes 0 after the +1, meaning no '=' followed SPIPORT.
            If idx <> 0 Then
                Dim commId As String = aDbgTransOpts.Substring(idx)
                idx = commId.IndexOf(" "c)
                If idx <> -1 Then
                    commId = commId.Remove(idx)
                End If

                comPort = Convert.ToInt32(commId)
            End If
        End If
        Return comPort
    End Function
    ''' <summary>
    ''' Runs on the background thread started by Connect and polls once per FAULT_TIMER_DURATION_MS.
    ''' It stops after logging a warning when a poll returns anything but 0 or 1; otherwise it runs
    ''' until Close aborts it. The arrays hold 11 entries, since VB bounds are inclusive.
    ''' </summary>
    Private Sub FaultChecker()
        Dim lCodes(10) As UShort
        Dim lTimestamps(10) As UInteger
        Dim lRepeats(10) As UShort
        Dim lNumReportsInBuffer As UShort = 0
        Dim lRes As Integer
        Dim lStop As Boolean = False

        While Not lStop
            Dim lMaxReports As UShort = CType(FAULT_POLL_TIMEOUT_MS, UShort)
            Dim lTimeout As Integer = FAULT_POLL_TIMEOUT_MS

            ' The same arrays are reused for every poll.
            lRes = GetFaults(lMaxReports, lCodes, lTimestamps, lRepeats, lNumReportsInBuffer, lTimeout)

            If lRes <> 0 AndAlso lRes <> 1 Then
                lStop = True
                mReporter.Report(IReporter.ReportWindows.RPT_INFO, "WARNING: Fault checker failed. Fault logging disabled.")
            End If
            Thread.Sleep(FAULT_TIMER_DURATION_MS)
        End While

    End Sub

#Region "Internal"
    ''' <summary>
    ''' Fetches up to aMaxReports fault reports and logs each with code, description, timestamp and
    ''' repeat count. A failed description lookup is turned back into 1, so one unknown code does
    ''' not fail the poll.
    ''' </summary>
    Private Function GetFaults(ByRef aMaxReports As UShort, ByRef aCodes() As UShort, ByRef aTimestamps() As UInteger, ByRef aRepeats() As UShort, ByRef aNumReports As UShort, ByRef aTimeout As Integer) As Integer
        Dim lRes As Integer = TestEngine.hqGetFaultReports(mHandle, aMaxReports, aCodes, aTimestamps, aRepeats, aNumReports, aTimeout)

        If lRes = 1 Then
            If aNumReports <> 0 Then
                ' The zero check above keeps aNumReports - 1 from going negative, which CUShort
                ' would reject with an overflow exception.
                For lLoop As UShort = 0 To CUShort(aNumReports - 1)
                    Dim lfault_desc As New System.Text.StringBuilder(128)

                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, "Fault Report:")
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("    Code: 0x{0:X}", aCodes(lLoop)))
                    lRes = TestEngine.teGetFaultDesc(TestEngineHandle, aCodes(lLoop), lfault_desc)
                    If lRes = 1 Then
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("    Description: {0}", lfault_desc))
                    Else
                        'we must support old ts that dont have the fault codes
                        lRes = 1
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, "    Description: UNRECOGNISED FAULT CODE")
                    End If
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("    Timestamp: {0}", aTimestamps(lLoop)))
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("    Occurences: {0}", aRepeats(lLoop)))
                Next
            End If

            ' Hitting the cap means more reports may still be waiting on the chip.
            If aNumReports = aMaxReports Then
                mReporter.Report(IReporter.ReportWindows.RPT_INFO, "WARNING: Fault buffer full. There may be other logged faults")
            End If
        End If

        Return (lRes)
    End Function

    ''' <summary>
    ''' Logs build IDs by processor index: 0 always, then for multi-core chips 1, 2, and 3 except on
    ''' family 5. Each later read runs only if the one before succeeded, and one error line covers
    ''' any failed multi-core read. It returns the last result.
    ''' </summary>
    Private Function PrintDeviceFirmwareInfo() As Integer
        Dim BTBuildId As UInteger
        Dim AudioBuildId As UInteger

        Dim lRes As Integer = TestEngine.teGetBuildId(mHandle, 0, BTBuildId)
        If lRes <> 1 Then
            mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Failed call to teGetBuildId")
            Return lRes
        End If
        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("BT firmware version {0}.", BTBuildId))

        If ChipIsMulti Then
            lRes = TestEngine.teGetBuildId(mHandle, 1, AudioBuildId)
            If lRes = 1 Then
                mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Audio firmware version {0}.", AudioBuildId))
            End If
            If lRes = 1 Then
                Dim procName As String = "Apps0"
                If ChipFamily = 5 Then
                    procName = "Platform"
                End If

                Dim Apps0BuildId As UInteger

                lRes = TestEngine.teGetBuildId(mHandle, 2, Apps0BuildId)
                If lRes = 1 Then
                    mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("{0} firmware version {1}.", procName, Apps0BuildId))
                End If
            End If
            If ChipFamily <> 5 Then
                If lRes = 1 Then
                    Dim Apps1BuildId As UInteger = 0
                    lRes = TestEngine.teGetBuildId(mHandle, 3, Apps1BuildId)
                    If lRes = 1 Then
                        mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Apps1 firmware version {0}.", Apps1BuildId))
                    End If
                End If
            End If

            If lRes <> 1 Then
                mReporter.Report(IReporter.ReportWindows.RPT_ERROR, "Failed call to teGetBuildId")
            End If
        End If
        Return lRes
    End Function
#End Region

    ''' <summary>
    ''' Only the single-core branch of Reset looks at this; the multi-core branch ignores it.
    ''' </summary>
    Public Enum ResetType
        NORMAL_COLD = 0
        WARM
    End Enum

    ''' <summary>
    ''' Multi-core chips other than Bc4RomMm use teChipReset, wait, and clear AppDisabled. All
    ''' others use a bccmd cold or warm reset with a 2000 timeout. Results other than 0 or 1 are
    ''' returned without a log line.
    ''' </summary>
    Public Function Reset(ByVal aResetType As ResetType) As Integer
        Dim lRes As Integer
        Dim ResetName As String

        If ChipIsMulti AndAlso ChipType <> XapHelperClr.XapHelper.ChipTypes.Bc4RomMm Then
            ResetName = "reset"
            lRes = TestEngine.teChipReset(TestEngineHandle, CType(0, UInteger))
            'after reset, wait for a while until service is up and ready
            If lRes = 1 Then
                System.Threading.Thread.Sleep(FAULT_TIMER_DURATION_MS)
                mAppDisabled = False
            End If
        Else
            If aResetType = ResetType.NORMAL_COLD Then
                ResetName = "cold reset"
                lRes = TestEngine.bccmdSetColdReset(TestEngineHandle, 2000)
            Else
                ResetName = "warm reset"
                lRes = TestEngine.bccmdSetWarmReset(TestEngineHandle, 2000)
            End If
        End If

        If lRes = 1 Then
            mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Chip {0} : success", ResetName))
        ElseIf lRes = 0 Then
            mReporter.Report(IReporter.ReportWindows.RPT_INFO, String.Format("Chip {0} : failed", ResetName))
        End If

        Return lRes
    End Function

    Public Sub New(aReporter As IReporter)
        mReporter = aReporter
    End Sub
End Class
