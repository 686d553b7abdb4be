Namespace TELDEDOR.HostTools.Common.TesterInterface

    ''' <summary>
    ''' The device under test that a tester interface drives: the LE test operations of the
    ''' Bluetooth Direct Test Mode and of the HCI LE test commands. Each returns False (or an empty
    ''' address) when the device did not carry the operation out.
    ''' </summary>
    Public MustInherit Class ILeDut
        Public MustOverride Function Reset() As Boolean
        ''' <summary>12 hex digits, most significant first; empty when not read.</summary>
        Public MustOverride Function ReadBdAddr() As String
        ''' <summary>LE receiver test on channel 0-39.</summary>
        Public MustOverride Function Lert(aChannel As Byte) As Boolean
        ''' <summary>LE transmitter test; aPayloadType as in the HCI command (0 = PRBS9 ...).</summary>
        Public MustOverride Function Lett(aChannel As Byte, aLength As Byte, aPayloadType As Byte) As Boolean
        ''' <summary>Enhanced receiver test; aPhy 1 = 1M, 2 = 2M, 3 = Coded.</summary>
        Public MustOverride Function Leert(aChannel As Byte, aPhy As Byte, aModIndex As Byte) As Boolean
        ''' <summary>Enhanced transmitter test; aPhy 1 = 1M, 2 = 2M, 3 = Coded S=8, 4 = Coded S=2.</summary>
        Public MustOverride Function Leett(aChannel As Byte, aLength As Byte, aPayloadType As Byte, aPhy As Byte) As Boolean
        ''' <summary>Ends the running test; aNumPackets gets the packets received by a receiver test.</summary>
        Public MustOverride Function Lete(aRxRunning As Boolean, ByRef aNumPackets As UShort) As Boolean
        ''' <summary>LE local supported features bit mask.</summary>
        Public MustOverride Function Lerlsf(ByRef aFeatures As ULong) As Boolean
    End Class

End Namespace
