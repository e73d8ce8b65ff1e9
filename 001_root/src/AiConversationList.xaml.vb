' Wraps an inner ListBox named ConversationListBox behind two dependency properties, so a parent
' can bind the conversation collection and the current selection. Changes to ItemsSource are
' pushed straight into the inner list. SelectedItem is kept in step in both directions, with an
' equality check on each side so that an update coming from one side is not written back again. A
' click on a delete button raises DeleteRequested with that button's DataContext and marks the
' click handled.
Imports System.Windows
Imports System.Windows.Controls

Public Class AiConversationList
    Inherits UserControl

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(ItemsSource),
            GetType(IEnumerable),
            GetType(AiConversationList),
            New PropertyMetadata(Nothing, AddressOf OnItemsSourceChanged))

    ''' <summary>
    ''' BindsTwoWayByDefault lets a plain binding on SelectedItem receive selections the user makes
    ''' in the list, without having to set Mode=TwoWay.
    ''' </summary>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(SelectedItem),
            GetType(Object),
            GetType(AiConversationList),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedItemChanged))

    Public Event SelectionChanged As SelectionChangedEventHandler
    Public Event DeleteRequested As EventHandler(Of AiConversationDeleteRequestedEventArgs)

    Public Property ItemsSource As IEnumerable
        Get
            Return DirectCast(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Shared Sub OnItemsSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control As AiConversationList = TryCast(d, AiConversationList)
        If control Is Nothing Then
            Return
        End If

        control.ConversationListBox.ItemsSource = DirectCast(e.NewValue, IEnumerable)
    End Sub

    Private Shared Sub OnSelectedItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control As AiConversationList = TryCast(d, AiConversationList)
        If control Is Nothing Then
            Return
        End If

        ' Skip the assignment when the inner list already holds this item, so a change that
        ' started in ConversationListBox_SelectionChanged is not pushed back into the list.
        If Not Object.Equals(control.ConversationListBox.SelectedItem, e.NewValue) Then
            control.ConversationListBox.SelectedItem = e.NewValue
        End If
    End Sub

    Private Sub ConversationListBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not Object.Equals(SelectedItem, ConversationListBox.SelectedItem) Then
            SelectedItem = ConversationListBox.SelectedItem
        End If

        ' This is raised for every inner selection change, including ones where SelectedItem was
        ' already equal and was not reassigned.
        RaiseEvent SelectionChanged(Me, e)
    End Sub

    Private Sub DeleteConversationButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim trigger As Button = TryCast(sender, Button)
        If trigger Is Nothing Then
            Return
        End If

        ' The button's DataContext is passed as the item to delete; this control removes nothing
        ' itself and leaves that to the listeners.
        RaiseEvent DeleteRequested(Me, New AiConversationDeleteRequestedEventArgs(trigger.DataContext))
        ' Marking the click handled stops it from routing further up the element tree past the
        ' button.
        e.Handled = True
    End Sub
End Class

Public Class AiConversationDeleteRequestedEventArgs
    Inherits EventArgs

    Public Sub New(item As Object)
        _Item = item
    End Sub

    Public ReadOnly Property Item As Object

End Class
