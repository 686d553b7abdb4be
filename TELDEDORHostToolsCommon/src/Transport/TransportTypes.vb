Namespace TELDEDOR.HostTools.Common.Transport

    ''' <summary>
    ''' Transports a host tool may offer. Each value is a distinct bit, so a tool can allow several,
    ''' and it is also the transport code the engine's open call receives.
    ''' </summary>
    <Flags>
    Public Enum TransportTypes
        Usb = &H1
        Transusb_H4 = &H2
        Transusb_Pt = &H4
        Ftdi = &H8
        Ethernet = &H10
        TestControlDongle = &H20
        TestControlNetwork = &H40
        TransSpi_H5 = &H80
        Transspi_UsbDbg = &H100
        Transspi_Di = &H200
        Transspi_Usb = &H400
        BtchgrFirstSpi = &H800
        ''' <summary>Set as Type when one of the DebugTransTypes was chosen.</summary>
        DEBUG = &H1000
    End Enum

    ''' <summary>Debug transports a host tool may offer; Unknown allows none.</summary>
    <Flags>
    Public Enum DebugTransTypes
        Unknown = 0
        H5 = &H1
        Rf2Uart = &H2
        DebugUart = &H4
    End Enum

    ''' <summary>The connection a tool opens: chosen transport, its engine option string and speed.</summary>
    Public Interface ITransport
        ''' <summary>Display name of the connection.</summary>
        ReadOnly Property Port As String
        ''' <summary>Engine option string: "SPIPORT=n" for SPI transports, else the port itself.</summary>
        ReadOnly Property Trans As String
        ReadOnly Property Type As TransportTypes
        ReadOnly Property BaudRate As UInt32
    End Interface

End Namespace
