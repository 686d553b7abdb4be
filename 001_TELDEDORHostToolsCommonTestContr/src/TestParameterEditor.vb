' A control that shows and edits one TestParameter: a label with its name, plus either a single
' text box, a row of generated text boxes for multi-long values, or a drop-down built from allowed
' pairs or enum constants. Setting the TestParameter property rebuilds the view from DisplayForm.
' Validate sends the edited text or selection back through TestParameter.Validate as strings,
' refreshes or restores the shown text, and focuses the offending control when the input is
' refused. At run time OnLoad assigns Nothing, which keeps every value control hidden until a
' parameter is set.
Imports System.Reflection

Public Class TestParameterEditor

    'Tuning
    Private Const DYN_CONTROL_SPACING As Integer = 1  'yap, very small number to allow a faint space between controls
    Private Const DYN_CONTROL_HEIGHT As Integer = 20

    Private Const DYN_CONTROLS_MAX As Integer = 3 'Max number of dynamic controls (handling multiple values)

    ''' <summary>
    ''' Index order matches the order of the strings from DisplayForm, and Validate sends them back
    ''' in the same order.
    ''' </summary>
    Private mDynTextBoxes As New List(Of TextBox) ' Support Multivalued (e.g. lists)

    Private mTestParameter As TestParameter

    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public WriteOnly Property TestParameter() As TestParameter
        Set(ByVal value As TestParameter)
            ' Each assignment rebuilds the view from scratch: every value control is hidden and
            ' the previous generated boxes are disposed before one of three layouts is chosen.
            ' Assigning Nothing leaves even the label hidden.
            Me.mTestParameter = value
            Me.LabelText.Hide()
            Me.TextBoxValue.Hide()
            Me.ComboBoxValue.Hide()

            For Each Element As Control In Me.mDynTextBoxes
                Me.Controls.Remove(Element)
                Element.Dispose()
            Next
            mDynTextBoxes.Clear()
            If Me.mTestParameter IsNot Nothing Then

                Me.LabelText.Text = Me.mTestParameter.Name
                Me.LabelText.Show()
                ' A plain text entry is used only when there is no fixed list of choices at all.
                If Me.mTestParameter.AllowedValues Is Nothing AndAlso mTestParameter.EnumType Is Nothing Then
                    Dim DisplayStrings() As String = Me.mTestParameter.DisplayForm()
                    Select Case mTestParameter.Type
                        Case TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.ml
                            ' Calculate the width of each new dynamic control, given number of existing multivalues
                            Dim NUMBER_OF_MULTI_VALUES As Integer = DisplayStrings.Length  'Just a re-write for readability
                            ' The span from the label's right edge to the template box's right
                            ' edge is shared among the values, with a 1-pixel gap between boxes,
                            ' and needs at least one value. For a span of 102 and four values,
                            ' (102 - 3) / 4 = 24.75, which rounds to 25.
                            Dim dynControWidth As Integer = CInt((Me.TextBoxValue.Right - Me.LabelText.Right - (1 * (NUMBER_OF_MULTI_VALUES - 1))) / NUMBER_OF_MULTI_VALUES)

                            'Now duplicate the label with multiple text boxes
                            Dim dynControlPosX As Integer = Me.LabelText.Right
                            For Each DisplayString As String In DisplayStrings
                                Dim oNewTextBox As TextBox = New TextBox
                                oNewTextBox.Text = DisplayString
                                oNewTextBox.Width = dynControWidth
                                oNewTextBox.Height = DYN_CONTROL_HEIGHT     'Must set the height before setting the screen location
                                oNewTextBox.Location = New Point(dynControlPosX, Me.TextBoxValue.Location.Y)
                                ' Rounding up can push the last box past the template's right
                                ' edge. In the example the boxes start at offsets 0, 26, 52 and
                                ' 78, so the last one would end at 103 and is trimmed to a width
                                ' of 24.
                                If oNewTextBox.Right > Me.TextBoxValue.Right Then oNewTextBox.Width -= (oNewTextBox.Right - Me.TextBoxValue.Right)
                                Me.mDynTextBoxes.Add(oNewTextBox)    'Can`t remove a name-less control, thus a collection is maintained for this reason
                                Me.Controls.Add(oNewTextBox)         'Making appear the dynamic control
                                oNewTextBox.Show()
                                dynControlPosX += (oNewTextBox.Width + DYN_CONTROL_SPACING) 'next textBox
                            Next
                        Case Else
                            ' Every non-ml type has exactly one display string.
                            Me.TextBoxValue.Text = DisplayStrings(0)
                            Me.TextBoxValue.Show()
                    End Select

                Else
                    Me.ComboBoxValue.Show()

                    ' Clearing first keeps items from a previous parameter out of the list.
                    Me.ComboBoxValue.Items.Clear()

                    If Me.mTestParameter.AllowedValues IsNot Nothing Then
                        ' The items here are the NamedValue objects themselves, which Validate
                        ' casts SelectedItem back to.
                        Me.ComboBoxValue.Items.AddRange(Me.mTestParameter.AllowedValues)
                        For Each Pair As NamedValue In Me.mTestParameter.AllowedValues
                            ' There is no Exit For, so when several pairs share the value the last
                            ' one stays selected. With no match nothing is selected, and Validate
                            ' refuses the entry until the user picks one.
                            If Pair.Value = Me.mTestParameter.Value Then
                                Me.ComboBoxValue.SelectedItem = Pair
                            End If
                        Next

                    Else
                        ' The public static fields of an enum type are its constants. The items
                        ' added here are plain strings, which is why Validate matches this path by
                        ' display text rather than by casting.
                        Dim fields() As FieldInfo = Me.mTestParameter.EnumType.GetFields(BindingFlags.Public Or BindingFlags.Static)
                        For Each fi As FieldInfo In fields
                            Dim descriptions() As System.ComponentModel.DescriptionAttribute = CType(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
                            Dim displayName As String
                            If descriptions IsNot Nothing AndAlso descriptions.Length > 0 AndAlso Not String.IsNullOrEmpty(descriptions(0).Description) Then

                                displayName = descriptions(0).Description

                            Else
                                displayName = fi.Name 'Default to constant name

                            End If

                            Me.ComboBoxValue.Items.Add(displayName)
                            ' GetRawConstantValue returns the constant in the enum's underlying
                            ' type; widening it to Long lets it be compared with Value.
                            If CLng(fi.GetRawConstantValue()) = Me.mTestParameter.Value Then
                                Me.ComboBoxValue.SelectedItem = displayName
                            End If
                        Next
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True when no parameter is set. Otherwise the answer comes from
    ''' TestParameter.Validate, and on refusal focus moves to the control that holds the bad input.
    ''' </summary>
    Public Function Validate() As Boolean
        Dim IsValid As Boolean = True

        If Me.mTestParameter Is Nothing Then Return IsValid ' Nothing to validate as nothing has been initialised ?
        If Me.mTestParameter.AllowedValues Is Nothing AndAlso (Me.mTestParameter.EnumType Is Nothing) Then

            Dim StrVals(0) As String

            Select Case Me.mTestParameter.Type
                Case TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.ml
                    ' Box order becomes array order, so the stored ValueArray gets one entry per
                    ' box.
                    Array.Resize(StrVals, Me.mDynTextBoxes.Count)
                    For iLongVal = 0 To Me.mDynTextBoxes.Count - 1
                        StrVals(iLongVal) = Me.mDynTextBoxes(iLongVal).Text
                    Next
                    IsValid = Me.mTestParameter.Validate(StrVals)
                    If IsValid = False Then
                        ' On failure each box is refilled from the stored values and focus goes to
                        ' the first box.
                        For iLongVal = 0 To Me.mDynTextBoxes.Count - 1
                            Me.mDynTextBoxes(iLongVal).Text = Me.mTestParameter.DisplayForm()(iLongVal)
                        Next
                        Me.mDynTextBoxes(0).Focus()
                    End If
                Case Else
                    StrVals(0) = Me.TextBoxValue.Text

                    'replace text with display form in case whatever the user typed passes validation
                    'since testParameter() stores input values in signed integers, for flexibility & efficiency
                    IsValid = Me.mTestParameter.Validate(StrVals)
                    ' This runs whether or not the input passed. Accepted input is shown
                    ' normalised: for a ui parameter a typed "0x1F" comes back as "31", and for x4
                    ' "ff" comes back as "00FF". Refused input is replaced by the value stored
                    ' before.
                    Me.TextBoxValue.Text = Me.mTestParameter.DisplayForm()(0)
                    If IsValid = False Then
                        Me.TextBoxValue.Focus()
                    End If

            End Select
        ElseIf Me.mTestParameter.AllowedValues IsNot Nothing Then
            ' A selection is required. The chosen pair's number goes back through
            ' TestParameter.Validate so it is parsed under the parameter's Type; a Boolean pair
            ' with value 1 arrives as "1".
            IsValid = Me.ComboBoxValue.SelectedIndex >= 0
            If IsValid Then
                Dim Pair As NamedValue = CType(Me.ComboBoxValue.SelectedItem, NamedValue)
                IsValid = Me.mTestParameter.Validate(New String() {Me.PickedText(Pair.Value)})
            End If
            If IsValid = False Then
                Me.ComboBoxValue.Focus()
            End If

        Else
            IsValid = Me.ComboBoxValue.SelectedIndex >= 0
            If IsValid = True Then

                ' Starts False so that a selection matching no constant is refused; the first
                ' constant whose display name equals the selected text wins.
                IsValid = False
                Dim fields() As FieldInfo = Me.mTestParameter.EnumType.GetFields(BindingFlags.Public Or BindingFlags.Static)
                For Each fi As FieldInfo In fields
                    Dim descriptions() As System.ComponentModel.DescriptionAttribute = CType(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
                    Dim displayName As String
                    If descriptions IsNot Nothing AndAlso descriptions.Length > 0 AndAlso Not String.IsNullOrEmpty(descriptions(0).Description) Then

                        displayName = descriptions(0).Description

                    Else
                        displayName = fi.Name 'Default to constant name

                    End If

                    If displayName = Me.ComboBoxValue.SelectedItem.ToString Then
                        IsValid = Me.mTestParameter.Validate(New String() {Me.PickedText(CLng(fi.GetRawConstantValue()))})
                        Exit For
                    End If

                Next

            End If
            If IsValid = False Then
                Me.ComboBoxValue.Focus()
            End If
        End If

        Return IsValid
    End Function

    ''' <summary>
    ''' A value picked from the drop-down as the text Validate parses for the parameter's Type: hex
    ''' digits for the x types, decimal for the others.
    ''' </summary>
    Private Function PickedText(ByVal aValue As Long) As String
        ' The x types are parsed as hexadecimal digits, so 255 must be sent as "FF"; every other
        ' type receives "255".
        Select Case Me.mTestParameter.Type
            Case TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.x, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.x2,
                 TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.x4, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.x8,
                 TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.x12, TELDEDOR.HostTools.Common.TestControl.TestParameter.DataType.x16
                Return aValue.ToString("X")
        End Select
        Return aValue.ToString()
    End Function

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The position handling of the ComboBox fails when
        ' set using the UI. Though the value is (correctly)
        ' serialised, it does not get shown when reloaded.
        '
        Me.ComboBoxValue.Top = 0
        If Me.DesignMode Then
            ' In the designer the label shows the control's own name as a placeholder.
            Me.LabelText.Text = Me.Name
        Else
            ' At run time, assigning Nothing hides the label and every value control until a real
            ' parameter is set.
            Me.TestParameter = Nothing
            Me.TextBoxValue.TextAlign = HorizontalAlignment.Left
        End If
        ' The base call raises Load, so Load handlers run after this reset, and a parameter they
        ' assign is not wiped out.
        MyBase.OnLoad(e)
    End Sub


End Class
