/*
 * Edits one school's contact details, registration numbers and logo in its own window, then sends
 * them through SchoolService and copies the saved values back into the school record. The
 * constructor fills the inputs from the school record and its Company, applies localized text,
 * sizes the window and wires the caption buttons. Picking a logo goes through a file picker and an
 * image editor, and the result is stored as text in _logoData for preview and saving. Saving
 * validates the short name, locks the form with SetBusy while the service call runs, and shows
 * failures in the Status bar. _isBusy is shared by every handler to block re-entry and closing
 * while a save is in progress.
 */
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Root.WinUI.Controls;
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.Storage.Streams;
using WinRT.Interop;

namespace Almanac
{
    public sealed partial class SchoolSettingsWindow : Window
    {
        private readonly root.User _user;
        private readonly root.User_Connection _school;
        private readonly TranslateX.LanguageX _language;
        private readonly SchoolService _schoolService = new();
        /// <summary>
        /// Current logo as base64 or a data URI; empty means no logo. It is filled from the school
        /// record, replaced by the image editor's result and sent unchanged on save.
        /// </summary>
        private string _logoData = string.Empty;
        /// <summary>
        /// Set only through SetBusy; when true, the logo, save and close handlers return without
        /// acting.
        /// </summary>
        private bool _isBusy;

