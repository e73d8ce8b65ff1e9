/*
 * Runs the whole profile dialog as one awaited call. It refreshes user from the server, builds the
 * form from the refreshed fields, and waits for one of three buttons. Save runs inside
 * PrimaryButtonClick under a deferral, sending the fields and then any staged photo, and keeps the
 * dialog open on failure. The photo button only stages a value in the local picture for Save to
 * send. Sign-out asks again in a second dialog before calling SignOutAsync, and every other path
 * returns false.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;
using TranslateX;

namespace Almanac;

/// <summary>
/// The signed-in user's profile: contact fields, profile language and photo, read with user.me
/// before the boxes are filled, saved through user.update and user.profile-picture.update, each
/// answer applied with AlmanacApiClient.ApplySavedProfile; or sign-out. Returns true when the user
/// signed out.
/// </summary>
internal static class UserProfileDialog
{
    internal static async Task<bool> ShowAsync(User user, XamlRoot root, ElementTheme theme, LanguageX language, nint owner, Action<LanguageX> applyLanguage)
    {
        // Fixed to the language the dialog opened with, even if Save changes it.
        string T(string text) => KindergartenService.Translate(text, language);
        // Runs before any box is built so the boxes show the server's current values; a failure
        // here is not caught, and the dialog never opens.
        AlmanacApiClient.ApplySavedProfile(user, await AlmanacApiClient.SendAsync(user, "user.me", new { }));
        // A null field shows as an empty box; max becomes the box's MaxLength.
        TextBox Box(string header, string? value, int max) => new() { Header = header, Text = value ?? string.Empty, MaxLength = max };
        var name = Box(T("Име"), user.Name, 80);
        var surname = Box(T("Презиме"), user.Surname, 80);
        var email = Box(LocalizationService.Get(language, "Email"), user.EMail, 160);
        var phone = Box(LocalizationService.Get(language, "Phone"), user.Phone, 40);
        var address = Box(LocalizationService.Get(language, "Address"), user.Address, 200);
        var city = Box(LocalizationService.Get(language, "City"), user.City, 80);
        var country = Box(T("Држава"), user.Country, 80);
        var languages = new ComboBox
        {
            Header = T("Јазик"),
            ItemsSource = LocalizationService.LanguageOptions,
            SelectedItem = LocalizationService.LanguageOptions.FirstOrDefault(option => option.Value == language),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        var error = new InfoBar { IsOpen = false, Severity = InfoBarSeverity.Error };
        var photoState = new TextBlock { TextWrapping = TextWrapping.Wrap, Opacity = 0.8 };
        // Null keeps the photo; an empty string (Remove in the editor) clears it; a data URI replaces it.
        string? picture = null;
        var photo = new Button { Content = T("Избери слика") };
        photo.Click += async (_, _) =>
        {
            try
            {
                // A null file means nothing was picked, so the staged photo stays as it was.
                var file = await ImageEditorWindow.PickImageAsync(owner);
                if (file is null) return;
                // A null result from the editor keeps the earlier staged choice.
                picture = await ImageEditorWindow.EditAsync(file, language, theme) ?? picture;
                // The hint follows the three picture states: nothing for null, removal for an
                // empty string, saving otherwise.
                photoState.Text = picture is null ? string.Empty : T(picture.Length == 0 ? "Сликата ќе биде отстранета." : "Сликата ќе биде зачувана.");
            }
            catch (InvalidDataException)
            {
                // picture is untouched here, so any earlier choice remains staged.
                photoState.Text = T("Сликата е преголема.");
            }
        };
        var dialog = new ContentDialog
        {
            XamlRoot = root,
            RequestedTheme = theme,
            Title = T("Мој профил"),
            Content = new ScrollViewer
            {
                MaxHeight = 560,
                Content = new StackPanel
                {
                    Spacing = 10,
                    MinWidth = 380,
                    Children = { error, name, surname, email, phone, address, city, country, languages, photo, photoState }
                }
            },
            PrimaryButtonText = LocalizationService.Get(language, "Save"),
            SecondaryButtonText = T("Одјави се"),
            CloseButtonText = T("Затвори")
        };
        dialog.PrimaryButtonClick += async (_, args) =>
        {
            // The deferral keeps the dialog open while both calls run, so setting Cancel in the
            // catch still keeps it up.
            var deferral = args.GetDeferral();
            try
            {
                // Falls back to the opening language when no option is selected.
                var selected = (languages.SelectedItem as LanguageOption)?.Value ?? language;
                var profile = await AlmanacApiClient.SendAsync(user, "user.update", new
                {
                    name = name.Text.Trim(),
                    surname = surname.Text.Trim(),
                    email = email.Text.Trim(),
                    phone = phone.Text.Trim(),
                    address = address.Text.Trim(),
                    city = city.Text.Trim(),
                    country = country.Text.Trim(),
                    languageId = LocalizationService.ProfileLanguageId(selected)
                });
                // Applied before the photo call, so if that call fails the field changes are
                // already saved; a second Save sends them again.
                AlmanacApiClient.ApplySavedProfile(user, profile);
                if (picture is not null)
                    AlmanacApiClient.ApplySavedProfile(user, await AlmanacApiClient.SendAsync(user, "user.profile-picture.update", new { profilePicture = picture }));
                // Runs only after every call succeeded; this dialog's own texts stay in the old
                // language.
                if (selected != language) applyLanguage(selected);
            }
            catch (Exception ex)
            {
                // The dialog stays open with the error, so nothing typed is lost.
                args.Cancel = true;
                error.Message = PortalErrorLocalization.Message(ex, language);
                error.IsOpen = true;
            }
            finally
            {
                deferral.Complete();
            }
        };
        // Save and Close both end here with false; only the sign-out button goes on.
        if (await dialog.ShowAsync() != ContentDialogResult.Secondary) return false;
        var confirm = new ContentDialog
        {
            XamlRoot = root,
            RequestedTheme = theme,
            Title = T("Одјави се"),
            Content = T("Дали сакаш да се одјавиш?"),
            PrimaryButtonText = T("Одјави се"),
            CloseButtonText = T("Откажи")
        };
        if (await confirm.ShowAsync() != ContentDialogResult.Primary) return false;
        // Returns true only after SignOutAsync completes; an exception from it reaches the caller.
        await AlmanacApiClient.SignOutAsync(user);
        return true;
    }
}
