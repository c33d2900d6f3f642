' Builds a scrollable dialog of labeled input fields, checks them, and runs a save callback. The
' constructor lays out a heading, a scrolling body, a notice label and the action buttons. The
' Add* methods wrap each control and register it through AddField, which places it in the current
' section and records it in _fields. On Shown, every field's value is recorded, so closing can
' detect unsaved edits. SaveClicked runs each field validator, then ValidationChildren-style
' checks, then SaveAsyncAction or SaveAction, and closes with OK only when the callback finishes
' without throwing.
Imports System.Globalization
Imports RentalManager.App.UI
Imports RentalManager.Common
Imports RentalManager.Core.Licensing
Imports RentalManager.Core.Models

Namespace Forms
    Public Class EditFormBase
        Inherits Form

        ''' <summary>
        ''' Holds everything recorded for one registered input: the wrapping block, the hint and
        ''' error labels, the optional surface whose error look is toggled, the validator, and the
        ''' value captured when the form was shown.
        ''' </summary>
        Private NotInheritable Class FieldEntry
            Public Input As Control
            Public Block As TableLayoutPanel
            Public Hint As Label
            Public ErrorLabel As Label
            Public Surface As InputSurface
            Public Caption As String
            Public Validator As Func(Of String)
            ''' <summary>
            ''' Records the visibility the caller asked for. Block.Visible also reads False while a
            ''' parent section is collapsed, so focus and validation use this flag instead.
            ''' </summary>
            Public ExplicitVisible As Boolean = True
            ''' <summary>
            ''' Set in the Shown handler from FieldValue. ClosingEditor compares it with the current
            ''' value to decide whether to ask before discarding edits.
            ''' </summary>
            Public OriginalValue As String
        End Class

        Private ReadOnly _fields As New List(Of FieldEntry)
        Private ReadOnly _sectionHints As New List(Of Label)
        Private ReadOnly _outerLayout As TableLayoutPanel
        Private _welcome As WelcomePanel
        ''' <summary>
        ''' Maps each collapsible section's field table to its toggle button. Sections without a
        ''' toggle never appear here.
        ''' </summary>
        Private ReadOnly _sections As New Dictionary(Of TableLayoutPanel, Button)()
        Private ReadOnly _fieldTable As TableLayoutPanel
        ''' <summary>
        ''' The container that AddField appends to. It starts as _fieldTable and moves to each new
        ''' section's table in AddSection, so fields belong to the most recently added section.
        ''' </summary>
        Private _activeFields As TableLayoutPanel
        Private ReadOnly _body As Panel
        Private ReadOnly _errorLabel As Label
        Private ReadOnly _saveButton As Button
        Private ReadOnly _cancelButton As Button
        Private ReadOnly _reauthButton As Button
        Private ReadOnly _saveCaption As String
        Private _saving As Boolean
        Private _accepted As Boolean
        Private _hasShown As Boolean

        Public Property ConfirmDiscardChanges As Boolean = True
        Public Property SaveAction As Action
        Public Property SaveAsyncAction As Func(Of Task)

        ''' <summary>
        ''' Builds the fixed layout in four rows: heading, body filling the remaining height, notice
        ''' label, and buttons. The content sits in column 1 of a two-column outer table whose first
        ''' column stays zero width until a welcome panel is configured.
        ''' </summary>
        Public Sub New(ByVal title As String, ByVal description As String, Optional ByVal saveCaption As String = "저장")
            UiTheme.Apply(Me)
            ' Appends a fixed application suffix to every dialog title.
            Text = title & " · 통합 렌탈 관리 PRO"
            ClientSize = New Size(740, 760)
            MinimumSize = New Size(480, 420)
            MaximizeBox = False
            StartPosition = FormStartPosition.CenterParent
            _saveCaption = saveCaption

            Dim content As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(24)}
            content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            content.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            content.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            Dim heading As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0, 0, 0, 16)}
            heading.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            heading.Controls.Add(UiTheme.Label(title, 21, True))
            Dim descriptionLabel As Label = UiTheme.Label(description, 10)
            descriptionLabel.MaximumSize = New Size(620, 0)
            descriptionLabel.ForeColor = UiTheme.Muted
            heading.Controls.Add(descriptionLabel)
            content.Controls.Add(heading, 0, 0)

            _body = New SurfacePanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .SurfaceColor = Color.White, .Padding = New Padding(24, 20, 24, 20), .Margin = New Padding(0), .Shadow = False}
            Dim table As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .RowCount = 0, .Margin = New Padding(0), .BackColor = Color.White}
            _fieldTable = table
            _fieldTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _activeFields = _fieldTable
            _body.Controls.Add(_fieldTable)
            content.Controls.Add(_body, 0, 1)

            _errorLabel = UiTheme.Label("")
            _errorLabel.ForeColor = UiTheme.Danger
            _errorLabel.MaximumSize = New Size(610, 0)
            _errorLabel.Margin = New Padding(0, 8, 0, 4)
            content.Controls.Add(_errorLabel, 0, 2)

            Dim actions As FlowLayoutPanel = UiTheme.Actions()
            ' The buttons flow right to left, so the save button, added first, ends up rightmost.
            actions.FlowDirection = FlowDirection.RightToLeft
            _saveButton = UiTheme.Button(saveCaption, True)
            _saveButton.MinimumSize = New Size(132, 44)
            _cancelButton = UiTheme.Button("취소")
            ' Setting DialogResult here, together with CancelButton below, lets both Esc and the
            ' button close the dialog as Cancel. ClosingEditor can still veto the close.
            _cancelButton.DialogResult = DialogResult.Cancel
            _reauthButton = UiTheme.Button("서버 다시 로그인")
            _reauthButton.Visible = False
            actions.Controls.Add(_saveButton)
            actions.Controls.Add(_cancelButton)
            actions.Controls.Add(_reauthButton)
            content.Controls.Add(actions, 0, 3)

            _outerLayout = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)}
            _outerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
            _outerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _outerLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            _outerLayout.Controls.Add(content, 1, 0)
            Controls.Add(_outerLayout)

            ' Keeps the heading description and notice wrapping inside the content area. For
            ' example, a 692-pixel content width minus 48 of padding and an 8-pixel margin gives
            ' 636, never below 200.
            AddHandler content.SizeChanged,
                Sub(sender, e)
                    Dim width As Integer = Math.Max(200, content.ClientSize.Width - content.Padding.Horizontal - 8)
                    descriptionLabel.MaximumSize = New Size(width, 0)
                    _errorLabel.MaximumSize = New Size(width, 0)
                End Sub
            AddHandler _body.SizeChanged, Sub(sender, e) ResizeLabels()
            AcceptButton = _saveButton
            CancelButton = _cancelButton
            AddHandler _saveButton.Click, AddressOf SaveClicked
            AddHandler _reauthButton.Click, AddressOf RecoverAuthentication
            AddHandler FormClosing, AddressOf ClosingEditor
            ' Original values are captured here rather than in AddField, so changes made by a
            ' subclass after adding fields but before display do not count as edits. _hasShown
            ' also turns on error clearing on text change and the discard prompt.
            AddHandler Shown,
                Sub(sender, e)
                    For Each item In _fields
                        item.OriginalValue = FieldValue(item.Input)
                    Next
                    _hasShown = True
                    ' Focuses the first field that is visible by request, enabled, selectable and
                    ' not a read-only text box. If none qualifies, focus stays where WinForms puts
                    ' it.
                    Dim first As FieldEntry = _fields.FirstOrDefault(
                        Function(f) f.ExplicitVisible AndAlso f.Input.Enabled AndAlso f.Input.CanSelect AndAlso Not IsReadOnlyInput(f.Input))
                    If first IsNot Nothing Then first.Input.Focus()
                    ResizeLabels()
                End Sub
            AddHandler Resize,
                Sub(sender, e)
                    UpdateWelcomeLayout()
                    ResizeLabels()
                End Sub
        End Sub

        ''' <summary>
        ''' Replaces any existing welcome panel, disposing the old one, and docks the new one in the
        ''' outer table's first column.
        ''' </summary>
        Public Sub ConfigureWelcome(ByVal stepIndex As Integer, ByVal headline As String, ByVal description As String)
            If _welcome IsNot Nothing Then
                _outerLayout.Controls.Remove(_welcome)
                _welcome.Dispose()
            End If
            _welcome = New WelcomePanel(stepIndex, headline, description) With {.Margin = New Padding(16, 16, 0, 16)}
            _outerLayout.Controls.Add(_welcome, 0, 0)
            UpdateWelcomeLayout()
        End Sub

        ''' <summary>
        ''' Shows the welcome panel only when the client area is at least a scaled 880 pixels wide.
        ''' The column then gets a scaled 270 pixels; otherwise it gets 0. If Scale leaves 880
        ''' unchanged, the default 740-pixel width keeps the panel hidden. The column width is
        ''' written only when it differs, which avoids needless relayouts on every resize.
        ''' </summary>
        Private Sub UpdateWelcomeLayout()
            If _welcome Is Nothing Then Return
            Dim show As Boolean = ClientSize.Width >= UiTheme.Scale(Me, 880)
            Dim width As Integer = If(show, UiTheme.Scale(Me, 270), 0)
            _welcome.Visible = show
            If _outerLayout.ColumnStyles(0).Width <> width Then _outerLayout.ColumnStyles(0).Width = width
        End Sub

        ''' <summary>
        ''' Writes to the same label used for save errors. The next save attempt clears it.
        ''' </summary>
        Public Sub SetNotice(ByVal message As String)
            _errorLabel.Text = message
        End Sub

        Public Sub SetSaveEnabled(ByVal enabled As Boolean)
            _saveButton.Enabled = enabled
        End Sub

        ''' <summary>
        ''' Starts a new section and makes its field table the target of later AddField calls. A
        ''' collapsible section gets a button whose text shows a plus or minus glyph before the
        ''' caption. A collapsed section starts with its field table hidden, but its fields are
        ''' still registered and validated.
        ''' </summary>
        Public Sub AddSection(ByVal caption As String, Optional ByVal description As String = "", Optional ByVal collapsible As Boolean = False, Optional ByVal collapsed As Boolean = False)
            Dim section As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0, 8, 0, 10)}
            section.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            Dim toggle As Button = Nothing
            If collapsible Then
                toggle = UiTheme.Button((If(collapsed, "＋ ", "− ")) & caption, False)
                toggle.TextAlign = ContentAlignment.MiddleLeft
                toggle.Dock = DockStyle.Fill
                ' The button's Tag keeps the bare caption, so SetSectionExpanded can rebuild the
                ' text with the other glyph.
                toggle.Tag = caption
                toggle.Margin = New Padding(0, 0, 0, 8)
                section.Controls.Add(toggle)
            Else
                Dim label As Label = UiTheme.Label(caption, 12, True)
                label.ForeColor = UiTheme.Navy
                section.Controls.Add(label)
            End If

            Dim fields As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0), .Visible = Not collapsed}
            fields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            If description <> "" Then
                Dim info As Label = UiTheme.Label(description, 9.5F)
                info.ForeColor = UiTheme.Muted
                info.MaximumSize = New Size(580, 0)
                fields.Controls.Add(info)
                _sectionHints.Add(info)
            End If
            section.Controls.Add(fields)
            _fieldTable.Controls.Add(section)
            _activeFields = fields
            If toggle IsNot Nothing Then
                _sections.Add(fields, toggle)
                AddHandler toggle.Click, Sub(sender, e) SetSectionExpanded(fields, Not fields.Visible)
            End If
        End Sub

        ''' <summary>
        ''' Changes the section's visibility and, for sections with a toggle, updates the glyph to
        ''' match. Non-collapsible tables are only shown or hidden.
        ''' </summary>
        Private Sub SetSectionExpanded(ByVal fields As TableLayoutPanel, ByVal expanded As Boolean)
            fields.Visible = expanded
            If _sections.ContainsKey(fields) Then
                Dim toggle As Button = _sections(fields)
                toggle.Text = (If(expanded, "− ", "＋ ")) & CStr(toggle.Tag)
            End If
        End Sub

        ''' <summary>
        ''' Blocks any close while a save is in progress, except at system shutdown. After that, it
        ''' skips the discard prompt when the save was accepted, confirmation is turned off, the
        ''' form never appeared, or the system is shutting down.
        ''' </summary>
        Private Sub ClosingEditor(ByVal sender As Object, ByVal e As FormClosingEventArgs)
            If _saving AndAlso e.CloseReason <> CloseReason.WindowsShutDown Then
                e.Cancel = True
                Return
            End If
            If _accepted OrElse Not ConfirmDiscardChanges OrElse Not _hasShown OrElse e.CloseReason = CloseReason.WindowsShutDown Then Return
            ' A field counts as changed when its current FieldValue differs from the value
            ' captured on Shown. Read-only text boxes are ignored.
            Dim dirty As Boolean = _fields.Any(Function(f) Not IsReadOnlyInput(f.Input) AndAlso f.OriginalValue <> FieldValue(f.Input))
            If dirty AndAlso MessageBox.Show(Me,
                "아직 저장하지 않은 내용이 있습니다." & Environment.NewLine & "변경 내용을 버리고 닫을까요?",
                "저장하지 않은 변경 내용", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
                ' Clears the DialogResult set by the Cancel button, so a modal caller does not see
                ' Cancel while the dialog stays open.
                DialogResult = DialogResult.None
            End If
        End Sub

        ''' <summary>
        ''' Calls the shared reauthentication hook when one is set. The reauth button is hidden only
        ''' when the hook returns True; a thrown exception is shown in the notice label instead.
        ''' </summary>
        Private Sub RecoverAuthentication(ByVal sender As Object, ByVal e As EventArgs)
            If UiErrors.Reauthenticate Is Nothing Then Return
            Try
                If UiErrors.Reauthenticate.Invoke(Me) Then
                    _errorLabel.Text = "서버 연결을 확인했습니다. 입력 내용을 확인한 뒤 저장하세요."
                    _reauthButton.Visible = False
                End If
            Catch ex As Exception
                _errorLabel.Text = UiErrors.Message(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Expands every collapsible section that contains the field, scrolls its block into view
        ''' and focuses the input. Without the expand, focus would land on a hidden control.
        ''' </summary>
        Private Sub FocusInvalidField(ByVal field As FieldEntry)
            For Each section As TableLayoutPanel In _sections.Keys
                If section.Contains(field.Input) Then SetSectionExpanded(section, True)
            Next
            _body.ScrollControlIntoView(field.Block)
            field.Input.Focus()
        End Sub

        ''' <summary>
        ''' Sets the wrap width for section descriptions and for field hints and errors to the
        ''' body's inner width minus 30, with a minimum of 180. The null check covers calls made
        ''' before the body panel exists.
        ''' </summary>
        Private Sub ResizeLabels()
            If _body Is Nothing Then Return
            Dim width As Integer = Math.Max(180, _body.ClientSize.Width - _body.Padding.Horizontal - 30)
            For Each hint In _sectionHints
                hint.MaximumSize = New Size(width, 0)
            Next
            For Each item In _fields
                item.Hint.MaximumSize = New Size(width, 0)
                item.ErrorLabel.MaximumSize = New Size(width, 0)
            Next
        End Sub

        ''' <summary>
        ''' Registers an input. When displayControl is given, that wrapper is what gets placed in
        ''' the layout, while the input itself is tracked for values, focus and validation. A
        ''' caption containing an asterisk marks the field as required; on screen the asterisk
        ''' becomes a required marker, and it is removed from the accessible name.
        ''' </summary>
        Protected Sub AddField(ByVal caption As String, ByVal input As Control, Optional ByVal displayControl As Control = Nothing)
            Dim block As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .Margin = New Padding(0, 0, 0, 14)}
            block.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            Dim title As Label = UiTheme.Label(caption.Replace("*", "(필수)"), 9.5F, True)
            title.Margin = New Padding(0, 0, 0, 5)
            ' Check boxes carry their own caption text, so the separate title is hidden for them.
            title.Visible = Not TypeOf input Is CheckBox
            block.Controls.Add(title)
            Dim visual As Control = If(displayControl, input)
            visual.Dock = DockStyle.Fill
            visual.Margin = New Padding(0)
            block.Controls.Add(visual)
            Dim hint As Label = UiTheme.Label("", 9)
            hint.ForeColor = UiTheme.Muted
            hint.Visible = False
            hint.Margin = New Padding(0, 3, 0, 0)
            Dim warning As Label = UiTheme.Label("", 9)
            warning.ForeColor = UiTheme.Danger
            warning.Visible = False
            warning.Margin = New Padding(0, 3, 0, 0)
            block.Controls.Add(hint)
            block.Controls.Add(warning)
            input.AccessibleName = caption.Replace("*", "").Trim()
            ' Every input is first in its block's tab order, and blocks take their tab order from
            ' registration order.
            input.TabIndex = 0
            block.TabIndex = _fields.Count
            _activeFields.Controls.Add(block)
            ' Surface is Nothing when the visual control is not an InputSurface, for example a
            ' bare check box. In that case only the error label signals an error.
            Dim entry As New FieldEntry() With {.Input = input, .Block = block, .Hint = hint, .ErrorLabel = warning, .Surface = TryCast(visual, InputSurface), .Caption = input.AccessibleName}
            _fields.Add(entry)
            ' Required, editable fields get the default non-empty check. SetFieldValidation or
            ' SetValidationAction can replace it later, or add a check to an optional field.
            If caption.Contains("*") AndAlso Not IsReadOnlyInput(input) Then entry.Validator = Function() ValidationMessage(input, entry)
            ' Editing a field clears its error display once the form has been shown, so stale
            ' messages disappear as the user types.
            AddHandler input.TextChanged, Sub(sender, e)
                                              If _hasShown Then
                                                  entry.ErrorLabel.Text = ""
                                                  entry.ErrorLabel.Visible = False
                                                  If entry.Surface IsNot Nothing Then entry.Surface.HasError = False
                                              End If
                                          End Sub
        End Sub

        ''' <summary>
        ''' Like the other field setters, this expects an input already registered through AddField;
        ''' FindField uses First and throws for an unknown control.
        ''' </summary>
        Public Sub SetFieldVisible(ByVal input As Control, ByVal visible As Boolean)
            Dim entry As FieldEntry = FindField(input)
            entry.ExplicitVisible = visible
            entry.Block.Visible = visible
        End Sub

        Public Sub SetHint(ByVal input As Control, ByVal hint As String)
            Dim entry As FieldEntry = FindField(input)
            entry.Hint.Text = hint
            entry.Hint.Visible = Not String.IsNullOrEmpty(hint)
        End Sub

        Public Sub SetFieldValidation(ByVal input As Control, ByVal validator As Func(Of String))
            FindField(input).Validator = validator
        End Sub

        ''' <summary>
        ''' Turns a validator that throws into one that returns text: no exception gives an empty
        ''' string, meaning valid, and a UserFriendlyException gives its message. Any other
        ''' exception passes through to the caller of the validator.
        ''' </summary>
        Public Sub SetValidationAction(ByVal input As Control, ByVal validator As Action)
            SetFieldValidation(input, Function()
                                          Try
                                              validator()
                                              Return ""
                                          Catch ex As UserFriendlyException
                                              Return ex.Message
                                          End Try
                                      End Function)
        End Sub

        Private Function FindField(ByVal input As Control) As FieldEntry
            Return _fields.First(Function(f) ReferenceEquals(f.Input, input))
        End Function

        Private Shared Function IsReadOnlyInput(ByVal input As Control) As Boolean
            Dim textBox As TextBox = TryCast(input, TextBox)
            Return textBox IsNot Nothing AndAlso textBox.ReadOnly
        End Function

        ''' <summary>
        ''' Produces the value compared for change detection. Check boxes give True or False, combo
        ''' boxes their selected index, and date pickers the checked flag followed by the date in
        ''' yyyy-MM-dd. All other controls, including NumericUpDown, give their Text.
        ''' </summary>
        Private Shared Function FieldValue(ByVal input As Control) As String
            Dim checkBox As CheckBox = TryCast(input, CheckBox)
            If checkBox IsNot Nothing Then Return checkBox.Checked.ToString()
            Dim choice As ComboBox = TryCast(input, ComboBox)
            If choice IsNot Nothing Then Return choice.SelectedIndex.ToString()
            Dim picker As DateTimePicker = TryCast(input, DateTimePicker)
            If picker IsNot Nothing Then Return picker.Checked.ToString() & picker.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Return input.Text
        End Function

        ''' <summary>
        ''' Wraps a borderless text box in an InputSurface that is 122 pixels tall for multiline
        ''' fields and 46 otherwise. Read-only fields use the canvas colour and are removed from the
        ''' tab order. A null value becomes an empty string.
        ''' </summary>
        Public Function AddText(ByVal caption As String, ByVal value As String, Optional ByVal maximum As Integer = 200, Optional ByVal multiline As Boolean = False, Optional ByVal secret As Boolean = False, Optional ByVal readOnlyField As Boolean = False) As TextBox
            Dim box As New TextBox() With {.Text = If(value, ""), .MaxLength = maximum, .Multiline = multiline, .UseSystemPasswordChar = secret, .ReadOnly = readOnlyField, .BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill, .TabStop = Not readOnlyField}
            Dim surface As New InputSurface() With {.Height = If(multiline, 122, 46), .Padding = New Padding(12, 11, 12, 9), .SurfaceColor = If(readOnlyField, UiTheme.Canvas, Color.White)}
            box.BackColor = surface.SurfaceColor
            If multiline Then
                box.ScrollBars = ScrollBars.Vertical
                box.AcceptsReturn = True
            End If

            ' Secret fields get a toggle button inside the surface that switches the password
            ' mask. The button text shows the next action.
            If secret Then
                Dim show As Button = UiTheme.Button("표시")
                show.AutoSize = False
                show.MinimumSize = New Size(0, 0)
                show.Width = 58
                show.Dock = DockStyle.Right
                show.Margin = New Padding(0)
                show.Padding = New Padding(0)
                show.FlatAppearance.BorderSize = 0
                show.BackColor = surface.SurfaceColor
                DirectCast(show, SoftButton).ShowOutline = False
                show.TabIndex = 1
                show.AccessibleName = caption & " 표시 또는 숨기기"
                surface.SetContent(box, show)
                AddHandler show.Click, Sub(sender, e)
                                           ' The selection is saved before the mask is switched
                                           ' and restored after focusing the box, so the caret
                                           ' does not jump when the user toggles visibility.
                                           Dim selectionStart As Integer = box.SelectionStart
                                           Dim selectionLength As Integer = box.SelectionLength
                                           box.UseSystemPasswordChar = Not box.UseSystemPasswordChar
                                           show.Text = If(box.UseSystemPasswordChar, "표시", "숨김")
                                           box.Focus()
                                           box.Select(selectionStart, selectionLength)
                                       End Sub
            Else
                surface.SetContent(box, Nothing)
            End If

            AddField(caption, box, surface)
            Return box
        End Function

        ''' <summary>
        ''' Adds a drop-down list and selects the option whose key equals selectedKey; with
        ''' duplicate keys, the last match wins. If nothing matches, SelectedIndex stays -1, which
        ''' the required check reports and which makes ChoiceKey throw.
        ''' </summary>
        Public Function AddChoice(ByVal caption As String, ByVal choices As IEnumerable(Of OptionItem), ByVal selectedKey As String) As ComboBox
            Dim combo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .IntegralHeight = False, .MaxDropDownItems = 12, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White}
            For Each [option] In choices
                combo.Items.Add([option])
                If [option].Key = selectedKey Then combo.SelectedIndex = combo.Items.Count - 1
            Next

            Dim surface As New InputSurface()
            combo.Dock = DockStyle.Fill
            surface.SetContent(combo, Nothing)
            AddField(caption, combo, surface)
            Return combo
        End Function

        Public Function AddLookup(ByVal caption As String, ByVal choices As IEnumerable(Of LookupItem), ByVal selectedId As Long) As ComboBox
            ' Lookup ids become invariant-culture string keys, so LookupId can parse them back to
            ' Long.
            Dim options As List(Of OptionItem) = choices.Select(Function(item) New OptionItem(item.Id.ToString(CultureInfo.InvariantCulture), item.Name)).ToList()
            ' With no selection and exactly one option, that option is chosen automatically. For
            ' example, a single item with Id 7 turns a selectedId of 0 into 7.
            If selectedId = 0 AndAlso options.Count = 1 Then selectedId = Long.Parse(options(0).Key, CultureInfo.InvariantCulture)
            Return AddChoice(caption, options, selectedId.ToString(CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Whole-number spinner with thousands separators. The incoming value is clamped first,
        ''' because NumericUpDown.Value rejects values outside Minimum to Maximum; for example, 150
        ''' with limits 0 and 100 becomes 100.
        ''' </summary>
        Public Function AddNumber(ByVal caption As String, ByVal value As Decimal, ByVal minimum As Decimal, ByVal maximum As Decimal) As NumericUpDown
            Dim box As New NumericUpDown() With {.Minimum = minimum, .Maximum = maximum, .DecimalPlaces = 0, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right, .BorderStyle = BorderStyle.None, .BackColor = Color.White}
            box.Value = Math.Max(minimum, Math.Min(maximum, value))
            Dim surface As New InputSurface()
            box.Dock = DockStyle.Fill
            surface.SetContent(box, Nothing)
            AddField(caption, box, surface)
            Return box
        End Function

        Public Function AddMoney(ByVal caption As String, ByVal value As Long) As NumericUpDown
            ' Money is a whole number from 0 to one trillion. The Long value widens to Decimal for
            ' AddNumber.
            Return AddNumber(caption, value, 0, 1000000000000D)
        End Function

        Public Function AddCheck(ByVal caption As String, ByVal value As Boolean) As CheckBox
            Dim box As New CheckBox() With {.Text = caption, .Checked = value, .AutoSize = True}
            AddField(caption, box)
            Return box
        End Function

        ''' <summary>
        ''' The picker starts unchecked, meaning no date, and is checked only when value parses
        ''' exactly as yyyy-MM-dd. Null, empty or differently formatted text leaves it unchecked
        ''' with the picker's default date.
        ''' </summary>
        Public Function AddDate(ByVal caption As String, ByVal value As String) As DateTimePicker
            Dim picker As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy-MM-dd", .ShowCheckBox = True, .Checked = False}
            Dim parsed As Date
            If Date.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
                picker.Value = parsed
                picker.Checked = True
            End If
            Dim surface As New InputSurface() With {.Padding = New Padding(10, 9, 10, 8)}
            picker.Dock = DockStyle.Fill
            surface.SetContent(picker, Nothing)
            AddField(caption, picker, surface)
            ' The hint is set after AddField because SetHint looks the field up by its input.
            SetHint(picker, "날짜를 기록하지 않으려면 왼쪽 체크를 해제하세요.")
            Return picker
        End Function

        ''' <summary>
        ''' Throws a user-facing exception when no OptionItem is selected, so save callbacks can
        ''' call it without checking first.
        ''' </summary>
        Public Shared Function ChoiceKey(ByVal box As ComboBox) As String
            Dim item As OptionItem = TryCast(box.SelectedItem, OptionItem)
            If item Is Nothing Then Throw New UserFriendlyException("선택하지 않은 항목을 확인하세요.")
            Return item.Key
        End Function

        Public Shared Function LookupId(ByVal box As ComboBox) As Long
            ' Assumes a numeric key, as AddLookup produces. A non-numeric key from AddChoice makes
            ' Long.Parse throw.
            Return Long.Parse(ChoiceKey(box), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Ctrl+S triggers the save button when it is enabled, and the key is consumed even when it
        ''' is disabled.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
            If keyData = (Keys.Control Or Keys.S) Then
                If _saveButton.Enabled Then _saveButton.PerformClick()
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        ''' <summary>
        ''' The _saving guard drops repeated clicks while a save is awaiting. Every field's error
        ''' state is reset before validation, so only current problems show.
        ''' </summary>
        Private Async Sub SaveClicked(ByVal sender As Object, ByVal e As EventArgs)
            If _saving Then Return
            _errorLabel.Text = ""
            Dim firstInvalid As FieldEntry = Nothing
            For Each item In _fields
                item.ErrorLabel.Text = ""
                item.ErrorLabel.Visible = False
                If item.Surface IsNot Nothing Then item.Surface.HasError = False
                ' Only fields visible by request, enabled and with a validator are checked. Fields
                ' inside a collapsed section are still checked because ExplicitVisible ignores the
                ' parent's state. All fields are checked so every error shows at once, but focus
                ' goes to the first one.
                If item.ExplicitVisible AndAlso item.Input.Enabled AndAlso item.Validator IsNot Nothing Then
                    Dim message As String = item.Validator()
                    item.ErrorLabel.Text = message
                    item.ErrorLabel.Visible = message <> ""
                    If item.Surface IsNot Nothing Then item.Surface.HasError = message <> ""
                    If message <> "" AndAlso firstInvalid Is Nothing Then firstInvalid = item
                End If
            Next
            If firstInvalid IsNot Nothing Then
                _errorLabel.Text = "표시된 입력 항목을 확인하세요. 입력 내용은 그대로 유지됩니다."
                FocusInvalidField(firstInvalid)
                Return
            End If
            ' Standard Validating handlers on child controls run only after all field validators
            ' pass.
            If Not ValidateChildren() Then Return

            ' Disables the body and buttons for the duration of the save, so inputs cannot change
            ' and the dialog cannot be cancelled mid-save. ClosingEditor also refuses to close
            ' while _saving is set.
            _saving = True
            _saveButton.Enabled = False
            _cancelButton.Enabled = False
            _reauthButton.Enabled = False
            _body.Enabled = False
            _saveButton.Text = "처리 중…"
            UseWaitCursor = True
            Try
                ' The async callback takes priority when both are set. Having neither is reported
                ' like any other save failure.
                If SaveAsyncAction IsNot Nothing Then
                    Await SaveAsyncAction.Invoke()
                ElseIf SaveAction IsNot Nothing Then
                    SaveAction.Invoke()
                Else
                    Throw New InvalidOperationException("Save handler has not been configured.")
                End If
                ' _accepted and the cleared _saving must be set before Close. Otherwise
                ' ClosingEditor would cancel the close as an in-progress save, or ask about
                ' unsaved changes.
                _accepted = True
                _saving = False
                DialogResult = DialogResult.OK
                Close()
            Catch ex As Exception
                _errorLabel.Text = UiErrors.Message(ex)
                ' The reauth button appears only for a ServerAccessRequiredException when a
                ' reauthentication hook exists. Field values are kept, so the user can retry.
                _reauthButton.Visible = TypeOf ex Is ServerAccessRequiredException AndAlso UiErrors.Reauthenticate IsNot Nothing
            Finally
                _saving = False
                ' Close may already have disposed the form, so controls are restored only if it
                ' still exists.
                If Not IsDisposed Then
                    _saveButton.Text = _saveCaption
                    _saveButton.Enabled = True
                    _cancelButton.Enabled = True
                    _reauthButton.Enabled = True
                    _body.Enabled = True
                    UseWaitCursor = False
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The default check for required fields. A combo box fails when nothing is selected; any
        ''' other control fails when its Text is empty or whitespace. The message is built from the
        ''' field's caption without the asterisk.
        ''' </summary>
        Private Shared Function ValidationMessage(ByVal input As Control, ByVal field As FieldEntry) As String
            If TypeOf input Is ComboBox Then
                Return If(DirectCast(input, ComboBox).SelectedIndex < 0, field.Caption & "을(를) 선택하세요.", "")
            End If
            Return If(String.IsNullOrWhiteSpace(input.Text), field.Caption & "을(를) 입력하세요.", "")
        End Function
    End Class
End Namespace
