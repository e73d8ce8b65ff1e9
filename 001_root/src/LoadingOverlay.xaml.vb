' A WPF overlay whose visibility follows the IsActive dependency property. Changing IsActive fires
' OnIsActiveChanged, which calls UpdateVisibility to show or collapse RootGrid. The Loaded handler
' calls UpdateVisibility again, so a value set before loading still takes effect once the control
' is in the tree. Message, SubMessage and OverlayBackground only store values; the code here never
' reads them.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class LoadingOverlay

    ''' <summary>
    ''' The default False leaves the overlay collapsed after Loaded. The change callback runs only
    ''' when the value actually changes, so assigning False to a fresh control triggers nothing, and
    ''' Loaded covers that initial state.
    ''' </summary>
    Public Shared ReadOnly IsActiveProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(IsActive), GetType(Boolean), GetType(LoadingOverlay),
            New PropertyMetadata(False, AddressOf OnIsActiveChanged))

    Public Shared ReadOnly MessageProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Message), GetType(String), GetType(LoadingOverlay),
            New PropertyMetadata("Се вчитува"))

    Public Shared ReadOnly SubMessageProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(SubMessage), GetType(String), GetType(LoadingOverlay),
            New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' An alpha of 176 out of 255 makes the default brush about 69% opaque, so content behind it
    ''' stays faintly visible.
    ''' </summary>
    Public Shared ReadOnly OverlayBackgroundProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(OverlayBackground), GetType(Brush), GetType(LoadingOverlay),
            New PropertyMetadata(New SolidColorBrush(Color.FromArgb(176, 7, 19, 31))))


    Public Property IsActive As Boolean
        Get
            Return GetValue(IsActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsActiveProperty, value)
        End Set
    End Property

    Public Property Message As String
        Get
            Return GetValue(MessageProperty)
        End Get
        Set(value As String)
            SetValue(MessageProperty, value)
        End Set
    End Property

    ''' <summary>Секундарна порака под поставка (може да е празна).</summary>
    Public Property SubMessage As String
        Get
            Return GetValue(SubMessageProperty)
        End Get
        Set(value As String)
            SetValue(SubMessageProperty, value)
        End Set
    End Property

    ''' <summary>Боја на полупровидниот оверлеј.</summary>
    Public Property OverlayBackground As Brush
        Get
            Return GetValue(OverlayBackgroundProperty)
        End Get
        Set(value As Brush)
            SetValue(OverlayBackgroundProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' d is a LoadingOverlay here because the property is registered with that owner type.
        CType(d, LoadingOverlay).UpdateVisibility()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub LoadingOverlay_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdateVisibility()
    End Sub

    Private Sub UpdateVisibility()
        ' Guards against IsActive changing before the named RootGrid element is assigned; the
        ' Loaded handler then applies the current value.
        If RootGrid IsNot Nothing Then
            RootGrid.Visibility = If(IsActive, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

End Class
