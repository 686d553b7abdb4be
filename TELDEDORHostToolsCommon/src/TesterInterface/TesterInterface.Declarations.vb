' Smallest compiling declarations of the LE tester interface types that BlueTest3 (008) uses, so
' that it builds before the tester interface itself is written (issue 4 completes this file).
Namespace TELDEDOR.HostTools.Common.TesterInterface

    ''' <summary>The device under test that a tester interface drives.</summary>
    Public MustInherit Class ILeDut
        Public Overridable Function Reset() As Boolean
            Return False
        End Function
        Public Overridable Function ReadBdAddr() As String
            Return ""
        End Function
        Public Overridable Function Lert(aChannel As Byte) As Boolean
            Return False
        End Function
        Public Overridable Function Lett(aChannel As Byte, aLength As Byte, aPayloadType As Byte) As Boolean
            Return False
        End Function
        Public Overridable Function Leert(aChannel As Byte, aPhy As Byte, aModIndex As Byte) As Boolean
            Return False
        End Function
        Public Overridable Function Leett(aChannel As Byte, aLength As Byte, aPayloadType As Byte, aPhy As Byte) As Boolean
            Return False
        End Function
        Public Overridable Function Lete(aRxRunning As Boolean, ByRef aNumPackets As UShort) As Boolean
            Return False
        End Function
        Public Overridable Function Lerlsf(ByRef aFeatures As ULong) As Boolean
            Return False
        End Function
    End Class

    Public MustInherit Class LeTesterInterface
        Public Enum TifEvent
            TEST_MODE_REQUEST_ACCEPTED
            TEST_MODE_DEACTIVATED
        End Enum
        Public Enum UartProtocol
            TWO_WIRE = 0
            HCI = 1
        End Enum
        Public Delegate Sub ReportDelegate(aMessage As String)
        Public Delegate Sub TifEventDelegate(aEvent As TifEvent)

        Public ReadOnly Property Connected As Boolean
        Public ReadOnly Property Initiated As Boolean
        Public Overridable Sub Open(aPort As String, aBaud As UInteger)
        End Sub
        Public Overridable Sub Close()
        End Sub
    End Class

    Public Class LeTesterInterfaceTwoWire
        Inherits LeTesterInterface
        Public Sub New(aReport As ReportDelegate, aEvent As TifEventDelegate, aDut As ILeDut)
        End Sub
    End Class

    Public Class LeTesterInterfaceHci
        Inherits LeTesterInterface
        Public Sub New(aReport As ReportDelegate, aEvent As TifEventDelegate, aDut As ILeDut)
        End Sub
    End Class

    Public Class TesterInterfaceControl
        Inherits UserControl
        Public Property TesterIfEnabled As Boolean
        Public Property TesterIfPort As String = ""
        Public Property TesterIfBaud As UInteger = 9600
        Public Property TesterIfProtocol As LeTesterInterface.UartProtocol
        Public Sub LoadSettingsFromRegistry(aKey As String)
        End Sub
        Public Sub SaveSettingsToRegistry(aKey As String)
        End Sub
    End Class

End Namespace
