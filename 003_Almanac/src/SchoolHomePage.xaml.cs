/*
 * Loads and shows a school, kindergarten or education-center overview. Navigation passes a
 * SchoolModuleNavigation, which builds the services, applies the language and starts the first
 * load. LoadAsync fills Counts in one of three ways: an empty list for non-administrators, the
 * kindergarten "summary" counts for kindergartens and education centers, or five structure totals
 * for schools. Each successful path raises CountsChanged. Card open requests bubble up through
 * OpenRequested.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;
using Windows.Storage;
using WinRT.Interop;
namespace Almanac;
public sealed record SchoolModuleNavigation(User User, User_Connection School, LanguageX Language, nint OwnerHwnd, string? Section = null, long ChildId = 0)
{
		/// <summary>
		/// Unlike the init-only members, this can still be assigned after the record is created.
		/// </summary>
		internal Action<string>? OpeningProgress { get; set; }
		internal long SubjectId { get; init; }
		internal long CurriculumGroupId { get; init; }
}
public sealed record SchoolCount(string Label, string Count);
public sealed partial class SchoolHomePage : Page
{
		private SchoolStructureService? _service;
		private LanguageX _language;
		/// <summary>
		/// Guards LoadAsync against overlapping runs. The finally block always clears it, including
		/// after early returns.
		/// </summary>
		private bool _busy;
		private User_Role _role;
		private KindergartenService? _kindergarten;
		private string? _guid;
		public event EventHandler<string>? OpenRequested;
		public event EventHandler<IReadOnlyList<SchoolCount>>? CountsChanged;
		public IReadOnlyList<SchoolCount> Counts { get; private set; } = [];
		public SchoolHomePage()
		{
			InitializeComponent();
			// Forwards card keys with the page as sender, so a host only needs to subscribe to the
			// page.
			CategoryCards.OpenRequested += (_, key) => OpenRequested?.Invoke(this, key);
		}
		protected override async void OnNavigatedTo(NavigationEventArgs e)
		{
			base.OnNavigatedTo(e);
			// Any other parameter leaves _service null, and LoadAsync then does nothing.
			if (e.Parameter is not SchoolModuleNavigation navigation) return;
			_service = new SchoolStructureService(navigation.User, navigation.School);
			_role = navigation.School.Role;
			// _guid must be set before ApplyLanguage, because the headings and home cards are
			// chosen from it.
			_guid = navigation.School.Company_ID;
			_kindergarten = new KindergartenService(navigation.User, navigation.School);
			ApplyLanguage(navigation.Language);
			await LoadAsync();
		}
		public void ApplyLanguage(LanguageX language)
		{
			PagePresentation.Apply(this, language);
			_language = language;
			FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
			// The education-center check comes first, so it wins over the kindergarten check.
			HeadingText.Text = T(KindergartenService.IsEducationCenter(_guid) ? "Преглед на образовниот центар" : KindergartenService.IsKindergarten(_guid) ? "Преглед на градинката" : "Преглед на училиштето");
			CenterDescription.Visibility = Visibility.Collapsed;
			CenterDescription.Text = T("Термините се избираат за секое дете. Нема дневен престој.");
			RefreshButton.Content = T("Освежи");
			CategoriesHeading.Text = T(KindergartenService.IsEducationCenter(_guid) ? "Евиденции за образовен центар" : KindergartenService.IsKindergarten(_guid) ? "Евиденции за градинка" : "Функционалности");
			CategoryCards.SetCards(SchoolNavigationCatalog.HomeCards(_role, _guid), language);
			LoadingCard.UiLanguage = language;
		}
		/// <summary>
		/// Reads the _language field, which is why ApplyLanguage stores the language before
		/// building any text.
		/// </summary>
		private string T(string text) => KindergartenService.Translate(text, _language);
		private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();
		private async System.Threading.Tasks.Task LoadAsync()
		{
			// A refresh clicked while a load is running is silently dropped.
			if (_busy || _service is null) return;
			_busy = true;
			RefreshButton.IsEnabled = false;
			LoadingRing.IsActive = true;
			LoadingRing.Visibility = Visibility.Visible;
			LoadingCard.IsLoading = true;
			Status.IsOpen = false;
			try
			{
				if (!SchoolModuleAccess.IsAdministrator(_role))
				{
					// Non-administrators get an empty list, and the finally block still restores
					// the controls.
					Counts = [];
					CountsChanged?.Invoke(this, Counts);
					return;
				}
				if ((KindergartenService.IsKindergarten(_guid) || KindergartenService.IsEducationCenter(_guid)) && SchoolModuleAccess.IsAdministrator(_role))
				{
					var summary = await _kindergarten!.SendAsync("summary");
					// Takes at most five JObject definitions. Each label comes from its "mk"
					// value, and each count is looked up under its "key". With key "children" and
					// summary counts {"children":12} the count is "12"; if the key is absent it is
					// "0".
					Counts = KindergartenService.DefinitionsFor(_guid).OfType<JObject>().Take(5)
						.Select(m => new SchoolCount(T(m.Value<string>("mk")!),
							summary["counts"]?[m.Value<string>("key")!]?.ToString() ?? "0")).ToArray();
					CountsChanged?.Invoke(this, Counts);
					return;
				}
				var data = await _service.ReadAsync();
				var counts = data.Counts;
				// Each total prefers the server's summary value and falls back to the loaded
				// list's size when that value is null. For example, with no Counts object, 3
				// loaded classes give "3".
				Counts = new[]
				{
					new SchoolCount(T("Учебни години"), (counts?.Academic_Years ?? data.Academic_Years.Count).ToString()),
					new SchoolCount(T("Паралелки"), (counts?.Classes ?? data.Classes.Count).ToString()),
					new SchoolCount(T("Предмети"), (counts?.Subjects ?? data.Subjects.Count).ToString()),
					new SchoolCount(T("Ученици"), (counts?.Students ?? data.Students.Count).ToString()),
					new SchoolCount(T("Вработени"), (counts?.Staff ?? data.Staff.Count).ToString())
				};
				CountsChanged?.Invoke(this, Counts);
			}
			catch (Exception ex)
			{
				// On failure, Counts keeps its previous value, CountsChanged is not raised, and a
				// localized error is shown instead.
				EditConflictPresentation.ClearSelection(this, ex);
				Status.Severity = InfoBarSeverity.Error;
				Status.Message = PortalErrorLocalization.Message(ex, _language);
				Status.IsOpen = true;
			}
			finally
			{
				_busy = false;
				RefreshButton.IsEnabled = true;
				LoadingRing.IsActive = false;
				LoadingRing.Visibility = Visibility.Collapsed;
				LoadingCard.IsLoading = false;
			}
		}
}
