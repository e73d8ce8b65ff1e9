/*
 * Shows a modal dialog that asks for a recovery password for an archive package and returns it, or
 * null when cancelled. In create mode it adds a confirmation box and a checkbox the user must
 * tick. The primary button stays disabled until Refresh accepts the input, and both password boxes
 * are cleared once the dialog closes.
 */
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;

namespace Almanac;

internal static class BackupPasswordDialog
{
    internal static async Task<string?> AskAsync(XamlRoot root, ElementTheme theme, TranslateX.LanguageX language, bool create)
    {
        // Every visible string goes through KindergartenService.Translate for the chosen language.
        string Text(string text) => KindergartenService.Translate(text, language);
        PasswordBox password = new() { Header = Text("Recovery лозинка"), MaxLength = 1024, PasswordRevealMode = PasswordRevealMode.Hidden };
        PasswordBox confirmation = new() { Header = Text("Повтори recovery лозинка"), MaxLength = 1024, PasswordRevealMode = PasswordRevealMode.Hidden };
        CheckBox saved = new() { Content = Text("Ќе ја чувам recovery лозинката одделно од пакетот.") };
        StackPanel panel = new() { Spacing = 12, MaxWidth = 520 };
        panel.Children.Add(new TextBlock { Text = Text("Посебната recovery лозинка не се зачувува и не се испраќа. Без неа пакетот не може да се отвори."), TextWrapping = TextWrapping.Wrap });
        panel.Children.Add(password);
        if (create) { panel.Children.Add(confirmation); panel.Children.Add(saved); }
        // Only Arapski switches the layout to right-to-left. The default button is Close, so Enter
        // cancels rather than submits.
        ContentDialog dialog = new()
        {
            XamlRoot = root,
            RequestedTheme = theme,
            FlowDirection = language == TranslateX.LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight,
            Title = Text(create ? "Заштита на архивски пакет" : "Отвори архивски пакет"),
            Content = panel,
            PrimaryButtonText = Text(create ? "Продолжи" : "Провери"),
            CloseButtonText = Text("Откажи"), IsPrimaryButtonEnabled = false,
            DefaultButton = ContentDialogButton.Close
        };
        // Accepts 16 to 1024 characters that are not all whitespace. In create mode the
        // confirmation must match exactly and the box must be ticked, so a 15-character entry
        // leaves the button disabled.
        void Refresh() => dialog.IsPrimaryButtonEnabled = password.Password.Length >= 16 && password.Password.Length <= 1024
                             && !string.IsNullOrWhiteSpace(password.Password) && (!create || (confirmation.Password == password.Password && saved.IsChecked == true));
        password.PasswordChanged += (_, _) => Refresh();
        confirmation.PasswordChanged += (_, _) => Refresh();
        // Unchecked is also wired so that unticking the box disables the button again.
        saved.Checked += (_, _) => Refresh(); saved.Unchecked += (_, _) => Refresh();
        // The finally block clears both boxes even if ShowAsync throws.
        try
        {
            ContentDialogResult result = await dialog.ShowAsync();
            return result == ContentDialogResult.Primary ? password.Password : null;
        }
        finally { password.Password = confirmation.Password = ""; }
    }
}
