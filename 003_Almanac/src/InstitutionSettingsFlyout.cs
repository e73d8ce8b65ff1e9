/*
 * Builds a flyout for viewing and editing one institution's settings. It checks the school's role
 * for governance, then fetches the school list from the Almanac API and picks the row whose guid
 * matches the current school. That row fills a native form and a round logo preview. A new logo
 * can be chosen through a file picker and an image editor; if the new image fails to load, the
 * preview goes back to the old one. Saving sends the form values and the logo through
 * SchoolService, copies them into the in-memory school and company, calls the saved callback and
 * hides the flyout. A shared busy flag disables the inputs and blocks closing while a pick or a
 * save is running.
 */
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json.Linq;
using TranslateX;
using System;
using System.Linq;
using System.Threading.Tasks;
using Windows.Storage.Streams;
using root;

namespace Almanac;

static class InstitutionSettingsFlyout
{
    /// <summary>
    /// Returns the flyout without showing it. The owner handle is only used to parent the file
    /// picker, and saved runs only after an update succeeds.
    /// </summary>
    internal static async Task<Flyout> CreateAsync(User user, User_Connection school, LanguageX language, nint owner, Action saved)
    {
        string Tr(string value) => KindergartenService.Translate(value, language);

        DesktopAccessPolicy.Require(school.Role, "governance");
        var response = await AlmanacApiClient.SendAsync(user, "almanac.schools", new { });
        // If the response has no items array, or no row matches, found is null and a
        // DesktopAccessException is thrown. If more than one row matches, SingleOrDefault throws
        // InvalidOperationException instead.
        var found = response["items"]?
            .OfType<JObject>()
            .SingleOrDefault(row => InstitutionId.Same(row.Value<string>("guid"), school.Company_ID));
        if (found == null)
        {
            throw new DesktopAccessException();
        }

        var row = found!;
        StackPanel? body = null;
        Grid avatar = null!;
        ImageBrush picture = null!;
        // Holds the logo as base64 text, which may be a data URL. Choose replaces it, and whatever
        // it holds when saving is what gets sent, not what the preview last displayed.
        var logo = row.Value<string>("logo") ?? "";
        body = new StackPanel
        {
            Width = 500,
            Spacing = 14,
            FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight
        };
        body.Children.Add(new TextBlock
        {
            Text = KindergartenService.Translate("Поставки на установата", language),
            FontSize = 22,
            TextWrapping = TextWrapping.Wrap
        });
        avatar = new Grid
        {
            Width = 156,
            Height = 156,
            HorizontalAlignment = HorizontalAlignment.Center
        };
        avatar.Children.Add(new FontIcon
        {
            Glyph = "\uE80F",
            FontSize = 40
        });
        avatar.Children.Add(new Microsoft.UI.Xaml.Shapes.Ellipse
        {
            Fill = new ImageBrush
            {
                ImageSource = null,
                Stretch = Stretch.UniformToFill
            }
        });
        // The brush is read back from the ellipse so ShowLogoAsync can swap its image. Index 0 is
        // the placeholder icon and index 1 is the ellipse, because of the order they were added.
        picture = (ImageBrush)((Microsoft.UI.Xaml.Shapes.Ellipse)avatar.Children[1]).Fill;
        body.Children.Add(avatar);

        // Shows the icon and clears the image first, so an empty logo leaves just the icon. For a
        // data URL such as "data:image/png;base64,AAAA", only the text after the first comma,
        // "AAAA", is decoded. Invalid base64 throws before the image is touched, so the icon stays
        // visible.
        async Task ShowLogoAsync()
        {
            picture.ImageSource = null;
            avatar.Children[0].Visibility = Visibility.Visible;
            if (string.IsNullOrWhiteSpace(logo))
            {
                return;
            }

            var bytes = Convert.FromBase64String(logo.StartsWith("data:", StringComparison.OrdinalIgnoreCase) ? logo.Substring(logo.IndexOf(',') + 1) : logo);
            using var stream = new InMemoryRandomAccessStream();
            // Disposing a DataWriter closes its stream, so DetachStream is needed to keep the
            // stream open for decoding.
            using (var writer = new DataWriter(stream))
            {
                writer.WriteBytes(bytes);
                await writer.StoreAsync();
                writer.DetachStream();
            }

            // Writing left the stream position at the end, so it is rewound before the bitmap
            // reads it.
            stream.Seek(0);
            var image = new BitmapImage();
            await image.SetSourceAsync(stream);
            picture.ImageSource = image;
            avatar.Children[0].Visibility = Visibility.Collapsed;
        }

        // A logo that fails on first load is dropped silently, leaving the placeholder icon, and
        // no error is shown.
        try
        {
            await ShowLogoAsync();
        }
        catch
        {
            picture.ImageSource = null;
        }

        var form = new NativeForm(language);
        (string Name, string Label)[] fields =
        [
            ("shortName", "Краток назив"),
            ("wholeName", "Целосен назив"),
            ("phone", "Телефон"),
            ("email", "Е-пошта"),
            ("city", "Град"),
            ("address", "Адреса"),
            ("number", "Број"),
            ("pid", "Матичен број"),
            ("taxNumber", "Даночен број")
        ];
        // Each input starts with the API row's value under the same key, or empty when that key is
        // absent. The fourth argument is true only for shortName.
        foreach ((var name, var label) in fields)
        {
            form.Text(name, label, row.Value<string>(name) ?? "", name == "shortName", false, false);
        }

        var selectImage = new Button
        {
            Content = Tr("Избери лого"),
            HorizontalAlignment = HorizontalAlignment.Center
        };
        body.Children.Add(selectImage);
        body.Children.Add(form);
        var error = new InfoBar
        {
            IsClosable = true
        };
        body.Children.Add(error);
        var actions = new StackPanel
        {
            Orientation = Orientation.Horizontal,
            Spacing = 10
        };
        var save = new Button
        {
            Content = Tr("Зачувај"),
            Style = (Microsoft.UI.Xaml.Style)Application.Current.Resources["AccentButtonStyle"]
        };
        var cancel = new Button { Content = Tr("Откажи") };
        actions.Children.Add(save);
        actions.Children.Add(cancel);
        body.Children.Add(actions);

        var flyout = new Flyout
        {
            Content = new ScrollViewer
            {
                Content = body,
                MaxHeight = 700,
                Padding = language == LanguageX.Arapski ? new Thickness(26, 0, 0, 12) : new Thickness(0, 0, 26, 12),
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            },
            Placement = Microsoft.UI.Xaml.Controls.Primitives.FlyoutPlacementMode.RightEdgeAlignedTop,
            FlyoutPresenterStyle = new Microsoft.UI.Xaml.Style(typeof(FlyoutPresenter))
            {
                Setters =
                {
                    new Setter(FrameworkElement.MaxWidthProperty, 600d),
                    new Setter(FrameworkElement.MaxHeightProperty, 800d)
                }
            }
        };
        // Shared by the Closing handler, Choose, SaveAsync, SetBusy and the Enter navigation.
        // While it is true, the flyout cannot close.
        var busy = false;
        flyout.Closing += (_, args) =>
        {
            if (busy)
            {
                args.Cancel = true;
            }
        };
        cancel.Click += (_, _) => flyout.Hide();

        // This is async void because it is an event handler, so every exception is caught inside
        // it and shown in the InfoBar rather than escaping.
        async void Choose(object sender, RoutedEventArgs args)
        {
            if (busy)
            {
                return;
            }

            SetBusy(true);
            try
            {
                var picker = new Windows.Storage.Pickers.FileOpenPicker();
                foreach (var extension in new[] { ".png", ".jpg", ".jpeg" })
                {
                    picker.FileTypeFilter.Add(extension);
                }

                // A desktop window must parent the picker through its handle before the picker can
                // be shown.
                WinRT.Interop.InitializeWithWindow.Initialize(picker, owner);
                var file = await picker.PickSingleFileAsync();
                if (file == null)
                {
                    return;
                }

                // A null result means the editor was dismissed, and the current logo stays as it
                // is.
                var edited = await ImageEditorWindow.EditAsync(file, language, body.ActualTheme);
                if (edited == null)
                {
                    return;
                }

                // The previous logo is kept so that, if the edited image cannot be shown, both the
                // logo and the preview return to it before the error appears.
                var previous = logo;
                logo = edited;
                try
                {
                    await ShowLogoAsync();
                }
                catch (Exception ex)
                {
                    logo = previous;
                    await ShowLogoAsync();
                    Error(ex);
                }
            }
            catch (Exception ex)
            {
                Error(ex);
            }
            finally
            {
                SetBusy(false);
            }
        }

        selectImage.Click += Choose;

        // The exception message goes through Tr before display, so a translated text shows when
        // one exists.
        void Error(Exception ex)
        {
            error.Message = Tr(ex.Message);
            error.Severity = InfoBarSeverity.Error;
            error.IsOpen = true;
        }

        // Sets the flag and turns form hit testing, every input and all three buttons off while
        // busy and back on afterwards.
        void SetBusy(bool value)
        {
            busy = value;
            form.IsHitTestVisible = !value;
            foreach (var input in form.Inputs.Values)
            {
                input.IsEnabled = !value;
            }

            selectImage.IsEnabled = save.IsEnabled = cancel.IsEnabled = !value;
        }

        // The busy check stops a second click or Enter press from sending another update while one
        // is in flight.
        async Task SaveAsync()
        {
            if (busy)
            {
                return;
            }

            SetBusy(true);
            error.IsOpen = false;
            try
            {
                var values = form.Values();
                var update = new Update_Company_Data
                {
                    Company_GUID = school.Company_ID,
                    Short_Name = values.Value<string>("shortName"),
                    Whole_Name = values.Value<string>("wholeName"),
                    Phone = values.Value<string>("phone"),
                    Email = values.Value<string>("email"),
                    City = values.Value<string>("city"),
                    Address = values.Value<string>("address"),
                    Number = values.Value<string>("number"),
                    PID = values.Value<string>("pid"),
                    Tax_Number = values.Value<string>("taxNumber"),
                    Logo = logo
                };
                var response = await new SchoolService().UpdateAsync(user, school, update);
                if (!response.Success)
                {
                    // The server's message is preferred, and the translated fallback is used only
                    // when that message is null.
                    throw new InvalidOperationException(response.Message ?? Tr("Податоците не се зачувани."));
                }

                // The school record gets only some of the fields, while the linked company, when
                // there is one, gets every field including the logo.
                school.Short_Name = update.Short_Name;
                school.Phone = update.Phone;
                school.Mail = update.Email;
                school.City = update.City;
                school.Address = update.Address;
                school.Logo = update.Logo;
                if (school.Company is { } company)
                {
                    company.Short_Name = update.Short_Name;
                    company.Whole_Name = update.Whole_Name;
                    company.Phone = update.Phone;
                    company.EMail = update.Email;
                    company.City = update.City;
                    company.Address = update.Address;
                    company.Number = update.Number;
                    company.PID = update.PID;
                    company.Tax_Number = update.Tax_Number;
                    company.Image_Data = update.Logo;
                }

                saved();
                // Busy is cleared before Hide because the Closing handler cancels the close while
                // busy. Without this the flyout would stay open. The later call in finally does
                // nothing more.
                SetBusy(false);
                flyout.Hide();
            }
            catch (Exception ex)
            {
                Error(ex);
            }
            finally
            {
                SetBusy(false);
            }
        }
        save.Click += async (_, _) => await SaveAsync();
        // The inputs are passed in the order of the fields array, together with SaveAsync and a
        // check that reads the busy flag.
        FormEnterNavigation.Attach(fields.Select(field => form.Inputs[field.Name]), SaveAsync, () => busy);
        return flyout;
    }
}
