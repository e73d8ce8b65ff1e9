' A date field that shows a selected date on a card and lets the user change it by picking a day
' in a month calendar popup or by typing into separate day, month and year boxes. The masked
' single-box handlers act only when FocusMode is FocusableEditable. Each edit path inside the
' control ends in UpdateSelectedDate, which sets SelectedDate and pushes it to any binding. The
' property's change callback then clamps the value to MaxDate, rewrites the shown text and parts,
' and raises SelectedDateChanged. While the code writes text itself, the _isRefreshingText flag is
' set, so the text-change, commit and coercion handlers ignore those writes.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class DateCardPicker
	Inherits UserControl

	''' <summary>
	''' These defaults hold until a property is set. Only label text, selected date, max date, show
	''' label, focus mode and embedded have change callbacks that make this class react to a new
	''' value.
	''' </summary>
	Public Shared ReadOnly UseAlmanacThemeProperty As DependencyProperty = DependencyProperty.Register(NameOf(UseAlmanacTheme), GetType(Boolean), GetType(DateCardPicker), New PropertyMetadata(False))
	Public Shared ReadOnly LabelTextProperty As DependencyProperty = DependencyProperty.Register(NameOf(LabelText), GetType(String), GetType(DateCardPicker), New PropertyMetadata("Label", AddressOf OnLabelTextChanged))
	''' <summary>
	''' A Nothing value means no date is chosen, which RefreshSelectedDate shows as a placeholder
	''' text.
	''' </summary>
	Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register(NameOf(SelectedDate), GetType(Date?), GetType(DateCardPicker), New PropertyMetadata(Nothing, AddressOf OnSelectedDateChanged))
	''' <summary>
	''' MaxDate is the only bound the control knows; there is no lower limit. Its callback clamps
	''' the current selection and redraws the grid so later days appear disabled.
	''' </summary>
	Public Shared ReadOnly MaxDateProperty As DependencyProperty = DependencyProperty.Register(NameOf(MaxDate), GetType(Date?), GetType(DateCardPicker), New PropertyMetadata(Nothing, AddressOf OnDateBoundsChanged))
	Public Shared ReadOnly ShowLabelProperty As DependencyProperty = DependencyProperty.Register(NameOf(ShowLabel), GetType(Boolean), GetType(DateCardPicker), New PropertyMetadata(True, AddressOf OnShowLabelChanged))
	Public Shared ReadOnly ValueFontSizeProperty As DependencyProperty = DependencyProperty.Register(NameOf(ValueFontSize), GetType(Double), GetType(DateCardPicker), New PropertyMetadata(18.0))
	Public Shared ReadOnly FocusModeProperty As DependencyProperty = DependencyProperty.Register(NameOf(FocusMode), GetType(DateCardPickerFocusMode), GetType(DateCardPicker), New PropertyMetadata(DateCardPickerFocusMode.NonFocusable, AddressOf OnFocusModeChanged))
	Public Shared ReadOnly IsEmbeddedProperty As DependencyProperty = DependencyProperty.Register(NameOf(IsEmbedded), GetType(Boolean), GetType(DateCardPicker), New PropertyMetadata(False, AddressOf OnIsEmbeddedChanged))
	''' <summary>
	''' These three margin defaults equal the non-embedded values written by RefreshEmbeddedChrome,
	''' so the constructor's call leaves them unchanged unless IsEmbedded is already True.
	''' </summary>
	Public Shared ReadOnly ContentMarginProperty As DependencyProperty = DependencyProperty.Register(NameOf(ContentMargin), GetType(Thickness), GetType(DateCardPicker), New PropertyMetadata(New Thickness(1)))
	Public Shared ReadOnly ValueMarginProperty As DependencyProperty = DependencyProperty.Register(NameOf(ValueMargin), GetType(Thickness), GetType(DateCardPicker), New PropertyMetadata(New Thickness(18, 0, 4, 0)))
	Public Shared ReadOnly ValuePartsMarginProperty As DependencyProperty = DependencyProperty.Register(NameOf(ValuePartsMargin), GetType(Thickness), GetType(DateCardPicker), New PropertyMetadata(New Thickness(16, 0, 4, 0)))
	Public Shared ReadOnly SegmentMinWidthProperty As DependencyProperty = DependencyProperty.Register(NameOf(SegmentMinWidth), GetType(Double), GetType(DateCardPicker), New PropertyMetadata(0.0))
	Public Shared ReadOnly SegmentMaxWidthProperty As DependencyProperty = DependencyProperty.Register(NameOf(SegmentMaxWidth), GetType(Double), GetType(DateCardPicker), New PropertyMetadata(Double.PositiveInfinity))
	''' <summary>
	''' The picker has no time part, so only the value False is ever shown.
	''' </summary>
	Public Shared ReadOnly ShowTimeProperty As DependencyProperty = DependencyProperty.Register(NameOf(ShowTime), GetType(Boolean), GetType(DateCardPicker), New PropertyMetadata(False))

	''' <summary>
	''' SelectedDateChanged fires on every change of the property, including outside assignments and
	''' coercions. DateAccepted fires only after a calendar day or the Today button is picked, never
	''' after a typed commit.
	''' </summary>
	Public Event SelectedDateChanged As EventHandler
	Public Event DateAccepted As EventHandler
	''' <summary>
	''' Always the first day of the month the calendar grid shows. Navigation buttons move it by
	''' whole months, and opening the calendar or refreshing with a selected date resets it to that
	''' date's month.
	''' </summary>
	Private _displayedMonth As New Date(Date.Today.Year, Date.Today.Month, 1)
	''' <summary>
	''' Set while the control writes text or parts itself. TextChanged, both commit routines,
	''' coercion and part input check it so programmatic writes aren't taken as user edits.
	''' </summary>
	Private _isRefreshingText As Boolean
	''' <summary>
	''' The last text known to be acceptable. TextChanged restores it when an edit would produce an
	''' invalid partial date.
	''' </summary>
	Private _lastValidText As String = ""
	Private _maskedDigits As String = ""

	Public Property UseAlmanacTheme As Boolean
		Get
			Return CBool(GetValue(UseAlmanacThemeProperty))
		End Get
		Set(value As Boolean)
			SetValue(UseAlmanacThemeProperty, value)
		End Set
	End Property

	Public Property LabelText As String
		Get
			Return CStr(GetValue(LabelTextProperty))
		End Get
		Set(value As String)
			SetValue(LabelTextProperty, value)
		End Set
	End Property

	Public Property SelectedDate As Date?
		Get
			Return CType(GetValue(SelectedDateProperty), Date?)
		End Get
		Set(value As Date?)
			SetValue(SelectedDateProperty, value)
		End Set
	End Property

	''' <summary>
	''' SetCurrentValue changes the value without removing a binding or local value on the property.
	''' The explicit UpdateSource then pushes the new value to any bound source, and the
	''' null-conditional skips this when no binding exists.
	''' </summary>
	Private Sub UpdateSelectedDate(value As Date?)
		MyBase.SetCurrentValue(SelectedDateProperty, value)
		GetBindingExpression(SelectedDateProperty)?.UpdateSource()
	End Sub

	Public Property MaxDate As Date?
		Get
			Return CType(GetValue(MaxDateProperty), Date?)
		End Get
		Set(value As Date?)
			SetValue(MaxDateProperty, value)
		End Set
	End Property

	Public Property ShowLabel As Boolean
		Get
			Return CBool(GetValue(ShowLabelProperty))
		End Get
		Set(value As Boolean)
			SetValue(ShowLabelProperty, value)
		End Set
	End Property

	Public Property ValueFontSize As Double
		Get
			Return CDbl(GetValue(ValueFontSizeProperty))
		End Get
		Set(value As Double)
			SetValue(ValueFontSizeProperty, value)
		End Set
	End Property

	Public Property FocusMode As DateCardPickerFocusMode
		Get
			Return CType(GetValue(FocusModeProperty), DateCardPickerFocusMode)
		End Get
		Set(value As DateCardPickerFocusMode)
			SetValue(FocusModeProperty, value)
		End Set
	End Property

	Public Property IsEmbedded As Boolean
		Get
			Return CBool(GetValue(IsEmbeddedProperty))
		End Get
		Set(value As Boolean)
			SetValue(IsEmbeddedProperty, value)
		End Set
	End Property

	''' <summary>
	''' Width limits of the day, month and year boxes.
	''' </summary>
	Public Property SegmentMinWidth As Double
		Get
			Return CDbl(GetValue(SegmentMinWidthProperty))
		End Get
		Set(value As Double)
			SetValue(SegmentMinWidthProperty, value)
		End Set
	End Property

	Public Property SegmentMaxWidth As Double
		Get
			Return CDbl(GetValue(SegmentMaxWidthProperty))
		End Get
		Set(value As Double)
			SetValue(SegmentMaxWidthProperty, value)
		End Set
	End Property

	Public Property ShowTime As Boolean
		Get
			Return CBool(GetValue(ShowTimeProperty))
		End Get
		Set(value As Boolean)
			SetValue(ShowTimeProperty, value)
		End Set
	End Property

	''' <summary>
	''' GetValue returning Nothing gives a default Thickness, which is zero on every side.
	''' </summary>
	Public ReadOnly Property ContentMargin As Thickness
		Get
			Dim value As Object = GetValue(ContentMarginProperty)
			Return If(value Is Nothing, Nothing, CType(value, Thickness))
		End Get
	End Property

	Public ReadOnly Property ValueMargin As Thickness
		Get
			Dim value As Object = GetValue(ValueMarginProperty)
			Return If(value Is Nothing, Nothing, CType(value, Thickness))
		End Get
	End Property

	Public ReadOnly Property ValuePartsMargin As Thickness
		Get
			Dim value As Object = GetValue(ValuePartsMarginProperty)
			Return If(value Is Nothing, Nothing, CType(value, Thickness))
		End Get
	End Property

	''' <summary>
	''' Chrome margins are applied first, then label, focus mode and the date text and parts, and
	''' the grid is drawn last. This order lets RenderMonth use the _displayedMonth that
	''' RefreshSelectedDate set from the initial date.
	''' </summary>
	Public Sub New()
		InitializeComponent()
		RefreshEmbeddedChrome()
		RefreshLabel()
		RefreshFocusMode()
		RefreshSelectedDate()
		RenderMonth()
	End Sub

	''' <summary>
	''' In read-only mode only the card border takes focus. In editable mode the parts are first
	''' reloaded from SelectedDate, so any half-typed text is discarded, and then the day box is
	''' focused with its text selected. For NonFocusable the method does nothing.
	''' </summary>
	Public Sub FocusContent()
		Select Case FocusMode
			Case DateCardPickerFocusMode.FocusableReadOnly
				CardBorder.Focus()
			Case DateCardPickerFocusMode.FocusableEditable
				SyncDateParts()
				DayTextBox.Focus()
				DayTextBox.SelectAll()
		End Select
	End Sub

	''' <summary>
	''' Reports whether focus is inside the year box, the last of the three parts. Callers can use
	''' it to tell whether the next Tab leaves the date.
	''' </summary>
	Public Function IsFinalDatePartFocused() As Boolean
		Return YearTextBox IsNot Nothing AndAlso YearTextBox.IsKeyboardFocusWithin
	End Function

	Private Shared Sub OnLabelTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim card As DateCardPicker = TryCast(d, DateCardPicker)
		card?.RefreshLabel()
	End Sub

	''' <summary>
	''' Coercion runs before the refresh. If the value is past MaxDate, UpdateSelectedDate re-enters
	''' this callback with the clamped date, which refreshes and raises the event itself. The outer
	''' call then refreshes again and raises a second SelectedDateChanged. The nested call stops
	''' because the clamped date already equals its own date part.
	''' </summary>
	Private Shared Sub OnSelectedDateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim card As DateCardPicker = TryCast(d, DateCardPicker)
		card?.CoerceSelectedDateInsideBounds()
		card?.RefreshSelectedDate()
		card?.RaiseSelectedDateChanged()
	End Sub

	Private Sub RaiseSelectedDateChanged()
		RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Lowering MaxDate below the current selection clamps the selection. Redrawing updates which
	''' day buttons and the Today button are enabled.
	''' </summary>
	Private Shared Sub OnDateBoundsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim card As DateCardPicker = TryCast(d, DateCardPicker)
		card?.CoerceSelectedDateInsideBounds()
		card?.RenderMonth()
	End Sub

	Private Shared Sub OnShowLabelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim card As DateCardPicker = TryCast(d, DateCardPicker)
		card?.RefreshLabelVisibility()
	End Sub

	Private Shared Sub OnFocusModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim card As DateCardPicker = TryCast(d, DateCardPicker)
		card?.RefreshFocusMode()
	End Sub

	''' <summary>
	''' Label visibility is refreshed too, because the control height without a label depends on
	''' IsEmbedded.
	''' </summary>
	Private Shared Sub OnIsEmbeddedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim card As DateCardPicker = TryCast(d, DateCardPicker)
		card?.RefreshEmbeddedChrome()
		card?.RefreshLabelVisibility()
	End Sub

	Private Sub RefreshEmbeddedChrome()
		If IsEmbedded Then
			' Embedded mode drops the 1-pixel outer margin and pulls both value areas in from 18
			' and 16 pixels to 12 on the left.
			SetValue(ContentMarginProperty, New Thickness(0))
			SetValue(ValueMarginProperty, New Thickness(12, 0, 4, 0))
			SetValue(ValuePartsMarginProperty, New Thickness(12, 0, 4, 0))
		Else
			SetValue(ContentMarginProperty, New Thickness(1))
			SetValue(ValueMarginProperty, New Thickness(18, 0, 4, 0))
			SetValue(ValuePartsMarginProperty, New Thickness(16, 0, 4, 0))
		End If
	End Sub

	Private Sub RefreshLabel()
		If LabelTextBlock IsNot Nothing Then LabelTextBlock.Text = If(LabelText, "")
	End Sub

	Private Sub RefreshLabelVisibility()
		If LabelTextBlock Is Nothing OrElse LabelRow Is Nothing OrElse LabelSpacerRow Is Nothing Then Return
		If ShowLabel Then
			LabelTextBlock.Visibility = Visibility.Visible
			LabelRow.Height = GridLength.Auto
			LabelSpacerRow.Height = New GridLength(6)
			' The fixed heights are 64 with a label and 38 without. When embedded and unlabelled,
			' NaN lets the height size to content.
			Height = 64
		Else
			LabelTextBlock.Visibility = Visibility.Collapsed
			LabelRow.Height = New GridLength(0)
			LabelSpacerRow.Height = New GridLength(0)
			Height = If(IsEmbedded, Double.NaN, 38)
		End If
	End Sub

	''' <summary>
	''' The flag wraps all text writes here. Without it, the TextChanged handler would re-parse the
	''' placeholder, and coercion could fire mid-refresh.
	''' </summary>
	Private Sub RefreshSelectedDate()
		If ValueTextBox Is Nothing Then Return
		_isRefreshingText = True
		Try
			If SelectedDate IsNot Nothing Then
				_displayedMonth = New Date(SelectedDate.Value.Year, SelectedDate.Value.Month, 1)
				' Invariant culture fixes the output. For example, 7 March 2024 becomes
				' "07.03.2024" whatever the user's locale.
				ValueTextBox.Text = SelectedDate.Value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
			Else
				ValueTextBox.Text = "Select a date"
			End If
			_lastValidText = ValueTextBox.Text
			' SyncDateParts clears the flag in its own Finally. The outer Finally only repeats
			' that, since nothing else is written after this call.
			SyncDateParts()
		Finally
			_isRefreshingText = False
		End Try
		' The grid is redrawn after the flag is cleared, so the highlighted day follows the new
		' selection.
		If MonthTitleTextBlock IsNot Nothing AndAlso DaysGrid IsNot Nothing Then RenderMonth()
	End Sub

	Private Sub CardBorder_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
		' A release inside the drop-down button is swallowed here, because that button's own
		' handlers open the calendar.
		If IsVisualDescendant(TryCast(e.OriginalSource, DependencyObject), DropDownButtonBorder) Then
			e.Handled = True
			Return
		End If
		' In editable mode a click on the card moves focus into the day box instead of opening the
		' popup.
		If FocusMode = DateCardPickerFocusMode.FocusableEditable Then
			FocusContent()
		Else
			OpenCalendar()
		End If
	End Sub

	Private Sub DropDownButtonBorder_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
		e.Handled = True
		' Background priority queues the opening until pending input and layout work has run.
		' OpenCalendar can be called again safely because it only resets the month and sets
		' IsOpen.
		Dispatcher.BeginInvoke(New Action(AddressOf OpenCalendar), DispatcherPriority.Background)
	End Sub

	Private Sub DropDownButtonBorder_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
		e.Handled = True
		OpenCalendar()
	End Sub

	Private Sub DropDownButtonBorder_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
		e.Handled = True
	End Sub

	''' <summary>
	''' Walks up the visual parents from child. It returns True when parent is met, including when
	''' child is parent itself, and False for a Nothing child or on reaching the root.
	''' </summary>
	Private Shared Function IsVisualDescendant(child As DependencyObject, parent As DependencyObject) As Boolean
		Dim current As DependencyObject = child
		While current IsNot Nothing
			If current Is parent Then Return True
			current = VisualTreeHelper.GetParent(current)
		End While
		Return False
	End Function

	''' <summary>
	''' Every opening starts on the selected date's month, or on today's month when nothing is
	''' selected, regardless of where the user navigated before.
	''' </summary>
	Private Sub OpenCalendar()
		If SelectedDate IsNot Nothing Then
			_displayedMonth = New Date(SelectedDate.Value.Year, SelectedDate.Value.Month, 1)
		Else
			_displayedMonth = New Date(Date.Today.Year, Date.Today.Month, 1)
		End If
		RenderMonth()
		CalendarPopup.IsOpen = True
	End Sub

	Private Sub PreviousMonthButton_Click(sender As Object, e As RoutedEventArgs)
		_displayedMonth = _displayedMonth.AddMonths(-1)
		RenderMonth()
	End Sub

	Private Sub NextMonthButton_Click(sender As Object, e As RoutedEventArgs)
		_displayedMonth = _displayedMonth.AddMonths(1)
		RenderMonth()
	End Sub

	Private Sub RenderMonth()
		If MonthTitleTextBlock Is Nothing OrElse DaysGrid Is Nothing Then Return
		' Invariant culture gives English month names, for example "March 2024".
		MonthTitleTextBlock.Text = _displayedMonth.ToString("MMMM yyyy", CultureInfo.InvariantCulture)
		DaysGrid.Children.Clear()
		' Today can be picked only when it is not after MaxDate.
		If TodayButton IsNot Nothing Then TodayButton.IsEnabled = IsDateInsideBounds(Date.Today)

		Dim firstDay As New Date(_displayedMonth.Year, _displayedMonth.Month, 1)
		' The offset shifts the week start to Monday: Sunday (0) gives 6 and Monday (1) gives 0.
		' For March 2024, the 1st is a Friday (5), so the offset is 4 and the grid starts on
		' Monday 26 February.
		Dim offset As Integer = (CInt(firstDay.DayOfWeek) + 6) Mod 7
		Dim startDate As Date = firstDay.AddDays(-offset)
		' Forty-two cells give six full weeks, so any month fits, with leading and trailing days
		' from the neighbouring months filling the rest.
		For index As Integer = 0 To 41
			Dim dayDate As Date = startDate.AddDays(index)
			DaysGrid.Children.Add(CreateDayButton(dayDate))
		Next
	End Sub

	Private Function CreateDayButton(dayDate As Date) As Button
		' Days after MaxDate are disabled and get the arrow cursor, so they can't be picked.
		Dim canSelect As Boolean = IsDateInsideBounds(dayDate)
		Dim button As New Button With {
			.Content = dayDate.Day.ToString(CultureInfo.InvariantCulture),
			.Tag = dayDate,
			.Background = Brushes.Transparent,
			.Cursor = If(canSelect, Cursors.Hand, Cursors.Arrow),
			.IsEnabled = canSelect
		}
		' The style is looked up by key each time. If the key isn't found, the button keeps its
		' default style and only the properties set here apply.
		Dim dayButtonStyle As Style = TryCast(TryFindResource("CalendarDayButtonStyle"), Style)
		If dayButtonStyle IsNot Nothing Then button.Style = dayButtonStyle
		Dim currentMonth As Boolean = dayDate.Month = _displayedMonth.Month AndAlso dayDate.Year = _displayedMonth.Year
		' Colour precedence runs in order: selected day first, then disabled, then days of the
		' shown month, then days from neighbouring months.
		If SelectedDate.HasValue AndAlso SelectedDate.Value.Date = dayDate.Date Then
			button.Background = New SolidColorBrush(Color.FromRgb(131, 194, 235))
			button.Foreground = New SolidColorBrush(Color.FromRgb(8, 19, 30))
			button.FontWeight = FontWeights.SemiBold
		ElseIf Not canSelect Then
			button.Foreground = New SolidColorBrush(Color.FromRgb(78, 99, 114))
		ElseIf currentMonth Then
			button.Foreground = New SolidColorBrush(Color.FromRgb(230, 230, 230))
		Else
			button.Foreground = New SolidColorBrush(Color.FromRgb(109, 135, 151))
		End If
		' The date is chosen on mouse press through the Tag set above, and handling the press
		' keeps the button from processing it as a normal click.
		AddHandler button.PreviewMouseLeftButtonDown, AddressOf DayButton_PreviewMouseLeftButtonDown
		Return button
	End Function

	Private Sub DayButton_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
		Dim button As Button = TryCast(sender, Button)
		' Only buttons whose Tag holds a Date are acted on. The bound is checked again even though
		' such buttons are created disabled.
		If button Is Nothing OrElse button.Tag Is Nothing OrElse Not TypeOf button.Tag Is Date Then Return
		Dim clickedDate As Date = CDate(button.Tag)
		If Not IsDateInsideBounds(clickedDate) Then Return
		e.Handled = True
		UpdateSelectedDate(clickedDate)
		CalendarPopup.IsOpen = False
		' DateAccepted is raised even when the picked day equals the current selection. In that
		' case SelectedDateChanged doesn't fire, because the property value doesn't change.
		' Closing the popup runs CalendarPopup_Closed, which refreshes the text.
		RaiseEvent DateAccepted(Me, EventArgs.Empty)
	End Sub

	Private Sub TodayButton_Click(sender As Object, e As RoutedEventArgs)
		Dim today As Date = Date.Today
		If Not IsDateInsideBounds(today) Then Return
		UpdateSelectedDate(today)
		CalendarPopup.IsOpen = False
		RaiseEvent DateAccepted(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' There are three modes. NonFocusable shows the read-only value box and nothing takes focus.
	''' FocusableReadOnly makes the card border focusable. FocusableEditable hides the value box and
	''' shows the separate day, month and year boxes.
	''' </summary>
	Private Sub RefreshFocusMode()
		If CardBorder Is Nothing OrElse ValueTextBox Is Nothing Then Return
		CardBorder.Focusable = FocusMode = DateCardPickerFocusMode.FocusableReadOnly
		ValueTextBox.Focusable = FocusMode = DateCardPickerFocusMode.FocusableEditable
		ValueTextBox.IsReadOnly = FocusMode <> DateCardPickerFocusMode.FocusableEditable
		ValueTextBox.Visibility = If(FocusMode = DateCardPickerFocusMode.FocusableEditable, Visibility.Collapsed, Visibility.Visible)
		ValueTextBox.IsHitTestVisible = FocusMode <> DateCardPickerFocusMode.FocusableEditable
		DatePartsPanel.Visibility = If(FocusMode = DateCardPickerFocusMode.FocusableEditable, Visibility.Visible, Visibility.Collapsed)
	End Sub

	Private Sub ValueTextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
		If FocusMode <> DateCardPickerFocusMode.FocusableEditable Then Return
		' The placeholder contains no digits, so entering an empty field replaces it with the
		' blank mask "__.__.____" and puts the caret at the start.
		_maskedDigits = CurrentDateDigits()
		If _maskedDigits.Length = 0 Then SetMaskedText("", 0)
		ValueTextBox.SelectAll()
	End Sub

	Private Sub ValueTextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
		' Only the first click is intercepted: it focuses the box and selects everything instead
		' of placing the caret. Later clicks position the caret normally.
		If FocusMode <> DateCardPickerFocusMode.FocusableEditable OrElse ValueTextBox.IsKeyboardFocusWithin Then Return
		e.Handled = True
		ValueTextBox.Focus()
		ValueTextBox.SelectAll()
	End Sub

	Private Sub ValueTextBox_KeyDown(sender As Object, e As KeyEventArgs)
		If FocusMode <> DateCardPickerFocusMode.FocusableEditable Then Return
		If e.Key = Key.Enter Then
			CommitTextDate()
		ElseIf e.Key = Key.Escape Then
			' Escape throws away typed digits by rewriting the text from SelectedDate.
			RefreshSelectedDate()
			e.Handled = True
		End If
	End Sub

	Private Sub ValueTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
		If FocusMode <> DateCardPickerFocusMode.FocusableEditable Then Return
		' Backspace and Delete are handled here so they remove digits through the mask logic,
		' rather than letting the TextBox delete the dots or underscores.
		If e.Key = Key.Back Then
			RemoveMaskedDigit(True)
			e.Handled = True
		ElseIf e.Key = Key.Delete Then
			RemoveMaskedDigit(False)
			e.Handled = True
		ElseIf e.Key = Key.Space Then
			e.Handled = True
		End If
	End Sub

	Private Sub ValueTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
		If FocusMode <> DateCardPickerFocusMode.FocusableEditable Then Return
		Dim inputText As String = If(e.Text, "")
		' Each input is handled, so the TextBox never inserts raw text. Only a single digit per
		' input is processed.
		If inputText.Length <> 1 OrElse Not Char.IsDigit(inputText(0)) Then
			e.Handled = True
			Return
		End If
		Dim digits As String = CurrentDateDigits()
		Dim caretDigitIndex As Integer = CaretToDigitIndex(ValueTextBox.CaretIndex)
		Dim selectedDigits As Integer = SelectedDigitCount()
		' When everything is selected, typing starts a new date. Otherwise the selected digits are
		' removed from the caret's digit position first.
		If ValueTextBox.SelectionLength >= ValueTextBox.Text.Length Then
			digits = ""
			caretDigitIndex = 0
			selectedDigits = 0
		ElseIf selectedDigits > 0 Then
			digits = digits.Remove(caretDigitIndex, Math.Min(selectedDigits, digits.Length - caretDigitIndex))
		End If
		' A full mask of 8 digits accepts nothing more until digits are selected or deleted.
		If digits.Length >= 8 Then
			e.Handled = True
			Return
		End If
		Dim newDigits As String = digits.Insert(Math.Min(caretDigitIndex, digits.Length), inputText)
		' Invalid results are silently dropped. For example, digits "073" followed by "9" gives
		' month 39, so nothing changes. Digits "07" followed by "3" becomes "07.3_.____" with the
		' caret after the 3.
		If IsValidPartialDate(newDigits) Then SetMaskedText(newDigits, caretDigitIndex + 1)
		e.Handled = True
	End Sub

	''' <summary>
	''' This catches text changes that didn't come from SetMaskedText. Only the first 8 digits are
	''' kept.
	''' </summary>
	Private Sub ValueTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
		If _isRefreshingText OrElse FocusMode <> DateCardPickerFocusMode.FocusableEditable Then Return
		Dim digits As String = New String(If(ValueTextBox.Text, "").Where(AddressOf Char.IsDigit).Take(8).ToArray())
		If Not IsValidPartialDate(digits) Then
			_isRefreshingText = True
			Try
				' An invalid result is rolled back to the last accepted text, with the caret at
				' the end.
				ValueTextBox.Text = _lastValidText
				ValueTextBox.CaretIndex = ValueTextBox.Text.Length
			Finally
				_isRefreshingText = False
			End Try
			Return
		End If
		Dim formatted As String = FormatMaskedDateDigits(digits)
		' A valid text that isn't in mask form is rewritten as a mask. That write is guarded by
		' the flag, so this handler doesn't run on it again.
		If ValueTextBox.Text <> formatted Then
			SetMaskedText(digits, digits.Length)
			Return
		End If
		_lastValidText = formatted
		_maskedDigits = digits
	End Sub

	Private Sub ValueTextBox_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
		If FocusMode = DateCardPickerFocusMode.FocusableEditable Then CommitTextDate()
	End Sub

	Private Sub DatePartTextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
		TryCast(sender, TextBox)?.SelectAll()
	End Sub

	Private Sub DayTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
		' Day and month take 2 digits and move on when full. The year takes 4 and has no next box.
		e.Handled = HandleDatePartInput(DayTextBox, e.Text, 2, AddressOf IsValidDayPart, AddressOf MoveToMonth)
	End Sub

	Private Sub MonthTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
		e.Handled = HandleDatePartInput(MonthTextBox, e.Text, 2, AddressOf IsValidMonthPart, AddressOf MoveToYear)
	End Sub

	Private Sub YearTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
		e.Handled = HandleDatePartInput(YearTextBox, e.Text, 4, AddressOf IsValidYearPart, Nothing)
	End Sub

	Private Sub DayTextBox_KeyDown(sender As Object, e As KeyEventArgs)
		If e.Key <> Key.Enter Then Return
		' Enter pads a one-digit day, so "7" becomes "07", before moving on. An empty or invalid
		' day keeps focus in the day box.
		If FinalizeDayPart() Then MoveToMonth()
		e.Handled = True
	End Sub

	Private Sub MonthTextBox_KeyDown(sender As Object, e As KeyEventArgs)
		If e.Key <> Key.Enter Then Return
		If FinalizeMonthPart() Then MoveToYear()
		e.Handled = True
	End Sub

	Private Sub YearTextBox_KeyDown(sender As Object, e As KeyEventArgs)
		' Only the year box commits the assembled date. Leaving the day or month box doesn't
		' change SelectedDate.
		If e.Key = Key.Enter Then CommitPartsDate()
	End Sub

	Private Sub YearTextBox_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
		If FocusMode = DateCardPickerFocusMode.FocusableEditable Then CommitPartsDate()
	End Sub

	Private Sub SyncDateParts()
		If DayTextBox Is Nothing OrElse MonthTextBox Is Nothing OrElse YearTextBox Is Nothing Then Return
		_isRefreshingText = True
		Try
			If SelectedDate IsNot Nothing Then
				' The fixed-width formats zero-pad each part, for example day 7 as "07" and year
				' 987 as "0987".
				DayTextBox.Text = SelectedDate.Value.Day.ToString("00", CultureInfo.InvariantCulture)
				MonthTextBox.Text = SelectedDate.Value.Month.ToString("00", CultureInfo.InvariantCulture)
				YearTextBox.Text = SelectedDate.Value.Year.ToString("0000", CultureInfo.InvariantCulture)
			Else
				DayTextBox.Text = ""
				MonthTextBox.Text = ""
				YearTextBox.Text = ""
			End If
		Finally
			_isRefreshingText = False
		End Try
	End Sub

	''' <summary>
	''' The return value becomes e.Handled. It is True for every rejected or applied input, because
	''' the method writes the text itself. During a refresh it returns False, so the TextBox's
	''' default insertion runs.
	''' </summary>
	Private Function HandleDatePartInput(textBox As TextBox, inputText As String, maxLength As Integer, validator As Func(Of String, Boolean), moveNext As Action) As Boolean
		If _isRefreshingText Then Return False
		If String.IsNullOrEmpty(inputText) OrElse inputText.Any(Function(ch) Not Char.IsDigit(ch)) Then Return True
		Dim text As String = If(textBox.Text, "")
		Dim start As Integer = textBox.SelectionStart
		Dim selectionLength As Integer = textBox.SelectionLength
		' The candidate text replaces the current selection. Because focus selects all text, the
		' first digit typed replaces the whole part.
		Dim newText As String = text.Remove(start, selectionLength).Insert(start, inputText)
		If newText.Length > maxLength OrElse Not validator(newText) Then Return True
		textBox.Text = newText
		textBox.CaretIndex = newText.Length
		' Auto-advance happens only once the part is full. For example, typing 3 then 1 in the day
		' box gives "31" and jumps to the month box, while 3 then 5 gives "35", which is rejected
		' and leaves "3".
		If newText.Length = maxLength AndAlso moveNext IsNot Nothing Then moveNext()
		Return True
	End Function

	Private Sub MoveToMonth()
		If FinalizeDayPart() Then
			MonthTextBox.Focus()
			MonthTextBox.SelectAll()
		End If
	End Sub

	Private Sub MoveToYear()
		If FinalizeMonthPart() Then
			YearTextBox.Focus()
			YearTextBox.SelectAll()
		End If
	End Sub

	Private Function FinalizeDayPart() As Boolean
		Dim value As String = NormalizeDatePart(DayTextBox.Text, 2)
		' A lone "0" is a valid prefix while typing, but it pads to "00", which is outside 1 to
		' 31. So it can't be finalized, and empty text is refused as well.
		If Not IsValidDayPart(value) OrElse value.Length = 0 Then Return False
		DayTextBox.Text = value
		Return True
	End Function

	Private Function FinalizeMonthPart() As Boolean
		Dim value As String = NormalizeDatePart(MonthTextBox.Text, 2)
		If Not IsValidMonthPart(value) OrElse value.Length = 0 Then Return False
		MonthTextBox.Text = value
		Return True
	End Function

	Private Sub CommitPartsDate()
		' If the day or month can't be finalized, nothing is committed and the boxes keep what was
		' typed.
		If _isRefreshingText OrElse Not FinalizeDayPart() OrElse Not FinalizeMonthPart() Then Return
		Dim text As String = $"{DayTextBox.Text}.{MonthTextBox.Text}.{YearTextBox.Text}"
		Dim parsed As Date
		' The year must have exactly 4 digits, so "24" isn't expanded. The exact parse also
		' rejects days that don't exist in the month, such as 31.04.2024 or 29.02.2023, and year
		' 0000. Any failure reloads the parts from SelectedDate.
		If YearTextBox.Text.Length = 4 AndAlso Date.TryParseExact(text, "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
			' A valid date past MaxDate is committed as MaxDate itself.
			UpdateSelectedDate(DateInsideBounds(parsed.Date))
		Else
			SyncDateParts()
		End If
	End Sub

	''' <summary>
	''' Non-digits are stripped and the rest is left-padded to width without truncating. Empty input
	''' stays empty, so callers can tell a missing part from a padded one.
	''' </summary>
	Private Shared Function NormalizeDatePart(value As String, width As Integer) As String
		Dim digits As String = New String(If(value, "").Where(AddressOf Char.IsDigit).ToArray())
		If digits.Length = 0 Then Return ""
		Return digits.PadLeft(width, "0"c)
	End Function

	Private Shared Function IsValidDayPart(value As String) As Boolean
		If String.IsNullOrEmpty(value) Then Return True
		Dim number As Integer
		If Not Integer.TryParse(value, number) Then Return False
		' A single digit from 0 to 9 is accepted as the start of a two-digit day. Two digits must
		' lie between 1 and 31, and the exact day-in-month check happens only at commit.
		If value.Length = 1 Then Return number >= 0 AndAlso number <= 9
		Return number >= 1 AndAlso number <= 31
	End Function

	Private Shared Function IsValidMonthPart(value As String) As Boolean
		If String.IsNullOrEmpty(value) Then Return True
		Dim number As Integer
		If Not Integer.TryParse(value, number) Then Return False
		If value.Length = 1 Then Return number >= 0 AndAlso number <= 9
		Return number >= 1 AndAlso number <= 12
	End Function

	Private Shared Function IsValidYearPart(value As String) As Boolean
		If String.IsNullOrEmpty(value) Then Return True
		Dim number As Integer
		If Not Integer.TryParse(value, number) Then Return False
		' Any length up to the box's 4-digit limit passes while typing. The 4-digit requirement is
		' enforced only by CommitPartsDate.
		Return number >= 0 AndAlso number <= 9999
	End Function

	Private Sub CommitTextDate()
		If _isRefreshingText Then Return
		Dim digits As String = CurrentDateDigits()
		' Clearing every digit commits Nothing, so the selection is removed.
		If digits.Length = 0 Then
			UpdateSelectedDate(Nothing)
			Return
		End If
		' A partial date of 1 to 7 digits isn't committed, and the text reverts to the current
		' selection.
		If digits.Length <> 8 Then
			RefreshSelectedDate()
			Return
		End If

		Dim parsed As Date
		If Date.TryParseExact(FormatDateDigits(digits), "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
			UpdateSelectedDate(DateInsideBounds(parsed.Date))
		Else
			RefreshSelectedDate()
		End If
	End Sub

	Private Sub CoerceSelectedDateInsideBounds()
		' Coercion is skipped while text is being refreshed and when no date is set. A time of day
		' inside the bound is kept, because only the date parts are compared.
		If _isRefreshingText OrElse SelectedDate Is Nothing Then Return
		Dim coerced As Date = DateInsideBounds(SelectedDate.Value)
		If coerced <> SelectedDate.Value.Date Then UpdateSelectedDate(coerced)
	End Sub

	Private Function IsDateInsideBounds(value As Date) As Boolean
		' The comparison uses dates only, so the whole day of MaxDate is allowed whatever its time
		' part.
		Return MaxDate Is Nothing OrElse value.Date <= MaxDate.Value.Date
	End Function

	Private Function DateInsideBounds(value As Date) As Date
		' This clamps and strips the time. With MaxDate 10 June, a value of 15 June 14:30 becomes
		' 10 June 00:00, and 3 June 09:00 becomes 3 June 00:00.
		If MaxDate IsNot Nothing AndAlso value.Date > MaxDate.Value.Date Then Return MaxDate.Value.Date
		Return value.Date
	End Function

	Private Shared Function FormatDateDigits(digits As String) As String
		If String.IsNullOrEmpty(digits) Then Return ""
		' Dots are added as the digits grow: "07" stays as it is, "0703" becomes "07.03", and
		' "07032024" becomes "07.03.2024".
		If digits.Length <= 2 Then Return digits
		If digits.Length <= 4 Then Return digits.Substring(0, 2) & "." & digits.Substring(2)
		Return digits.Substring(0, 2) & "." & digits.Substring(2, 2) & "." & digits.Substring(4)
	End Function

	Private Shared Function FormatMaskedDateDigits(digits As String) As String
		' Missing digits are shown as underscores, so "073" becomes "07.3_.____". The fixed
		' substrings assume at most 8 digits, which every caller ensures.
		Dim padded As String = If(digits, "").PadRight(8, "_"c)
		Return padded.Substring(0, 2) & "." & padded.Substring(2, 2) & "." & padded.Substring(4, 4)
	End Function

	Private Sub SetMaskedText(digits As String, caretDigitIndex As Integer)
		' The flag keeps TextChanged from re-parsing this write. Storing the result in
		' _lastValidText makes it the new rollback target.
		_isRefreshingText = True
		Try
			_maskedDigits = If(digits, "")
			ValueTextBox.Text = FormatMaskedDateDigits(_maskedDigits)
			ValueTextBox.CaretIndex = DigitIndexToCaret(caretDigitIndex)
			_lastValidText = ValueTextBox.Text
		Finally
			_isRefreshingText = False
		End Try
	End Sub

	Private Function CurrentDateDigits() As String
		Return New String(If(ValueTextBox.Text, "").Where(AddressOf Char.IsDigit).Take(8).ToArray())
	End Function

	''' <summary>
	''' This maps a count of digits to a caret position in the mask, skipping each dot. Digit index
	''' 2 maps to caret 2, 4 maps to 5, and 8 maps to 10.
	''' </summary>
	Private Shared Function DigitIndexToCaret(digitIndex As Integer) As Integer
		If digitIndex <= 2 Then Return Math.Max(0, digitIndex)
		If digitIndex <= 4 Then Return digitIndex + 1
		Return Math.Min(10, digitIndex + 2)
	End Function

	''' <summary>
	''' This is the inverse mapping. A caret just after a dot counts the same digits as one just
	''' before it, so carets 5 and 6 both give 4.
	''' </summary>
	Private Shared Function CaretToDigitIndex(caretIndex As Integer) As Integer
		If caretIndex <= 2 Then Return Math.Max(0, caretIndex)
		If caretIndex <= 5 Then Return caretIndex - 1
		Return Math.Min(8, caretIndex - 2)
	End Function

	Private Function SelectedDigitCount() As Integer
		If ValueTextBox.SelectionLength <= 0 Then Return 0
		' Only digits in the selection are counted, so selecting "03.2" in "07.03.2024" gives 3.
		Return ValueTextBox.Text.Substring(ValueTextBox.SelectionStart, ValueTextBox.SelectionLength).Count(AddressOf Char.IsDigit)
	End Function

	Private Sub RemoveMaskedDigit(backspace As Boolean)
		Dim digits As String = CurrentDateDigits()
		If digits.Length = 0 Then
			SetMaskedText("", 0)
			Return
		End If

		Dim caretDigitIndex As Integer = CaretToDigitIndex(ValueTextBox.CaretIndex)
		Dim selectedDigits As Integer = SelectedDigitCount()

		If ValueTextBox.SelectionLength >= ValueTextBox.Text.Length Then
			SetMaskedText("", 0)
			Return
		ElseIf selectedDigits > 0 Then
			' The removal start is clamped to the last existing digit, so a caret past the typed
			' digits still removes real ones.
			Dim replacementDigitIndex As Integer = Math.Min(caretDigitIndex, Math.Max(0, digits.Length - 1))
			digits = digits.Remove(replacementDigitIndex, Math.Min(selectedDigits, digits.Length - replacementDigitIndex))
			SetMaskedText(digits, replacementDigitIndex)
			Return
		End If

		If backspace Then
			If caretDigitIndex <= 0 Then Return
			' For example, in "07.03.2024" with the caret after the second dot (digit index 4),
			' Backspace removes the "3" and gives "07.02.024_". Later digits shift left, and the
			' result isn't checked here.
			Dim removeAt As Integer = Math.Min(caretDigitIndex - 1, digits.Length - 1)
			digits = digits.Remove(removeAt, 1)
			SetMaskedText(digits, removeAt)
		ElseIf caretDigitIndex < digits.Length Then
			digits = digits.Remove(caretDigitIndex, 1)
			SetMaskedText(digits, caretDigitIndex)
		End If
	End Sub

	Private Shared Function IsValidPartialDate(digits As String) As Boolean
		If String.IsNullOrEmpty(digits) Then Return True
		' Day and month are checked only once both of their digits are present. Lengths 5 to 7 add
		' no year check.
		If digits.Length >= 2 Then
			Dim day As Integer = Integer.Parse(digits.Substring(0, 2), CultureInfo.InvariantCulture)
			If day < 1 OrElse day > 31 Then Return False
		End If
		If digits.Length >= 4 Then
			Dim month As Integer = Integer.Parse(digits.Substring(2, 2), CultureInfo.InvariantCulture)
			If month < 1 OrElse month > 12 Then Return False
		End If
		' Only a complete date is parsed exactly, so "3104" passes while "31042024" fails because
		' April has 30 days.
		If digits.Length = 8 Then
			Dim parsed As Date
			Return Date.TryParseExact(FormatDateDigits(digits), "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed)
		End If
		Return True
	End Function

	Private Sub CalendarPopup_Closed(sender As Object, e As EventArgs)
		' Closing the popup by any route reloads the text and parts from SelectedDate. This also
		' discards a half-typed masked entry.
		RefreshSelectedDate()
	End Sub
End Class
