' A prompt that shows a title, a message and one button, and reports dismissal through the
' parameterless Closed event. Closed is raised by the OK click or by Enter or Escape pressed
' anywhere in the control. On load the control moves keyboard focus to OkButton, so those keys
' reach it without a prior click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MessagePromptControl

    Public Event Closed()

    Public Property PromptTitle As String
        Get
            Return TitleTextBlock.Text
        End Get
        Set(value As String)
            TitleTextBlock.Text = If(value, String.Empty)
        End Set
    End Property

    Public Property PromptMessage As String
        Get
            Return MessageTextBlock.Text
        End Get
        Set(value As String)
            MessageTextBlock.Text = If(value, String.Empty)
        End Set
    End Property

    Public Property OkText As String
        Get
            ' Content is Object, so this returns whatever was put there. The setter always stores
            ' a string, falling back to "OK" for Nothing.
            Return OkButton.Content
        End Get
        Set(value As String)
            OkButton.Content = If(value, "OK")
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf MessagePromptControl_Loaded
    End Sub

    Private Sub MessagePromptControl_Loaded(sender As Object, e As RoutedEventArgs)
        Focus()
        Keyboard.Focus(OkButton)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent Closed()
    End Sub

    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Select Case e.Key
            Case Key.Enter, Key.Escape
                ' Marking the preview event handled stops the focused OK button from also acting
                ' on Enter and raising Closed a second time.
                e.Handled = True
                RaiseEvent Closed()
        End Select
    End Sub

End Class
