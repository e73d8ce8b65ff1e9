/*
 * A bindable view model for one thread message. The positional fields come from the server, while
 * ReadAt and Language can change later and raise PropertyChanged for the properties computed from
 * them. Each visibility pair is an exact opposite, and Header and the read status are formatted
 * using Language.
 */
#pragma warning disable SA1313

using System.Collections.Generic;
using System.ComponentModel;
using TranslateX;

namespace Almanac
{
    public sealed record FeedbackMessage(
        string Author,
        string Body,
        string CreatedAt,
        string AuthorType,
        IReadOnlyList<string> ActionSuggestions) : INotifyPropertyChanged
    {
        /// <summary>
        /// Init-only values set by the service when it maps server messages.
        /// </summary>
        public long Id { get; init; }
        public bool IsOwn { get; init; }
        public Microsoft.UI.Xaml.Visibility OwnVisibility => IsOwn
            ? Microsoft.UI.Xaml.Visibility.Visible
            : Microsoft.UI.Xaml.Visibility.Collapsed;
        public Microsoft.UI.Xaml.Visibility ReplyVisibility => IsOwn
            ? Microsoft.UI.Xaml.Visibility.Collapsed
            : Microsoft.UI.Xaml.Visibility.Visible;
        public Microsoft.UI.Xaml.Visibility ReadVisibility => string.IsNullOrWhiteSpace(ReadAt)
            ? Microsoft.UI.Xaml.Visibility.Collapsed
            : Microsoft.UI.Xaml.Visibility.Visible;
        public Microsoft.UI.Xaml.Visibility UnreadVisibility => ReadVisibility == Microsoft.UI.Xaml.Visibility.Visible
            ? Microsoft.UI.Xaml.Visibility.Collapsed
            : Microsoft.UI.Xaml.Visibility.Visible;
        public string Header => $"{Author} · {AlmanacValues.DisplayInstant(CreatedAt, Language)}";
        public string ReadAt
        {
            get => _readAt;
            set
            {
                // An equal value returns without raising any event. A real change notifies the
                // three properties derived from ReadAt, but not ReadAt itself.
                if (_readAt == value) return;
                _readAt = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ReadStatusText)));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ReadVisibility)));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(UnreadVisibility)));
            }
        }
        private string _readAt;
        private LanguageX _language;
        /// <summary>
        /// Raises its notifications on every set, even for the same language, because Header and
        /// ReadStatusText both format times with it.
        /// </summary>
        public LanguageX Language
        {
            get => _language;
            set
            {
                _language = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Header)));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ReadStatusText)));
            }
        }
        public string ReadStatusText
        {
            get
            {
                // An unread message shows only the translated status. A read one appends its
                // formatted read time, for example "status · time".
                string status = KindergartenService.Translate(string.IsNullOrWhiteSpace(ReadAt) ? "Непрочитано" : "Прочитано", Language);
                if (string.IsNullOrWhiteSpace(ReadAt)) return status;
                string time = AlmanacValues.DisplayInstant(ReadAt, Language);
                return $"{status} · {time}";
            }
        }
        /// <summary>
        /// Suggestions are appended on a new line, separated by commas; with no suggestions,
        /// DisplayBody equals Body.
        /// </summary>
        public string DisplayBody => Body +
            (ActionSuggestions.Count == 0 ? string.Empty : "\n" + string.Join(", ", ActionSuggestions));
        public override string ToString() => $"{Author} · {AuthorType} · {CreatedAt}\n{Body}" +
            (ActionSuggestions.Count == 0 ? string.Empty : "\n" + string.Join(", ", ActionSuggestions));
        public event PropertyChangedEventHandler PropertyChanged;
    }
#pragma warning restore SA1313
}
