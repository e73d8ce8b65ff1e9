/*
 * Holds the helper classes behind the lesson editor, the admission template editor and the
 * subject's lesson outline, each keeping a back reference to the page for service calls,
 * navigation and its shared _dirty flag. Editing handlers set _dirty, and a successful template
 * save clears it. Material and lesson lists are rebuilt from JSON rows, re-fetching from the
 * portal service after each change. Each lesson the outline opens is fetched in full before the
 * editor is shown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
	private sealed partial class LessonEditor
	{
		public Newtonsoft.Json.Linq.JObject row;

		public NativeWorkspacePage page;

		public NativeForm form;

		public NativeDocumentEditor editor;

		public StackPanel materialsHost;

		public bool readOnly;

		public Newtonsoft.Json.Linq.JObject fields;

		public ProgressRing saveProgress;

		public Button historyButton;

		public Button materialButton;

		public TextChangedEventHandler textChangedHandler;

		public SelectionChangedEventHandler selectionChangedHandler;

		public Func<Task> printHistoryAction;

		public Func<Task> cachedAction;

		internal ValueTuple<string, string> ToIdTitle(JObject t)
		{
			// Assumes the row has an "id"; the title goes through page.F rather than direct
			// indexing.
			return new ValueTuple<string, string>(t["id"].ToString(), page.F(t, "title"));
		}

		/// <summary>
		/// Lays out the named form inputs side by side in one grid row, each column sized by its
		/// star weight; for example ("title", 2), ("kind", 1) gives title two thirds of the width.
		/// </summary>
		internal void AddRow(Panel host, params (string, double)[] columns)
		{
			Grid grid = new Grid
			{
				ColumnSpacing = 12.0
			};
			foreach ((string name, double width) in columns)
			{
				// Names with no matching input are skipped, so no empty column is left behind and
				// later inputs shift left.
				if (form.Inputs.TryGetValue(name, out Control control))
				{
					// The column index is taken before the definition is added, so it equals the
					// new column's position.
					Grid.SetColumn(control, grid.ColumnDefinitions.Count);
					grid.ColumnDefinitions.Add(new ColumnDefinition
					{
						Width = new GridLength(width, GridUnitType.Star)
					});
					grid.Children.Add(control);
				}
			}
			// A row where none of the names matched adds nothing to the host.
			if (grid.Children.Count > 0)
			{
				host.Children.Add(grid);
			}
		}

		internal void MarkDirty(object sender, EventArgs e)
		{
			page._dirty = true;
		}

		internal void OnTextChanged(object sender, TextChangedEventArgs e)
		{
			page._dirty = true;
		}

		internal void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			page._dirty = true;
		}

		internal async Task ReloadMaterialsAsync()
		{
			JObject lesson = await page._service.PortalAsync("center_lesson_get", new JObject
			{
				["id"] = row["id"]
			});
			// Only the materials are replaced, so other edits held in row survive the reload; a
			// missing list becomes an empty array and renders nothing.
			row["materials"] = lesson["materials"]?.DeepClone() ?? new JArray();
			RenderMaterials();
		}

		internal void RenderMaterials()
		{
			// Rebuilt from scratch on every call, so repeated calls never duplicate entries.
			materialsHost.Children.Clear();
			using IEnumerator<JObject> enumerator = System.Linq.Enumerable.OfType<JObject>(NativeWorkspacePage.Items(row, "materials")).GetEnumerator();
			while (enumerator.MoveNext())
			{
				JObject material = enumerator.Current;
				StackPanel stackPanel = new StackPanel
				{
					Spacing = 8.0
				};
				stackPanel.Children.Add(page.Text(page.F(material, "title"), 18.0));
				stackPanel.Children.Add(page.Text(page.F(material, "kind"), 15.0));
				// ReloadMaterialsAsync is passed as the callback, so the list is re-fetched and
				// redrawn after the material dialog finishes.
				page.ActionButton(stackPanel, "Преглед / промена", () => page.MaterialAsync(row, material, readOnly, ReloadMaterialsAsync));
				materialsHost.Children.Add(stackPanel);
			}
		}

		internal Task PrintHistoryAsync()
		{
			// The delegate is created once and cached, so every call hands page.Run the same
			// instance.
			return page.Run(printHistoryAction ?? (printHistoryAction = HistoryAsync), false);
		}

		internal Task HistoryAsync()
		{
			return page.HistoryAsync("history", row, "ec_lessons");
		}

		internal Task AddMaterialAsync()
		{
			// A null material with readOnly false opens the dialog for a new material.
			return page.MaterialAsync(row, null, false, ReloadMaterialsAsync);
		}

		internal Task ReloadLessonsAsync()
		{
			return page.SubjectLessonsAsync(page._subjectId);
		}
	}

	private sealed partial class TemplateEditor
	{
		internal Task InsertPlaceholder()
		{
			if (placeholders.SelectedItem is ComboBoxItem { } item && item.Tag is JObject { } placeholder)
			{
				// The "mk" value is used as the label when present, otherwise the key serves as
				// both.
				editor.InsertField(placeholder.Value<string>("key"), placeholder.Value<string>("mk") ?? placeholder.Value<string>("key"));
			}
			return Task.CompletedTask;
		}

		internal async Task AddCustomFieldAsync()
		{
			NativeForm fieldForm = new NativeForm(page._language);
			fieldForm.Text("key", "Ознака на полето (латиница)", "", true, false, false);
			fieldForm.Text("label", "Назив", "", true, false, false);
			await page.EditAsync("Дополнително поле", fieldForm, insertFieldAction ?? (insertFieldAction = InsertCustomFieldAsync), "Зачувај", false, 360.0);
		}

		internal Task InsertCustomFieldAsync(JObject values)
		{
			// The prefix is added before validation: "grade_1" becomes "custom_grade_1" and
			// passes, while "Grade" or an empty key fails the pattern and throws.
			string key = "custom_" + values.Value<string>("key");
			if (!Regex.IsMatch(key, "^custom_[a-z0-9_]{1,50}$"))
			{
				throw new InvalidOperationException(page.T("Користете мали латинични букви, бројки и долна црта."));
			}
			editor.InsertField(key, values.Value<string>("label"));
			return Task.CompletedTask;
		}

		internal Task SaveAsync()
		{
			return page.Run(saveAction ?? (saveAction = SaveCoreAsync), true);
		}

		internal async Task SaveCoreAsync()
		{
			JObject values = form.Values();
			// Starts from the request built from the current row, then overwrites the edited
			// fields.
			JObject request = NativeWorkspacePage.Request(row);
			request["name"] = values["name"];
			request["language"] = values["language"];
			// The "active" choice is stored as a boolean: only "yes" gives true.
			request["active"] = form.Value("active") == "yes";
			request["document"] = editor.Document;
			// The response replaces row, so a later save is built from what the server returned
			// rather than the stale copy.
			row = await page._service.PortalAsync("admission_template_save", request);
			// These run only if the save call returned, so a failed save leaves the editor and
			// page marked as changed.
			editor.MarkSaved();
			page._dirty = false;
		}

		internal Task PrintAsync()
		{
			return page.PrintNativeAsync(NativeDocumentSchema.ForPrint(editor.Document, form.Value("name"), form.Value("language"), null));
		}

		internal async Task BackAsync()
		{
			if (await page.ConfirmDiscardAsync())
			{
				page._dirty = false;
				await page.Run(page.TemplatesAsync, true);
			}
		}

		internal async Task LoadAsync()
		{
			// A positive id loads the stored template; a new template (id 0 or less) is edited
			// from a copy of the local row.
			JObject template = ((row.Value<long>("id") > 0L) ? (await page._service.PortalAsync("admission_template_get", new JObject
			{
				["id"] = row["id"]
			})) : ((JObject)row.DeepClone()));
			JObject options = await page._service.PortalAsync("admission_template_page", null);
			await page.TemplateEditorAsync(template, options);
		}
	}

	private sealed class LessonOutline
	{
		public NativeWorkspacePage page;

		public long subjectId;

		public JObject data;

		public StackPanel outline;

		public TextBox search;

		internal Task ReloadAsync()
		{
			return page.SubjectLessonsAsync(subjectId);
		}

		internal Task NewTopicAsync()
		{
			return page.TopicEditAsync(null);
		}

		internal Task NewLessonAsync()
		{
			// A new lesson starts as an unsaved draft with id and revision 0, tied to this subject
			// through a string subject_id field.
			JObject lesson = new JObject();
			lesson["id"] = 0;
			lesson["revision"] = 0;
			lesson["state"] = "draft";
			lesson["fields"] = new JObject { ["subject_id"] = subjectId.ToString() };
			return page.LessonEditorAsync(lesson, data);
		}

		internal async void OnBackClick(object sender, RoutedEventArgs e)
		{
			// The handler is read into a local before the null check and then awaited; async void
			// is needed because this is an event handler.
			Func<Task> childDossierBackRequested = page.ChildDossierBackRequested;
			if (childDossierBackRequested != null)
			{
				await childDossierBackRequested();
			}
		}

		internal Task BackToLessonsAsync()
		{
			return page.Run(page.LessonsAsync, true);
		}

		internal void RenderOutline()
		{
			outline.Children.Clear();
			List<JObject> list = Enumerable.ToList(Enumerable.OfType<JObject>(NativeWorkspacePage.Items(data, "topics")));
			// Adds a placeholder topic with id 0 that collects lessons without a topic, since a
			// missing or unparsable topic_id parses to 0.
			list.Add(new JObject
			{
				["id"] = 0,
				["fields"] = new JObject
				{
					["title"] = page.T("Без тема")
				}
			});
			string term = search.Text.Trim();
			foreach (JObject topic in list)
			{
				// While searching, a lesson is kept if its own title or its topic's title contains
				// the term, ignoring case; a matching topic title therefore keeps all its lessons.
				JObject[] lessons = Enumerable.ToArray(Enumerable.Where(Enumerable.OfType<JObject>(NativeWorkspacePage.Items(data, "lessons")), (JObject l) => (long.TryParse(page.F(l, "topic_id"), out long result) ? result : 0) == topic.Value<long>("id") && (term == "" || page.F(l, "title").Contains(term, StringComparison.CurrentCultureIgnoreCase) || page.F(topic, "title").Contains(term, StringComparison.CurrentCultureIgnoreCase))));
				// With a search term, topics with no matching lessons are hidden; without one,
				// every topic is shown, even empty ones.
				if (term != "" && lessons.Length == 0)
				{
					continue;
				}
				StackPanel stackPanel = new StackPanel
				{
					Spacing = 8.0
				};
				Microsoft.UI.Xaml.Controls.Expander expander = new Microsoft.UI.Xaml.Controls.Expander
				{
					Header = page.F(topic, "title") + " · " + lessons.Length,
					Content = stackPanel,
					HorizontalAlignment = HorizontalAlignment.Stretch,
					IsExpanded = (term != "" || (page._navigation.SubjectId > 0 && lessons.Length != 0))
				};
				outline.Children.Add(expander);
				// The placeholder topic has no edit button.
				if (topic.Value<long>("id") > 0)
				{
					page.ActionButton(stackPanel, "Уреди тема", () => page.TopicEditAsync(topic));
				}
				foreach (JObject lessonRow in lessons)
				{
					page.ActionButton(stackPanel, page.F(lessonRow, "title"), () => page.Run(async delegate
					{
						// The outline row is only a summary, so the full lesson is fetched before
						// the editor opens.
						JObject lesson = await page._service.PortalAsync("center_lesson_get", new JObject
						{
							["id"] = lessonRow["id"]
						});
						await page.LessonEditorAsync(lesson, data);
					}, true));
				}
			}
		}

		internal void OnSearchChanged(object sender, TextChangedEventArgs e)
		{
			// The whole outline is rebuilt on every text change.
			RenderOutline();
		}
	}
}
