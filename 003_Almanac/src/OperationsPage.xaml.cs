/*
 * Gives school administrators one page to edit the timetable, record attendance, publish notices,
 * add events and register or archive documents. Navigation checks the launch parameter and the
 * role, then creates the service and loads a snapshot into _data. BindLists rebuilds every picker
 * and list from that snapshot. Each save sends a single request tagged with an Action string,
 * replaces _data with the snapshot the service returns, and rebinds. The _busy flag lets only one
 * load or save run at a time and disables the action buttons while it runs.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;

namespace Almanac;

public sealed partial class OperationsPage : Page
{
	/// <summary>
	/// Untranslated day names. Day number n maps to index n - 1, and the names pass through T
	/// before display.
	/// </summary>
	private static readonly string[] DayNames =
	[
		"Понеделник", "Вторник", "Среда", "Четврток", "Петок", "Сабота", "Недела"
	];
	/// <summary>
	/// Set only in OnNavigatedTo. While it is null, LoadAsync and SaveAsync return at once, so a
	/// rejected launch leaves the page inert.
	/// </summary>
	private SchoolStructureService? _service;
	/// <summary>
	/// Latest server snapshot. It is replaced whole after each successful read or save and kept
	/// unchanged when a call fails.
	/// </summary>
	private Almanac_Structure_Data_Out? _data;
	private LanguageX _language;
	/// <summary>
	/// True while a read or save is awaiting. Both LoadAsync and SaveAsync drop calls made while it
	/// is set.
	/// </summary>
	private bool _busy;

	public OperationsPage()
	{
		InitializeComponent();
	}

	protected override async void OnNavigatedTo(NavigationEventArgs e)
	{
		base.OnNavigatedTo(e);
		// Returns before any service exists when the parameter is of another type or the role is
		// not administrator.
		if (e.Parameter is not SchoolModuleNavigation launch ||
			!SchoolModuleAccess.IsAdministrator(launch.School.Role))
		{
			return;
		}
		_service = new SchoolStructureService(launch.User, launch.School);
		// Both date pickers start at today so that attendance and events default to the current
		// day.
		AttendanceDate.Date = EventDate.Date = AlmanacValues.TodayForPicker;
		// Runs before the first load. BindLists inside it returns early because _data is still
		// null.
		ApplyLanguage(launch.Language);
		await LoadAsync();
	}

	/// <summary>
	/// Can run again when the language changes. It re-translates headers and recreates the day,
	/// status and target choices, which resets their selection to the first item, then rebinds the
	/// data lists so translated labels refresh.
	/// </summary>
	public void ApplyLanguage(LanguageX language)
	{
		PagePresentation.Apply(this, language);
		_language = language;
		FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
		HeadingText.Text = T("Оперативно управување");
		RefreshButton.Content = T("Освежи");
		ScheduleTab.Header = T("Распоред");
		AttendanceTab.Header = T("Присуство");
		NoticesTab.Header = T("Известувања");
		EventsTab.Header = T("Настани");
		DocumentsTab.Header = T("Документи");
		DayBox.Header = T("Ден");
		ClassBox.Header = T("Паралелка");
		SubjectBox.Header = T("Предмет");
		StaffBox.Header = T("Наставник");
		ScheduleStartBox.Header = T("Почеток");
		ScheduleEndBox.Header = T("Крај");
		ScheduleRoomBox.Header = T("Училница");
		ScheduleNoteBox.Header = T("Забелешка");
		SaveScheduleButton.Content = T("Зачувај час");
		AttendanceStudentBox.Header = T("Ученик");
		AttendanceStatusBox.Header = T("Статус");
		AttendanceDate.Header = T("Датум");
		AttendanceNoteBox.Header = T("Забелешка");
		SaveAttendanceButton.Content = T("Зачувај присуство");
		NoticeTargetBox.Header = T("Целна група");
		NoticeTargetIdBox.Header = T("ID на цел");
		NoticeTitleBox.Header = T("Наслов");
		NoticeMessageBox.Header = T("Порака");
		SaveNoticeButton.Content = T("Објави известување");
		EventTitleBox.Header = T("Наслов");
		EventDate.Header = T("Датум");
		EventStartBox.Header = T("Почеток");
		EventEndBox.Header = T("Крај");
		EventLocationBox.Header = T("Локација");
		EventDescriptionBox.Header = T("Опис");
		SaveEventButton.Content = T("Зачувај настан");
		DocumentTitleBox.Header = T("Наслов");
		DocumentCategoryBox.Header = T("Категорија");
		DocumentPathBox.Header = T("Патека");
		DocumentDescriptionBox.Header = T("Опис");
		SaveDocumentButton.Content = T("Зачувај документ");
		ArchiveDocumentButton.Content = T("Архивирај документ");
		// Stores day values as boxed ints 1 to 7 so that the `is not int day` test in
		// SaveSchedule_Click matches.
		DayBox.ItemsSource = Enumerable.Range(1, 7).Select(day => DayChoice(day)).ToList();
		DayBox.SelectedIndex = 0;
		// Value holds the untranslated code sent to the server, and Label holds the translated
		// text shown to the user.
		AttendanceStatusBox.ItemsSource = new[]
		{
			new ChoiceItem("present", T("Присутен")), new ChoiceItem("late", T("Доцни")),
			new ChoiceItem("absent", T("Отсутен")), new ChoiceItem("excused", T("Оправдан"))
		};
		AttendanceStatusBox.SelectedIndex = 0;
		NoticeTargetBox.ItemsSource = new[]
		{
			new ChoiceItem("all", T("Сите")), new ChoiceItem("staff", T("Вработени")),
			new ChoiceItem("guardians", T("Родители")), new ChoiceItem("students", T("Ученици")),
			new ChoiceItem("class", T("Паралелка"))
		};
		NoticeTargetBox.SelectedIndex = 0;
		BindLists();
	}

	private string T(string value)
	{
		return KindergartenService.Translate(value, _language);
	}

	/// <summary>
	/// Returns null when nothing is selected or when the item's Value is not a T.
	/// </summary>
	private static T? Selected<T>(ComboBox box) where T : class
	{
		return (box.SelectedItem as ChoiceItem)?.Value as T;
	}

	private async void Refresh_Click(object sender, RoutedEventArgs e)
	{
		await LoadAsync();
	}

	private async Task LoadAsync()
	{
		// A refresh clicked while a save is running is ignored rather than queued.
		if (_service is null || _busy)
		{
			return;
		}
		SetBusy(true);
		try
		{
			_data = await _service.ReadAsync();
			BindLists();
			ShowStatus(T("Податоците се освежени."), false);
		}
		catch (Exception ex)
		{
			// On failure _data and the lists keep their previous contents, and only the status bar
			// reports the error.
			EditConflictPresentation.ClearSelection(this, ex);
			ShowStatus(ex.Message, true);
		}
		finally
		{
			SetBusy(false);
		}
	}

	private void BindLists()
	{
		if (_data is null) return;
		// Preserve keeps the user's current pick across reloads even though every ChoiceItem is
		// recreated.
		Preserve(ClassBox, _data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section)
			.Select(item => new ChoiceItem(item, item.Name)).ToList());
		Preserve(SubjectBox, _data.Subjects.OrderBy(item => item.Title)
			.Select(item => new ChoiceItem(item, item.Title)).ToList());
		Preserve(StaffBox, _data.Staff.OrderBy(item => item.Display_Name)
			.Select(item => new ChoiceItem(item, item.Display_Name)).ToList());
		Preserve(AttendanceStudentBox, _data.Students.OrderBy(item => item.Display_Name)
			.Select(item => new ChoiceItem(item, item.Display_Name)).ToList());
		// Example: day 2 with times "08:00" and "08:45" gives the translated second day name
		// followed by " 08:00–08:45". Null names become empty cells.
		ScheduleList.ItemsSource = _data.Schedule_Entries.OrderBy(item => item.Day_Of_Week)
			.ThenBy(item => item.Start_Time).Select(item => new TableRow(
			$"{T(DayLabel(item.Day_Of_Week))} {item.Start_Time}–{item.End_Time}",
			item.Class_Name ?? "", item.Subject_Name ?? "", item.Staff_Name ?? "",
			item.Room_Name ?? "")).ToList();
		AttendanceList.ItemsSource = _data.Attendance_Entries
			.OrderByDescending(item => item.Attendance_Date).ThenBy(item => item.Student_Name)
			.Select(item => new TableRow(item.Attendance_Date ?? "", item.Student_Name ?? "", item.Status ?? "", item.Note ?? "")).ToList();
		// Higher IDs come first, so the newest notices appear at the top.
		NoticesList.ItemsSource = _data.Notices.OrderByDescending(item => item.ID)
			.Select(item => new TableRow(item.Title ?? "", item.Target_Type ?? "", item.Message_Text ?? "")).ToList();
		EventsList.ItemsSource = _data.Events.OrderBy(item => item.Event_Date)
			.ThenBy(item => item.Start_Time).Select(item => new TableRow(item.Event_Date + " " + item.Start_Time,
				item.Title ?? "", item.Location ?? "", item.Description ?? ""))
			.ToList();
		// false sorts before true, so active documents come first, each group ordered newest ID
		// first.
		DocumentsList.ItemsSource = _data.Documents.OrderBy(item => item.Archived)
			.ThenByDescending(item => item.ID)
			.Select(item => new DocumentItem(item,
				$"{item.Title} · {item.Category} · {item.File_Name} · {(item.Archived ? T("Архивиран") : T("Активен"))}")).ToList();
	}

	/// <summary>
	/// Matches the new items to the old selection by Label, not by object, because the items are
	/// rebuilt on every bind. With no match it falls back to the first item, and an empty list
	/// leaves the selection null. When labels repeat, the first one wins.
	/// </summary>
	private static void Preserve(ComboBox box, List<ChoiceItem> choices)
	{
		string? previous = (box.SelectedItem as ChoiceItem)?.Label;
		box.ItemsSource = choices;
		box.SelectedItem = choices.FirstOrDefault(item => item.Label == previous) ?? choices.FirstOrDefault();
	}

	private static string DayLabel(int day)
	{
		// Out-of-range values show as the number itself, for example 0 gives "0".
		return day is >= 1 and <= 7 ? DayNames[day - 1] : day.ToString();
	}

	private async void SaveSchedule_Click(object sender, RoutedEventArgs e)
	{
		Almanac_Class? schoolClass = Selected<Almanac_Class>(ClassBox);
		Almanac_Subject? subject = Selected<Almanac_Subject>(SubjectBox);
		// Class, subject and day are required. Staff is optional, and Primary_Staff_ID is null
		// when none is picked. Time text is sent trimmed but unchecked.
		if (schoolClass is null || subject is null ||
			(DayBox.SelectedItem as ChoiceItem)?.Value is not int day)
		{
			ShowStatus(T("Избери ден, паралелка и предмет."), true);
			return;
		}
		await SaveAsync(new Almanac_Structure_Data_In
		{
			Action = "save_schedule_entry", Day_Of_Week = day, Class_ID = schoolClass.ID,
			Subject_ID = subject.ID, Primary_Staff_ID = Selected<Almanac_Staff>(StaffBox)?.ID,
			Start_Time = ScheduleStartBox.Text.Trim(), End_Time = ScheduleEndBox.Text.Trim(),
			Room_Name = ScheduleRoomBox.Text.Trim(), Note = ScheduleNoteBox.Text.Trim()
		}, T("Часот е зачуван."));
	}

	private async void SaveAttendance_Click(object sender, RoutedEventArgs e)
	{
		Almanac_Student? student = Selected<Almanac_Student>(AttendanceStudentBox);
		// A status must be chosen, and its Value is the untranslated code such as "late".
		if (student is null || (AttendanceStatusBox.SelectedItem as ChoiceItem)?.Value is not string status ||
			AttendanceDate.Date is null)
		{
			ShowStatus(T("Избери ученик, датум и статус."), true);
			return;
		}
		// The date is formatted with the invariant culture so the request always uses yyyy-MM-dd
		// regardless of the user's locale.
		await SaveAsync(new Almanac_Structure_Data_In
		{
			Action = "save_attendance", Student_ID = student.ID,
			Start_Date = AttendanceDate.Date.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
			Status = status, Note = AttendanceNoteBox.Text.Trim()
		}, T("Присуството е зачувано."));
	}

	private async void SaveNotice_Click(object sender, RoutedEventArgs e)
	{
		if ((NoticeTargetBox.SelectedItem as ChoiceItem)?.Value is not string target ||
			string.IsNullOrWhiteSpace(NoticeTitleBox.Text) || string.IsNullOrWhiteSpace(NoticeMessageBox.Text))
		{
			ShowStatus(T("Избери целна група и внеси наслов и порака."), true);
			return;
		}
		// Target_ID is null unless the box parses as an int, for example "12" gives 12 while "" or
		// "abc" give null. The message text travels in Description.
		await SaveAsync(new Almanac_Structure_Data_In
		{
			Action = "save_notice", Target_Type = target,
			Target_ID = int.TryParse(NoticeTargetIdBox.Text, out int targetId) ? targetId : null,
			Title = NoticeTitleBox.Text.Trim(), Description = NoticeMessageBox.Text.Trim()
		}, T("Известувањето е објавено."));
	}

	private async void SaveEvent_Click(object sender, RoutedEventArgs e)
	{
		if (string.IsNullOrWhiteSpace(EventTitleBox.Text) || EventDate.Date is null)
		{
			ShowStatus(T("Внеси наслов и датум за настанот."), true);
			return;
		}
		await SaveAsync(new Almanac_Structure_Data_In
		{
			Action = "save_event", Title = EventTitleBox.Text.Trim(),
			Event_Date = EventDate.Date.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
			Start_Time = EventStartBox.Text.Trim(), End_Time = EventEndBox.Text.Trim(),
			Location = EventLocationBox.Text.Trim(), Description = EventDescriptionBox.Text.Trim()
		}, T("Настанот е зачуван."));
	}

	private async void SaveDocument_Click(object sender, RoutedEventArgs e)
	{
		if (string.IsNullOrWhiteSpace(DocumentTitleBox.Text) ||
			string.IsNullOrWhiteSpace(DocumentPathBox.Text))
		{
			ShowStatus(T("Внеси наслов и патека до документот."), true);
			return;
		}
		// The trimmed path feeds three fields. For example, a path ending in "plan.PDF" yields
		// File_Name "plan.PDF" and Mime_Type "application/pdf".
		string path = DocumentPathBox.Text.Trim();
		await SaveAsync(new Almanac_Structure_Data_In
		{
			Action = "save_document", Title = DocumentTitleBox.Text.Trim(),
			Category = DocumentCategoryBox.Text.Trim(),
			File_Name = System.IO.Path.GetFileName(path), File_Path = path,
			Mime_Type = MimeForPath(path), Description = DocumentDescriptionBox.Text.Trim()
		}, T("Документот е зачуван."));
	}

	private async void ArchiveDocument_Click(object sender, RoutedEventArgs e)
	{
		// Archiving acts on the row selected in DocumentsList. DocumentItem carries the document
		// so its ID can be read here.
		if (DocumentsList.SelectedItem is not DocumentItem selected)
		{
			ShowStatus(T("Избери документ за архивирање."), true);
			return;
		}
		await SaveAsync(new Almanac_Structure_Data_In
		{
			Action = "archive_document", ID = selected.Value.ID,
			Archived = true
		}, T("Документот е архивиран."));
	}

	/// <summary>
	/// The extension is lower-cased, so matching ignores case. Unknown or missing extensions fall
	/// back to application/octet-stream.
	/// </summary>
	private static string MimeForPath(string path)
	{
		return System.IO.Path.GetExtension(path).ToLowerInvariant() switch
		{
			".pdf" => "application/pdf",
			".doc" or ".docx" => "application/vnd.openxmlformats-officedocument.wordprocessingml.document",
			".xls" or ".xlsx" => "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
			".png" => "image/png",
			".jpg" or ".jpeg" => "image/jpeg",
			_ => "application/octet-stream"
		};
	}

	/// <summary>
	/// Follows the same guard and busy pattern as LoadAsync, but binds the snapshot returned by the
	/// save. The caller passes success already translated.
	/// </summary>
	private async Task SaveAsync(Almanac_Structure_Data_In request, string success)
	{
		if (_service is null || _busy) return;
		SetBusy(true);
		try
		{
			_data = await _service.SaveAsync(request);
			BindLists();
			ShowStatus(success, false);
		}
		catch (Exception ex)
		{
			EditConflictPresentation.ClearSelection(this, ex);
			ShowStatus(ex.Message, true);
		}
		finally
		{
			SetBusy(false);
		}
	}

	/// <summary>
	/// Every action button is toggled together, so the user cannot start a second request while one
	/// is pending.
	/// </summary>
	private void SetBusy(bool busy)
	{
		_busy = busy;
		RefreshButton.IsEnabled = SaveScheduleButton.IsEnabled = SaveAttendanceButton.IsEnabled =
			SaveNoticeButton.IsEnabled = SaveEventButton.IsEnabled =
			SaveDocumentButton.IsEnabled = ArchiveDocumentButton.IsEnabled = !busy;
		LoadingRing.IsActive = busy;
		LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
	}

	/// <summary>
	/// The message passes through Translate, so exception text from the service also gets a
	/// translation attempt.
	/// </summary>
	private void ShowStatus(string message, bool error)
	{
		message = KindergartenService.Translate(message, _language);
		Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
		Status.Message = KindergartenService.Translate(message, _language);
		Status.IsOpen = true;
	}

	/// <summary>
	/// Expects day to be between 1 and 7, since it indexes DayNames directly. ApplyLanguage only
	/// calls it with Enumerable.Range(1, 7).
	/// </summary>
	private ChoiceItem DayChoice(int day)
	{
		return new ChoiceItem(day, T(DayNames[day - 1]));
	}

	/// <summary>
	/// ComboBox shows ToString, so Label is the visible text and Value is what the handlers read.
	/// </summary>
	private sealed record ChoiceItem(object Value, string Label)
	{
		public override string ToString() => Label;
	}

	/// <summary>
	/// Keeps the whole Almanac_Document so ArchiveDocument_Click can send its ID, while Label is
	/// the line shown in the list.
	/// </summary>
	private sealed record DocumentItem(Almanac_Document Value, string Label)
	{
		public override string ToString() => Label;
	}
}
