/*
 * Small scope objects carry the state that event handlers and LINQ predicates need for the home
 * dashboard's metric lists and for admission records. Each holds a back-reference to the page,
 * directly or through a HomeDashboard scope, and its bound methods become button callbacks or
 * Where/Any filters. The metric path runs from MetricListScope.ShowAsync, which builds the panel,
 * to MetricResultsScope.Render, which fills it with cards, and then to MetricRowScope.EditAsync
 * for a single row. Admission scopes pass each action to page methods along with the back
 * delegate, so the detail view can return to where it was opened from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
	private sealed partial class MetricRowScope
	{
		internal async Task EditAsync()
		{
			// The record key is the scope prefix joined to the list's module. Only a non-null
			// result counts as a saved edit, and only then is the list reloaded.
			if (await view.list.scope.page.EditRecordAsync(view.list.scope.prefix + view.list.module, row, null, null, null) != null)
			{
				await view.list.scope.page.Run(view.list.ReloadAsync, true);
			}
		}
	}

	/// <summary>
	/// Predicate for entries that belong to a fixed group. Both sides are compared as strings, so
	/// numeric ids match their text form.
	/// </summary>
	private sealed class GroupEntryMatch
	{
		public JObject group;

		public HomeDashboard scope;

		internal bool Matches(JObject e)
		{
			return scope.page.F(e, "group_id") == group["id"].ToString();
		}
	}

	/// <summary>
	/// Inverse of GroupEntryMatch: finds the group whose id equals one entry's group_id.
	/// </summary>
	private sealed class EntryGroupMatch
	{
		public JObject entry;

		public HomeDashboard scope;

		internal bool Matches(JObject g)
		{
			return g["id"].ToString() == scope.page.F(entry, "group_id");
		}
	}

	private sealed class TermMatch
	{
		public JObject booking;

		public HomeDashboard scope;

		internal bool Matches(JObject t)
		{
			return t["id"].ToString() == scope.page.F(booking, "term_id");
		}
	}

	private sealed class EnrollmentMatch
	{
		public JObject booking;

		public HomeDashboard scope;

		internal bool Matches(JObject e)
		{
			return e["id"].ToString() == scope.page.F(booking, "enrollment_id");
		}
	}

	/// <summary>
	/// Filters bookings by day and optional status, and checks whether a booking has entries.
	/// </summary>
	private sealed class BookingFilter
	{
		public string status;

		public List<JObject> entries;

		public HomeDashboard scope;

		internal bool MatchesFilter(JObject r)
		{
			// When page.Center is set, every date passes. Otherwise the booking's date text must
			// begin with scope.today, so a date carrying a time suffix still matches that day.
			if (scope.page.Center || scope.page.F(r, "date").StartsWith(scope.today))
			{
				// A null status accepts any status.
				return status == null || scope.page.F(r, "status") == status;
			}
			return false;
		}

		internal bool HasEntry(JObject booking)
		{
			BookingEntryMatch match = new BookingEntryMatch();
			match.filter = this;
			match.booking = booking;
			// True if at least one entry's booking_id equals this booking's id. An empty entries
			// list gives false.
			return entries.Any(match.Matches);
		}
	}

	private sealed class BookingEntryMatch
	{
		public JObject booking;

		public BookingFilter filter;

		internal bool Matches(JObject e)
		{
			return filter.scope.page.F(e, "booking_id") == booking["id"].ToString();
		}
	}

	/// <summary>
	/// Holds one dashboard metric: its label, rows, module and the destination raised by OpenAsync.
	/// </summary>
	private sealed class MetricListScope
	{
		public string label;

		public List<JObject> rows;

		public string module;

		public string destination;

		public HomeDashboard scope;

		internal async Task ShowAsync()
		{
			MetricResultsScope view = new MetricResultsScope();
			view.list = this;
			// The view is remembered before the null check, so even a metric with no rows can be
			// restored later.
			scope.page.RememberView(RestoreAsync);
			if (rows == null)
			{
				return;
			}
			scope.page._records.Children.Clear();
			scope.page._tools.Children.Clear();
			scope.page._records.Children.Add(scope.page.Text(scope.page.T(label), 25.0));
			scope.page.ActionButton(scope.page._tools, "Освежи", RefreshAsync);
			scope.page.ActionButton(scope.page._tools, "Назад", scope.ReloadAsync);
			// Child rows are shown as cards with no search box.
			if (module == "children")
			{
				scope.page.RenderChildCards(rows, scope.prefix + module, ReloadAsync);
				return;
			}
			view.search = new TextBox
			{
				Header = scope.page.T("Пребарај")
			};
			scope.page._records.Children.Add(view.search);
			view.results = new StackPanel
			{
				Spacing = 12.0
			};
			scope.page._records.Children.Add(view.results);
			// Each keystroke rebuilds the whole results panel.
			view.search.TextChanged += view.OnSearchChanged;
			view.Render();
			await Task.CompletedTask;
		}

		/// <summary>
		/// Rebuilds the home page first, then re-runs the metric view registered under this label.
		/// If no view has that label, the page stays on home. ReloadAsync does the same.
		/// </summary>
		internal async Task RestoreAsync()
		{
			await scope.page.HomeAsync();
			if (scope.page._metricViews.TryGetValue(label, out Func<Task> metricView))
			{
				await metricView();
			}
		}

		internal async Task ReloadAsync()
		{
			await scope.page.HomeAsync();
			if (scope.page._metricViews.TryGetValue(label, out Func<Task> metricView))
			{
				await metricView();
			}
		}

		internal Task RefreshAsync()
		{
			return scope.page.Run(ReloadAsync, true);
		}

		internal Task RunShowAsync()
		{
			return scope.page.Run(ShowAsync, true);
		}

		/// <summary>
		/// Raises OpenRequested with the destination only if a handler is attached.
		/// </summary>
		internal Task OpenAsync()
		{
			scope.page.OpenRequested?.Invoke(scope.page, destination);
			return Task.CompletedTask;
		}
	}

	private sealed class MetricResultsScope
	{
		public StackPanel results;

		public TextBox search;

		public MetricListScope list;

		internal void Render()
		{
			results.Children.Clear();
			foreach (JObject row in list.rows.Where(Matches))
			{
				MetricRowScope edit = new MetricRowScope();
				edit.view = this;
				edit.row = row;
				StackPanel stackPanel = new StackPanel
				{
					Spacing = 8.0
				};
				// When title is empty, the first and last names are joined with a space instead.
				// If one of them is empty, a trailing or leading space remains.
				stackPanel.Children.Add(list.scope.page.Text(list.scope.page.F(edit.row, "title") == ""
					? string.Join(" ", list.scope.page.F(edit.row, "first_name"), list.scope.page.F(edit.row, "last_name"))
					: list.scope.page.F(edit.row, "title"), 18.0));
				// The amount line is added only for rows that carry _metricAmount.
				JToken amount = edit.row["_metricAmount"];
				if (amount != null)
				{
					stackPanel.Children.Add(list.scope.page.Text(list.scope.page.T(list.label) + ": " + $"{amount}", 15.0));
				}
				stackPanel.Children.Add(list.scope.page.FieldsView(edit.row["fields"] as JObject ?? new JObject()));
				list.scope.page.ActionButton(stackPanel, "Преглед / промена", edit.EditAsync);
				results.Children.Add(stackPanel);
			}
		}

		internal bool Matches(JObject r)
		{
			if (search.Text.Trim() != "")
			{
				// The trimmed query is matched, ignoring case, against the JSON text of fields.
				// Property names as well as values can therefore match. An empty query keeps every
				// row.
				return (r["fields"]?.ToString() ?? "").Contains(search.Text.Trim(), StringComparison.CurrentCultureIgnoreCase);
			}
			return true;
		}

		internal void OnSearchChanged(object sender, TextChangedEventArgs e)
		{
			Render();
		}
	}

	private sealed class AdmissionScope
	{
		public NativeWorkspacePage page;

		public long recordId;

		public Func<Task> back;

		public JObject row;

		public string kind;

		/// <summary>
		/// Fetches the admission by recordId and opens its detail view with the same back delegate.
		/// </summary>
		internal async Task LoadAsync()
		{
			JObject admission = await page._service.PortalAsync("admission_get", new JObject
			{
				["id"] = recordId
			});
			await page.AdmissionDetailAsync(admission, back);
		}

		internal Task EditAsync()
		{
			return page.AdmissionEditAsync(row, kind, null, null, back);
		}

		internal Task SubmitAsync()
		{
			return page.Run(SubmitCoreAsync, true);
		}

		internal async Task SubmitCoreAsync()
		{
			JObject admission = await page._service.PortalAsync("admission_submit", Request(row));
			await page.AdmissionDetailAsync(admission, back);
		}

		internal Task SignAsync()
		{
			return page.AdmissionDecisionAsync(row, "sign", back);
		}

		/// <summary>
		/// Opens a new annex: no existing row, with the current admission passed as the third
		/// argument.
		/// </summary>
		internal Task AnnexAsync()
		{
			return page.AdmissionEditAsync(null, "annex", row, null, back);
		}

		internal Task ShowHistoryAsync()
		{
			return page.HistoryAsync("admission_history", row);
		}

		internal Task PreviewAsync()
		{
			return page.PrintContractPdfAsync(row, false);
		}

		internal Task PrintAsync()
		{
			return page.PrintContractPdfAsync(row, true);
		}

		/// <summary>
		/// Without a back delegate, returns to the admissions list in the page's current mode.
		/// </summary>
		internal Task BackAsync()
		{
			return page.Run(back ?? ReturnToListAsync, true);
		}

		internal Task ReturnToListAsync()
		{
			return page.AdmissionsAsync(page._mode);
		}
	}

	/// <summary>
	/// Binds one decision action to an admission so that it can serve as a parameterless button
	/// callback.
	/// </summary>
	private sealed class AdmissionDecisionScope
	{
		public string action;

		public AdmissionScope admission;

		internal Task DecideAsync()
		{
			return admission.page.AdmissionDecisionAsync(admission.row, action, admission.back);
		}
	}

	private sealed partial class ShowAdmissionCases
	{
		public long id;

		public AdmissionScope admissionScope;

		public Func<Task> openAdmissionAction;

		internal Task RunOpenAdmissionAsync()
		{
			// The delegate is created once and cached in openAdmissionAction. If a delegate was
			// assigned there beforehand, that one runs instead.
			return admissionScope.page.Run(openAdmissionAction ?? (openAdmissionAction = OpenAdmissionAsync), true);
		}
	}
}
