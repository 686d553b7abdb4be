Imports TELDEDOR.HostTools.Common.Transport


''' <summary>
''' User-switchable interface to Device.
''' </summary>
Public Interface IDeviceControl


#Region "Control"
    Function Connect() As Boolean

    Sub Disconnect()

    ReadOnly Property Connected() As Boolean
#End Region

#Region "Miscellanous"

    Function GetChipVersion() As Integer

    ' Name to display on tab.
    ReadOnly Property ChipName As String

#End Region
    ''' <summary>
    ''' Read and write, so the caller can set the ITransport behind the device.
    ''' </summary>
    Property Transport() As ITransport
    'Added to close the forms
    Sub Close()

End Interface
