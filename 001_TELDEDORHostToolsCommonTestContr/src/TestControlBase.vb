' Hosts a set of device tests in a WinForms user control: it connects to a device on a timer, asks
' derived classes to configure the device and define tests, and lists the enabled tests for the
' user to pick, edit and run. It also acts as the shared reporter that tests write to, sending
' text to two message windows and optionally to a log file. Derived classes supply the device
' control, the transport and the overridable test hooks. A mutex and a stop flag coordinate
' one-off runs from the UI thread with continuous runs on a repeating one-shot timer. Helpers
' marshal UI updates onto the control's thread, because timer callbacks can arrive on other
' threads.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Timers

Imports TELDEDOR.HostTools.Common.Dialogs
Imports TELDEDOR.HostTools.Common.Transport
Imports TELDEDOR.HostTools.Common.Util

Partial Public Class TestControlBase
    Implements IReporter

#Region " Private Members "

    ''' <summary>
    ''' Test shown in the parameter panel and run by Execute; set to Nothing by AddTest so the next
    ''' list selection is treated as a new test.
    ''' </summary>
    Private mCurrentTest As TestBase
    ''' <summary>
    ''' Guards mStopTest and the Execute run. A Mutex belongs to the thread that acquired it and can
    ''' be re-acquired by that thread, so PerformTest may call StopCurrentTest while Execute still
    ''' holds it.
    ''' </summary>
    Private ReadOnly mTestMutex As New Threading.Mutex
    ''' <summary>
    ''' True means no continuous test should keep running; CreateTestTimer clears it and
    ''' StopCurrentTest or a failed run sets it again.
    ''' </summary>
    Private mStopTest As Boolean = True
    Private mActiveReportWindow As IReporter.ReportWindows = IReporter.ReportWindows.Standard
    Private mHelpFilePath As String
    Private mDeviceControl As IDeviceControl
    Private mTransport As ITransport

#End Region 'Private Members

#Region " Protected Members "

    ''' <summary>
    ''' Rebuilt from DefineTests after each successful connection; list box items map back to it by
    ''' name.
    ''' </summary>
    Protected ReadOnly mTests As New List(Of TestBase)

#End Region 'Protected Members

#Region "Reporter"

    ''' <summary>
    ''' Only Standard or Other is ever stored: Both is turned into Standard before it is saved, and
    ''' the chosen window is brought to the front.
    ''' </summary>
    Private Property ActiveReportWindow As IReporter.ReportWindows Implements IReporter.ActiveReportWindow
        Get
            Return mActiveReportWindow
        End Get
        Set(value As IReporter.ReportWindows)
            If (mActiveReportWindow <> value) Then
                If (value = IReporter.ReportWindows.Both) Then value = IReporter.ReportWindows.Standard
                mActiveReportWindow = value
                If (mActiveReportWindow = IReporter.ReportWindows.Other) Then
                    MessageWindowOther.BringToFront()
                Else
                    MessageWindowStandard.BringToFront()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears one or both message windows through the thread-safe helper, so it can be called from
    ''' timer threads.
    ''' </summary>
    Public Sub Clear(ByVal aReportWindow As IReporter.ReportWindows) Implements IReporter.Clear
        Select Case aReportWindow
            Case IReporter.ReportWindows.Standard
                ClearTextBox(MessageWindowStandard)
            Case IReporter.ReportWindows.Other
                ClearTextBox(MessageWindowOther)
            Case IReporter.ReportWindows.Both
                ClearTextBox(MessageWindowStandard)
                ClearTextBox(MessageWindowOther)
        End Select
    End Sub

    ''' <summary>
    ''' Only text sent to the Standard window (directly or through Both) goes to the log file; text
    ''' sent only to Other stays on screen.
    ''' </summary>
    Public Sub Report(ByVal aReportWindow As IReporter.ReportWindows, ByVal aReportText As String) Implements IReporter.Report
        Select Case aReportWindow
            Case IReporter.ReportWindows.Standard
                AddTextBoxText(MessageWindowStandard, aReportText)
                Me.LogMessage(aReportText)
            Case IReporter.ReportWindows.Other
                AddTextBoxText(MessageWindowOther, aReportText)
            Case IReporter.ReportWindows.Both
                AddTextBoxText(MessageWindowStandard, aReportText)
                AddTextBoxText(MessageWindowOther, aReportText)
                Me.LogMessage(aReportText)
        End Select
    End Sub

    ''' <summary>
    ''' The bit field is passed as argument {0} to String.Format, so the caller picks its layout,
    ''' for example "{0:X8}" turns 255 into 000000FF.
    ''' </summary>
    Public Sub ReportBits(ByVal aReportWindow As IReporter.ReportWindows, ByVal aFormatString As String, ByVal aBitField As System.UInt32) Implements IReporter.ReportBits
        Report(aReportWindow, String.Format(aFormatString, aBitField))
    End Sub

    ''' <summary>
    ''' 64-bit form of ReportBits; it formats the same way, so "{0:X16}" gives sixteen hex digits.
    ''' </summary>
    Public Sub ReportBits(ByVal aReportWindow As IReporter.ReportWindows, ByVal aFormatString As String, ByVal aBitField As System.UInt64) Implements IReporter.ReportBits
        Report(aReportWindow, String.Format(aFormatString, aBitField))
    End Sub

