' Holds one named test setting with its display type and, optionally, a fixed list of name/value
' pairs or an enum type whose constants are the choices. A constructor fixes the name and type and
' seeds the value in the backing field that type uses: a Long for most types, a ULong for 48- and
' 64-bit hex, a Double for d, or a Long array for multiple longs. DisplayForm turns the stored
' value into strings for the editor. Validate parses edited strings back and stores them only when
' they parse for the type.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Used with TestParameterEditor.
''' Wraps the type / value / allowed values used to display and validate the GUI.
''' </summary>
Public Class TestParameter

    ''' <summary>
    ''' Each base member selects a display and parse rule. The aliases below repeat base values, so
    ''' a Select Case on Type treats INT_HEX exactly as x8 and BLUETOOTH_ADDRESS exactly as x12.
    ''' </summary>
    Public Enum DataType
        z 'Uninitialised
        b 'bool
        bin
        ub 'unsigned byte
        ui 'unsigned short
        us 'unsigned int 
        ss 'signed short
        d 'double
        ml 'Multiple longs.
        x    ' Variable to 64 bits, but only display the relevant digits from appropriate byte boundary.
        x2   ' Two 'x'
        x4   ' Four 'x'
        x8   ' 8  Hex digits
        x12  ' 12 Hex digits (48bit)
        x16  ' 16 Hex digits (64Bit)
        ' Names the test classes use for the same types.
        [Integer] = ui
        INT_DECIMAL = ui
        INT_HEX_DECIMAL = ui
        u32 = ui
        INDEX = ui
        LONG_Renamed = ui
        UINT = ui
        UNSIGNED_INTEGER_LIST_BOX = ui
        [ENUM] = ui
        RANGE = ui
        u8 = ub
        u16 = us
        UNSIGNED_SHORT_INTEGER = us
        s16 = ss
        NUMERIC = ss
        ValueSeparatedByCommas = ss
        Power = ml
        Hex = x
        Hex4 = x4
        INT_HEX = x8
        HEX_NUMBER = x8
        BLUETOOTH_ADDRESS = x12
    End Enum

    Private ReadOnly mName As String
    Public ReadOnly Property Name() As String
        Get
            Return Me.mName
        End Get
    End Property

    ''' <summary>
    ''' When set, the editor shows a drop-down of these pairs instead of a text box; only the
    ''' Boolean constructor and the constructor taking a Long array of choices fill it.
    ''' </summary>
    Private ReadOnly mAllowedValues As NamedValue()
    Public ReadOnly Property AllowedValues() As NamedValue()
        Get
            Return Me.mAllowedValues
        End Get
    End Property

    ''' <summary>
    ''' Only the enum constructor sets this, and that constructor never sets AllowedValues, so the
    ''' two sources of choices are exclusive.
    ''' </summary>
    Private ReadOnly mEnumType As System.Type
    Public ReadOnly Property EnumType() As System.Type
        Get
            Return mEnumType
        End Get
    End Property

    ''' <summary>
    ''' Backing value for x12 and x16 only; DisplayForm and Validate use it instead of Value for
    ''' those two types.
    ''' </summary>
    Public Property Value64() As ULong
        Get
            Return Me.mValue64
        End Get
        Set(ByVal aValue As ULong)
            Me.mValue64 = aValue
        End Set
    End Property

    ''' <summary>
    ''' Backing value for every single-value type except d, x12 and x16; booleans are held as 0 or
    ''' 1.
    ''' </summary>
    Public Property Value() As Long
        Get
            Return Me.mValue
        End Get
        Set(ByVal aValue As Long)
            Me.mValue = aValue
        End Set
    End Property

    Public ReadOnly Property ValueDouble() As Double
        Get
            Return Me.mValueDouble
        End Get
    End Property


    ''' <summary>
    ''' Returns the internal array itself, not a copy; it stays Nothing unless the type is ml.
    ''' </summary>
    Public ReadOnly Property ValueArray() As Long()
        Get
            Return Me.mValuesLong
        End Get
    End Property

    ''' <summary>
    ''' Defines the type of the variable which can be set.
    ''' </summary>
    Private ReadOnly mType As DataType
    Public ReadOnly Property Type() As DataType
        Get
            Return Me.mType
        End Get
    End Property

    ''' <summary>
    ''' Human-friendly representation of value for UI display
    ''' </summary>
    ''' <returns>One string per value; a single element except for multiple longs.</returns>
    Public Function DisplayForm() As String()
        ' Starts with one slot and only ml resizes it, so every other path returns one element,
        ' which stays Nothing when no allowed pair matches the value.
        Dim DisplayStrings(0) As String

        If mEnumType IsNot Nothing Then  'Display Description attribute if available, otherwise value name as text

            ' mValue must equal one of the enum's constants, because System.Enum.GetName returns
            ' Nothing otherwise and GetField then has no name to look up.
            Dim VALUE_NAME As String = System.Enum.GetName(mEnumType, Me.mValue)
            Dim Descriptions() As System.ComponentModel.DescriptionAttribute =
                CType(mEnumType.GetField(VALUE_NAME).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
            If Descriptions IsNot Nothing AndAlso Descriptions.Length > 0 AndAlso Not String.IsNullOrEmpty(Descriptions(0).Description) Then
                DisplayStrings(0) = Descriptions(0).Description
            Else
                DisplayStrings(0) = VALUE_NAME.ToString() 'Default to constant name
            End If

        ElseIf mAllowedValues IsNot Nothing Then
            'Easier display mechanism for simple text-name/value pairs, 
            For Each Pair As NamedValue In Me.mAllowedValues
                ' Compares with mValue only; the first pair with an equal value supplies the text.
                If Pair.Value = Me.mValue Then
                    DisplayStrings(0) = Pair.Name
                    Exit For
                End If
            Next
        Else
            Select Case Type
                Case DataType.z
                    DisplayStrings(0) = "Uninitialised"
                Case DataType.b
                    DisplayStrings(0) = (Me.mValue <> 0).ToString
                Case DataType.bin
                    ' A value of 5 shows as "101"; bits above 15 are not shown.
                    DisplayStrings(0) = FormatBits(CUInt(Me.mValue))
                Case DataType.x
                    ' x prints only the significant digits with no padding, so 255 shows as "FF".
                    DisplayStrings(0) = $"{Me.mValue:X}"
                Case DataType.x2
                    ' Masking keeps the low byte, so 0x1234 shows as "34"; x4 and x8 likewise keep
                    ' the low 16 and 32 bits and pad with zeros.
                    DisplayStrings(0) = $"{Me.mValue And &HFF:X2}"
                Case DataType.x4
                    DisplayStrings(0) = $"{(Me.mValue And &HFFFF):X4}"
                Case DataType.x8
                    DisplayStrings(0) = $"{(Me.mValue And &HFFFFFFFFL):X8}"
                Case DataType.x12
                    ' The 48- and 64-bit types read mValue64, not mValue, which matches where
                    ' Validate stores them.
                    DisplayStrings(0) = $"{Me.mValue64 And &HFFFFFFFFFFFFUL:X12}"
                Case DataType.x16
                    DisplayStrings(0) = $"{Me.mValue64 And &HFFFFFFFFFFFFFFFFUL:X16}"
                Case DataType.ub, DataType.ui, DataType.us, DataType.ss
                    DisplayStrings(0) = $"{Me.mValue}"
                Case DataType.d
                    ' Shows at least one and at most eight decimal places in the current culture:
                    ' 2 shows as "2.0" and 0.123456789 as "0.12345679".
                    DisplayStrings(0) = Format(Me.mValueDouble, "0.0#######")
                Case DataType.ml
                    ' One string per stored long, in order; the editor builds one text box per
                    ' string.
                    Array.Resize(DisplayStrings, Me.mValuesLong.Length)
                    For iLongVal = 0 To Me.mValuesLong.GetUpperBound(0)
                        DisplayStrings(iLongVal) = $"{Me.mValuesLong(iLongVal)}"
                    Next
                ' Every base member has a case above, so this is reached only for a numeric value
                ' outside the enum.
                Case Else
                    DisplayStrings(0) = "Bad Type"
            End Select
        End If

        Return DisplayStrings

    End Function

    ''' <summary>
    ''' Writes the low 16 bits into a 16-character string, most significant bit first, then cuts off
    ''' the leading zeros. LowestBit tracks the smallest string index that holds a 1, which is the
    ''' highest set bit. For 5, bits 0 and 2 set indexes 15 and 13, so the result is "101". For 0 no
    ''' index is set and the last character, "0", is returned.
    ''' </summary>
    Private Shared Function FormatBits(ByVal aValue As UInteger) As String
        Dim FormatVal As String = "0000000000000000"
        Dim LowestBit As Integer = 15
        For BitNum As Integer = 0 To 15
            Dim BitMask As UInteger = CUInt(1 << BitNum)
            If (aValue And BitMask) <> 0 Then
                Dim Index As Integer = 15 - BitNum
                FormatVal = $"{FormatVal.Substring(0, Index)}1{FormatVal.Substring(Index + 1)}"
                If Index < LowestBit Then
                    LowestBit = Index
                End If
            End If

        Next
        Return FormatVal.Substring(LowestBit)
    End Function

    ''' <summary>
    ''' Turns a C-style "0x1F" into "&amp;H1F", which the VB conversion functions in Validate read
    ''' as 31. Only a lowercase prefix at the very start triggers it, and Replace then swaps every
    ''' "0x" in the string.
    ''' </summary>
    Private Function ConvertHexPrefix(ByVal aValString As String) As String
        Dim rVal As String = aValString
        If aValString.StartsWith("0x") Then
            rVal = aValString.Replace("0x", "&H")
        End If
        Return rVal
    End Function


    ''' <summary>
    ''' Parse serialise the returned string (from GUI), validate it and
    ''' set it to the appropriate type.
    ''' </summary>
    ''' <param name="aText">aText() indexed string array, for multi-long, or a single for all other types</param>
    ''' <returns>True if passed validation.</returns>
    Public Function Validate(ByVal aText() As String) As Boolean
        ' The checks run in order, and each later stage runs only while IsValid is still True; the
        ' stored value changes only in the final parse.
        Dim IsValid As Boolean = True

        ' Negative input is refused before parsing except for ss, d and ml; the sign and the
        ' decimal separator come from the current culture.
        If Me.Type <> DataType.ss AndAlso Me.Type <> DataType.d AndAlso Me.Type <> DataType.ml Then
            For Each StrVal As String In aText
                If StrVal.Contains(NumberFormatInfo.CurrentInfo.NegativeSign) Then IsValid = False
            Next
        End If
        ' Only d may carry a fractional part.
        If IsValid AndAlso Me.Type <> DataType.d Then
            For Each StrVal As String In aText
                If StrVal.Contains(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) Then IsValid = False
            Next
        End If

        ' Allow "0x" for Hex input types, but convert it to something that VB can handle as it
        ' does not accept the C prefix.
        If IsValid AndAlso (Me.Type = DataType.ub OrElse Me.Type = DataType.ui OrElse Me.Type = DataType.us) Then
            ' The converted strings are written back into the caller's array, because an array is
            ' a reference type even when passed ByVal.
            For iText As Integer = 0 To aText.Length - 1
                aText(iText) = ConvertHexPrefix(aText(iText))
            Next
        End If

        If IsValid = True Then
            ' Any conversion failure, such as bad text or a number out of range for CByte, CInt,
            ' CUShort or CShort, lands in Catch and marks the input invalid. For single-value
            ' types the assignment happens only after the conversion succeeds, so the previous
            ' value is kept.
            Try
                Select Case Me.Type
                    Case DataType.b
                        ' Accepts only the Boolean names or "0"/"1", which is also what
                        ' DisplayForm and the editor's drop-down produce.
                        If aText(0) = Boolean.FalseString Or aText(0) = "0" Then
                            Me.mValue = 0
                        ElseIf aText(0) = Boolean.TrueString Or aText(0) = "1" Then
                            Me.mValue = 1
                        Else
                            IsValid = False
                        End If
                    Case DataType.bin
                        ' Takes up to 16 characters of 0s and 1s, with the rightmost character as
                        ' bit 0. For "101" the loop walks from index 2 down, adding 1 and then 4,
                        ' so Value becomes 5. An empty string passes and stores 0.
                        Dim Temp As Long = 0
                        If aText(0).Length > 16 Then
                            IsValid = False
                        Else
                            For iChar As Integer = aText(0).Length - 1 To 0 Step -1
                                If aText(0).Substring(iChar, 1) = "1" Then
                                    Temp += 1 << (aText(0).Length - 1 - iChar)
                                ElseIf aText(0).Substring(iChar, 1) <> "0" Then
                                    IsValid = False
                                End If
                            Next
                        End If
                        If IsValid Then Me.Value = Temp
                    Case DataType.x, DataType.x2, DataType.x4, DataType.x8, DataType.x12, DataType.x16
                        ' Common
                        Dim MaxChars As Integer
                        ' x and x8 both allow 8 digits. The limit counts every character, so for
                        ' x2 "FF" passes while "0FF" is refused.
                        If Me.Type = DataType.x2 Then
                            MaxChars = 2
                        ElseIf Me.Type = DataType.x4 Then
                            MaxChars = 4
                        ElseIf Me.Type = DataType.x12 Then
                            MaxChars = 12
                        ElseIf Me.Type = DataType.x16 Then
                            MaxChars = 16
                        Else
                            MaxChars = 8
                        End If

                        If aText(0).Length > MaxChars Then
                            IsValid = False
                            Exit Select
                        End If

                        ' x12 and x16 are parsed as unsigned into Value64, where DisplayForm reads
                        ' them; the narrower hex types go into Value.
                        If Me.Type = DataType.x12 OrElse Me.Type = DataType.x16 Then
                            ' Support 48/64 bits
                            Me.Value64 = ULong.Parse(aText(0), NumberStyles.HexNumber)
                        Else
                            Me.Value = Long.Parse(aText(0), NumberStyles.HexNumber)
                        End If
                    Case DataType.ub
                        ' ub accepts 0 to 255; a larger number throws and is reported as invalid.
                        Me.Value = CByte(aText(0))
                    Case DataType.ui
                        ' ui is parsed with CInt, so its range is that of a signed 32-bit integer;
                        ' a minus sign was already refused above.
                        Me.Value = CInt(aText(0))
                    Case DataType.us
                        Me.Value = CUShort(aText(0))
                    Case DataType.ss
                        Me.Value = CShort(aText(0))
                    Case DataType.d
                        ' CDbl reads the text with the current culture, which matches the
                        ' separator checks above.
                        Me.mValueDouble = CDbl(aText(0))
                    Case DataType.ml
                        ' The array takes the length of the input. If a later element fails to
                        ' convert, the new length and the earlier elements are already stored.
                        Array.Resize(Me.mValuesLong, aText.Length)
                        For iLongVal = 0 To Me.mValuesLong.GetUpperBound(0)
                            Me.mValuesLong(iLongVal) = CLng(aText(iLongVal))
                        Next
                    Case DataType.z
                        ' Do nothing
                End Select
            Catch
                IsValid = False
            End Try
        End If

        Return IsValid

    End Function

    ''' <summary>
    ''' Boolean parameters get False/True pairs so the editor shows a drop-down; picking one sends
    ''' "0" or "1" back into Validate.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aDefaultValue As Boolean)
        MyBase.New()
        Me.mName = aName
        Me.mValue = Convert.ToInt32(aDefaultValue)
        Me.mType = DataType.b
        Dim AllowedVals As New List(Of NamedValue) From {
                New NamedValue(Boolean.FalseString, 0),
                New NamedValue(Boolean.TrueString, 1)
        }
        Me.mAllowedValues = AllowedVals.ToArray
    End Sub

    ''' <summary>
    ''' An integer default with no type becomes ui, shown and parsed in decimal.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aDefaultValue As Long)
        Me.New(aName, aDefaultValue, DataType.ui)
    End Sub

    Public Sub New(ByVal aName As String, ByVal aDefaultValue As Long, ByVal aType As DataType)
        MyBase.New()
        Me.mName = aName
        Me.mValue = aDefaultValue
        Me.mType = aType
    End Sub

    Public Sub New(ByVal aName As String, ByVal aDefaultValue As Long, ByVal aType As DataType, ByVal aEnumType As System.Type)
        MyBase.New()
        Me.mName = aName
        Me.mValue = aDefaultValue
        Me.mType = aType
        Me.mEnumType = aEnumType
    End Sub

    ''' <summary>
    ''' Each allowed number becomes a pair whose display name is its decimal text.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aDefaultValue As Long, ByVal aType As DataType, ByVal aAllowedValues() As Long)
        MyBase.New()
        Me.mName = aName
        Me.mValue = aDefaultValue
        Me.mType = aType
        Dim Values As New List(Of NamedValue)
        For Each AllowedValue As Long In aAllowedValues
            Values.Add(New NamedValue(AllowedValue.ToString, AllowedValue))
        Next
        Me.mAllowedValues = Values.ToArray
    End Sub

    Public Sub New(ByVal aName As String, ByVal aDefaultValue As Double, ByVal aType As DataType)
        MyBase.New()
        Me.mName = aName
        Me.mValueDouble = aDefaultValue
        Me.mType = aType
    End Sub

    ''' <summary>
    ''' Seeds Value64, the field that x12 and x16 use; DisplayForm ignores it for other types.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aDefaultValue As ULong, ByVal aType As DataType)
        MyBase.New()
        Me.mName = aName
        Me.mValue64 = aDefaultValue
        Me.mType = aType
    End Sub

    ''' <summary>
    ''' Copies the defaults, so later changes to the caller's array do not reach the parameter;
    ''' Array.Resize creates the array from Nothing first.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aDefaultValues() As Long)
        MyBase.New()
        Me.mName = aName
        Array.Resize(Me.mValuesLong, aDefaultValues.Length)
        Array.Copy(aDefaultValues, Me.mValuesLong, Me.mValuesLong.Length)
        Me.mType = DataType.ml
    End Sub

    Private mValue64 As ULong

    Private mValue As Long

    Private mValueDouble As Double

    Private mValuesLong() As Long = Nothing
End Class
