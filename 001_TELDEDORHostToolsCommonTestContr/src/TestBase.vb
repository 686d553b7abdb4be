' Defines an abstract test base whose device control and reporter are Shared fields, so assigning
' them once makes them visible to every test instance and subclass. Concrete tests must supply
' RunTest, PerformTest and PerformContinuousTest. The overridable hooks default to an empty
' description and report, a zero period and False validity. NamedValue pairs a display name with a
' Long. NoTest is a single shared placeholder whose run methods all throw NotImplementedException.
Imports TELDEDOR.HostTools.Common.Transport
Imports TELDEDOR.HostTools.Common.Util

Public MustInherit Class TestBase

  ' Results of RunTest and PerformContinuousTest.
  Public Const RESULT_SUCCESS As Integer = 1
  Public Const RESULT_FAILURE As Integer = 0

  ''' <summary>
  ''' Shared, so a value set through DeviceControl replaces it for all tests at once; protected so
  ''' subclasses can read it directly.
  ''' </summary>
  Protected Shared mDeviceControl As IDeviceControl
  Protected Shared mReporter As IReporter

  Public Shared Property DeviceControl() As IDeviceControl
    Get
      Return mDeviceControl
    End Get
    Set(value As IDeviceControl)
      mDeviceControl = value
    End Set
  End Property

  Public Shared Property Reporter() As IReporter
    Get
      Return mReporter
    End Get
    Set(value As IReporter)
      mReporter = value
    End Set
  End Property

  ''' <summary>
  ''' Per-instance flag that this class stores but never reads; it starts False.
  ''' </summary>
  Public Property ContinuousEnabled() As Boolean
    Get
      Return mContinuousEnabled
    End Get
    Set(value As Boolean)
      mContinuousEnabled = value
    End Set
  End Property : Private mContinuousEnabled As Boolean

  Public ReadOnly Property Name() As String
    Get
      Return mName
    End Get
  End Property : Private ReadOnly mName As String

  Public ReadOnly Property Parameters() As List(Of TestParameter)
    Get
      Return mParameters
    End Get
  End Property : Private ReadOnly mParameters As New List(Of TestParameter)

  ''' <summary>
  ''' Reads the live list, so items added through Parameters change this count at once.
  ''' </summary>
  Public ReadOnly Property NumParams() As Integer
    Get
      Return mParameters.Count
    End Get
  End Property

  ''' <summary>
  ''' Outside code can only read this; subclasses may clear the protected field, which starts True.
  ''' </summary>
  Public ReadOnly Property IsEnabled() As Boolean
    Get
      Return mIsEnabled
    End Get
  End Property : Protected mIsEnabled As Boolean = True

  Public Overridable Function DescribeCommand() As String
    Return String.Empty
  End Function

  ''' <summary>
  ''' A subclass that does not override this always reports False.
  ''' </summary>
  Public Overridable Function GetExecuteValidity() As Boolean
    Return False
  End Function

  Protected Overridable Function GetReport() As String
    Return String.Empty
  End Function

  ''' <summary>
  ''' Zero is the default for a test that supplies no period.
  ''' </summary>
  Public Overridable Function GetContinuousTestPeriod() As Integer
    Return 0
  End Function

  Public MustOverride Function RunTest(ByRef aReportString As String, Optional ByRef aErrorString As String = Nothing) As Integer

  Public MustOverride Function PerformContinuousTest() As Integer
  Public MustOverride Function PerformTest() As Integer

  Public Overridable Sub Reset()
  End Sub

  Public Sub New(aName As String)
    mName = aName
  End Sub
End Class

Public Class NamedValue
  Public ReadOnly Property Name() As String
    Get
      Return mName
    End Get
  End Property : Private ReadOnly mName As String

  Public ReadOnly Property Value() As Long
    Get
      Return mValue
    End Get
  End Property : Private ReadOnly mValue As Long

  ''' <summary>
  ''' Returns only the name, so anything that displays the object by its text shows the name and not
  ''' the Value.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return mName
  End Function

  Public Sub New(aName As String, aValue As Long)
    mName = aName
    mValue = aValue
  End Sub
End Class

Public Class NoTest
  Inherits TestBase

  ''' <summary>
  ''' Built once through the private constructor, so Instance is the only NoTest there can be.
  ''' </summary>
  Private Shared ReadOnly mInstance As New NoTest()

  Public Shared ReadOnly Property Instance() As NoTest
    Get
      Return mInstance
    End Get
  End Property

  Public Overrides Function RunTest(ByRef aReportString As String, Optional ByRef aErrorString As String = Nothing) As Integer
    Throw New NotImplementedException("NoTest can't be run")
  End Function

  Public Overrides Function PerformContinuousTest() As Integer
    Throw New NotImplementedException("NoTest can't be run")
  End Function

  Public Overrides Function PerformTest() As Integer
    Throw New NotImplementedException("NoTest can't be run")
  End Function

  Private Sub New()
    MyBase.New("------------")
  End Sub
End Class