#End Region 'Reporter

#Region "Properties"
    <Category("Misc"),
    Description("Gets or sets the help file path.")> _
    Public Property HelpFilePath() As String
        Get
            Return mHelpFilePath
        End Get
        Set(ByVal Value As String)
            mHelpFilePath = Value
        End Set
    End Property
    <Category("Misc"),
    Description("Gets a value indicating whether the help file path is valid.")> _
    Public ReadOnly Property IsHelpFilePathValid() As Boolean
        Get
            ' File.Exists returns False for a null or empty path, so an unset help path disables
            ' Help instead of failing.
            Return File.Exists(mHelpFilePath)
        End Get
    End Property
    ''' <summary>
    ''' Hidden from the designer and not serialized; derived classes set it at run time.
    ''' </summary>
    <Browsable(False), _
    EditorBrowsable(EditorBrowsableState.Never), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Protected Overridable Property DeviceControl() As IDeviceControl
        Get
            Return mDeviceControl
        End Get
        Set(ByVal aValue As IDeviceControl)
            mDeviceControl = aValue
            If Not mDeviceControl Is Nothing Then
                ' The device control is also put into the shared TestBase property so every test
                ' uses the same device; assigning Nothing leaves the shared value unchanged.
                TestBase.DeviceControl() = mDeviceControl
            End If
        End Set
    End Property

    <Browsable(False), _
    EditorBrowsable(EditorBrowsableState.Never), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Protected Overridable Property Transport() As ITransport
        Get
            Return mTransport
        End Get
        Set(ByVal aValue As ITransport)
            ' Assigning a transport is what starts the connection cycle: the timer created here
            ' fires about one second later and tries to connect.
            mTransport = aValue
            If Not (mTransport Is Nothing) Then
                Me.CreateConnectionTimer()
            End If
        End Set
    End Property

#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Derived classes call this from DefineTests. Clearing mCurrentTest makes the next list
    ''' selection reload parameters even if the name matches the earlier test.
    ''' </summary>
    Protected Sub AddTest(ByVal aTheTest As TestBase)
        mTests.Add(aTheTest)
        mCurrentTest = Nothing
    End Sub

    Protected Sub ResetTests()
        ' Calls Reset on every registered test in list order.
        For Each lTest As TestBase In mTests
            lTest.Reset()
        Next
    End Sub

    ''' <summary>
    ''' Shared, so it cannot be overridden; the base version sets the error message and returns
    ''' False.
    ''' </summary>
    Public Shared Function IsDllValid(ByRef aErrorMessage As String) As Boolean
        aErrorMessage = "Must overload this method"
        Return False
    End Function

    ''' <summary>
    ''' Called from the connection timer once the device connects; returning False makes the control
    ''' close the device and leave the buttons disabled. The base version throws, so derived classes
    ''' must override it.
    ''' </summary>
    Protected Overridable Function ConfigureDevice() As Boolean
        Throw New NotImplementedException("Must implement methods")
    End Function

    ''' <summary>
    ''' Must fill mTests through AddTest. An exception thrown here is caught and shown by the
    ''' connection handler, which then lists whatever tests were added before it.
    ''' </summary>
    Protected Overridable Sub DefineTests()
        Throw New NotImplementedException("Must implement methods")
    End Sub

    ''' <summary>
    ''' Used while drawing the list: invalid tests are drawn in gray.
    ''' </summary>
    Protected Overridable Function IsTestValid(ByVal aTheTest As TestBase) As Boolean
        Throw New NotImplementedException("Must implement methods")
    End Function

    ''' <summary>
    ''' Its result decides whether Execute is enabled when a new test is picked while the device is
    ''' connected.
    ''' </summary>
    Protected Overridable Function ReportTestValidity(ByVal aTheTest As TestBase) As Boolean
        Throw New NotImplementedException("Must implement methods")
    End Function

    ''' <summary>
    ''' Runs on the UI thread while Execute holds mTestMutex.
    ''' </summary>
    Protected Overridable Sub PerformTest(ByVal aTheTest As TestBase)
        Throw New NotImplementedException("Must implement methods")
    End Sub

    ''' <summary>
    ''' Runs on a timer thread without the mutex held; returning False ends the continuous run.
    ''' </summary>
    Protected Overridable Function PerformContinuousTest(ByVal aTheTest As TestBase) As Boolean
        Throw New NotImplementedException("Must implement methods")
    End Function

#End Region 'Methods

#Region "Event Declarations"

    ''' <summary>
    ''' The user buttons do nothing in the base class; their clicks are forwarded through these
    ''' events.
    ''' </summary>
    Public Event ButtonCloseClick As EventHandler
    Public Event ButtonUser1Click As EventHandler
    Public Event ButtonUser2Click As EventHandler
    Public Event ConnectionAttempt As EventHandler
    Public Event ConnectionConnected As EventHandler
    Public Event ConnectionSuccess As EventHandler
    Public Event ConnectionFailed As EventHandler

#End Region 'Event Declarations


#Region "Event Triggers"
    ' Create Protected overridable OnEventName methods to fire the events if 
    ' the event contains any subscribers. 

    Protected Overridable Sub OnButtonCloseClick(ByVal e As EventArgs)
        ' RaiseEvent does nothing when there are no handlers, so no null check is needed.
        RaiseEvent ButtonCloseClick(Me, e)
    End Sub
    Protected Overridable Sub OnButtonUser1Click(ByVal e As EventArgs)
        RaiseEvent ButtonUser1Click(Me, e)
    End Sub
    Protected Overridable Sub OnButtonUser2Click(ByVal e As EventArgs)
        RaiseEvent ButtonUser2Click(Me, e)
    End Sub
    ''' <summary>
    ''' Raised before every connect attempt, including each one-second retry.
    ''' </summary>
    Protected Overridable Sub OnConnectionAttempt()
        RaiseEvent ConnectionAttempt(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Raises ConnectionConnected right after Connect succeeds, before the device is configured.
    ''' </summary>
    Protected Overridable Sub OnConnectionMade()
        RaiseEvent ConnectionConnected(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Raised only after configuration succeeded and the test list was rebuilt.
    ''' </summary>
    Protected Overridable Sub OnConnectionSuccess()
        RaiseEvent ConnectionSuccess(Me, New EventArgs)
    End Sub
    Protected Overridable Sub OnConnectionFailed()
        RaiseEvent ConnectionFailed(Me, New EventArgs)
    End Sub

#End Region 'Event Triggers


#Region "Form Event Handlers"

    ''' <summary>
    ''' F1 help shows the same file as the Help button, and does nothing if the file is missing.
    ''' </summary>
    Private Sub TestControlBase_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
        If IsHelpFilePathValid Then Help.ShowHelp(Me, mHelpFilePath)
    End Sub
    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonClose.Click
        Me.OnButtonCloseClick(e)
    End Sub
    Private Sub ButtonHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHelp.Click
        If Me.IsHelpFilePathValid Then Help.ShowHelp(Me, mHelpFilePath)
    End Sub

    ''' <summary>
    ''' Buttons are disabled and the wait cursor shown for the whole run. A running continuous test
    ''' is told to stop first, then every parameter editor is validated, and only then is the
    ''' command described and the test performed under the mutex.
    ''' </summary>
    Private Sub ButtonExecute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExecute.Click
        Dim lValid As Boolean
        Dim lMessage As String

        Me.EnableButtons(False)
        Cursor = Windows.Forms.Cursors.WaitCursor
        Me.StopCurrentTest()
        lValid = Me.ValidateTestArguments()
        If lValid Then
            ' Held across PerformTest; the continuous timer blocks on this mutex when it checks
            ' the stop flag, so it waits until this run has finished.
            mTestMutex.WaitOne()
            Try
                lMessage = mCurrentTest.DescribeCommand
                If Not String.IsNullOrEmpty(lMessage) Then Report(IReporter.ReportWindows.Standard, lMessage)
                PerformTest(mCurrentTest)
            Finally
                ' Released in Finally so an exception from the test cannot leave the mutex owned
                ' by the UI thread.
                mTestMutex.ReleaseMutex()
            End Try
        Else
            Report(IReporter.ReportWindows.Standard, _
                            "Validation failed for highlighted parameter (reverted to previous value).")
        End If

        Cursor = Windows.Forms.Cursors.Default
        Me.EnableButtons(True)
    End Sub
    Private Sub ButtonUser1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUser1.Click
        Me.OnButtonUser1Click(e)
    End Sub
    Private Sub ButtonUser2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUser2.Click
        Me.OnButtonUser2Click(e)
    End Sub

    ''' <summary>
    ''' If the log file cannot be opened, Checked is set back to False. That raises this handler
    ''' again, and StopLogging then does nothing because no writer was opened.
    ''' </summary>
    Private Sub SaveCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveCheckBox.CheckedChanged
        If SaveCheckBox.Checked Then
            SaveCheckBox.Checked = StartLogging()
        Else
            StopLogging()
        End If
    End Sub
    ''' <summary>
    ''' Logging is stopped before the dialog and restarted afterwards, so a newly chosen file takes
    ''' effect at once. Setting Checked to its current value raises no event, so StartLogging is
    ''' called directly.
    ''' </summary>
    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        If SaveCheckBox.Checked Then
            StopLogging()
        End If
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            mLogFileName = SaveFileDialog1.FileName
            ' The text box shows a shortened path that fits its width; the full path is kept in
            ' the tooltip and in Tag, which the Copy menu item uses.
            TextBoxFilename.Text = Utils.FitPathToControl(TextBoxFilename, mLogFileName)
            ToolTip1.SetToolTip(TextBoxFilename, mLogFileName)
            TextBoxFilename.Tag = mLogFileName
        End If
        If SaveCheckBox.Checked Then
            SaveCheckBox.Checked = StartLogging()
        End If
    End Sub

    Private Sub Option1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Option1.CheckedChanged
        Me.ActiveReportWindow = IReporter.ReportWindows.Standard
    End Sub
    Private Sub Option2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Option2.CheckedChanged
        Me.ActiveReportWindow = IReporter.ReportWindows.Other
    End Sub

    ''' <summary>
    ''' Reselecting the test already shown does nothing, so parameter edits the user made are not
    ''' lost.
    ''' </summary>
    Private Sub TestList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBoxTests.SelectedIndexChanged
        Dim lIndex As Integer

        If ListBoxTests.SelectedItem Is Nothing Then Return
        ' The list holds test names, so the selection is mapped back to mTests by a name search
        ' that ignores case.
        lIndex = TestIndexFromName(ListBoxTests.SelectedItem.ToString)
        If lIndex <> -1 Then
            If (mCurrentTest Is Nothing) OrElse lIndex <> TestIndexFromName(mCurrentTest.Name) Then
                ' New test selected
                mCurrentTest = mTests(lIndex)

                ' Allow execution unless domain is invalid
                If mDeviceControl.Connected Then
                    ' Execute is changed here only while the device is connected; otherwise it
                    ' keeps the state set by EnableButtons.
                    ButtonExecute.Enabled = Me.ReportTestValidity(mCurrentTest)
                End If

                ' Display the first parameters
                Me.SetTestParameters(mCurrentTest)
            End If
        End If
    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        ' Tag holds the full log path, which OnLoad and ButtonBrowse set together with the text
        ' box.
        Clipboard.SetText(TextBoxFilename.Tag.ToString)
    End Sub

    ''' <summary>
    ''' File.AppendText creates the file if needed and otherwise appends, so earlier sessions stay
    ''' in it. A header with the open time is written first. On failure a message box is shown and
    ''' False is returned, which turns the checkbox off.
    ''' </summary>
    Private Function StartLogging() As Boolean
        Dim lSuccess As Boolean = False
        Dim lStartTime As DateTime

        If Not (String.IsNullOrEmpty(mLogFileName)) Then
            lStartTime = DateTime.Now
            Try
                mLogWriter = File.AppendText(mLogFileName)
                lSuccess = (mLogWriter IsNot Nothing)
                LogMessage(String.Format("File Opened: {0}, {1}", lStartTime.ToLongDateString, lStartTime.ToLongTimeString))
            Catch lException As Exception
                MsgBox(String.Format("Could not open log file{0}{1}", Environment.NewLine, lException.Message), MsgBoxStyle.Information, "Log File Error")
            End Try
        End If
        Return lSuccess
    End Function
    ''' <summary>
    ''' Writes a blank line to separate sessions before closing the file. It runs under the same
    ''' lock as LogMessage so a report from a timer thread cannot write to a closed writer.
    ''' </summary>
    Private Sub StopLogging()
        SyncLock mLogLock
            If mLogWriter IsNot Nothing Then
                mLogWriter.WriteLine()
                mLogWriter.Close()
                mLogWriter = Nothing
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Report can be called from timer threads, so writes are locked; each line is flushed so the
    ''' file stays current even if the program ends unexpectedly.
    ''' </summary>
    Private Sub LogMessage(ByVal aText As String)
        SyncLock mLogLock
            If mLogWriter IsNot Nothing Then
                mLogWriter.WriteLine(aText)
                mLogWriter.Flush()
            End If
        End SyncLock
    End Sub
#End Region 'Form Event Handlers

#Region "Transport Handling"

    ''' <summary>
    ''' Its SynchronizingObject is the control, so Elapsed runs on the UI thread.
    ''' </summary>
    Private WithEvents mConnectionTimer As Timers.Timer
    ''' <summary>
    ''' Disconnects and restarts the one-shot timer, so the whole connect, configure and list cycle
    ''' runs again after the interval.
    ''' </summary>
    Protected Sub ReConnect()
        mDeviceControl.Disconnect()
        mConnectionTimer.Start()
    End Sub
    ''' <summary>
    ''' One-shot timer with a 1000 ms interval, started at once. Since AutoReset is False, each
    ''' retry comes from an explicit Start.
    ''' </summary>
    Protected Sub CreateConnectionTimer()
        mConnectionTimer = New Timers.Timer

        With mConnectionTimer
            .Interval = 1000
            .AutoReset = False
            .SynchronizingObject = Me
            .Enabled = True
        End With
    End Sub
    Protected Sub StartConnectionTimer()
        mConnectionTimer.Start()
    End Sub
    Protected Sub StopConnectionTimer()
        mConnectionTimer.Stop()
    End Sub
    ''' <summary>
    ''' Connect, configure, rebuild the test list and select the first test, then enable the
    ''' buttons. If Connect fails, the timer is restarted, so it retries every second until a
    ''' connection is made.
    ''' </summary>
    Private Sub ConnectionTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mConnectionTimer.Elapsed
        Dim lTestLast As TestBase
        Dim lIndex As Integer

        Me.OnConnectionAttempt()
        If mDeviceControl.Connect Then
            ' Connected
            Me.OnConnectionMade()
            Report(IReporter.ReportWindows.Standard, "Transport active.")
            If ConfigureDevice() Then
                ' test configuration succeed, Now to List Tests
                mTests.Clear()
                Try
                    Me.DefineTests()
                Catch lEx As Exception
                    ' The message box lets the user see the error, and the list is still built
                    ' from the tests added before the exception.
                    MsgBox(lEx.Message + vbNewLine + vbNewLine + lEx.StackTrace, MsgBoxStyle.Critical, "Exception thrown in test constructor")
                End Try
                ' List box updates go through the marshaling helpers, which work on this thread as
                ' well as on others.
                ClearListBox(ListBoxTests)
                ButtonExecute.Enabled = False

                ' populate the list box
                lTestLast = NoTest.Instance
                ' Adds only enabled tests, and skips a test that is the same object as the one
                ' added just before it. The NoTest sentinel makes sure the first enabled test is
                ' always added.
                For lIndex = 0 To mTests.Count - 1
                    If mTests(lIndex).IsEnabled AndAlso Not (Object.Equals(mTests(lIndex), lTestLast)) Then
                        AddListBoxText(ListBoxTests, mTests(lIndex).Name)
                        lTestLast = mTests(lIndex)
                    End If
                Next

                ' Selecting index 0 raises SelectedIndexChanged, which loads that test's
                ' parameters and sets Execute.
                If ListBoxTests.Items.Count > 0 Then SetListBoxSelectedIndex(ListBoxTests, 0)

                Me.OnConnectionSuccess()
                EnableButtons(True)

            Else
                ' If configuration fails, the device is closed and no retry is scheduled;
                ' ReConnect or a new transport starts the cycle again.
                mDeviceControl.Close()
                EnableButtons(False)
            End If
        Else
            Me.OnConnectionFailed()
            ' Retries follow below by restarting the one-shot timer, so this message repeats once
            ' for every failed second.
            Report(IReporter.ReportWindows.Standard, String.Format("Failed to open {0}.", mDeviceControl.Transport.Port))
            EnableButtons(False)
            mConnectionTimer.Start()
        End If
    End Sub

#End Region

#Region "Test Handling"

    ''' <summary>
    ''' Has no SynchronizingObject, so Elapsed runs on a thread-pool thread; PerformContinuousTest
    ''' must not touch controls directly.
    ''' </summary>
    Private WithEvents mTestTimer As Timers.Timer

    ''' <summary>
    ''' Setting a test stops any running one and schedules its first run after the period the test
    ''' reports; Nothing just stops the current one.
    ''' </summary>
    Protected WriteOnly Property ContinuousTest() As TestBase
        Set(ByVal aTest As TestBase)
            If Not (mContinuousTest Is Nothing) Then StopCurrentTest()
            mContinuousTest = aTest
            If Not (mContinuousTest Is Nothing) Then CreateTestTimer(mContinuousTest.GetContinuousTestPeriod)
        End Set
    End Property
    ''' <summary>
    ''' Clears the stop flag and makes a new one-shot timer. The next period is counted only after a
    ''' run ends, so runs never overlap, and the period is read again each time.
    ''' </summary>
    Private Sub CreateTestTimer(ByVal aPeriod As Integer)
        mStopTest = False
        mTestTimer = New Timers.Timer

        With mTestTimer
            .Interval = aPeriod
            .Enabled = True
            .AutoReset = False
        End With
    End Sub
    ''' <summary>
    ''' Reads the stop flag under the mutex, runs the test without holding it, and then, under the
    ''' mutex again, either schedules the next run or marks the test stopped. The second check
    ''' catches a StopCurrentTest made while the test was running.
    ''' </summary>
    Private Sub TestTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mTestTimer.Elapsed
        Dim lStop As Boolean
        Dim lOK As Boolean

        mTestMutex.WaitOne()
        lStop = mStopTest
        mTestMutex.ReleaseMutex()
        If Not lStop Then
            lOK = Me.PerformContinuousTest(mContinuousTest)
        Else
            lOK = False
        End If

        mTestMutex.WaitOne()
        ' All four conditions must hold to go on; if any fails, mStopTest is set, which also makes
        ' any later check stop.
        If lOK AndAlso Not mStopTest AndAlso mContinuousTest IsNot Nothing AndAlso mContinuousTest.ContinuousEnabled Then
            Me.CreateTestTimer(mContinuousTest.GetContinuousTestPeriod)
        Else
            ' Stop the test if it failed or because StopCurrentTest was called
            mStopTest = True
        End If
        mTestMutex.ReleaseMutex()
    End Sub
    Private mContinuousTest As TestBase

    ''' <summary>
    ''' Hook for derived classes to change or filter the parameters shown; the base returns the
    ''' test's own list.
    ''' </summary>
    Protected Overridable Function OnSetTestParameters(ByVal aTheTest As TestBase) _
                                As List(Of TestParameter)
        Return aTheTest.Parameters
    End Function

    ''' <summary>
    ''' Rebuilds the parameter panel: one 30-pixel row and one TestParameterEditor per parameter, in
    ''' list order. Layout is suspended during the rebuild so the panel is not redrawn row by row.
    ''' </summary>
    Private Sub SetTestParameters(ByVal aTheTest As TestBase)
        Dim lParams As List(Of TestParameter) = OnSetTestParameters(aTheTest)
        Dim lEditor As TestParameterEditor

        For Each lParam As TestParameter In lParams
        Next

        ' Remove all parameter controls and replace with controls holding the new parameters
        TableLayoutPanelParams.SuspendLayout()
        ' The scroll position is reset before the controls are removed so the new rows start at
        ' the top.
        TableLayoutPanelParams.VerticalScroll.Value = 0
        TableLayoutPanelParams.Controls.Clear()
        TableLayoutPanelParams.RowStyles.Clear()
        TableLayoutPanelParams.RowCount = 0

        For Each lParam As TestParameter In lParams
            TableLayoutPanelParams.RowCount += 1
            ' Define a row style
            TableLayoutPanelParams.RowStyles.Add(New RowStyle(Windows.Forms.SizeType.Absolute, 30.0!))

            lEditor = New TestParameterEditor()
            TableLayoutPanelParams.Controls.Add(lEditor)
            lEditor.TestParameter = lParam
        Next

        TableLayoutPanelParams.ResumeLayout()
        ' AutoScroll is turned off and back on after layout resumes, so the panel sets up its
        ' scrolling again for the new rows.
        TableLayoutPanelParams.AutoScroll = False
        TableLayoutPanelParams.AutoScroll = True
    End Sub

    ''' <summary>
    ''' Every control in the panel is cast to TestParameterEditor, which holds because
    ''' SetTestParameters adds only editors. It stops at the first editor that fails and returns
    ''' False; an empty panel passes.
    ''' </summary>
    Private Function ValidateTestArguments() As Boolean
        Dim lCon As Control

        For Each lCon In TableLayoutPanelParams.Controls
            If Not (CType(lCon, TestParameterEditor).Validate) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the index of the first test whose name matches ignoring case, for example "Reset"
    ''' finds "RESET". If none matches, an error goes to both windows and -1 is returned.
    ''' </summary>
    Protected Function TestIndexFromName(ByVal aName As String) As Integer
        Dim lIndex As Integer

        For lIndex = 0 To mTests.Count - 1
            If (String.Compare(aName, mTests(lIndex).Name, True) = 0) Then
                Return lIndex
            End If
        Next
        Report(IReporter.ReportWindows.Both, "Internal error - cound not find test")
        Return -1
    End Function

    ''' <summary>
    ''' Only sets the flag; a continuous test that is running finishes its current run, and the
    ''' timer handler then does not schedule another.
    ''' </summary>
    Protected Sub StopCurrentTest()
        mTestMutex.WaitOne()
        mStopTest = True
        mTestMutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Owner-drawn list: valid tests use the normal text color, invalid ones gray, and names not
    ''' found in mTests red. The index check guards the call made with index -1 when the list is
    ''' empty.
    ''' </summary>
    Private Sub TestList_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles ListBoxTests.DrawItem
        Dim lIndex As Integer
        Dim lTestIndex As Integer
        Dim lText As String
        Dim lBrush As Brush

        e.DrawBackground()
        lIndex = e.Index
        If (lIndex >= 0) AndAlso (lIndex < ListBoxTests.Items.Count) Then
            lText = ListBoxTests.Items(lIndex).ToString
            lTestIndex = TestIndexFromName(lText)
            If lTestIndex <> -1 Then
                If Me.IsTestValid(mTests(lTestIndex)) Then
                    lBrush = SystemBrushes.FromSystemColor(e.ForeColor)
                Else
                    lBrush = Brushes.Gray
                End If
            Else
                lBrush = Brushes.Red
            End If
            ' Keeps the row height the same as the font height.
            ListBoxTests.ItemHeight = e.Font.Height
            e.Graphics.DrawString(lText, e.Font, lBrush, New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))
        End If
        e.DrawFocusRectangle()
    End Sub

#End Region

#Region "Thread-Safe Updating"

    ''' <summary>
    ''' Each helper below calls itself through its delegate when it is used from a thread other than
    ''' the control's thread.
    ''' </summary>
    Private Delegate Sub AddListTextCallback(ByVal aListBox As ListBox, ByVal aText As String)
    Private Delegate Sub SetListBoxSelectedIndexCallback(ByVal aListBox As ListBox, ByVal aNewIndex As Integer)
    Private Delegate Sub ClearListBoxCallback(ByVal aListBox As ListBox)
    Private Delegate Sub AppendToTextBoxCallback(ByVal aTextBox As TextBox, ByVal aText As String)
    Private Delegate Sub ClearTextBoxCallback(ByVal aTextBox As TextBox)
    Private Delegate Sub ResetUICallback()

    Private Sub AddListBoxText(ByVal aListBox As ListBox, ByVal aText As String)
        If aListBox.InvokeRequired Then
            Dim lCallback As New AddListTextCallback(AddressOf AddListBoxText)
            ' Invoke waits until the UI thread has added the item, so list changes made from a
            ' timer thread happen in order before the caller goes on.
            Me.Invoke(lCallback, aListBox, aText)
        Else
            aListBox.Items.Add(aText)
        End If
    End Sub

    Private Sub SetListBoxSelectedIndex(ByVal aListBox As ListBox, ByVal aNewIndex As Integer)
        If aListBox.InvokeRequired Then
            Dim lCallback As New SetListBoxSelectedIndexCallback(AddressOf SetListBoxSelectedIndex)
            Me.Invoke(lCallback, aListBox, aNewIndex)
        Else
            aListBox.SelectedIndex = aNewIndex
        End If
    End Sub

    Private Sub ClearListBox(ByVal aListBox As ListBox)
        If aListBox.InvokeRequired Then
            Dim lCallback As New ClearListBoxCallback(AddressOf ClearListBox)
            Me.Invoke(lCallback, aListBox)
        Else
            aListBox.Items.Clear()
        End If
    End Sub

    Private Sub ClearTextBox(ByVal aTextBox As TextBox)
        If aTextBox.InvokeRequired Then
            Dim lCallback As New ClearTextBoxCallback(AddressOf ClearTextBox)
            Me.Invoke(lCallback, aTextBox)
        Else
            aTextBox.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Uses BeginInvoke, so a report from a background thread does not wait for the UI. Posted
    ''' calls are handled in the order they were sent, so messages keep their order.
    ''' </summary>
    Private Sub AddTextBoxText(ByVal aTextBox As TextBox, ByVal aText As String)
        Dim lSplitPosition As Integer
        Dim lMaxLength As Integer

        If aTextBox.InvokeRequired Then
            Dim lCallback As New AppendToTextBoxCallback(AddressOf AddTextBoxText)
            Me.BeginInvoke(lCallback, aTextBox, aText)
        Else
            ' First trim textbox content if maximum length will be exceeded
            lMaxLength = aTextBox.MaxLength
            ' Example: MaxLength 1000, 990 characters shown and 20 new ones plus a 2-character
            ' newline give 1012, which is over the limit. The search for a line break starts at
            ' 500; if one is found at 512, the first 512 characters are removed.
            If aTextBox.Text.Length + aText.Length + Environment.NewLine.Length > lMaxLength Then
                lSplitPosition = aTextBox.Text.IndexOf(Environment.NewLine, lMaxLength \ 2)
                If lSplitPosition = -1 Then
                    lSplitPosition = lMaxLength \ 2
                End If
                ' Text is cut just before the line break, so what remains starts with that break
                ' and the banner inserted next sits on its own line. Without a break the cut falls
                ' at half the limit, which can split a line.
                aTextBox.Text = aTextBox.Text.Remove(0, lSplitPosition)
                aTextBox.Text = aTextBox.Text.Insert(0, "*** Log truncated - limit reached ***")
            End If
            ' Append text
            aTextBox.AppendText(aText + Environment.NewLine)
        End If
    End Sub

    Private Delegate Sub EnableControlCallback(ByVal aControl As Control, ByVal aEnabled As Boolean)

    ''' <summary>
    ''' Uses BeginInvoke, so enabling controls from a timer thread does not block that thread.
    ''' </summary>
    Protected Sub EnableControl(ByVal aControl As Control, ByVal aEnabled As Boolean)
        If aControl.InvokeRequired Then
            Dim lCallback As New EnableControlCallback(AddressOf EnableControl)
            Me.BeginInvoke(lCallback, aControl, aEnabled)
        Else
            aControl.Enabled = aEnabled
        End If
    End Sub

#End Region

#Region "Setups"

    ''' <summary>
    ''' Close stays enabled in every state. Help needs an existing help file, and Execute follows
    ''' the current test's GetExecuteValidity when enabling; the user buttons follow the argument.
    ''' </summary>
    Protected Overridable Sub EnableButtons(ByVal aEnable As Boolean)
        EnableControl(ButtonClose, True)
        EnableControl(ButtonHelp, aEnable AndAlso IsHelpFilePathValid)

        If aEnable AndAlso (mCurrentTest IsNot Nothing) Then
            EnableControl(ButtonExecute, mCurrentTest.GetExecuteValidity)
        Else
            EnableControl(ButtonExecute, aEnable)
        End If
        EnableControl(ButtonUser1, aEnable)
        EnableControl(ButtonUser2, aEnable)
    End Sub

    ''' <summary>
    ''' Enables or disables Execute and the three test group boxes, with no test-specific check.
    ''' </summary>
    Protected Overridable Sub EnableTests(ByVal aEnable As Boolean)
        EnableControl(ButtonExecute, aEnable)
        EnableControl(GroupBoxTestCmds, aEnable)
        EnableControl(GroupBoxTestArgs, aEnable)
        EnableControl(GroupBoxTestResults, aEnable)
    End Sub

    ''' <summary>
    ''' The whole reset is posted back to the UI thread, because clearing the panel's controls has
    ''' no thread check of its own.
    ''' </summary>
    Protected Sub ResetUI()
        ' Make thread-safe
        If Me.InvokeRequired Then
            Dim d As New ResetUICallback(AddressOf ResetUI)
            Me.BeginInvoke(d)
        Else
            EnableButtons(False)
            ClearListBox(ListBoxTests)
            TableLayoutPanelParams.Controls.Clear()
        End If
    End Sub

#End Region 'Setups

#Region "Construction and destruction"
    Private mLogFileName As String
    Private mLogWriter As TextWriter
    Private ReadOnly mLogLock As New Object

    ''' <summary>
    ''' Sets this control as the shared reporter for all tests before anything can report, and
    ''' starts with the buttons disabled until a connection succeeds. It then sets up the default
    ''' log path.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim lBasePath As String

        TestBase.Reporter = Me
        EnableButtons(False)
        ActiveReportWindow = IReporter.ReportWindows.Standard

        If Not Me.DesignMode Then
            ClearTextBox(MessageWindowStandard)
            ClearTextBox(MessageWindowOther)
        End If

        ' ParentForm is used only at run time; this makes the Enter key press Execute.
        If LicenseManager.UsageMode = LicenseUsageMode.Runtime Then
            Me.ParentForm.AcceptButton = ButtonExecute
        End If

        ' The log folder is built from the local application data folder and the assembly's
        ' company and name. If it cannot be created, the user is told and startup goes on; opening
        ' the log later will fail and turn logging off.
        lBasePath = String.Format("{0}\{1}\{2}", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), AssemblyInfo.Company, AssemblyInfo.Name)
        If Not Directory.Exists(lBasePath) Then
            Try
                Directory.CreateDirectory(lBasePath)
            Catch lException As Exception
                MsgBox(String.Format("Could not create directory{0}{1}", Environment.NewLine, lException.Message), MsgBoxStyle.Information, "Log File Error")
            End Try
        End If

        mLogFileName = lBasePath + "\testapplog.txt"
        SaveFileDialog1.FileName = mLogFileName
        TextBoxFilename.Text = Utils.FitPathToControl(TextBoxFilename, mLogFileName)
        ToolTip1.SetToolTip(TextBoxFilename, mLogFileName)
        TextBoxFilename.ContextMenuStrip = ContextMenuStripTextBoxFilename
        TextBoxFilename.Tag = mLogFileName

        ' Ensure there is padding for the vscrollbar so that the entries do not sit on top of it
        TableLayoutPanelParams.Padding = New Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0)

        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Stops any continuous test, closes the device if it is connected, and closes the log file.
    ''' </summary>
    Public Overridable Sub Close()
        StopCurrentTest()
        If mDeviceControl IsNot Nothing AndAlso mDeviceControl.Connected Then
            mDeviceControl.Close()
        End If
        Me.StopLogging()
    End Sub

    ''' <summary>
    ''' Protected, so only derived classes can create the control; InitializeComponent builds the
    ''' designer controls that the handlers above use.
    ''' </summary>
    Protected Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

#End Region 'Construction and destruction

End Class 'TestControlBase
