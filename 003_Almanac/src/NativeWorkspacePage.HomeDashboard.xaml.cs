/*
 * Holds the helper objects behind the workspace page's home dashboard and its identity-linking
 * form. IdentityLinkForm fills entity and user pickers from the loaded data, then sends a link
 * request and reloads the identities list. HomeDashboard loads each module's rows into a shared
 * `sources` map, where null means unavailable, derives today's metrics from those rows and builds
 * the home cards. The small match classes carry the state their predicates need.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Text.Json;
using System.Security;
using System.Media;
using System.Web;
using Newtonsoft.Json.Linq;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.Windows.AppNotifications;
using WinRT.Interop;
using Windows.Foundation;
using Windows.Media.Playback;
using Windows.Media.Core;
using Windows.Graphics.Display;
using Windows.Storage;
using Windows.System;

namespace Almanac;

public sealed partial class NativeWorkspacePage {
    private sealed class IdentityLinkForm {
        public NativeForm form;
        public JObject data;
        public JObject[] users;
        public NativeWorkspacePage page;
        public SchoolModuleNavigation navigation;
        public Func<Task> linkAction;
        /// <summary>
        /// Maps the chosen kind to a collection: "teacher" maps to staff, "student" to students,
        /// and any other value to guardians. Entity labels use `name`, or else first and last name,
        /// followed by " (#id)". Users are offered only when their role equals the school role for
        /// that kind.
        /// </summary>
        internal void LoadChoices() {
            string selectedKind = form.Value("kind");
            string collection;
            switch (selectedKind) {
                case "teacher":
                    collection = "staff";
                    break;
                case "student":
                    collection = "students";
                    break;
                default:
                    collection = "guardians";
                    break;
            }
            JObject[] entities = NativeWorkspacePage.Items(data, collection).OfType<JObject>().ToArray();
            ProfileLinkSelection.RequireUnique(entities, "id");
            form.SetChoices("entity", entities.Select(r => (r["id"].ToString(), (r.Value<string>("name") ?? string.Join(" ", r.Value<string>("first_name"), r.Value<string>("last_name"))) + " (#" + r["id"]?.ToString() + ")")), "");
            form.SetChoices("userId", users.Where(r => r.Value<int>("role") == ProfileLinkSelection.SchoolRole(selectedKind)).Select(r => (r["userId"].ToString(), $"{r["name"]} ({r["username"]}) · #{r["userId"]}")), "");
        }

        internal void OnKindChanged(object a, SelectionChangedEventArgs b) => LoadChoices();

        /// <summary>
        /// The delegate is built on the first call and reused through `??=`. The guard throws when
        /// the user is not an admin, the page is disposed, or the page has moved to a different
        /// navigation since the form was made.
        /// </summary>
        internal Task LinkAsync() => page.Run(linkAction??=async()=>{
    if (!page.Admin || page._disposed || !ReferenceEquals(navigation, page._navigation)) throw new DesktopAccessException();
    var values=form.Values();
    var match=new IdentityLinkMatch{values=values,owner=this};
    // The chosen user must still be one of the loaded users and have the role that fits the
    // current kind. This check runs before any request is sent.
    if(!users.Any(match.Matches)) throw new AlmanacValueException(false);
    // Any failure inside the try clears the record list and is rethrown. That includes an empty
    // entity choice, which makes `long.Parse` throw.
    form.IsHitTestVisible=false;try {
    await AlmanacApiClient.SendAsync(navigation.User,"almanac.identity.link",new{companyGuid=navigation.School.Company_ID,userId=long.Parse(values.Value<string>("userId")),entityKind=form.Value("kind"),entityId=long.Parse(form.Value("entity"))});
    await page.IdentitiesAsync();} catch { page._records.Children.Clear(); throw; }
},true);
    }
    private sealed class IdentityLinkMatch {
        public JObject values;
        public NativeWorkspacePage.IdentityLinkForm owner;
        /// <summary>
        /// Compares user ids as strings and requires the role that fits the kind currently selected
        /// on the owner's form.
        /// </summary>
        internal bool Matches(JObject r) => r["userId"].ToString() == values.Value<string>("userId")&&r.Value<int>("role") == ProfileLinkSelection.SchoolRole(owner.form.Value("kind"));
    }private sealed class HomeDashboard {
        public NativeWorkspacePage page;
        public TextBox search;
        public ComboBox period;
        public string prefix;
        /// <summary>
        /// Keyed by source name. A null list means the module is absent or its load failed. Cards
        /// and counts then show "—" instead of a number.
        /// </summary>
        public Dictionary<string, List<JObject>> sources;
        /// <summary>
        /// Keeps only the first load failure.
        /// </summary>
        public Exception listingError;
        public string today;
        public List<JObject> todayTerms;
        public List<JObject> bookings;
        public FlowPanel cards;
        public Func<JObject, string> entryChildId;
        internal void OnSearchChanged(object a, TextChangedEventArgs b) => page.FilterHomeCards(search.Text);

        internal void RefreshNavigation() {
            page.HomeNavigation();
            page.FilterHomeCards(search.Text);
        }

        /// <summary>
        /// Stores the chosen year tag, or "" when nothing is selected, then rebuilds the whole
        /// dashboard.
        /// </summary>
        internal bool IsSelectedYear(ComboBoxItem i) => i.Tag.ToString()==page._year;internal async void OnPeriodChanged(object a,SelectionChangedEventArgs b) {page._year=(period.SelectedItem as ComboBoxItem)?.Tag?.ToString()??"";await page.Run(page.HomeAsync,true);}
        /// <summary>
        /// Fetches only when the profile's modules include `prefix + key`. Children, staff and
        /// guardians are fetched without a year, and every other source uses the selected year.
        /// </summary>
        internal async Task LoadSourceAsync(string key) {
            List<JObject> result = null;
            var match = new ModuleKeyMatch{key=key,owner=this};
            try { if(NativeWorkspacePage.Items(page._profile,"modules").OfType<JObject>().Any(match.Matches)) result=await page.AllAsync(prefix+key,key is "children" or "staff" or "guardians"?"":page._year); }
            catch(Exception catchFailure) { lock(sources) listingError??=catchFailure; }
            lock(sources) sources[key]=result;
        }
        /// <summary>
        /// Passes null through, so an unavailable source stays unavailable.
        /// </summary>
        internal List<JObject> Filter(string source, Func<JObject,bool> test) {List<JObject> rows=sources[source];return rows==null?null:rows.Where(test).ToList();}
        /// <summary>
        /// Returns null if any reference has an empty child id or an id not found among the
        /// children. Example: child ids 4, 4 and 7 give the set {4, 7}. If child 7 is missing, the
        /// result is null rather than a list with only child 4.
        /// </summary>
        internal List<JObject> ChildrenOf(List<JObject> references) {
            if(references==null||sources["children"]==null)return null;
            string[] ids=references.Select<JObject,string>(ChildIdOf).Distinct().ToArray();
            return ids.Any<string>(id=>id==""||!sources["children"].Any<JObject>(c=>c["id"].ToString()==id))?null:sources["children"].Where<JObject>(c=>ids.Contains<string>(c["id"].ToString())).ToList();
        }

        internal string ChildIdOf(JObject r) => page.F(r,"child_id");

        /// <summary>
        /// Outside Center mode only the active status counts. In Center mode the start and end
        /// dates must also bracket today, and an empty bound is open. Dates are compared as ordinal
        /// strings, so this holds only for a fixed-width format such as yyyy-MM-dd.
        /// </summary>
        internal bool IsCurrentEnrollment(JObject r) => page.F(r,"status")=="active"&&(!page.Center||((page.F(r,"start_date")==""||string.CompareOrdinal(page.F(r,"start_date"),today)<=0)&&(page.F(r,"end_date")==""||string.CompareOrdinal(page.F(r,"end_date"),today)>=0)));

        /// <summary>
        /// Uses a prefix match, so date values that carry a time part after today's date still
        /// match.
        /// </summary>
        internal bool IsTodayActive(JObject r) => page.F(r,"date").StartsWith(today)&&page.F(r,"status")!="cancelled";

        internal bool IsBookedToday(JObject r) => page.F(r,"status")=="booked"&&todayTerms.Any(t=>t["id"].ToString()==page.F(r,"term_id"));
        /// <summary>
        /// If any row has no matching enrollment, the result is null. Otherwise the children are
        /// found through the child ids on the enrollments.
        /// </summary>
        internal List<JObject> BookedChildren(List<JObject> rows) {
            if(rows==null||sources["enrollments"]==null)return null;
            var enrollments=rows.Select(EnrollmentFor).ToArray();
            return enrollments.Any(e=>e==null)?null:ChildrenOf(enrollments.Select(e=>e).ToList());
        }
        /// <summary>
        /// A row matches on same student and same term, and either both company ids null or
        /// equal company and school ids.
        /// </summary>
        internal JObject EnrollmentFor(JObject b) => sources["enrollments"].FirstOrDefault(e=>page.F(e,"student_id")!=""&&page.F(e,"student_id")==page.F(b,"student_id")&&page.F(e,"term_id")==page.F(b,"term_id")&&(!((long?)e["company_id"]).HasValue&&!((long?)b["company_id"]).HasValue||((long?)e["company_id"])==((long?)b["company_id"])&&((long?)e["school_id"])==((long?)b["school_id"])));
        internal List<JObject> ChildrenWithStatus(string status) {
            List<JObject> entries=Filter("attendance",s=> page.F(s,"date").StartsWith(today)&&page.F(s,"status")==status);
            // In Center mode the attendance rows only decide availability: null rows, or null
            // bookings, give null. Otherwise the children come from the booked bookings.
            if(!page.Center)return ChildrenOf(entries);if(entries==null||bookings==null)return null;
            return BookedChildren(bookings.Where(r=>page.F(r,"status")=="booked").ToList());
        }
        internal void AddCard(string label, string module, List<JObject> rows, long? total = null, string destination = null) {
            StackPanel panel=new StackPanel{Spacing=8};Grid top=new Grid{ColumnSpacing=12};top.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});top.ColumnDefinitions.Add(new ColumnDefinition{Width=GridLength.Auto});
            // The count is "—" for unavailable rows; otherwise an explicit total overrides the row
            // count.
            TextBlock count=page.Text(rows==null?"—":(total??rows.Count).ToString(),30);count.IsTextSelectionEnabled=false;top.Children.Add(count);FontIcon icon=page.HomeGlyph(HomeModuleGlyph(module));Grid.SetColumn(icon,1);top.Children.Add(icon);
            TextBlock title=page.Text(page.T(label),14);title.IsTextSelectionEnabled=false;panel.Children.Add(top);panel.Children.Add(title);
            // The card is disabled only when there are no rows and no destination. For unavailable
            // data the automation name carries the translated notice instead of a count.
            HomeCardButton card=new HomeCardButton {Content=panel,Width=200,MinHeight=112,HorizontalContentAlignment=HorizontalAlignment.Stretch,Padding=new Thickness(18),CornerRadius=new CornerRadius(12),IsEnabled=rows!=null||destination!=null};card.Tag=(title,title.Text);AutomationProperties.SetName(card,page.T(label)+": "+(rows==null?page.T("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување."):(total??rows.Count).ToString()));
            // Without a destination, the card opens an in-page list that is also registered under
            // its label. With a destination, that destination is recorded and the card opens it.
            var metric=new MetricListScope{label=label,rows=rows,module=module,destination=destination,scope=this};if(destination==null){page._metricViews[label]=metric.ShowAsync;page.BindHomeCardActivation(card,metric.RunShowAsync);}else{page._homeMetricDestinations.Add(destination);page.BindHomeCardActivation(card,()=>page.Run(metric.OpenAsync,true));}
            cards.Children.Add(card);
        }

        internal Task ReloadAsync() => page.Run(page.HomeAsync,true);

        internal bool IsWaiting(JObject r) => page.F(r,"status")=="waiting";

        internal string EntryChildId(JObject e) => page.F(e,"child_id");

        /// <summary>
        /// A missing groups source counts as empty, so every entry then counts as ungrouped.
        /// CountOf gives the portfolio label to any key it does not list, and shows "—" for a null
        /// or absent source.
        /// </summary>
        internal bool IsUngrouped(JObject e) => page.F(e,"child_id")==""||!(sources["groups"] ?? new List<JObject>()).Any<JObject>(g=>g["id"].ToString()==page.F(e,"group_id"));internal SchoolCount CountOf(string k) {string metric = page.T(k is "children" ? "Деца" : k is "groups" ? "Групи" : k is "enrollments" ? "Запишувања" : k is "guardians" ? "Родители / старатели" : k is "staff" ? "Наставници" : "Портфолија");List<JObject> rows = sources.GetValueOrDefault<string, List<JObject>>(k);return new SchoolCount(metric, rows?.Count.ToString()??"—");}
    }
    private sealed class ModuleKeyMatch {
        public string key;
        public NativeWorkspacePage.HomeDashboard owner;
        /// <summary>
        /// Module keys in the profile carry the dashboard's prefix, so the plain source key is
        /// prefixed before comparing.
        /// </summary>
        internal bool Matches(JObject m) => m.Value<string>("key") == owner.prefix + key;
    }
    private sealed partial class RowAction {
        public JObject row;
        public AdmissionScope owner;
    }
}
