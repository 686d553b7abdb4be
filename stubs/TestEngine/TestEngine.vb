' Stand-in for the native chip test-engine library (TestEngine.dll), which can't be had here. It
' keeps one simulated chip per open handle: NVM tags, PIO registers, the running radio test and its
' settings, audio endpoints and operators, queued fault reports, and receive statistics that grow
' with the time since the receiver started. Chips are attached to ports through the machine setting
' TELDEDOR_TRANSPORT_PORTS ("port=chip;..."), chip being bc02, bc4 (no HQ), bc5, bc7, csra64105,
' hydra, cda or cda2.
' Functions return 1 for success, 0 for failure and 2 for a handle that is not open.
Imports System.Collections.Generic
Imports System.Text
Imports TELDEDOR.HostTools.Common.Transport

Public NotInheritable Class TestEngine

    Private Const BAD_HANDLE As Integer = 2

    ''' <summary>One simulated chip: what it is and the state the tests change.</summary>
    Private Class Chip
        Public Family As Byte
        Public ChipId As UInteger
        Public Name As String
        Public Hq As Boolean
        Public ReadOnly Nvm As New Dictionary(Of UShort, Byte())
        Public ReadOnly Ps As New Dictionary(Of UShort, UShort())
        Public ReadOnly Pio As New Dictionary(Of UShort, UInteger()) ' bank: map, dir, value
        Public ReadOnly Cfg As New Dictionary(Of String, Object)
        Public ReadOnly Faults As New List(Of UShort)
        Public Radio As String = ""
        Public ReadOnly RadioSettings As New Dictionary(Of String, Double)
        Public RxStart As DateTime
        Public LastRead As DateTime
        Public RxTotal As Double
        Public ReadOnly Endpoints As New HashSet(Of UShort)
        Public ReadOnly Operators As New Dictionary(Of UShort, Boolean) ' id: running
        Public ReadOnly Transforms As New Dictionary(Of UShort, UShort())
        Public ReadOnly AudioCfg As New Dictionary(Of String, UInteger)
        Public NextId As UShort = 1
        Public Connectable As Boolean
        Public DutMode As Boolean
        Public AppDisabled As Boolean
        Public XtalTrim As Short
        Public XtalLoadCap As UShort
        Public Boots As UInteger
    End Class

    Private Shared ReadOnly sChips As New Dictionary(Of UInteger, Chip)
    Private Shared sNextHandle As UInteger = 1

    Private Sub New()
    End Sub

    Private Shared Function GetChip(aHandle As UInteger) As Chip
        SyncLock sChips
            Dim c As Chip = Nothing
            sChips.TryGetValue(aHandle, c)
            Return c
        End SyncLock
    End Function

#Region "Open, close, identity"
    ''' <summary>-1 for a handle that is not open (the program's start-up check relies on it).</summary>
    Public Shared Function teGetLastError(aHandle As UInteger) As Integer
        Return If(GetChip(aHandle) Is Nothing, -1, 0)
    End Function

    ''' <summary>Opens the chip attached to the port named in aTrans; 0 when none is attached there.</summary>
    Public Shared Function openTestEngine(aType As Integer, aTrans As String, aBaud As UInteger, aRetries As Integer, aTimeout As Integer) As UInteger
        Dim port = aTrans
        For Each token In aTrans.Split(" "c, ";"c)
            Dim kv = token.Split("="c)
            If kv.Length = 2 AndAlso kv(0).EndsWith("PORT") OrElse kv(0) = "HIFID" Then port = kv(kv.Length - 1)
        Next
        Dim device As String = Nothing
        If Not TransportDialog.ConfiguredPorts().TryGetValue(port.Trim(), device) Then Return 0
        Dim c As New Chip
        Select Case device.ToLowerInvariant()
            Case "bc02" : c.Family = 1 : c.ChipId = &H20000UI : c.Name = "BC02" : c.Hq = True
            Case "bc4" : c.Family = 1 : c.ChipId = &H40000UI : c.Name = "BC4" : c.Hq = False
            Case "bc5" : c.Family = 1 : c.ChipId = &H50000UI : c.Name = "BC5" : c.Hq = True
            Case "bc7" : c.Family = 1 : c.ChipId = &H70000UI : c.Name = "BC7" : c.Hq = True
            Case "csra64105" : c.Family = 1 : c.ChipId = &H250000UI : c.Name = "CSRA64105" : c.Hq = True
            Case "hydra" : c.Family = 2 : c.ChipId = &H1000000UI : c.Name = "Hydra" : c.Hq = True
            Case "cda" : c.Family = 4 : c.ChipId = &H2100000UI : c.Name = "Crescendo" : c.Hq = True
            Case "cda2" : c.Family = 5 : c.ChipId = &H3100000UI : c.Name = "Corvette" : c.Hq = True
            Case Else : Return 0
        End Select
        ' 12 power levels; the power table rows are filled with a per-row pattern.
        c.Nvm(&H604) = New Byte() {12}
        c.Nvm(&H603) = Enumerable.Range(0, 12 * 20).Select(Function(i) CByte((i * 7 + i \ 20) And &HFF)).ToArray()
        c.Nvm(&H924) = Enumerable.Range(0, 12 * 40).Select(Function(i) CByte((i * 5 + i \ 40) And &HFF)).ToArray()
        c.Nvm(&H632) = New Byte() {1}
        c.Nvm(&H927) = New Byte() {1}
        ' BD address 0002:5B:0A1B2C as PS key 1 (LAP high, LAP low, UAP, NAP).
        c.Ps(1) = New UShort() {&HA, &H1B2C, &H5B, &H2}
        SyncLock sChips
            Dim h = sNextHandle
            sNextHandle += 1UI
            sChips(h) = c
            Return h
        End SyncLock
    End Function

    Public Shared Function openTestEngineDebugTrans(aTrans As String, aTimeout As Integer) As UInteger
        Return openTestEngine(TransportTypes.DEBUG, aTrans, 0, 0, aTimeout)
    End Function

    Public Shared Function closeTestEngine(aHandle As UInteger) As Integer
        SyncLock sChips
            Return If(sChips.Remove(aHandle), 1, 0)
        End SyncLock
    End Function

    Public Shared Function teGetChipId(aHandle As UInteger, ByRef aId As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        aId = c.ChipId
        Return 1
    End Function

    Public Shared Function teGetChipFamily(aHandle As UInteger, ByRef aFamily As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        aFamily = c.Family
        Return 1
    End Function

    Public Shared Function teGetChipDisplayName(aHandle As UInteger, aSize As UInteger, aName As StringBuilder) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Name.Length >= aSize Then Return 0
        aName.Append(c.Name)
        Return 1
    End Function

    ''' <summary>Build ids per processor; processors 1-3 exist only on multi-processor chips.</summary>
    Public Shared Function teGetBuildId(aHandle As UInteger, aProc As UShort, ByRef aId As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aProc > 0 AndAlso c.Family = 1 OrElse aProc > 3 Then Return 0
        aId = (c.ChipId >> 16) * 100UI + 10000UI * (aProc + 1UI)
        Return 1
    End Function

    Public Shared Function teSupportsHq(aHandle As UInteger, ByRef aEnabled As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        aEnabled = If(c.Hq, CByte(1), CByte(0))
        Return 1
    End Function
#End Region

#Region "Faults, reset, modes"
    Public Shared Function bccmdProvokeFault(aHandle As UInteger, aFault As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        SyncLock c.Faults
            c.Faults.Add(aFault)
        End SyncLock
        Return 1
    End Function

    ''' <summary>Hands over the queued faults, one report per code with its count of repeats.</summary>
    Public Shared Function hqGetFaultReports(aHandle As UInteger, aMax As UShort, aCodes() As UShort, aTimestamps() As UInteger, aRepeats() As UShort, ByRef aNum As UShort, aTimeout As Integer) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not c.Hq Then Return 0
        SyncLock c.Faults
            Dim groups = c.Faults.GroupBy(Function(f) f).Take(aMax).ToList()
            aNum = CUShort(groups.Count)
            For i = 0 To groups.Count - 1
                aCodes(i) = groups(i).Key
                aRepeats(i) = CUShort(groups(i).Count())
                aTimestamps(i) = CUInt(Environment.TickCount And Integer.MaxValue)
                c.Faults.RemoveAll(Function(f) f = groups(i).Key)
            Next
        End SyncLock
        Return 1
    End Function

    Public Shared Function teGetFaultDesc(aHandle As UInteger, aCode As UShort, aDesc As StringBuilder) As Integer
        If GetChip(aHandle) Is Nothing Then Return BAD_HANDLE
        If aCode = 0 OrElse aCode > &HFF Then Return 0
        aDesc.Append(If(aCode < &H80, "Firmware fault ", "Hardware fault ") & aCode.ToString("X2"))
        Return 1
    End Function

    Private Shared Function DoReset(aHandle As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Radio = ""
        c.RadioSettings.Clear()
        c.Endpoints.Clear()
        c.Operators.Clear()
        c.Transforms.Clear()
        c.Connectable = False
        c.DutMode = False
        c.AppDisabled = False
        c.Boots += 1UI
        Return 1
    End Function

    Public Shared Function teChipReset(aHandle As UInteger, aType As UInteger) As Integer
        Return DoReset(aHandle)
    End Function

    Public Shared Function bccmdSetColdReset(aHandle As UInteger, aTimeout As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c IsNot Nothing Then c.Cfg.Clear()
        Return DoReset(aHandle)
    End Function

    Public Shared Function bccmdSetWarmReset(aHandle As UInteger, aTimeout As UInteger) As Integer
        Return DoReset(aHandle)
    End Function

    Public Shared Function hciReset(aHandle As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        ' HCI_Reset, as the Bluetooth Core specification defines it, resets the whole controller,
        ' which ends Device Under Test mode and turns scanning off. This stub clears only the
        ' running radio test and its settings, so Connectable, DutMode, Cfg and the audio state
        ' all survive it.
        c.Radio = ""
        c.RadioSettings.Clear()
        Return 1
    End Function

    Public Shared Function teAppDisable(aHandle As UInteger, ByRef aDeadKey As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Family = 1 Then Return 0
        c.AppDisabled = True
        aDeadKey = &HDEAD
        Return 1
    End Function

    ''' <summary>1 when the chip becomes connectable, 2 when it already was.</summary>
    Public Shared Function bccmdEnableDeviceConnect(aHandle As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return 0
        If c.Connectable Then Return 2
        c.Connectable = True
        Return 1
    End Function

    Public Shared Function bccmdEnableDeviceUnderTestMode(aHandle As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing OrElse Not c.Connectable Then Return 0
        c.DutMode = True
        Return 1
    End Function

    Public Shared Function hciSlave(aHandle As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Connectable = True
        Return 1
    End Function

    Public Shared Function hciEnableDeviceUnderTestMode(aHandle As UInteger) As Integer
        Return bccmdEnableDeviceUnderTestMode(aHandle)
    End Function
#End Region

#Region "NVM, PS keys, PIO, LED, NFC, ADC, licences, crystal"
    Public Shared Function teNvmTagReadEx(aHandle As UInteger, aTag As UShort, aLen As UShort, aData() As Byte, ByRef aRead As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Dim stored As Byte() = Nothing
        If Not c.Nvm.TryGetValue(aTag, stored) Then Return 0
        aRead = CUShort(Math.Min(Math.Min(aLen, stored.Length), aData.Length))
        Array.Copy(stored, aData, aRead)
        Return 1
    End Function

    Public Shared Function teNvmTagRead(aHandle As UInteger, aTag As UShort, aLen As Byte, aData() As Byte, ByRef aRead As Byte) As Integer
        Dim n As UShort
        Dim r = teNvmTagReadEx(aHandle, aTag, aLen, aData, n)
        aRead = CByte(n)
        Return r
    End Function

    Public Shared Function teNvmTagWriteEx(aHandle As UInteger, aTag As UShort, aLen As UShort, aData() As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aLen = 0 OrElse aLen > aData.Length Then Return 0
        c.Nvm(aTag) = aData.Take(aLen).ToArray()
        Return 1
    End Function

    Public Shared Function teNvmTagWrite(aHandle As UInteger, aTag As UShort, aLen As Byte, aData() As Byte) As Integer
        Return teNvmTagWriteEx(aHandle, aTag, aLen, aData)
    End Function

    Public Shared Function psRead(aHandle As UInteger, aKey As UShort, aStore As UShort, aLen As UShort, aData() As UShort, ByRef aRead As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Dim stored As UShort() = Nothing
        If Not c.Ps.TryGetValue(aKey, stored) Then Return 0
        aRead = CUShort(Math.Min(aLen, stored.Length))
        Array.Copy(stored, aData, aRead)
        Return 1
    End Function

    Public Shared Function psReadBdAddr(aHandle As UInteger, ByRef aLap As UInteger, ByRef aUap As Byte, ByRef aNap As UShort) As Integer
        Dim w(3) As UShort
        Dim n As UShort
        Dim r = psRead(aHandle, 1, 8, 4, w, n)
        If r <> 1 Then Return r
        aLap = (CUInt(w(0)) << 16) Or w(1)
        aUap = CByte(w(2))
        aNap = w(3)
        Return 1
    End Function

    Public Shared Function hciReadBdAddr(aHandle As UInteger, aAddr As StringBuilder) As Integer
        Dim lap As UInteger, uap As Byte, nap As UShort
        Dim r = psReadBdAddr(aHandle, lap, uap, nap)
        If r = 1 Then aAddr.Append($"{nap:X4}{uap:X2}{lap:X6}")
        Return r
    End Function

    Private Shared Function Bank(c As Chip, aBank As UShort) As UInteger()
        If aBank > 3 Then Return Nothing
        If Not c.Pio.ContainsKey(aBank) Then c.Pio(aBank) = New UInteger(2) {}
        Return c.Pio(aBank)
    End Function

    ''' <summary>Maps PIO lines to the host; each bank has 32 lines, lines 30-31 of bank 0 are reserved.</summary>
    Public Shared Function tePioMap(aHandle As UInteger, aBank As UShort, aMask As UInteger, aValue As UInteger, ByRef aErrLines As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Dim b = Bank(c, aBank)
        If b Is Nothing Then Return 0
        aErrLines = If(aBank = 0, aMask And &HC0000000UI, 0UI)
        b(0) = (b(0) And Not aMask) Or (aValue And aMask And Not aErrLines)
        Return If(aErrLines = 0, 1, 0)
    End Function

    Public Shared Function tePioSet(aHandle As UInteger, aBank As UShort, aMask As UInteger, aDir As UInteger, aValue As UInteger, ByRef aErrLines As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Dim b = Bank(c, aBank)
        If b Is Nothing Then Return 0
        aErrLines = aMask And Not b(0)
        Dim m = aMask And b(0)
        b(1) = (b(1) And Not m) Or (aDir And m)
        b(2) = (b(2) And Not m) Or (aValue And m)
        Return If(aErrLines = 0, 1, 0)
    End Function

    ''' <summary>Inputs read back as pulled high, outputs as last driven.</summary>
    Public Shared Function tePioGet(aHandle As UInteger, aBank As UShort, ByRef aDir As UInteger, ByRef aValue As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Dim b = Bank(c, aBank)
        If b Is Nothing Then Return 0
        aDir = b(1)
        aValue = (b(2) And b(1)) Or (Not b(1) And b(0))
        Return 1
    End Function

    Public Shared Function teLedSet(aHandle As UInteger, aLed As Byte, aMode As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aLed > 5 Then Return 0
        c.Cfg("led" & aLed) = aMode
        Return 1
    End Function

    Public Shared Function teNfcConfigure(aHandle As UInteger, aEnable As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Cfg("nfc") = aEnable
        Return 1
    End Function

    ''' <summary>ADC reading in mV: each ADC input sits at its own level, plus a little per delay.</summary>
    Public Shared Function teAdcGet(aHandle As UInteger, aAdc As UShort, aDelay As UShort, aFlag As UShort, ByRef aValue As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aAdc > 31 Then Return 0
        aValue = CUShort(Math.Min(1800, 100 + 50 * aAdc + aDelay \ 10))
        Return 1
    End Function

    Public Shared Function teCapacitiveSensorRead(aHandle As UInteger, aPad As UShort, ByRef aValue As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aPad > 5 Then Return 0
        aValue = 20000UI + 1500UI * aPad
        Return 1
    End Function

    ''' <summary>The simulated chip has no feature licences installed: every feature is unlicensed.</summary>
    Public Shared Function teCheckLicenses(aHandle As UInteger, aCount As UShort, aIds() As UShort, aLicensed() As Byte) As Integer
        If GetChip(aHandle) Is Nothing Then Return BAD_HANDLE
        For i = 0 To aCount - 1
            aLicensed(i) = 0
        Next
        Return 1
    End Function

    Public Shared Function teMcSetXtalLoadCapacitance(aHandle As UInteger, aCap As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aCap > 31 Then Return 0
        c.XtalLoadCap = aCap
        Return 1
    End Function

    ''' <summary>Sets the trim (a signed 16-bit value) and gives back the previous one.</summary>
    Public Shared Function teMcSetXtalFreqTrim(aHandle As UInteger, aTrim As UShort, ByRef aOriginal As Short) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        aOriginal = c.XtalTrim
        c.XtalTrim = BitConverter.ToInt16(BitConverter.GetBytes(aTrim), 0)
        Return 1
    End Function

    Public Shared Function teCda2SetXtalCoarseTrim(aHandle As UInteger, aTrim As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aTrim > 31 Then Return 0
        c.XtalLoadCap = aTrim
        Return 1
    End Function

    Public Shared Function teCda2SetXtalFineTrim(aHandle As UInteger, aTrim As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aTrim > 31 Then Return 0
        c.XtalTrim = CShort(aTrim) - 16S
        Return 1
    End Function

    ''' <summary>Reference endpoint: the signal level it sees at a frequency from the running transmitter.</summary>
    Public Shared Function refEpGetRssiDbm(aHandle As UInteger, aFreqMhz As UShort, aSamples As UShort, ByRef aRssi As Double) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        aRssi = -40.0 - Math.Abs(aFreqMhz - 2441) / 10.0
        Return 1
    End Function

    Public Shared Function refEpGetFreqOffset(aHandle As UInteger, ByRef aPpm As Double, aSamples As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        aPpm = XtalPpm(c)
        Return 1
    End Function

    ''' <summary>Frequency offset of the crystal in ppm: 2.5 ppm per trim step from a 1.2 ppm error.</summary>
    Private Shared Function XtalPpm(c As Chip) As Double
        Return 1.2 + 2.5 * c.XtalTrim + 0.3 * (CInt(c.XtalLoadCap) - 16)
    End Function
#End Region

#Region "Radio: the simulated link"
    Private Shared Function StartRadio(aHandle As UInteger, aTest As String, ParamArray aSettings() As Object) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Radio = aTest
        c.RadioSettings.Clear()
        For i = 0 To aSettings.Length - 2 Step 2
            c.RadioSettings(CStr(aSettings(i))) = Convert.ToDouble(aSettings(i + 1))
        Next
        c.RxStart = DateTime.Now
        c.LastRead = c.RxStart
        c.RxTotal = 0
        Return 1
    End Function

    Private Shared Function Setting(c As Chip, aName As String, Optional aDefault As Double = 0) As Double
        Dim v As Double
        Return If(c.RadioSettings.TryGetValue(aName, v), v, aDefault)
    End Function

    ''' <summary>Received signal level: weaker with attenuation, stronger with gain, a little lower on higher channels.</summary>
    Private Shared Function Rssi(c As Chip) As Double
        Return -35 - Setting(c, "atten") / 4 + 2 * Setting(c, "gain") - Setting(c, "channel") / 20
    End Function

    ''' <summary>Bit error probability from the signal level: 1e-6 at -35 dBm, ten times more per 10 dB less.</summary>
    Private Shared Function BitErrorRate(c As Chip) As Double
        Return Math.Min(0.5, 0.000001 * Math.Pow(10, (-35 - Rssi(c)) / 10))
    End Function

    ''' <summary>Packets received since the last read, at one packet per (payload bits + 300) µs, up to the limit.</summary>
    Private Shared Function TakePackets(c As Chip) As Long
        Dim now = DateTime.Now
        Dim rate = 1000000.0 / (Setting(c, "len", 27) * 8 + 300)
        Dim total = (now - c.RxStart).TotalSeconds * rate
        Dim limit = Setting(c, "limit")
        If limit > 0 Then total = Math.Min(total, limit)
        Dim n = CLng(Math.Floor(total) - Math.Floor(c.RxTotal))
        c.RxTotal = total
        c.LastRead = now
        Return n
    End Function

    Private Shared Function Rx(c As Chip) As Boolean
        Return c IsNot Nothing AndAlso c.Radio.StartsWith("RX")
    End Function

    Public Shared Function teRadStop(aHandle As UInteger) As Integer
        Return hciReset(aHandle)
    End Function

    ''' <summary>Largest payload per HCI packet type; 0 for a type the radio does not know.</summary>
    Public Shared Function teRadGetMaxPayloadLen(aType As Byte, ByRef aMax As UShort) As Integer
        Dim table As New Dictionary(Of Byte, UShort) From {
            {3, 17}, {4, 27}, {10, 121}, {11, 183}, {14, 224}, {15, 339},
            {36, 54}, {40, 367}, {46, 679}, {37, 83}, {43, 552}, {47, 1021}, {64, 255}, {65, 1023}}
        If Not table.TryGetValue(aType, aMax) Then Return 0
        Return 1
    End Function

    Public Shared Function teRadTxCwStart(aHandle As UInteger, aChannel As Byte, aPower As Byte) As Integer
        If aChannel > 78 Then Return 0
        Return StartRadio(aHandle, "TX CW", "channel", aChannel, "power", aPower)
    End Function

    Public Shared Function teRadTxContStart(aHandle As UInteger, aChannel As Byte, aPower As Byte, aType As Byte, aLen As Byte, aPattern As UInteger) As Integer
        If aLen < 1 OrElse aLen > 32 Then Return 0
        Return StartRadio(aHandle, "TX CONT", "channel", aChannel, "power", aPower, "type", aType, "len", aLen, "pattern", aPattern)
    End Function

    Public Shared Function teRadTxPktStart(aHandle As UInteger, aChannels() As Byte, aPayload As Byte, aType As Byte, aPower As Byte, aAddr As String, aHop As Byte, aLen As UShort, aLt As Byte, aReserved As Byte) As Integer
        Dim max As UShort
        If teRadGetMaxPayloadLen(aType, max) <> 1 OrElse aLen > max OrElse aChannels.Any(Function(ch) ch > 78) Then Return 0
        Return StartRadio(aHandle, "TX PKT", "channel", aChannels(0), "power", aPower, "type", aType, "len", aLen, "lt", aLt, "hop", aHop)
    End Function

    Public Shared Function teRadLeTxBurst(aHandle As UInteger, aHop As Byte, aLen As UShort, aPayload As Byte, aType As Byte, aPower As Byte) As Integer
        If aLen > If(aType = 0, 255, 1023) Then Return 0
        Return StartRadio(aHandle, "TX LE BURST", "hop", aHop, "len", aLen, "power", aPower)
    End Function

    Public Shared Function teRadQhsStart(aHandle As UInteger, aMode As Byte, aChannel As Byte, aLen As UShort, aPayload As Byte, aRate As Byte, aPower As Byte, aLimit As UShort, a1 As Byte, a2 As Byte, a3 As Byte, a4 As Byte, aReserved As Object) As Integer
        If aChannel > 39 OrElse aLen > 1023 Then Return 0
        Return StartRadio(aHandle, If(aMode = 2, "TX QHS", "RX QHS"), "channel", aChannel, "len", aLen, "rate", aRate, "power", aPower, "limit", aLimit)
    End Function

    Public Shared Function teRadTxEnhanced(aHandle As UInteger, aChannel As Byte, aType As Byte, aLen As UShort, aAclMin As Byte, aUser As UInteger, aSco As Byte, aLt As Byte, aHopEdgeUsage As Byte, aPattern As String, aLimit As UInteger, aGain As Byte, aPower As Byte) As Integer
        If String.IsNullOrEmpty(aPattern) OrElse aLen = 0 Then Return 0
        Return StartRadio(aHandle, "TX ENH", "channel", aChannel, "type", aType, "len", aLen, "power", aPower, "gain", aGain, "limit", aLimit)
    End Function

    Public Shared Function teRadRxContStart(aHandle As UInteger, aTech As Byte, aChannel As Byte, aGain As Byte, aPhy As Byte) As Integer
        If aChannel > If(aTech = 0, 78, 39) Then Return 0
        Return StartRadio(aHandle, "RX CONT", "channel", aChannel, "gain", aGain, "phy", aPhy)
    End Function

    Public Shared Function teRadRxPktCfg(aHandle As UInteger, aLimit As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Cfg("pktlimit") = aLimit
        Return 1
    End Function

    Public Shared Function teRadRxPktStart(aHandle As UInteger, aChannels() As Byte, aPayload As Byte, aType As Byte, aAddr As String, aHop As Byte, aLen As UShort, aLt As Byte, aReserved As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Dim max As UShort
        If teRadGetMaxPayloadLen(aType, max) <> 1 OrElse aLen > max Then Return 0
        Dim limit = If(c.Cfg.ContainsKey("pktlimit"), CDbl(c.Cfg("pktlimit")), 0)
        Return StartRadio(aHandle, "RX PKT", "channel", aChannels(0), "len", aLen, "hop", aHop, "limit", limit, "channels", aChannels.Length)
    End Function

    Public Shared Function teRadRxEnhanced(aHandle As UInteger, aChannel As Byte, aType As Byte, aLen As UShort, aGap As Byte, aSlots As UInteger, aRxType As Byte, aLt As Byte, aHopEdgeUsage As Byte, aPattern As String, aLimit As UInteger, aGain As Byte, aPower As Byte) As Integer
        If String.IsNullOrEmpty(aPattern) Then Return 0
        Return StartRadio(aHandle, "RX ENH", "channel", aChannel, "type", aType, "len", aLen, "gain", aGain, "limit", aLimit)
    End Function

    ''' <summary>Per-slot counts since the last read; packets spread over the hop channels.</summary>
    Public Shared Function teRadRxGetStats(aHandle As UInteger, ByRef aPktLen As UShort, aPkts() As UInteger, aAc() As UInteger, aHec() As UInteger, aCrc() As UInteger, aBits() As UInteger, aRssi() As Short, aReserved As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not Rx(c) Then Return 0
        Dim n = TakePackets(c)
        Dim slots = CInt(Math.Max(1, Setting(c, "channels", 1)))
        Dim p = BitErrorRate(c)
        Dim bits = Setting(c, "len", 27) * 8
        aPktLen = CUShort(Setting(c, "len", 27))
        For i = 0 To aPkts.Length - 1
            Dim k = If(i < slots, n \ slots + If(i < n Mod slots, 1, 0), 0)
            aPkts(i) = CUInt(k)
            aAc(i) = CUInt(Math.Round(k * 72 * p))
            aHec(i) = CUInt(Math.Round(k * 18 * p))
            aCrc(i) = CUInt(Math.Round(k * (1 - Math.Pow(1 - p, bits))))
            aBits(i) = CUInt(Math.Round(k * bits * p))
            aRssi(i) = If(k > 0, CShort(Math.Round(Rssi(c))), 0S)
        Next
        Return 1
    End Function

    Public Shared Function teRadRxGetStatsEnhanced(aHandle As UInteger, ByRef aPkts As UInteger, ByRef aAc As UInteger, ByRef aHec As UInteger, ByRef aCrc As UInteger, ByRef aBits As UInteger, ByRef aRssi As Short, ByRef aAclBytes As UInteger) As Integer
        Dim pk(0) As UInteger, ac(0) As UInteger, hec(0) As UInteger, crc(0) As UInteger, bits(0) As UInteger, rs(0) As Short
        Dim len As UShort
        Dim r = teRadRxGetStats(aHandle, len, pk, ac, hec, crc, bits, rs, 0)
        If r <> 1 Then Return r
        aPkts = pk(0) : aAc = ac(0) : aHec = hec(0) : aCrc = crc(0) : aBits = bits(0) : aRssi = rs(0)
        aAclBytes = (pk(0) - crc(0)) * len
        Return 1
    End Function

    Public Shared Function teRadRxGetRssi(aHandle As UInteger, aTech As Byte, aChannel As Byte, aSamples As Byte, ByRef aRssi As SByte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not Rx(c) OrElse aSamples = 0 Then Return 0
        aRssi = CSByte(Math.Round(Rssi(c)))
        Return 1
    End Function

    Public Shared Function hciSetAfhHostChannelClass(aHandle As UInteger, aMap() As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        ' At least 20 of the 79 channels must stay in use, and bit 79 is reserved.
        Dim used = Enumerable.Range(0, 79).Count(Function(i) (aMap(i \ 8) >> (i Mod 8) And 1) = 1)
        If aMap.Length <> 10 OrElse used < 20 OrElse (aMap(9) And &H80) <> 0 Then Return 0
        c.Cfg("afh") = aMap.Clone()
        Return 1
    End Function
#End Region

#Region "Radio: legacy radiotest commands and HQ reads"
    Public Shared Function radiotestPause(aHandle As UInteger) As Integer
        Return StartRadio(aHandle, "")
    End Function

    Public Shared Function radiotestRadioStatusArray(aHandle As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Cfg("statusRequested") = True
        Return 1
    End Function

    ''' <summary>
    ''' Radio status words: internal and external PA, receiver gain, LO level, IQ trim and the image
    ''' ratio it gives (40 dB at the nominal trim 0x149, less 1 dB per 8 steps off), receiver
    ''' attenuation, LO amplitude (40 mV per level step), and the crystal's frequency error at
    ''' 2441 MHz in kHz as sent and as seen on receive.
    ''' </summary>
    Public Shared Function hqGetRadioStatusArray(aHandle As UInteger, aStatus() As UShort, aTimeout As Integer) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not c.Cfg.ContainsKey("statusRequested") Then Return 0
        c.Cfg.Remove("statusRequested")
        Dim iqTrim = If(c.Cfg.ContainsKey("iqtrim"), CfgValue(c, "iqtrim"), &H149)
        Dim txError = XtalPpm(c) * 2.441
        Dim v() As Double = {Setting(c, "power"), Setting(c, "power2"), Setting(c, "gain"), CfgValue(c, "lolvl"), iqTrim,
            Math.Max(0, 40 - Math.Abs(iqTrim - &H149) / 8), Setting(c, "atten"), 40 * CfgValue(c, "lolvl"), txError, -txError}
        For i = 0 To Math.Min(aStatus.Length, v.Length) - 1
            aStatus(i) = CUShort(CInt(v(i)) And &HFFFF)
        Next
        Return 1
    End Function

    Private Shared Function CfgValue(c As Chip, aName As String) As Double
        Return If(c.Cfg.ContainsKey(aName), Convert.ToDouble(c.Cfg(aName)), 0)
    End Function

    Private Shared Function TxTest(aHandle As UInteger, aName As String, aLo As UShort, aP1 As UShort, aP2 As UShort) As Integer
        If aLo > 78 AndAlso (aLo < 2402 OrElse aLo > 2480) Then Return 0
        Return StartRadio(aHandle, aName, "lo", aLo, "power", aP1, "power2", aP2)
    End Function

    Public Shared Function radiotestTxstart(aHandle As UInteger, aLo As UShort, aIntPa As UShort, aExtPa As UShort, aMod As Short) As Integer
        Return StartRadio(aHandle, "TXSTART", "lo", aLo, "power", aIntPa, "power2", aExtPa, "mod", aMod)
    End Function

    Public Shared Function radiotestTxdata1(aHandle As UInteger, aLo As UShort, aP1 As UShort, aP2 As UShort) As Integer
        Return TxTest(aHandle, "TXDATA1", aLo, aP1, aP2)
    End Function

    Public Shared Function radiotestTxdata2(aHandle As UInteger, aCc As UShort, aP1 As UShort, aP2 As UShort) As Integer
        Return TxTest(aHandle, "TXDATA2", aCc, aP1, aP2)
    End Function

    Public Shared Function radiotestTxdata3(aHandle As UInteger, aLo As UShort, aP1 As UShort, aP2 As UShort) As Integer
        Return TxTest(aHandle, "TXDATA3", aLo, aP1, aP2)
    End Function

    Public Shared Function radiotestTxdata4(aHandle As UInteger, aCc As UShort, aP1 As UShort, aP2 As UShort) As Integer
        Return TxTest(aHandle, "TXDATA4", aCc, aP1, aP2)
    End Function

    Public Shared Function radiotestLoopback(aHandle As UInteger, aLo As UShort, aP1 As UShort, aP2 As UShort) As Integer
        Return TxTest(aHandle, "RX LOOPBACK", aLo, aP1, aP2)
    End Function

    Public Shared Function radiotestBerLoopback(aHandle As UInteger, aLo As UShort, aP1 As UShort, aP2 As UShort, aSamples As UInteger) As Integer
        Return StartRadio(aHandle, "RX BERLOOPBACK", "lo", aLo, "power", aP1, "power2", aP2, "samples", aSamples)
    End Function

    Public Shared Function radiotestRxstart1(aHandle As UInteger, aLo As UShort, aHiSide As Byte, aAtten As UShort) As Integer
        Return StartRadio(aHandle, "RXSTART1", "lo", aLo, "hiside", aHiSide, "atten", aAtten)
    End Function

    Public Shared Function radiotestRxstart2(aHandle As UInteger, aLo As UShort, aHiSide As Byte, aAtten As UShort, aSamples As UShort) As Integer
        Return StartRadio(aHandle, "RX START2", "lo", aLo, "hiside", aHiSide, "atten", aAtten, "samples", aSamples)
    End Function

    Public Shared Function radiotestRxdata1(aHandle As UInteger, aLo As UShort, aHiSide As Byte, aAtten As UShort) As Integer
        Return StartRadio(aHandle, "RX DATA1", "lo", aLo, "hiside", aHiSide, "atten", aAtten)
    End Function

    Public Shared Function radiotestRxdata2(aHandle As UInteger, aCc As UShort, aHiSide As Byte, aAtten As UShort) As Integer
        Return StartRadio(aHandle, "RX DATA2", "lo", aCc, "hiside", aHiSide, "atten", aAtten)
    End Function

    Public Shared Function radiotestBer1(aHandle As UInteger, aLo As UShort, aHiSide As Byte, aAtten As UShort, aSamples As UInteger) As Integer
        Return StartRadio(aHandle, "RX BER1", "lo", aLo, "hiside", aHiSide, "atten", aAtten, "samples", aSamples)
    End Function

    Public Shared Function radiotestBer2(aHandle As UInteger, aCc As UShort, aHiSide As Byte, aAtten As UShort, aSamples As UInteger) As Integer
        Return StartRadio(aHandle, "RX BER2", "lo", aCc, "hiside", aHiSide, "atten", aAtten, "samples", aSamples)
    End Function

    ''' <summary>BER counters since the last read: bits, bit errors, access code errors, packets, expected, header, CRC, uncorrected, sync timeouts.</summary>
    Public Shared Function hqGetBer(aHandle As UInteger, aTimeout As Integer, aData() As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not Rx(c) Then Return 0
        Dim pkts = TakePackets(c)
        Dim p = BitErrorRate(c)
        Dim bits = pkts * Setting(c, "len", 27) * 8
        Dim v() As Double = {bits, bits * p, pkts * 72 * p, pkts, Math.Ceiling(pkts * (1 + p)), pkts * 18 * p, pkts * (1 - Math.Pow(1 - p, 216)), bits * p / 3, 0}
        For i = 0 To v.Length - 1
            aData(i) = CUInt(Math.Round(v(i)))
        Next
        Return 1
    End Function

    ''' <summary>Packet counts since the last read: received, good, corrected, and the RSSI twice.</summary>
    Public Shared Function hqGetRxdata(aHandle As UInteger, aTimeout As Integer, aData() As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not Rx(c) Then Return 0
        Dim n = Math.Min(TakePackets(c), UShort.MaxValue)
        Dim p = BitErrorRate(c)
        Dim bad = CLng(Math.Round(n * (1 - Math.Pow(1 - p, 216))))
        aData(0) = CUShort(n)
        aData(1) = CUShort(n - bad)
        aData(2) = CUShort(bad \ 2)
        aData(3) = CUShort(CInt(Math.Round(Rssi(c))) And &HFFFF)
        aData(4) = aData(3)
        Return 1
    End Function

    Public Shared Function hqGetRssi(aHandle As UInteger, aTimeout As Integer, aSamples As UShort, aData() As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not Rx(c) Then Return 0
        ' Raw RSSI units, 4 per dB above the -90 dBm floor.
        For i = 0 To Math.Min(aSamples, aData.Length) - 1
            aData(i) = CUShort(Math.Max(0, (Rssi(c) + 90) * 4 + (i Mod 3) - 1))
        Next
        Return 1
    End Function

    Private Shared Function SetCfg(aHandle As UInteger, aName As String, aValue As Object) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        c.Cfg(aName) = aValue
        Return 1
    End Function

    Public Shared Function radiotestCfgFreq(aHandle As UInteger, aTxRxInterval As UShort, aLoopbackOffset As UShort, aReportInterval As UShort) As Integer
        If aTxRxInterval = 0 Then Return 0
        Return SetCfg(aHandle, "freq", New UShort() {aTxRxInterval, aLoopbackOffset, aReportInterval})
    End Function

    Public Shared Function radiotestCfgFreqMs(aHandle As UInteger, aTxRxInterval As UShort, aLoopbackOffset As UShort, aReportInterval As UShort) As Integer
        If aTxRxInterval = 0 Then Return 0
        Return SetCfg(aHandle, "freqms", New UShort() {aTxRxInterval, aLoopbackOffset, aReportInterval})
    End Function

    Public Shared Function radiotestCfgPkt(aHandle As UInteger, aType As UShort, aSize As UShort) As Integer
        Return SetCfg(aHandle, "pkt", New UShort() {aType, aSize})
    End Function

    Public Shared Function radiotestCfgBitError(aHandle As UInteger, aBits As UInteger, aReset As Byte) As Integer
        Return SetCfg(aHandle, "biterror", aBits)
    End Function

    Public Shared Function radiotestCfgTxIf(aHandle As UInteger, aOffset As Short) As Integer
        Return SetCfg(aHandle, "txif", aOffset)
    End Function

    Public Shared Function radiotestCfgTxPower(aHandle As UInteger, aPower As Short) As Integer
        Return SetCfg(aHandle, "txpower", aPower)
    End Function

    Public Shared Function radiotestCfgIqTrim(aHandle As UInteger, aTrim As UShort) As Integer
        Return SetCfg(aHandle, "iqtrim", aTrim)
    End Function

    Public Shared Function radiotestCfgLoLvl(aHandle As UInteger, aLevel As UShort) As Integer
        Return If(aLevel > 15, 0, SetCfg(aHandle, "lolvl", aLevel))
    End Function

    Public Shared Function radiotestCfgTxPaAtten(aHandle As UInteger, aAtten As UShort) As Integer
        Return If(aAtten > 15, 0, SetCfg(aHandle, "txpaatten", aAtten))
    End Function

    Public Shared Function radiotestCfgTxTrim(aHandle As UInteger, aTrim As UShort) As Integer
        Return SetCfg(aHandle, "txtrim", aTrim)
    End Function

    Public Shared Function radiotestCfgUapLap(aHandle As UInteger, aUap As UShort, aLap As UInteger) As Integer
        If aUap > &HFF OrElse aLap > &HFFFFFF Then Return 0
        Return SetCfg(aHandle, "uaplap", New UInteger() {aUap, aLap})
    End Function

    Public Shared Function radiotestCfgHoppingSeq(aHandle As UInteger, aChannels() As UShort) As Integer
        Return SetCfg(aHandle, "hopping", aChannels.Clone())
    End Function

    Public Shared Function radiotestCtsRtsLb(aHandle As UInteger) As Integer
        Return SetCfg(aHandle, "ctsrtslb", True)
    End Function

    Public Shared Function radiotestDeepSleep(aHandle As UInteger) As Integer
        Return StartRadio(aHandle, "")
    End Function
#End Region

#Region "Bluetooth low energy"
    ''' <summary>Command 0 ends the test, 1 starts receiving, 2 starts transmitting.</summary>
    Public Shared Function radiotestBle(aHandle As UInteger, aCommand As Byte, aChannel As Byte, aLen As Byte, aPayload As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aChannel > 39 OrElse aCommand > 2 Then Return 0
        If aCommand = 0 Then
            If c.Radio.StartsWith("RX LE") Then c.Cfg("blerx") = CDbl(TakePackets(c)) + CfgValue(c, "blerx")
            c.Radio = ""
            Return 1
        End If
        c.Cfg("blerx") = 0.0
        Return StartRadio(aHandle, If(aCommand = 1, "RX LE", "TX LE"), "channel", aChannel, "len", If(aCommand = 1, 37, aLen))
    End Function

    Public Shared Function hqGetBleRxPktCount(aHandle As UInteger, aTimeout As Integer, ByRef aCount As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not c.Cfg.ContainsKey("blerx") Then Return 0
        aCount = CUShort(Math.Min(UShort.MaxValue, CfgValue(c, "blerx")))
        Return 1
    End Function

    Public Shared Function hciLeEnhancedReceiverTest(aHandle As UInteger, aChannel As Byte, aPhy As Byte, aModIndex As Byte) As Integer
        If aChannel > 39 OrElse aPhy < 1 OrElse aPhy > 3 Then Return 0
        ' 2M PHY halves the air time of each packet.
        Return StartRadio(aHandle, "RX LE", "channel", aChannel, "len", If(aPhy = 2, 18, 37))
    End Function

    Public Shared Function hciLeEnhancedTransmitterTest(aHandle As UInteger, aChannel As Byte, aLen As Byte, aPayload As Byte, aPhy As Byte) As Integer
        If aChannel > 39 OrElse aPhy < 1 OrElse aPhy > 4 OrElse aPayload > 7 Then Return 0
        Return StartRadio(aHandle, "TX LE", "channel", aChannel, "len", aLen)
    End Function

    ''' <summary>Ends an LE test; the count is the packets received since it started (0 after TX).</summary>
    Public Shared Function hciLeTestEnd(aHandle As UInteger, ByRef aCount As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not c.Radio.EndsWith(" LE") Then Return 0
        aCount = If(Rx(c), CUShort(Math.Min(UShort.MaxValue, TakePackets(c))), 0US)
        c.Radio = ""
        Return 1
    End Function

    Public Shared Function hciLeReadLocalSupportedFeatures(aHandle As UInteger, ByRef aFeatures As ULong) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        ' Encryption, extended reject, slave features, ping; 2M PHY and extended length on later families.
        aFeatures = If(c.Family >= 4, &H1FFUL, &H1FUL)
        Return 1
    End Function
#End Region

#Region "Audio"
    Private Shared Function NewId(c As Chip, aBase As Integer) As UShort
        Dim id = CUShort(aBase + c.NextId)
        c.NextId += 1US
        Return id
    End Function

    Public Shared Function teAudioGetSource(aHandle As UInteger, aDevice As UShort, aInstance As UShort, aChannel As UShort, ByRef aId As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aDevice = 0 OrElse aInstance > 2 OrElse aChannel > 7 Then Return 0
        aId = NewId(c, &H1000)
        c.Endpoints.Add(aId)
        Return 1
    End Function

    Public Shared Function teAudioGetSink(aHandle As UInteger, aDevice As UShort, aInstance As UShort, aChannel As UShort, ByRef aId As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aDevice = 0 OrElse aInstance > 2 OrElse aChannel > 7 Then Return 0
        aId = NewId(c, &H3000)
        c.Endpoints.Add(aId)
        Return 1
    End Function

    Public Shared Function teAudioConfigure(aHandle As UInteger, aId As UShort, aKey As UShort, aValue As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not c.Endpoints.Contains(aId) Then Return 0
        c.AudioCfg(aId & ":" & aKey) = aValue
        Return 1
    End Function

    Public Shared Function teAudioMicBiasConfigure(aHandle As UInteger, aMicBias As UShort, aKey As UShort, aValue As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aMicBias > 1 Then Return 0
        c.AudioCfg("bias" & aMicBias & ":" & aKey) = aValue
        Return 1
    End Function

    Public Shared Function teAudioCreateOperator(aHandle As UInteger, aCapability As UShort, ByRef aId As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aCapability = 0 Then Return 0
        aId = NewId(c, &H4000)
        c.Operators(aId) = False
        Return 1
    End Function

    ''' <summary>Operator terminals are the operator id plus 0xA000 (sink side) or 0x2000 (source side).</summary>
    Private Shared Function IsEndpoint(c As Chip, aId As UShort) As Boolean
        Return c.Endpoints.Contains(aId) OrElse c.Operators.ContainsKey(CUShort((aId - &HA000) And &HFFFF)) OrElse c.Operators.ContainsKey(CUShort((aId - &H2000) And &HFFFF))
    End Function

    Public Shared Function teAudioConnect(aHandle As UInteger, aSource As UShort, aSink As UShort, ByRef aTransform As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not IsEndpoint(c, aSource) OrElse Not IsEndpoint(c, aSink) OrElse aSource = aSink Then Return 0
        aTransform = NewId(c, &H7000)
        c.Transforms(aTransform) = New UShort() {aSource, aSink}
        Return 1
    End Function

    Public Shared Function teAudioDisconnect(aHandle As UInteger, aTransform As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        Return If(c.Transforms.Remove(aTransform), 1, 0)
    End Function

    Private Shared Function CloseEndpoint(aHandle As UInteger, aId As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Transforms.Values.Any(Function(t) t.Contains(aId)) Then Return 0
        Return If(c.Endpoints.Remove(aId), 1, 0)
    End Function

    Public Shared Function teAudioCloseSource(aHandle As UInteger, aId As UShort) As Integer
        Return CloseEndpoint(aHandle, aId)
    End Function

    Public Shared Function teAudioCloseSink(aHandle As UInteger, aId As UShort) As Integer
        Return CloseEndpoint(aHandle, aId)
    End Function

    Private Shared Function ForOperators(aHandle As UInteger, aIds() As UShort, aCount As UShort, aAction As Action(Of Chip, UShort)) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If aCount = 0 OrElse aCount > aIds.Length OrElse aIds.Take(aCount).Any(Function(id) Not c.Operators.ContainsKey(id)) Then Return 0
        For Each id In aIds.Take(aCount)
            aAction(c, id)
        Next
        Return 1
    End Function

    Public Shared Function teAudioStartOperators(aHandle As UInteger, aIds() As UShort, aCount As UShort) As Integer
        Return ForOperators(aHandle, aIds, aCount, Sub(c, id) c.Operators(id) = True)
    End Function

    Public Shared Function teAudioStopOperators(aHandle As UInteger, aIds() As UShort, aCount As UShort) As Integer
        Return ForOperators(aHandle, aIds, aCount, Sub(c, id) c.Operators(id) = False)
    End Function

    Public Shared Function teAudioResetOperators(aHandle As UInteger, aIds() As UShort, aCount As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c IsNot Nothing AndAlso aIds.Take(aCount).Any(Function(id) c.Operators.ContainsKey(id) AndAlso c.Operators(id)) Then Return 0
        Return ForOperators(aHandle, aIds, aCount, Sub(ch, id) ch.AudioCfg.Remove("msg" & id))
    End Function

    ''' <summary>Operators must be stopped and unconnected to be destroyed.</summary>
    Public Shared Function teAudioDestroyOperators(aHandle As UInteger, aIds() As UShort, aCount As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c IsNot Nothing AndAlso aIds.Take(aCount).Any(Function(id) c.Operators.ContainsKey(id) AndAlso c.Operators(id)) Then Return 0
        Return ForOperators(aHandle, aIds, aCount, Sub(ch, id) ch.Operators.Remove(id))
    End Function

    Public Shared Function teAudioOperatorMessage(aHandle As UInteger, aId As UShort, aMessage() As UShort, aCount As UShort) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If Not c.Operators.ContainsKey(aId) OrElse aMessage Is Nothing OrElse aCount = 0 OrElse aCount > aMessage.Length Then Return 0
        c.AudioCfg("msg" & aId) = aCount
        Return 1
    End Function
#End Region

#Region "Wi-Fi"
    Public Shared Function teWifiRadTx(aHandle As UInteger, aMode As Byte, aFreq As UShort, aRate As UShort, aGi As Byte, aMaxPkts As UShort, aLen As UShort, aPwrMode As Byte, aPower As UShort, aDuty As Byte) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Family <> 5 Then Return 0
        If aMode = 0 Then Return StartRadio(aHandle, "")
        If aFreq < 2412 OrElse aFreq > 5825 OrElse aDuty > 100 Then Return 0
        Return StartRadio(aHandle, "TX WIFI", "freq", aFreq, "rate", aRate, "len", aLen, "power", aPower)
    End Function

    ''' <summary>Target power in dBm: lower at higher rates and in the 5 GHz band.</summary>
    Public Shared Function teWifiRadTxGetTgtPwr(aHandle As UInteger, aFreq As UShort, aRate As UShort, aReserved As UShort, ByRef aDbm As Double) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Family <> 5 Then Return 0
        aDbm = 20.0 - aRate / 20.0 - If(aFreq > 5000, 3.0, 0.0)
        Return 1
    End Function

    Public Shared Function teWifiRadRxStart(aHandle As UInteger, aFreq As UShort, aReserved As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Family <> 5 OrElse aFreq < 2412 OrElse aFreq > 5825 Then Return 0
        ' A 1000-byte frame every 2 ms at the 2.4 GHz band; the 5 GHz band is 6 dB weaker.
        Return StartRadio(aHandle, "RX WIFI", "freq", aFreq, "len", 212, "atten", If(aFreq > 5000, 60, 36))
    End Function

    ''' <summary>Totals since the receiver started; a stop flag of 1 ends it.</summary>
    Public Shared Function teWifiRadRxStatus(aHandle As UInteger, aFreq As UShort, aStop As Byte, ByRef aRssi As Integer, ByRef aTotal As UInteger, ByRef aGood As UInteger, ByRef aCrc As UInteger, ByRef aReserved As UInteger) As Integer
        Dim c = GetChip(aHandle)
        If c Is Nothing Then Return BAD_HANDLE
        If c.Radio <> "RX WIFI" OrElse Setting(c, "freq") <> aFreq Then Return 0
        TakePackets(c)
        aTotal = CUInt(Math.Floor(c.RxTotal))
        aCrc = CUInt(Math.Round(aTotal * (1 - Math.Pow(1 - BitErrorRate(c), 8000))))
        aGood = aTotal - aCrc
        aRssi = CInt(Math.Round(Rssi(c)))
        If aStop = 1 Then c.Radio = ""
        Return 1
    End Function
#End Region

End Class
