' Gives the second-layout power-table tests their device access. ReadPowerTable and
' WritePowerTable move the whole table through a single NVM tag, and DisableTempComp writes the
' temperature-compensation enable tag, then skips that write once mTempCompDisabled is set. Each
' method returns 1 on success and reports every failure it sees before returning.
Option Strict On
Option Explicit On

Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class QHciRadioBtPowerTableTestCda2
   Inherits QHciRadioBtPowerTableTest

   ''' <summary>
   ''' With 10-octet subsets, each 40-octet entry has room for four subsets.
   ''' </summary>
   Protected Const NUM_SUBSET_OCTETS As UInt16 = 10US
   Protected Const POWER_TABLE_ENTRY_OCTETS As UInt16 = 40US

   Protected Const NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE As UInt16 = &H924US
   Protected Const NVM_TAG_ID_RADIO_CONFIGURATIONS_TEMP_COMP_EN As UInt16 = &H927US

   Protected Sub New(ByVal name As String)
      MyBase.New(name)
   End Sub

   ''' <summary>
   ''' Codes from teNvmTagReadEx other than 0 and 1 are returned unchanged and are not reported.
   ''' </summary>
   Protected Function ReadPowerTable(ByVal dataLen As UInt16, ByRef data() As Byte, ByRef readDataLen As UInt16) As Integer
      Dim result As Integer = Global.TestEngine.teNvmTagReadEx(TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, dataLen, data, readDataLen)

      If result = 0 Then  'ERROR
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: NVM read failed for tag ID {0}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE))
      ElseIf result = 1 Then   'SUCCESS
         'Check that the data length is non-zero and a multiple of POWER_TABLE_ENTRY_OCTETS
         If (readDataLen = 0) Or ((readDataLen Mod POWER_TABLE_ENTRY_OCTETS) <> 0) Then
            ' A length of 0, or one such as 100 (2.5 entries), is turned into failure; a length of
            ' 480 passes as 12 entries.
            mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: NVM read data length error for tag ID {0}. Expected non-zero multiple of {1}, got {2}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, POWER_TABLE_ENTRY_OCTETS, readDataLen))
            result = 0
         End If
      End If

      Return result
   End Function

   Protected Function WritePowerTable(ByVal dataLen As UInt16, ByRef data() As Byte) As Integer
      Dim result As Integer = Global.TestEngine.teNvmTagWriteEx(TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, dataLen, data)

      If result <> 1 Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: NVM write failed for tag ID {0}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE))
      End If

      Return result
   End Function

   Protected Function DisableTempComp() As Integer
      Dim result As Integer = 1

      'Disable temperature compensation
      'This is done in the same way as tslib_disableTempComp
      If mTempCompDisabled = False Then
         ' A single zero octet is written. The flag is set only after a successful write, so a
         ' failed write is attempted again on the next call.
         Dim writeData(255) As Byte
         Dim writeDataLen As Byte = 1
         writeData(0) = 0
         result = Global.TestEngine.teNvmTagWrite(TestEngine.TestEngineHandle, NVM_TAG_ID_RADIO_CONFIGURATIONS_TEMP_COMP_EN, writeDataLen, writeData)
         If result <> 1 Then
            mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: NVM write failed for tag ID {0}", NVM_TAG_ID_RADIO_CONFIGURATIONS_TEMP_COMP_EN))
         Else
            mTempCompDisabled = True
         End If
      End If

      Return result
   End Function
End Class
