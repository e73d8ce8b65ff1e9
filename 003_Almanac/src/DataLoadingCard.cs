/*
 * Shows a card with a progress ring and a translated message, and hides it unless IsLoading is set
 * to true. The message is stored untranslated in _description and translated again whenever the
 * language or the description changes, so either setter keeps the visible text current.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using TranslateX;

namespace Almanac;

public sealed class DataLoadingCard : UserControl
{
    private LanguageX _language;
    private string _description;
    private readonly ProgressRing _ring;
    private readonly TextBlock _message;

    public DataLoadingCard()
    {
        // Kept as untranslated source text so that each language change can translate it afresh.
        _description = "Се вчитуваат податоците…";
        _ring = new ProgressRing { Width = 36, Height = 36 };
        _message = new TextBlock { TextAlignment = TextAlignment.Center, TextWrapping = TextWrapping.Wrap, FontSize = 16 };
        MinHeight = 160;
        Content = new Border
        {
            Style = (Style)Application.Current.Resources["AlmanacCardStyle"],
            Padding = new Thickness(28),
            MinHeight = 160,
            Child = new StackPanel { Spacing = 16, VerticalAlignment = VerticalAlignment.Center, Children = { _ring,_message }
            }};
        // Setting UiLanguage fills the message for the first time, and setting IsLoading to false
        // then collapses the card so it starts hidden.
        UiLanguage = LanguageX.Makedonski;
        IsLoading = false;
    }

    public LanguageX UiLanguage { set { _language = value; _message.Text = KindergartenService.Translate(_description, _language); } }
    internal void SetDescription(string description) { _description = description; _message.Text = KindergartenService.Translate(_description, _language); }
    public bool IsLoading
    {
        set
        {
            _ring.IsActive = value;
            Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}
