' A WPF card control that shows one User_Connection: its short name, phone, role, a logo image or
' initials, a selection highlight and an optional status message. Each of the three dependency
' properties has a change callback. A new Connection reruns Refresh, which fills the texts and
' then reapplies the logo, selection and status. IsSelected and StatusMessage changes only restyle
' their own part. The named elements come from the XAML, so each apply step returns early until
' they exist. A non-blank status message hides the phone and role lines.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Public Class CompanySimpleView

    ''' <summary>
    ''' Any change to Connection rebuilds the whole card through OnConnectionChanged; the default of
    ''' Nothing gives the empty card.
    ''' </summary>
    Public Shared ReadOnly ConnectionProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Connection), GetType(User_Connection), GetType(CompanySimpleView), New PropertyMetadata(Nothing, AddressOf OnConnectionChanged))

    Public Shared ReadOnly IsSelectedProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsSelected), GetType(Boolean), GetType(CompanySimpleView), New PropertyMetadata(False, AddressOf OnIsSelectedChanged))

    Public Shared ReadOnly StatusMessageProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(StatusMessage), GetType(String), GetType(CompanySimpleView), New PropertyMetadata(String.Empty, AddressOf OnStatusMessageChanged))

    Public Property Connection As User_Connection
        Get
            Return CType(GetValue(ConnectionProperty), User_Connection)
        End Get
        Set(value As User_Connection)
            SetValue(ConnectionProperty, value)
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return CBool(GetValue(IsSelectedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Property StatusMessage As String
        Get
            Return CStr(GetValue(StatusMessageProperty))
        End Get
        Set(value As String)
            SetValue(StatusMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Refresh runs after InitializeComponent, so the empty-state texts and status visibility are
    ''' set before any Connection is assigned.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Refresh()
    End Sub

    ''' <summary>
    ''' The shared callbacks cast the sender back to this control; the TryCast guard makes any other
    ''' sender a no-op.
    ''' </summary>
    Private Shared Sub OnConnectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, CompanySimpleView)?.Refresh()
    End Sub

    Private Shared Sub OnIsSelectedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, CompanySimpleView)?.ApplySelectionState()
    End Sub

    Private Shared Sub OnStatusMessageChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, CompanySimpleView)?.ApplyStatusMessage()
    End Sub

    Private Sub Refresh()
        ' Guards against calls made before the named XAML elements are created.
        If ShortNameTextBlock Is Nothing Then
            Return
        End If

        Dim Row = Connection
        ' With no connection, the texts are blanked, the "--" fallback is shown and the image is
        ' hidden; the selection styling is left as it was.
        If Row Is Nothing Then
            ShortNameTextBlock.Text = ""
            PhoneTextBlock.Text = ""
            RoleTextBlock.Text = ""
            LogoFallbackText.Text = "--"
            LogoFallbackText.Visibility = Visibility.Visible
            LogoImage.Visibility = Visibility.Collapsed
            ApplyStatusMessage()
            Return
        End If

        ' Blank or whitespace-only fields fall back to fixed placeholder text.
        ShortNameTextBlock.Text = If(String.IsNullOrWhiteSpace(Row.Short_Name), "(без назив)", Row.Short_Name)
        PhoneTextBlock.Text = If(String.IsNullOrWhiteSpace(Row.Phone), "Нема телефон", Row.Phone)
        RoleTextBlock.Text = If(String.IsNullOrWhiteSpace(Row.Role_MK), "Нема улога", Row.Role_MK)
        ' Initials are rebuilt on every refresh so they are ready whenever ApplyLogo falls back to
        ' the text.
        LogoFallbackText.Text = BuildInitials(Row.Short_Name)

        ApplyLogo(Row.Logo)
        ApplySelectionState()
        ' The status step runs last; it alone decides whether the phone and role lines are
        ' visible.
        ApplyStatusMessage()
    End Sub

    Private Sub ApplySelectionState()
        If CardBorder Is Nothing Then
            Return
        End If

        ' Selected cards get the lighter fill and a 2-pixel border; unselected cards get the
        ' darker fill and a 1-pixel border. New brushes are created on each call.
        If IsSelected Then
            CardBorder.Background = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#B8E6FF"), System.Windows.Media.Color))
            CardBorder.BorderBrush = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#74C7F3"), System.Windows.Media.Color))
            CardBorder.BorderThickness = New Thickness(2)
            Return
        End If

        CardBorder.Background = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#C9102031"), System.Windows.Media.Color))
        CardBorder.BorderBrush = New System.Windows.Media.SolidColorBrush(CType(System.Windows.Media.ColorConverter.ConvertFromString("#2A5873"), System.Windows.Media.Color))
        CardBorder.BorderThickness = New Thickness(1)
    End Sub

    Private Sub ApplyStatusMessage()
        If StatusBorder Is Nothing OrElse StatusTextBlock Is Nothing Then
            Return
        End If

        ' A null message counts as empty, and trimming hides the strip for whitespace-only text;
        ' for example, "  Saved " shows "Saved" and hides the phone and role lines.
        Dim Text = If(StatusMessage, String.Empty).Trim()
        Dim HasText = Not String.IsNullOrWhiteSpace(Text)

        StatusTextBlock.Text = Text
        StatusBorder.Visibility = If(HasText, Visibility.Visible, Visibility.Collapsed)
        PhoneTextBlock.Visibility = If(HasText, Visibility.Collapsed, Visibility.Visible)
        RoleTextBlock.Visibility = If(HasText, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Accepts plain base64 or a data URI; any normalising, decoding or image-load failure falls
    ''' back to showing the initials.
    ''' </summary>
    Private Sub ApplyLogo(rawLogo As String)
        If String.IsNullOrWhiteSpace(rawLogo) Then
            LogoImage.Source = Nothing
            LogoImage.Visibility = Visibility.Collapsed
            LogoFallbackText.Visibility = Visibility.Visible
            Return
        End If

        Try
            Dim normalized = NormalizeLogo(rawLogo)
            If String.IsNullOrWhiteSpace(normalized) Then
                ' Throwing here sends empty data through the same fallback path in the Catch
                ' block.
                Throw New InvalidOperationException("Empty logo data.")
            End If

            Dim bytes = Convert.FromBase64String(normalized)

            Using ms As New MemoryStream(bytes)
                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                ' OnLoad reads the whole stream during EndInit, so the bitmap stays usable after
                ' End Using disposes the MemoryStream; Freeze then makes it immutable.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = ms
                bitmap.EndInit()
                bitmap.Freeze()

                LogoImage.Source = bitmap
                LogoImage.Visibility = Visibility.Visible
                LogoFallbackText.Visibility = Visibility.Collapsed
            End Using
        Catch ex As Exception
            LogoImage.Source = Nothing
            LogoImage.Visibility = Visibility.Collapsed
            LogoFallbackText.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Strips a data:image prefix up to the first comma, then removes line breaks; for example,
    ''' "data:image/png;base64,AB" + vbCrLf + "CD" becomes "ABCD". If there is no comma, or the
    ''' comma is the last character, the prefix stays, the base64 decode fails, and ApplyLogo shows
    ''' the initials.
    ''' </summary>
    Private Shared Function NormalizeLogo(rawValue As String) As String
        If String.IsNullOrWhiteSpace(rawValue) Then
            Return ""
        End If

        Dim normalized = rawValue.Trim()

        If normalized.StartsWith("data:image", StringComparison.OrdinalIgnoreCase) Then
            Dim markerIndex = normalized.IndexOf(","c)
            If markerIndex >= 0 AndAlso markerIndex < normalized.Length - 1 Then
                normalized = normalized.Substring(markerIndex + 1)
            End If
        End If

        normalized = normalized.Replace(vbCr, "").Replace(vbLf, "").Trim()
        Return normalized
    End Function

    ''' <summary>
    ''' Two or more words give the first letters of the first two words, one word gives its first
    ''' two letters, and a blank name gives "--"; for example, "acme trade co" gives "AT" and "Beta"
    ''' gives "BE".
    ''' </summary>
    Private Shared Function BuildInitials(shortName As String) As String
        If Not String.IsNullOrWhiteSpace(shortName) Then
            Dim parts = shortName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length >= 2 Then
                Return (parts(0)(0) & parts(1)(0)).ToUpperInvariant()
            End If

            If parts.Length = 1 AndAlso parts(0).Length > 0 Then
                Dim first = parts(0)(0).ToString().ToUpperInvariant()
                Dim second = If(parts(0).Length > 1, parts(0)(1).ToString().ToUpperInvariant(), "")
                Return first & second
            End If
        End If

        Return "--"
    End Function
End Class
