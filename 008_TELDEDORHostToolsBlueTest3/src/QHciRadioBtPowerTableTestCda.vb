' Reads and edits the radio transmit power table through the device's NVM tag storage, using two
' parallel pairs of tests: one pair built on QHciRadioBtPowerTableTestCda and one on
' QHciRadioBtPowerTableTestCda2. Each Get test reads the whole table and splits it into fixed-size
' entries, and each entry into subsets. It then prints one line of fields per subset. Each Set
' test first checks all of its user parameters, then reads the table and overwrites one subset of
' one entry in the buffer. It writes back exactly the number of octets it read, then disables
' temperature compensation and calls ResetRestart. Each of these steps runs only while every
' earlier step returned 1.
Option Strict On
Option Explicit On

Imports TELDEDOR.HostTools.Common.TestControl

'CDA - common device paramaters
'======================
Public Class RadPowerTableGetTestCda
   Inherits QHciRadioBtPowerTableTestCda

   Public Sub New()
      MyBase.New("POWER TABLE GET")
   End Sub

   ''' <summary>
   ''' The returned value is the table read status, where 1 means success; the active-level count is
   ''' printed first whatever the read result turns out to be.
   ''' </summary>
   Public Overrides Function PerformTest() As Integer
      PrintNumActivePowerLevels()

      ' VB array bounds are inclusive, so this is a 256-byte buffer; the read asks for up to 240
      ' octets and reports the length actually read in readDataLen.
      Dim readData(255) As Byte
      Dim readDataOctets As Byte = 240
      Dim readDataLen As Byte
      Dim result As Integer = ReadPowerTable(readDataOctets, readData, readDataLen)
      If result = 1 Then   'SUCCESS
         mReporter.Report(IReporter.ReportWindows.All, String.Format("Adjustable power settings:    Atten  Mag    Exp"))
         mReporter.Report(IReporter.ReportWindows.All, "----------------------------------------------------------------------")
         ' The division is floating-point, and CByte rounds the quotient to a whole entry count;
         ' the loop then walks entries 0 to count - 1, each starting at count times the entry
         ' size.
         For tableEntry As Byte = 0 To CByte(CByte(readDataLen / POWER_TABLE_ENTRY_OCTETS) - 1)
            Dim tableEntryOffset As Integer = POWER_TABLE_ENTRY_OCTETS * tableEntry

            For subset As Integer = 0 To NUM_SUBSETS - 1
               Dim powerTableEntrySubsetOffset As Integer = tableEntryOffset + (subset * NUM_SUBSET_OCTETS)
               ' The three octets at the start of the subset are shown as attenuation, magnitude
               ' and exponent. Casting the subset number to PowerTableEntrySubset makes
               ' String.Format print the enum member name, right-aligned in 6 characters, so this
               ' string is 26 characters wide.
               Dim paAttenStr As String = String.Format("{0,6}: 0x{1:X2}   0x{2:X2}   0x{3:X2}", CType(subset, PowerTableEntrySubset), readData(powerTableEntrySubsetOffset), readData(powerTableEntrySubsetOffset + 1), readData(powerTableEntrySubsetOffset + 2))

               If subset = 0 Then
                  mReporter.Report(IReporter.ReportWindows.All, String.Format("Power table entry {0}:  {1}", tableEntry, paAttenStr))
               Else
                  ' The prefix "Power table entry N:  " is 22 characters for a one-digit N, and 22
                  ' + 26 = 48, so padding later subsets to 48 characters puts their columns under
                  ' the first subset's.
                  mReporter.Report(IReporter.ReportWindows.All, String.Format("{0,48}", paAttenStr))
               End If
            Next
            mReporter.Report(IReporter.ReportWindows.All, "----------------------------------------------------------------------")
         Next
      End If

      Return result
   End Function
End Class

