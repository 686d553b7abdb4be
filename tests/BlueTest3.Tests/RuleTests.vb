Imports TELDEDOR.HostTools.Common.TestControl
Imports Xunit

''' <summary>The rules the jobs rest on: parameter validation, the continuous loop's end.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Each parameter starts at 7, so every refused row expects 7 to remain. ui accepts a "0x"
    ''' prefix (0x10 gives 16) but refuses "-1" and "1.5". x4 refuses the five hex digits of 1FFFF,
    ''' and x8 takes FFFFFFFF as 4294967295.
    ''' </summary>
    <Theory>
    <InlineData(TestParameter.DataType.ub, "255", True, 255)>
    <InlineData(TestParameter.DataType.ub, "256", False, 7)>
    <InlineData(TestParameter.DataType.ui, "0x10", True, 16)>
    <InlineData(TestParameter.DataType.ui, "-1", False, 7)>
    <InlineData(TestParameter.DataType.ss, "-5", True, -5)>
    <InlineData(TestParameter.DataType.x4, "1FFFF", False, 7)>
    <InlineData(TestParameter.DataType.x8, "FFFFFFFF", True, 4294967295L)>
    <InlineData(TestParameter.DataType.ui, "1.5", False, 7)>
    Public Sub Validate_AcceptsOnlyTextOfItsType_AndKeepsTheOldValueOnError(type As TestParameter.DataType, text As String, valid As Boolean, value As Long)
        Dim p As New TestParameter("p", 7L, type)
        Assert.Equal(valid, p.Validate({text}))
        Assert.Equal(value, p.Value)
    End Sub

    ''' <summary>
    ''' The enum's values 16 and 32 become the entries of the second editor's drop-down.
    ''' </summary>
    Private Enum HexPick
        Sixteen = 16
        ThirtyTwo = 32
    End Enum

    <Fact>
    Public Sub Editor_AValuePickedFromTheDropDownIsStoredAsPicked_AlsoForAHexType()
        Using f As New Form, listEd As New TestParameterEditor, enumEd As New TestParameterEditor
            f.Controls.AddRange({listEd, enumEd})
            f.Show()
            Dim listP As New TestParameter("p", 16L, TestParameter.DataType.x2, New Long() {16, 32})
            Dim enumP As New TestParameter("e", 16L, TestParameter.DataType.x2, GetType(HexPick))
            listEd.TestParameter = listP
            enumEd.TestParameter = enumP
            listEd.Controls.OfType(Of ComboBox)().Single().SelectedIndex = 1
            enumEd.Controls.OfType(Of ComboBox)().Single().SelectedIndex = 1
            ' And rather than AndAlso is used so that both editors validate even if the first
            ' fails. Index 1 must store 32 in both, whether the entries come from a list or from
            ' the enum.
            Assert.True(listEd.Validate() And enumEd.Validate())
            Assert.Equal({32L, 32L}, {listP.Value, enumP.Value})
        End Using
    End Sub

    <Fact>
    Public Sub InvalidEntry_IsReportedAndTheTestDoesNotRun()
        Using b As New Bench("bc7")
            ' "abc" goes into the first BIT ERR1 editor. The test name never appearing in the
            ' report shows the test was not executed.
            Dim r = b.Run("BIT ERR1", "abc")
            Assert.Contains("Validation failed for highlighted parameter", r)
            Assert.DoesNotContain("BIT ERR1", r)
        End Using
    End Sub

    <Fact>
    Public Sub WifiTx_APowerAboveTheMaximumIsRefused_AlsoWhenMaxPacketsIsIgnored()
        Using b As New Bench("cda2")
            ' Values are given at positions 4, 6 and 7; the others keep their defaults. A power of
            ' 40 must be refused before anything runs.
            Dim r = b.Run("WIFI TX", Nothing, Nothing, Nothing, Nothing, "10", Nothing, "Specified", "40")
            Assert.Contains("ERROR: Power value must be less than 35.", r)
            Assert.DoesNotContain("successful", r)
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousTest_EndsAtItsPacketLimit()
        Using b As New Bench("cda2")
            Dim editors = b.Pick("ENHANCED RX")
            ' The twelfth input box of ENHANCED RX is set to 500. Once the stopped message
            ' appears, 1.5 s with no new output shows the polling has ended.
            editors(11).Text = "500"
            b.Find(Of Button)("ButtonExecute").PerformClick()
            Assert.True(Bench.WaitFor(Function() b.Output.Contains("ENHANCED RX stopped"), 4000))
            Dim length = b.Output.Length
            Bench.WaitFor(Function() False, 1500)
            Assert.Equal(length, b.Output.Length)
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousTest_EndsWhenAPollFails()
        Using b As New Bench("cda2")
            b.Run("CONTINUOUS RX")
            Assert.True(Bench.WaitFor(Function() b.Output.Contains("RSSI (dBm): "), 2500))
            ' Stopping the radio straight through the engine makes the next poll fail. The first
            ' 1.5 s wait lets that failure be reported, and the second proves nothing more is
            ' added.
            Global.TestEngine.teRadStop(CType(TestBase.DeviceControl, TELDEDOR.HostTools.BlueTest3.Device).TestEngineHandle)
            Bench.WaitFor(Function() False, 1500)
            Dim length = b.Output.Length
            Bench.WaitFor(Function() False, 1500)
            Assert.Equal(length, b.Output.Length)
        End Using
    End Sub

End Class
