/*
 * Declares small nested types for the page: immutable records that carry navigation, backup-panel
 * and child-section data, and a button subclass for home cards. The records use value equality, so
 * two instances with equal fields compare equal and hash alike. The button applies a shared
 * application style and a fixed cursor when it is constructed, so no per-instance setup is needed.
 */
using System;
using System.Buffers.Binary;
using System.Drawing.Printing;
using System.Linq.Expressions;
using System.Net.Http;
using System.Reflection;
using System.Security.Cryptography;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Windowing;
using Microsoft.UI.Composition;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Shapes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WinRT.Interop;
using Windows.Globalization;
using Windows.Graphics;
using Windows.Graphics.Printing;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.AccessCache;
using Windows.Storage.Pickers;
using Windows.Storage.Streams;
using Windows.Services.Maps;
using Windows.System;
using CalendarDatePicker   = Microsoft.UI.Xaml.Controls.CalendarDatePicker;
using CalendarView         = Microsoft.UI.Xaml.Controls.CalendarView;
using ComboBox             = Microsoft.UI.Xaml.Controls.ComboBox;
using ComboBoxItem         = Microsoft.UI.Xaml.Controls.ComboBoxItem;
using CalendarViewSelectionMode = Microsoft.UI.Xaml.Controls.CalendarViewSelectionMode;
using DatePicker           = Microsoft.UI.Xaml.Controls.DatePicker;
using DatePickerFlyout     = Microsoft.UI.Xaml.Controls.DatePickerFlyout;
using DatePickerFlyoutPresenter = Microsoft.UI.Xaml.Controls.DatePickerFlyoutPresenter;
using DatePickerValueChangedEventArgs = Microsoft.UI.Xaml.Controls.DatePickerValueChangedEventArgs;
using Grid                 = Microsoft.UI.Xaml.Controls.Grid;
using NumberBox            = Microsoft.UI.Xaml.Controls.NumberBox;
using ProgressRing         = Microsoft.UI.Xaml.Controls.ProgressRing;
using SelectionChangedEventHandler = Microsoft.UI.Xaml.Controls.SelectionChangedEventHandler;
using TextBox              = Microsoft.UI.Xaml.Controls.TextBox;
using TimePicker           = Microsoft.UI.Xaml.Controls.TimePicker;
using TimePickerFlyout     = Microsoft.UI.Xaml.Controls.TimePickerFlyout;
using TimePickerFlyoutPresenter = Microsoft.UI.Xaml.Controls.TimePickerFlyoutPresenter;
using TimePickerValueChangedEventArgs = Microsoft.UI.Xaml.Controls.TimePickerValueChangedEventArgs;
using BindingMode          = Microsoft.UI.Xaml.Data.BindingMode;
using DataTemplate         = Microsoft.UI.Xaml.DataTemplate;
using Thickness            = Microsoft.UI.Xaml.Thickness;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// Pairs a mode string with an asynchronous callback; calling Restore produces a Task, so a
    /// caller can await it to bring that location back.
    /// </summary>
    private sealed record ForwardLocation(string Mode, Func<Task> Restore);

    private sealed partial record BackupPanelKey(string Id);

    /// <summary>
    /// Describes one child section by its module, parent, reference, title and glyph strings;
    /// Shared defaults to false when a caller omits it.
    /// </summary>
    private sealed record ChildSection(
        string Module,
        string Parent,
        string Reference,
        string Title,
        string Glyph,
        bool Shared = false);

    /// <summary>
    /// Button used for home cards that sets its look and cursor itself, so callers only need to add
    /// content and handlers.
    /// </summary>
    internal sealed class HomeCardButton : Button
    {
        public HomeCardButton()
        {
            // Looks up the style by key in the application-wide resources; the cast fails if that
            // resource is not a Style.
            Style = (Style)Application.Current.Resources["AlmanacCardButtonStyle"];
            // ProtectedCursor is settable only from a subclass, which is one reason this type
            // derives from Button; here it fixes an arrow cursor over the card.
            ProtectedCursor = InputSystemCursor.Create(InputSystemCursorShape.Arrow);
        }
    }
}