''' <summary>
''' Set test for the first layout. PerformTest reads the five parameters by position (table entry,
''' subset, attenuation, magnitude, exponent), so their Add order in the constructor must not
''' change.
''' </summary>
Public Class RadPowerTableSetTestCda
   Inherits QHciRadioBtPowerTableTestCda

   Private Const MAX_PA_ATTEN As Byte = &HE
   Private Const DEFAULT_PA_ATTEN As Byte = &H4

   Private Const MAX_MAG As Byte = &HFF
   Private Const DEFAULT_MAG As Byte = &HAF

   Private Const MAX_EXP As Byte = &H7
   Private Const DEFAULT_EXP As Byte = &H3

   Public Sub New()
      MyBase.New("POWER TABLE SET")

      ' The default is mMaxPowerLevel, which is the highest entry the first range check in
      ' PerformTest accepts.
      Dim tableEntryTp As New TestParameter(String.Format("Table entry (0-{0})", mMaxPowerLevel), mMaxPowerLevel, TestParameter.DataType.INDEX)
      Parameters.Add(tableEntryTp)

      ' The subset's enum value is the multiplier for the subset offset when PerformTest writes
      ' the fields.
      Parameters.Add(New TestParameter("Subset", CLng(PowerTableEntrySubset.BR), TestParameter.DataType.INDEX, GetType(PowerTableEntrySubset)))

      Dim paAttenTp As New TestParameter(String.Format("Atten. (hex, 0-{0:X2})", MAX_PA_ATTEN), DEFAULT_PA_ATTEN, TestParameter.DataType.HEX)
      Parameters.Add(paAttenTp)

      Dim magTp As New TestParameter(String.Format("Mag. (hex, 0-{0:X2})", MAX_MAG), DEFAULT_MAG, TestParameter.DataType.HEX)
      Parameters.Add(magTp)

      Dim expTp As New TestParameter(String.Format("Exp. (hex, 0-{0:X2})", MAX_EXP), DEFAULT_EXP, TestParameter.DataType.HEX)
      Parameters.Add(expTp)
   End Sub

   ''' <summary>
   ''' Every check below runs and reports its own error, so one run lists all bad values at once.
   ''' The device is not read or written unless all of them pass.
   ''' </summary>
   Public Overrides Function PerformTest() As Integer
      Dim result As Integer = 1
      ' If a stored value lies outside 0 to 255, CByte throws here, before any of the range checks
      ' can report it.
      Dim tableEntry As Byte = CByte(Parameters.Item(0).Value)
      Dim subset As Byte = CByte(Parameters.Item(1).Value)
      Dim paAtten As Byte = CByte(Parameters.Item(2).Value)
      Dim mag As Byte = CByte(Parameters.Item(3).Value)
      Dim exp As Byte = CByte(Parameters.Item(4).Value)

      If tableEntry > mMaxPowerLevel Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Table entry must be <= {0}", mMaxPowerLevel))
         result = 0
      End If

      If paAtten > MAX_PA_ATTEN Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Atten value must be <= 0x{0:X2}", MAX_PA_ATTEN))
         result = 0
      End If

      If mag > MAX_MAG Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Mag value must be <= 0x{0:X2}", MAX_MAG))
         result = 0
      End If

      If exp > MAX_EXP Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Exp value must be <= 0x{0:X2}", MAX_EXP))
         result = 0
      End If

      If result = 1 Then
         Dim readData(255) As Byte
         Dim readDataOctets As Byte = 240
         Dim readDataLen As Byte
         ' The whole table is read first, so the entries and subsets that are not edited go back
         ' to the device unchanged.
         result = ReadPowerTable(readDataOctets, readData, readDataLen)
         If result = 1 Then   'SUCCESS
            ' This count comes from the octets actually read. An index past the last entry read is
            ' refused, even when it passed the mMaxPowerLevel check.
            Dim activePowerLevels As Byte = CByte(readDataLen / POWER_TABLE_ENTRY_OCTETS)

            'Validate the table entry
            If tableEntry > (activePowerLevels - 1) Then
               mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Table entry must be <= {0}", activePowerLevels - 1))
               result = 0
            Else
               ' The offset is the entry index times the entry size, plus the subset index times
               ' the subset size.
               Dim idx As Integer = CInt(POWER_TABLE_ENTRY_OCTETS * tableEntry) + CInt(subset * NUM_SUBSET_OCTETS)
               ' The first three octets match the attenuation, magnitude and exponent columns that
               ' the Get test prints; the fourth octet of the subset is cleared to 0.
               readData(idx) = paAtten
               readData(idx + 1) = mag
               readData(idx + 2) = exp
               readData(idx + 3) = 0

               'Write back only those power levels read back earlier
               result = WritePowerTable(readDataLen, readData)
            End If
         End If

         If result = 1 Then
            result = DisableTempComp()
         End If
      End If

      If result = 1 Then
         ' Any failed check, read, write or temperature-compensation step skips this call, and
         ' that failing code is what the method returns.
         result = ResetRestart()
      End If

      Return result
   End Function
End Class


'CDA-2 specific parameters
'======================
Public Class RadPowerTableGetTestCda2
   Inherits QHciRadioBtPowerTableTestCda2

   Public Sub New()
      MyBase.New("POWER TABLE GET")
   End Sub

   Public Overrides Function PerformTest() As Integer
      PrintNumActivePowerLevels()

      ' An upper bound of UInt16.MaxValue gives 65536 bytes, enough for any length the UInt16
      ' out-parameter can report.
      Dim readData(UInt16.MaxValue) As Byte
      Dim readDataOctets As UInt16 = 480
      Dim readDataLen As UInt16
      Dim result As Integer = ReadPowerTable(readDataOctets, readData, readDataLen)
      If result = 1 Then   'SUCCESS
         mReporter.Report(IReporter.ReportWindows.All, "Adjustable power settings:")
         mReporter.Report(IReporter.ReportWindows.All, "      Mag     Exp     LutIdx  AmCal   PaSeg   DutyN   DutyP   FinePwr")
         mReporter.Report(IReporter.ReportWindows.All, "----------------------------------------------------------------------")
         ' ReadPowerTable turns a zero length or one that is not a multiple of the entry size into
         ' failure, so here the count is at least 1. For example, 480 / 40 gives 12 entries, and
         ' the loop runs over entries 0 to 11.
         For tableEntry As Byte = 0 To CByte(CByte(readDataLen / POWER_TABLE_ENTRY_OCTETS) - 1)
            Dim tableEntryOffset As Integer = POWER_TABLE_ENTRY_OCTETS * tableEntry

            For subset As Integer = 0 To NUM_SUBSETS - 1
               Dim powerTableEntrySubsetOffset As Integer = tableEntryOffset + (subset * NUM_SUBSET_OCTETS)
               ' Field offsets within a subset are: 0 Mag, 1 Exp, 3 holding LutIdx in bits 2-4 and
               ' AmCal in bit 5, 5 PaSeg, 6 DutyN, 7 DutyP, 8 FinePwr. For octet 3 = &H2C, LutIdx
               ' is (&H2C And &H1C) >> 2 = 3 and AmCal is (&H2C And &H20) >> 5 = 1.
               Dim powerEntryStr As String = String.Format("{0,4}: 0x{1:X2}    0x{2:X2}    0x{3:X2}    0x{4:X2}    0x{5:X2}    0x{6:X2}    0x{7:X2}    0x{8:X2}", CType(subset, PowerTableEntrySubset), readData(powerTableEntrySubsetOffset), readData(powerTableEntrySubsetOffset + 1), (readData(powerTableEntrySubsetOffset + 3) And &H1C) >> 2, (readData(powerTableEntrySubsetOffset + 3) And &H20) >> 5, readData(powerTableEntrySubsetOffset + 5), readData(powerTableEntrySubsetOffset + 6), readData(powerTableEntrySubsetOffset + 7), readData(powerTableEntrySubsetOffset + 8))

               If subset = 0 Then
                  Dim suffixStr As String = ""
                  ' Entries beyond mMaxPowerLevel are still printed, but they are tagged, because
                  ' the stored table can hold more entries than there are active levels.
                  If tableEntry > mMaxPowerLevel Then
                     suffixStr = " (not active)"
                  End If
                  mReporter.Report(IReporter.ReportWindows.All, String.Format("Power table entry {0}{1}:", tableEntry, suffixStr))
               End If
               ' The subset string is 66 characters wide, more than 48, so no padding is added.
               ' Each line therefore starts with the 4-character subset name and ": ", which puts
               ' "0x" under the header's Mag column.
               mReporter.Report(IReporter.ReportWindows.All, String.Format("{0,48}", powerEntryStr))
            Next
            mReporter.Report(IReporter.ReportWindows.All, "----------------------------------------------------------------------")
         Next
      End If

      Return result
   End Function
End Class

''' <summary>
''' Set test for the second layout. PerformTest reads its ten parameters by position 0 to 9, in the
''' order the constructor adds them.
''' </summary>
Public Class RadPowerTableSetTestCda2
   Inherits QHciRadioBtPowerTableTestCda2

   Private Const MAX_MAG As Byte = &HFF
   Private Const DEFAULT_MAG As Byte = &HC5

   Private Const MAX_EXP As Byte = &H7
   Private Const DEFAULT_EXP As Byte = &H3

   Private Const MAX_LUT_INDEX As Byte = &H7
   Private Const DEFAULT_LUT_INDEX As Byte = &H3

   Private Const MAX_AM_CAL As Byte = &H1
   Private Const DEFAULT_AM_CAL As Byte = &H0

   ''' <summary>
   ''' PaSeg is the only field with a nonzero lower bound, and it is checked as the closed range
   ''' &amp;H05 to &amp;H5A.
   ''' </summary>
   Private Const MIN_PA_SEG As Byte = &H5
   Private Const MAX_PA_SEG As Byte = &H5A
   Private Const DEFAULT_PA_SEG As Byte = &H23

   Private Const MAX_DUTY_CYCLE As Byte = &H3F
   Private Const DEFAULT_DUTY_CYCLE As Byte = &H2E

   Private Const MAX_FINE_PWR As Byte = &H3F
   Private Const DEFAULT_FINE_PWR As Byte = &HA


   Public Sub New()
      MyBase.New("POWER TABLE SET")

      Dim tableEntryTp As New TestParameter(String.Format("Table entry (0-{0})", mMaxPowerLevel), mMaxPowerLevel, TestParameter.DataType.INDEX)
      Parameters.Add(tableEntryTp)

      Parameters.Add(New TestParameter("Subset", CLng(PowerTableEntrySubset.BR), TestParameter.DataType.INDEX, GetType(PowerTableEntrySubset)))

      Dim magTp As New TestParameter(String.Format("Mag. (hex, 0-{0:X})", MAX_MAG), DEFAULT_MAG, TestParameter.DataType.HEX)
      Parameters.Add(magTp)

      Dim expTp As New TestParameter(String.Format("Exp. (hex, 0-{0:X})", MAX_EXP), DEFAULT_EXP, TestParameter.DataType.HEX)
      Parameters.Add(expTp)

      Dim lutIndexTp As New TestParameter(String.Format("LutIdx. (hex, 0-{0:X})", MAX_LUT_INDEX), DEFAULT_LUT_INDEX, TestParameter.DataType.HEX)
      Parameters.Add(lutIndexTp)

      Dim amCalTp As New TestParameter(String.Format("AmCal. (hex, 0-{0:X})", MAX_AM_CAL), DEFAULT_AM_CAL, TestParameter.DataType.HEX)
      Parameters.Add(amCalTp)

      Dim paSegTp As New TestParameter(String.Format("PaSeg. (hex, {0:X}-{1:X})", MIN_PA_SEG, MAX_PA_SEG), DEFAULT_PA_SEG, TestParameter.DataType.HEX)
      Parameters.Add(paSegTp)

      Dim dutyNTp As New TestParameter(String.Format("DutyN. (hex, 0-{0:X})", MAX_DUTY_CYCLE), DEFAULT_DUTY_CYCLE, TestParameter.DataType.HEX)
      Parameters.Add(dutyNTp)

      Dim dutyPTp As New TestParameter(String.Format("DutyP. (hex, 0-{0:X})", MAX_DUTY_CYCLE), DEFAULT_DUTY_CYCLE, TestParameter.DataType.HEX)
      Parameters.Add(dutyPTp)

      Dim finePwrTp As New TestParameter(String.Format("FinePwr. (hex, 0-{0:X})", MAX_FINE_PWR), DEFAULT_FINE_PWR, TestParameter.DataType.HEX)
      Parameters.Add(finePwrTp)
   End Sub

   Public Overrides Function PerformTest() As Integer
      Dim result As Integer = 1
      Dim tableEntry As Byte = CByte(Parameters.Item(0).Value)
      Dim subset As Byte = CByte(Parameters.Item(1).Value)
      Dim mag As Byte = CByte(Parameters.Item(2).Value)
      Dim exp As Byte = CByte(Parameters.Item(3).Value)
      Dim lutIndex As Byte = CByte(Parameters.Item(4).Value)
      Dim amCal As Byte = CByte(Parameters.Item(5).Value)
      Dim paSeg As Byte = CByte(Parameters.Item(6).Value)
      Dim dutyN As Byte = CByte(Parameters.Item(7).Value)
      Dim dutyP As Byte = CByte(Parameters.Item(8).Value)
      Dim finePwr As Byte = CByte(Parameters.Item(9).Value)

      If tableEntry > mMaxPowerLevel Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Table entry must be <= {0}", mMaxPowerLevel))
         result = 0
      End If

      If mag > MAX_MAG Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Mag value must be <= 0x{0:X2}", MAX_MAG))
         result = 0
      End If

      If exp > MAX_EXP Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Exp value must be <= 0x{0:X2}", MAX_EXP))
         result = 0
      End If

      If lutIndex > MAX_LUT_INDEX Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: LutIdx value must be <= 0x{0:X2}", MAX_LUT_INDEX))
         result = 0
      End If

      If amCal > MAX_AM_CAL Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: AmCal value must be <= 0x{0:X2}", MAX_AM_CAL))
         result = 0
      End If

      If paSeg < MIN_PA_SEG OrElse paSeg > MAX_PA_SEG Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: PaSeg value must be between 0x{0:X2} and 0x{1:X2}", MIN_PA_SEG, MAX_PA_SEG))
         result = 0
      End If

      If dutyN > MAX_DUTY_CYCLE Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: DutyN value must be <= 0x{0:X2}", MAX_DUTY_CYCLE))
         result = 0
      End If

      If dutyP > MAX_DUTY_CYCLE Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: DutyP value must be <= 0x{0:X2}", MAX_DUTY_CYCLE))
         result = 0
      End If

      If finePwr > MAX_FINE_PWR Then
         mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: FinePwr value must be <= 0x{0:X2}", MAX_FINE_PWR))
         result = 0
      End If

      If result = 1 Then
         Dim readData(UInt16.MaxValue) As Byte
         Dim readDataOctets As UInt16 = 480
         Dim readDataLen As UInt16
         result = ReadPowerTable(readDataOctets, readData, readDataLen)
         If result = 1 Then   'SUCCESS
            ' ReadPowerTable has already ensured a whole, nonzero number of 40-octet entries, so
            ' this division is exact.
            Dim activePowerLevels As Byte = CByte(readDataLen / POWER_TABLE_ENTRY_OCTETS)

            'Validate the table entry
            If tableEntry > (activePowerLevels - 1) Then
               mReporter.Report(IReporter.ReportWindows.Results, String.Format("ERROR: Table entry must be <= {0}", activePowerLevels - 1))
               result = 0
            Else
               ' For example, entry 2, subset 1 gives 40 * 2 + 10 * 1 = 90. The fields are written
               ' at 90, 91, 93 and 95 to 98, while octets 92, 94 and 99 keep the values that were
               ' read.
               Dim idx As Integer = CInt(POWER_TABLE_ENTRY_OCTETS * tableEntry) + CInt(NUM_SUBSET_OCTETS * subset)
               readData(idx) = mag
               readData(idx + 1) = exp
               ' Masking with &HC3 keeps bits 0, 1, 6 and 7 and replaces bits 2-5 with LutIdx and
               ' AmCal. For example, &HFF with lutIndex 3 and amCal 0 becomes &HC3 Or &H0C = &HCF.
               readData(idx + 3) = CByte((readData(idx + 3) And &HC3) Or (lutIndex << 2) Or (amCal << 5))
               readData(idx + 5) = paSeg
               readData(idx + 6) = dutyN
               readData(idx + 7) = dutyP
               readData(idx + 8) = finePwr

               'Write back only those power levels read back earlier
               result = WritePowerTable(readDataLen, readData)
            End If
         End If

         If result = 1 Then
            result = DisableTempComp()
         End If
      End If

      If result = 1 Then
         result = ResetRestart()
      End If

      Return result
   End Function
End Class
