' Presents a yes/no question and reports each answer, whether from a click or a key, through the
' Answered event, leaving it to the listener to close or remove the control. Title, message and
' button captions are written straight into the named XAML elements. On load, keyboard focus goes
' to the yes button so key presses reach this control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Partial Public Class YesNoPromptControl

    Public Event Answered(result As AskResult)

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

    ''' <summary>
    ''' Текст в кнопке 1
    ''' </summary>
    ''' <returns></returns>
    Public Property YesText As String
        Get
            Return YesButton.Content
        End Get
        Set(value As String)
            ' Nothing restores the default caption instead of clearing the button.
            YesButton.Content = If(value, "Да")
        End Set
    End Property

    ''' <summary>
    ''' Текст в кнопке 2
    ''' </summary>
    ''' <returns></returns>
    Public Property NoText As String
        Get
            Return NoButton.Content
        End Get
        Set(value As String)
            NoButton.Content = If(value, "Не")
        End Set
    End Property


    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf YesNoPromptControl_Loaded
    End Sub

    Private Sub YesNoPromptControl_Loaded(sender As Object, e As RoutedEventArgs)
        ' Focus first moves into the control and then keyboard focus goes to the yes button, so
        ' Enter or Y works without a click.
        Focus()
        Keyboard.Focus(YesButton)
    End Sub

    Private Sub YesButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent Answered(AskResult.Да)
    End Sub

    Private Sub NoButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent Answered(AskResult.Не)
    End Sub

    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' PreviewKeyDown tunnels before the focused button sees the key, and marking it handled
        ' keeps the button from acting on it, so Enter answers yes even while the no button has
        ' focus.
        Select Case e.Key
            Case Key.Y, Key.Enter
                e.Handled = True
                RaiseEvent Answered(AskResult.Да)
            Case Key.N, Key.Escape
                e.Handled = True
                RaiseEvent Answered(AskResult.Не)
            ' Arrow keys only move keyboard focus between the two buttons and raise no answer.
            Case Key.Left
                e.Handled = True
                Keyboard.Focus(NoButton)
            Case Key.Right
                e.Handled = True
                Keyboard.Focus(YesButton)
        End Select
    End Sub

End Class