        public SchoolSettingsWindow(root.User user, root.User_Connection school, TranslateX.LanguageX language, ElementTheme theme)
        {
            _user = user;
            _school = school;
            _language = language;
            // Named elements such as Surface and TitleBox exist only after InitializeComponent, so
            // it must run before any of them is touched.
            InitializeComponent();
            Surface.RequestedTheme = theme;
            Surface.FlowDirection = language == TranslateX.LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
            AppWindow.SetIcon(Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico"));
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(TitleBox.DragRegion);
            TitleBox.UpdateCaptionInset(138);
            // The system border stays but its title bar is hidden, because content is drawn into
            // the title bar area instead.
            if (AppWindow.Presenter is OverlappedPresenter presenter)
            {
                presenter.SetBorderAndTitleBar(true, false);
                presenter.IsResizable = true;
                presenter.IsMaximizable = true;
            }

            PopulateFields();
            // The Periods button is shown and wired only for companies that KindergartenService
            // treats as education centers; otherwise it keeps its default visibility.
            if (KindergartenService.IsEducationCenter(school.Company_ID))
            {
                PeriodsButton.Visibility = Visibility.Visible;
                PeriodsButton.Content = KindergartenService.Translate("Периоди", language);
                PeriodsButton.Click += async (_, _) =>
                {
                    // Disabling the button while the dialog runs stops a second click from opening
                    // another one; finally re-enables it even after an error.
                    PeriodsButton.IsEnabled = false;
                    try
                    {
                        await CenterPeriodDialogs.ManageAsync(new KindergartenService(_user, _school), Surface.XamlRoot,
                            Surface.ActualTheme, _language);
                    }
                    catch (Exception ex)
                    {
                        // A failure is passed to EditConflictPresentation.ClearSelection and its
                        // translated message is then shown in a simple dialog, so the exception
                        // never leaves the handler.
                        EditConflictPresentation.ClearSelection(this, ex);
                        await new ContentDialog
                        {
                            XamlRoot = Surface.XamlRoot,
                            RequestedTheme = Surface.ActualTheme,
                            Content = KindergartenService.Translate(ex.Message, _language),
                            CloseButtonText = KindergartenService.Translate("Затвори", _language)
                        }.ShowAsync();
                    }
                    finally
                    {
                        PeriodsButton.IsEnabled = true;
                    }
                };
            }
            ApplyLanguage();
            ResizeAndCenter();
            // Keeps the maximize glyph and caption in sync when the presenter changes by means
            // other than the maximize button.
            AppWindow.Changed += AppWindow_Changed;
        }

        /// <summary>
        /// Each field takes the school's own value first and falls back to its Company's value,
        /// because FirstText skips null and blank entries. Fields that exist only on Company read
        /// it directly and become empty when Company is null.
        /// </summary>
        private void PopulateFields()
        {
            ShortNameBox.Text = FirstText(_school.Short_Name, _school.Company?.Short_Name);
            WholeNameBox.Text = _school.Company?.Whole_Name ?? string.Empty;
            PhoneBox.Text = FirstText(_school.Phone, _school.Company?.Phone);
            EmailBox.Text = FirstText(_school.Mail, _school.Company?.EMail);
            AddressBox.Text = FirstText(_school.Address, _school.Company?.Address);
            NumberBox.Text = _school.Company?.Number ?? string.Empty;
            CityBox.Text = FirstText(_school.City, _school.Company?.City);
            RegistrationNumberBox.Text = _school.Company?.PID ?? string.Empty;
            TaxNumberBox.Text = _school.Company?.Tax_Number ?? string.Empty;
            _logoData = FirstText(_school.Logo, _school.Company?.Image_Data);
            RefreshLogoPreview();
        }

        private void ApplyLanguage()
        {
            Title = TitleBox.Title = LocalizationService.Get(_language, "SchoolSettings");
            // The subtitle falls back from short name to database name to the localized word for
            // school.
            TitleBox.Subtitle = FirstText(_school.Short_Name, _school.Database, LocalizationService.Get(_language, "School"));
            HeadingText.Text = LocalizationService.Get(_language, "SchoolSettings");
            DescriptionText.Text = LocalizationService.Get(_language, "SchoolSettingsDescription");
            LogoTitleText.Text = LocalizationService.Get(_language, "Logo");
            SelectLogoButton.Content = LocalizationService.Get(_language, "SelectLogo");
            ShortNameBox.Header = LocalizationService.Get(_language, "ShortName");
            WholeNameBox.Header = LocalizationService.Get(_language, "WholeName");
            PhoneBox.Header = LocalizationService.Get(_language, "Phone");
            EmailBox.Header = LocalizationService.Get(_language, "Email");
            CityBox.Header = LocalizationService.Get(_language, "City");
            AddressBox.Header = LocalizationService.Get(_language, "Address");
            NumberBox.Header = LocalizationService.Get(_language, "Number");
            RegistrationNumberBox.Header = LocalizationService.Get(_language, "RegistrationNumber");
            TaxNumberBox.Header = LocalizationService.Get(_language, "TaxNumber");
            CancelButton.Content = LocalizationService.Get(_language, "Cancel");
            // Called again from SetBusy so the save caption switches between "Save" and "Saving"
            // as the busy state changes.
            SaveButton.Content = LocalizationService.Get(_language, _isBusy ? "Saving" : "Save");
            SetCaption(MinimizeButton, LocalizationService.Get(_language, "Minimize"));
            SetCaption(CloseButton, LocalizationService.Get(_language, "Close"));
            UpdateMaximizeButton();
        }

        private async void SelectLogo_Click(object sender, RoutedEventArgs e)
        {
            if (_isBusy)
            {
                return;
            }

            var picker = new FileOpenPicker
            {
                SuggestedStartLocation = PickerLocationId.PicturesLibrary,
                ViewMode = PickerViewMode.Thumbnail
            };
            // Only these image extensions are offered in the picker.
            foreach (var extension in new[] { ".png", ".jpg", ".jpeg", ".bmp" })
            {
                picker.FileTypeFilter.Add(extension);
            }
            // In a desktop WinUI window the picker must be tied to the window handle before it can
            // be shown.
            InitializeWithWindow.Initialize(picker, WindowNative.GetWindowHandle(this));
            var file = await picker.PickSingleFileAsync();
            // A cancelled picker returns null and leaves the current logo unchanged.
            if (file is null)
            {
                return;
            }

            try
            {
                var logo = await ImageEditorWindow.EditAsync(file, _language, Surface.ActualTheme);
                // A null result from the editor also means no change, so _logoData is replaced
                // only when an edited image comes back.
                if (logo is null)
                {
                    return;
                }

                _logoData = logo;
                await LoadLogoImageAsync(_logoData);
                // A successful pick closes any earlier error shown in Status.
                Status.IsOpen = false;
            }
            catch (Exception ex)
            {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(LocalizationService.Get(_language, "LogoReadFailed") + " " + ex.Message, true);
            }
        }

        private async void Save_Click(object sender, RoutedEventArgs e)
        {
            if (_isBusy)
            {
                return;
            }

            // Only the short name is required; every value is trimmed before it is sent.
            var shortName = ShortNameBox.Text.Trim();
            if (string.IsNullOrWhiteSpace(shortName))
            {
                ShowStatus(LocalizationService.Get(_language, "SchoolNameRequired"), true);
                ShortNameBox.Focus(FocusState.Programmatic);
                return;
            }

            SetBusy(true);
            Status.IsOpen = false;
            try
            {
                var update = new root.Update_Company_Data
                {
                    Short_Name = shortName,
                    Whole_Name = WholeNameBox.Text.Trim(),
                    Phone = PhoneBox.Text.Trim(),
                    Email = EmailBox.Text.Trim(),
                    Address = AddressBox.Text.Trim(),
                    Number = NumberBox.Text.Trim(),
                    City = CityBox.Text.Trim(),
                    PID = RegistrationNumberBox.Text.Trim(),
                    Tax_Number = TaxNumberBox.Text.Trim(),
                    Logo = _logoData
                };
                var result = await _schoolService.UpdateAsync(_user, _school, update);
                // A null result is treated like a failure. Throwing here routes it into the same
                // catch block as service exceptions, using the service message or a localized
                // fallback.
                if (result?.Success != true)
                {
                    throw new InvalidOperationException(string.IsNullOrWhiteSpace(result?.Message)
                        ? LocalizationService.Get(_language, "SchoolNotSaved")
                        : result.Message);
                }

                // The local record is updated only after the service reports success, and the
                // window then closes; any failure keeps it open with the form re-enabled.
                UpdateLocalSchool(update);
                Close();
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
        /// Copies the saved values into _school's own fields and, when present, into its Company.
        /// Whole name, number, registration number and tax number exist only on Company, so without
        /// one they are kept only in the update sent to the service.
        /// </summary>
        private void UpdateLocalSchool(root.Update_Company_Data update)
        {
            _school.Short_Name = update.Short_Name;
            _school.Phone = update.Phone;
            _school.Mail = update.Email;
            _school.Address = update.Address;
            _school.City = update.City;
            _school.Logo = update.Logo;
            if (_school.Company is not null)
            {
                _school.Company.Short_Name = update.Short_Name;
                _school.Company.Whole_Name = update.Whole_Name;
                _school.Company.Phone = update.Phone;
                _school.Company.EMail = update.Email;
                _school.Company.Address = update.Address;
                _school.Company.Number = update.Number;
                _school.Company.City = update.City;
                _school.Company.PID = update.PID;
                _school.Company.Tax_Number = update.Tax_Number;
                _school.Company.Image_Data = update.Logo;
            }
        }

        private void SetBusy(bool value)
        {
            _isBusy = value;
            // Every input and both action buttons are disabled together while busy; the chained
            // assignment gives them all the value !value.
            SelectLogoButton.IsEnabled = ShortNameBox.IsEnabled = WholeNameBox.IsEnabled =
                PhoneBox.IsEnabled = EmailBox.IsEnabled = CityBox.IsEnabled = AddressBox.IsEnabled =
                NumberBox.IsEnabled = RegistrationNumberBox.IsEnabled = TaxNumberBox.IsEnabled =
                CancelButton.IsEnabled = SaveButton.IsEnabled = !value;
            Progress.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
            ApplyLanguage();
        }

        private void RefreshLogoPreview()
        {
            // Initials come from the current text boxes, not the stored record, falling back to
            // the database name.
            LogoInitialsText.Text = BuildInitials(FirstText(ShortNameBox.Text, WholeNameBox.Text, _school.Database));
            // The task is not awaited; decoding errors are caught inside LoadLogoImageAsync, which
            // falls back to the initials.
            _ = LoadLogoImageAsync(_logoData);
        }

        /// <summary>
        /// Resets to the initials first, so an empty value or a failed decode always leaves the
        /// initials visible and no image.
        /// </summary>
        private async Task LoadLogoImageAsync(string rawValue)
        {
            LogoImage.Source = null;
            LogoInitialsText.Visibility = Visibility.Visible;
            if (string.IsNullOrWhiteSpace(rawValue))
            {
                return;
            }

            try
            {
                var value = rawValue.Trim();
                var comma = value.IndexOf(',');
                // A data URI is cut after its first comma, so "data:image/png;base64,AAAA" is
                // decoded as "AAAA". Plain base64 is decoded as it is.
                if (value.StartsWith("data:", StringComparison.OrdinalIgnoreCase) && comma >= 0)
                {
                    value = value[(comma + 1)..];
                }
                var bytes = Convert.FromBase64String(value);
                using var stream = new InMemoryRandomAccessStream();
                using (var writer = new DataWriter(stream))
                {
                    writer.WriteBytes(bytes);
                    await writer.StoreAsync();
                    await writer.FlushAsync();
                    // Detaching the stream keeps it open when the writer is disposed, because the
                    // bitmap still has to read from it.
                    writer.DetachStream();
                }
                // Writing leaves the position at the end, so the stream is rewound before the
                // bitmap reads it.
                stream.Seek(0);
                var image = new BitmapImage();
                await image.SetSourceAsync(stream);
                LogoImage.Source = image;
                LogoInitialsText.Visibility = Visibility.Collapsed;
            }
            catch
            {
                LogoImage.Source = null;
                LogoInitialsText.Visibility = Visibility.Visible;
            }
        }

        private void ShowStatus(string message, bool isError)
        {
            // Messages, including exception text, go through KindergartenService.Translate before
            // they are shown.
            message = KindergartenService.Translate(message, _language);
            Status.Severity = isError ? InfoBarSeverity.Error : InfoBarSeverity.Success;
            Status.Message = KindergartenService.Translate(message, _language);
            Status.IsOpen = true;
        }

        /// <summary>
        /// Aims for 1180 by 760, clamped to the work area and centered in it. For a 1920 by 1040
        /// area at 0,0 the window goes to 370,140 at full size. For a 1024 by 700 area the offsets
        /// clamp to 0 and the size shrinks to 1024 by 700.
        /// </summary>
        private void ResizeAndCenter()
        {
            var area = DisplayArea.GetFromWindowId(AppWindow.Id, DisplayAreaFallback.Primary).WorkArea;
            AppWindow.MoveAndResize(new Windows.Graphics.RectInt32(
                area.X + Math.Max(0, (area.Width - 1180) / 2),
                area.Y + Math.Max(0, (area.Height - 760) / 2),
                Math.Min(1180, area.Width),
                Math.Min(760, area.Height)));
        }

        private void Minimize_Click(object sender, RoutedEventArgs e)
        {
            if (AppWindow.Presenter is OverlappedPresenter presenter)
            {
                presenter.Minimize();
            }
        }

        private void Maximize_Click(object sender, RoutedEventArgs e)
        {
            if (AppWindow.Presenter is not OverlappedPresenter presenter)
            {
                return;
            }

            if (presenter.State == OverlappedPresenterState.Maximized)
            {
                presenter.Restore();
            }
            else
            {
                presenter.Maximize();
            }
            UpdateMaximizeButton();
        }

        /// <summary>
        /// Closing is ignored during a save so the window stays open until the service call
        /// finishes.
        /// </summary>
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            if (!_isBusy)
            {
                Close();
            }
        }

        private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
        {
            if (args.DidPresenterChange)
            {
                UpdateMaximizeButton();
            }
        }

        /// <summary>
        /// The glyph and the localized caption both follow whether the presenter is maximized;
        /// without an overlapped presenter the window counts as not maximized.
        /// </summary>
        private void UpdateMaximizeButton()
        {
            var maximized = AppWindow.Presenter is OverlappedPresenter presenter &&
                            presenter.State == OverlappedPresenterState.Maximized;
            MaximizeGlyph.Glyph = maximized ? "\uE923" : "\uE922";
            SetCaption(MaximizeButton, LocalizationService.Get(_language, maximized ? "Restore" : "Maximize"));
        }

        /// <summary>
        /// Returns the first value that is not null or blank, trimmed, or an empty string. For
        /// example, FirstText(null, "  ", " Abc ") gives "Abc".
        /// </summary>
        private static string FirstText(params string[] values) =>
            values.FirstOrDefault(value => !string.IsNullOrWhiteSpace(value))?.Trim() ?? string.Empty;

        /// <summary>
        /// Splits only on spaces and drops empty parts. Two or more words give their first letters,
        /// as in "Green Valley School" giving "GV". One word gives its first two letters
        /// upper-cased, as in "alpha" giving "AL" or "x" giving "X". No words give "--".
        /// </summary>
        private static string BuildInitials(string value)
        {
            var parts = value.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length >= 2)
            {
                return $"{parts[0][0]}{parts[1][0]}".ToUpperInvariant();
            }

            return parts.Length == 1
                ? parts[0][..Math.Min(2, parts[0].Length)].ToUpperInvariant()
                : "--";
        }

        /// <summary>
        /// The same text serves as the accessible name and the tooltip of the caption button.
        /// </summary>
        private static void SetCaption(Microsoft.UI.Xaml.Controls.Button button, string text)
        {
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, text);
            Microsoft.UI.Xaml.Controls.ToolTipService.SetToolTip(button, text);
        }
    }
}
