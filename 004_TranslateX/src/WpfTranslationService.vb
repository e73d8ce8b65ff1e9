' Translates the string texts of a WPF element tree in place, working from the text each property
' first showed, or last received from outside, and the current language. Initialize subscribes to
' language changes, which re-walk every open window, and to the Loaded event of each window and
' context menu. Apply walks logical and visual children, and ApplyElement hands each element to
' the translators matching its type or properties. Most translators skip bound properties, start
' watching the property, fetch the stored original and write through SetTranslatedValue, whose
' IsApplying flag lets the watchers tell this service's own writes from outside changes. Originals
' and watcher state live in weak tables keyed by the element.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media

Public Module WpfTranslationService

    ''' <summary>
    ''' Set by the first Initialize call so the handlers below are registered only once.
    ''' </summary>
    Private IsInitialized As Boolean

    ''' <summary>
    ''' Per object, maps a property name to its original text; translations are always made from
    ''' this, so switching languages twice never translates an already translated text.
    ''' </summary>
    Private ReadOnly OriginalValues As New ConditionalWeakTable(Of Object, OriginalValueBag)()
    ''' <summary>
    ''' Per element, records which properties are watched, how to resume each watcher, and whether
    ''' this service is writing right now.
    ''' </summary>
    Private ReadOnly ObservedValues As New ConditionalWeakTable(Of DependencyObject, ObservedValueBag)()

    Public Sub Initialize()
        If IsInitialized Then
            Return
        End If

        IsInitialized = True

        AddHandler TranslationManager.LanguageChanged, AddressOf TranslationManager_LanguageChanged

        ' Passing True as the last argument makes the handler run even when Loaded was already
        ' marked handled. A context menu is not part of its window's trees, so it needs its own
        ' class handler.
        EventManager.RegisterClassHandler(
            GetType(ContextMenu),
            FrameworkElement.LoadedEvent,
            New RoutedEventHandler(AddressOf FrameworkElement_Loaded),
            True)

        EventManager.RegisterClassHandler(
            GetType(Window),
            FrameworkElement.LoadedEvent,
            New RoutedEventHandler(AddressOf FrameworkElement_Loaded),
            True)
    End Sub

    Public Sub ApplyToOpenWindows()
        ' Without a current WPF Application there is no window list to walk.
        If Application.Current Is Nothing Then
            Return
        End If

        For Each openWindow As Window In Application.Current.Windows
            Apply(openWindow)
        Next
    End Sub

    Public Sub Apply(ByVal root As DependencyObject)
        Apply(root, New HashSet(Of DependencyObject)())
    End Sub

    ''' <summary>
    ''' The visited set keeps an element reached through both the logical and the visual tree from
    ''' being handled twice; an element tagged NoAutoTranslate stops the walk for its whole subtree.
    ''' </summary>
    Private Sub Apply(ByVal root As DependencyObject, ByVal visited As HashSet(Of DependencyObject))

        If root Is Nothing OrElse IsAutoTranslationDisabled(root) OrElse Not visited.Add(root) Then
            Return
        End If

        ApplyElement(root)

        ' An exception while listing logical children is swallowed so the visual walk below still
        ' runs.
        Try
            For Each logicalChild In LogicalTreeHelper.GetChildren(root)
                Dim childObject = TryCast(logicalChild, DependencyObject)

                If childObject IsNot Nothing Then
                    Apply(childObject, visited)
                End If
            Next
        Catch

        End Try

        Dim visualChildrenCount As Integer

        ' VisualTreeHelper throws for objects that are not visuals, such as a Run, so those are
        ' treated as having no visual children.
        Try
            visualChildrenCount = VisualTreeHelper.GetChildrenCount(root)
        Catch
            visualChildrenCount = 0
        End Try

        For index = 0 To visualChildrenCount - 1
            Apply(VisualTreeHelper.GetChild(root, index), visited)
        Next
    End Sub

    ''' <summary>
    ''' Every open window is walked again, and each property is retranslated from its stored
    ''' original into the new language.
    ''' </summary>
    Private Sub TranslationManager_LanguageChanged(ByVal sender As Object, ByVal e As LanguageChangedEventArgs)
        ApplyToOpenWindows()
    End Sub

    Private Sub FrameworkElement_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim root = TryCast(sender, DependencyObject)

        If root Is Nothing Then
            Return
        End If

        ' A window or context menu is walked as soon as it loads, so controls created after
        ' Initialize are translated without an explicit Apply call.
        Apply(root)
    End Sub

    ''' <summary>
    ''' The type checks do not exclude one another: a Window is also a ContentControl, and a
    ''' HeaderedContentControl is also a ContentControl, so one element may have its Title, Content
    ''' and Header all handled.
    ''' </summary>
    Private Sub ApplyElement(ByVal target As DependencyObject)

        Dim windowElement = TryCast(target, Window)

        If windowElement IsNot Nothing Then
            TranslateProperty(windowElement, "Title")
        End If

        Dim textBlockElement = TryCast(target, TextBlock)

        If textBlockElement IsNot Nothing Then
            TranslateTextBlock(textBlockElement)
        End If

        Dim runElement = TryCast(target, Run)

        If runElement IsNot Nothing Then
            TranslateRun(runElement)
        End If

        Dim contentElement = TryCast(target, ContentControl)

        If contentElement IsNot Nothing Then
            TranslateContentControl(contentElement)
        End If

        Dim headeredContent = TryCast(target, HeaderedContentControl)

        If headeredContent IsNot Nothing Then
            TranslateHeaderedContent(headeredContent)
        End If

        Dim headeredItems = TryCast(target, HeaderedItemsControl)

        If headeredItems IsNot Nothing Then
            TranslateHeaderedItems(headeredItems)
        End If

        Dim dataGridElement = TryCast(target, DataGrid)

        If dataGridElement IsNot Nothing Then
            For Each column In dataGridElement.Columns
                TranslateDataGridColumn(column)
            Next
        End If

        ' These go by reflection to any type with a public readable and writable String property
        ' of that name, so custom controls are covered without being named here.
        TranslateProperty(target, "ToolTip")
        TranslateProperty(target, "Title")
        TranslateProperty(target, "LabelText")

        ' Text is translated only for a type whose name is exactly ButtonX, whatever namespace
        ' declares it.
        If target.[GetType]().Name = "ButtonX" Then
            TranslateProperty(target, "Text")
        End If

        ' FrameworkElement.ToolTip is typed Object, so the reflective ToolTip call above skips it
        ' and this call handles a plain string tooltip.
        Dim element = TryCast(target, FrameworkElement)

        If element IsNot Nothing Then
            TranslateToolTip(element)
        End If
    End Sub

    Private Sub TranslateTextBlock(ByVal block As TextBlock)

        ' An empty TextBlock records no original, so its first non-empty text becomes the
        ' original. A TextBlock made of inline elements, such as bold runs or hyperlinks, is left
        ' whole, because setting Text would replace them all with one plain run; the tree walk
        ' translates its runs one by one. Its logical children are read rather than Inlines,
        ' which would turn plain text into a run.
        If HasBinding(block, TextBlock.TextProperty) OrElse
           String.IsNullOrEmpty(block.Text) OrElse
           LogicalTreeHelper.GetChildren(block).OfType(Of Inline)().Any() Then
            Return
        End If

        ObserveProperty(block, TextBlock.TextProperty, "Text")
        Dim original = GetOriginal(block, "Text", block.Text)

        ' Example: a block first showing "Save" keeps "Save" as its original; after two language
        ' switches its text is Translate("Save", newest language), never a translation of a
        ' translation.
        SetTranslatedValue(block, Sub() block.Text = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
    End Sub

    Private Sub TranslateRun(ByVal textRun As Run)
        If HasBinding(textRun, Run.TextProperty) Then
            Return
        End If
        ' Unlike a TextBlock, an empty Run is not skipped, so an empty string can be stored as its
        ' original; text set later from outside replaces it through the watcher.
        ObserveProperty(textRun, Run.TextProperty, "Text")
        Dim original = GetOriginal(textRun, "Text", textRun.Text)
        SetTranslatedValue(textRun, Sub() textRun.Text = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
    End Sub

    Private Sub TranslateContentControl(ByVal control As ContentControl)

        If HasBinding(control, ContentControl.ContentProperty) Then
            Return
        End If

        ' Only string content is translated; element content is left as it is here and reached by
        ' the tree walk instead.
        Dim text = TryCast(control.Content, String)

        If text Is Nothing Then
            Return
        End If

        ObserveProperty(control, ContentControl.ContentProperty, "Content")
        Dim original = GetOriginal(control, "Content", text)

        SetTranslatedValue(control, Sub() control.Content = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
    End Sub

    Private Sub TranslateHeaderedContent(ByVal headeredContent As HeaderedContentControl)
        If HasBinding(headeredContent, HeaderedContentControl.HeaderProperty) Then
            Return
        End If
        ' A header that is an element or other object is not translated here.
        Dim text = TryCast(headeredContent.Header, String)

        If text Is Nothing Then
            Return
        End If
        ObserveProperty(headeredContent, HeaderedContentControl.HeaderProperty, "Header")
        Dim original = GetOriginal(headeredContent, "Header", text)
        SetTranslatedValue(headeredContent, Sub() headeredContent.Header = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
    End Sub

    Private Sub TranslateHeaderedItems(ByVal headeredItems As HeaderedItemsControl)

        If HasBinding(headeredItems, HeaderedItemsControl.HeaderProperty) Then
            Return
        End If

        Dim text = TryCast(headeredItems.Header, String)

        If text Is Nothing Then
            Return
        End If

        ObserveProperty(headeredItems, HeaderedItemsControl.HeaderProperty, "Header")
        Dim original = GetOriginal(headeredItems, "Header", text)

        SetTranslatedValue(headeredItems, Sub() headeredItems.Header = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
    End Sub

    ''' <summary>
    ''' Column headers are written directly, with no binding check, watcher or IsApplying flag, so
    ''' the first string header seen stays the original.
    ''' </summary>
    Private Sub TranslateDataGridColumn(ByVal column As DataGridColumn)

        Dim text = TryCast(column.Header, String)

        If text Is Nothing Then
            Return
        End If

        Dim original = GetOriginal(column, "Header", text)

        column.Header = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage)
    End Sub

    Private Sub TranslateToolTip(ByVal element As FrameworkElement)

        If HasBinding(element, FrameworkElement.ToolTipProperty) Then
            Return
        End If

        Dim text = TryCast(element.ToolTip, String)

        If text Is Nothing Then
            Return
        End If

        ObserveProperty(element, FrameworkElement.ToolTipProperty, "ToolTip")
        Dim original = GetOriginal(element, "ToolTip", text)

        SetTranslatedValue(element, Sub() element.ToolTip = TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
    End Sub

    Private Sub TranslateProperty(ByVal target As Object, ByVal propertyName As String)

        ' Reflection on the runtime type finds only public properties; one that isn't
        ' String-typed, readable and writable is skipped.
        Dim [property] = target.[GetType]().GetProperty(propertyName)

        If [property] Is Nothing OrElse
           Not [property].CanRead OrElse
           Not [property].CanWrite OrElse
           [property].PropertyType IsNot GetType(String) Then
            Return
        End If

        Dim text = TryCast([property].GetValue(target), String)

        If text Is Nothing Then
            Return
        End If

        Dim targetObject = TryCast(target, DependencyObject)

        If targetObject IsNot Nothing Then
            ' FromName looks for a dependency property registered under this name for the runtime
            ' type; when there is none, the CLR property is still written, only without a binding
            ' check or watcher.
            Dim descriptor = DependencyPropertyDescriptor.FromName(propertyName, target.[GetType](), target.[GetType]())

            If descriptor IsNot Nothing Then
                If HasBinding(targetObject, descriptor.DependencyProperty) Then
                    Return
                End If
                ObserveProperty(targetObject, descriptor.DependencyProperty, propertyName)
            End If
            Dim original = GetOriginal(target, propertyName, text)

            SetTranslatedValue(targetObject, Sub() [property].SetValue(target, TextTranslationData.Translate(original, TranslationManager.CurrentLanguage)))
        Else
            ' Objects outside the dependency system are written directly and never watched.
            Dim original = GetOriginal(target, propertyName, text)
            [property].SetValue(target, TextTranslationData.Translate(original, TranslationManager.CurrentLanguage))
        End If
    End Sub

    ''' <summary>
    ''' The first value passed for an object and property is kept and returned on every later call,
    ''' whatever currentValue is; only the watcher's SetValue replaces it. Example: a first call
    ''' with "Save" stores "Save", and a later call with the translated text still returns "Save".
    ''' </summary>
    Private Function GetOriginal(ByVal target As Object, ByVal propertyName As String, ByVal currentValue As String) As String
        Return OriginalValues.GetValue(target, Function(key) New OriginalValueBag()).GetOrAdd(propertyName, currentValue)
    End Function

    ''' <summary>
    ''' Runs on every Apply: it resumes any paused watcher, and attaches a new one only the first
    ''' time a property name is seen for this object.
    ''' </summary>
    Private Sub ObserveProperty(ByVal target As DependencyObject, ByVal observedProperty As DependencyProperty, ByVal propertyName As String)

        Dim bag = ObservedValues.GetValue(target, Function(key) New ObservedValueBag())
        Dim resumeObserving As Action = Nothing

        ' A handler let go while its element was unloaded is attached again first, so a value set
        ' meanwhile is taken up before the caller reads the original.
        If bag.ResumeActions.TryGetValue(propertyName, resumeObserving) Then
            resumeObserving()
        End If

        If Not bag.ObservedProperties.Add(propertyName) Then
            Return
        End If

        ' A property with no descriptor for this type stays marked as watched but never gets a
        ' handler.
        Dim descriptor = DependencyPropertyDescriptor.FromProperty(observedProperty, target.[GetType]())

        If descriptor Is Nothing Then
            Return
        End If

        ' Fires on any change of the property: a write made inside SetTranslatedValue is ignored,
        ' and any other string value becomes the new original and is replaced by its translation.
        Dim valueChanged As EventHandler = Sub(sender, args)
                                               Dim source = TryCast(sender, DependencyObject)

                                               If source Is Nothing Then
                                                   Return
                                               End If

                                               Dim sourceBag As ObservedValueBag = Nothing

                                               If Not ObservedValues.TryGetValue(source, sourceBag) OrElse sourceBag.IsApplying Then
                                                   Return
                                               End If
                                               Dim sourceValue = TryCast(source.GetValue(observedProperty), String)

                                               If sourceValue Is Nothing Then
                                                   Return
                                               End If

                                               ' Example: code sets Text to "Close"; "Close"
                                               ' becomes the original, then Translate("Close",
                                               ' current language) is written, which fires this
                                               ' handler again but is ignored because IsApplying is
                                               ' set.
                                               OriginalValues.GetValue(source, Function(key) New OriginalValueBag()).SetValue(propertyName, sourceValue)
                                               Dim translatedValue = TextTranslationData.Translate(sourceValue, TranslationManager.CurrentLanguage)

                                               ' When the translation equals the value nothing is
                                               ' written, sparing a second change notification.
                                               If String.Equals(sourceValue, translatedValue, StringComparison.Ordinal) Then
                                                   Return
                                               End If

                                               SetTranslatedValue(source, Sub() source.SetValue(observedProperty, translatedValue))
                                           End Sub

        Dim element = TryCast(target, FrameworkElement)
        Dim contentElement = TryCast(target, FrameworkContentElement)

        ' The descriptor holds every element it watches. An object that never loads or unloads
        ' keeps its handler for good.
        If element Is Nothing AndAlso contentElement Is Nothing Then
            descriptor.AddValueChanged(target, valueChanged)
            Return
        End If

        ' Other elements are watched only while loaded, so a closed window and its controls can be
        ' collected: the handler goes when the element unloads and comes back when it loads again
        ' or Apply reaches it. A text found then that is neither the value it unloaded with nor
        ' this service's translation was set from outside meanwhile and is taken up as if seen.
        Dim isObserving = False
        ' Starts at the current value so the first resume, just below, does not take the service's
        ' own starting text for an outside change.
        Dim pausedValue = target.GetValue(observedProperty)

        resumeObserving = Sub()
                              ' An element not yet loaded gets no handler now; the Loaded handler
                              ' added below attaches it later.
                              If isObserving OrElse Not If(element IsNot Nothing, element.IsLoaded, contentElement.IsLoaded) Then
                                  Return
                              End If

                              isObserving = True
                              descriptor.AddValueChanged(target, valueChanged)
                              Dim currentValue = TryCast(target.GetValue(observedProperty), String)

                              ' Example: an element unloads showing T, the translation of original
                              ' "Save". If on reload the text is still T, or equals the
                              ' translation of the stored original, nothing happens; if code set
                              ' it to "Exit" meanwhile, "Exit" matches neither and is handled as a
                              ' change.
                              If currentValue IsNot Nothing AndAlso
                                 Not Object.Equals(currentValue, pausedValue) AndAlso
                                 Not String.Equals(currentValue, TextTranslationData.Translate(GetOriginal(target, propertyName, currentValue), TranslationManager.CurrentLanguage), StringComparison.Ordinal) Then
                                  valueChanged(target, EventArgs.Empty)
                              End If
                          End Sub

        Dim pauseObserving As RoutedEventHandler = Sub(sender, args)
                                                       If Not isObserving Then
                                                           Return
                                                       End If

                                                       isObserving = False
                                                       descriptor.RemoveValueChanged(target, valueChanged)
                                                       ' The text at unload is kept so the next resume can
                                                       ' tell whether it changed while detached.
                                                       pausedValue = target.GetValue(observedProperty)
                                                   End Sub

        ' Stored so later ObserveProperty calls for this property resume this same watcher instead
        ' of attaching another. The Loaded and Unloaded handlers below are therefore added once
        ' per property.
        bag.ResumeActions(propertyName) = resumeObserving
        DirectCast(target, IInputElement).AddHandler(FrameworkElement.LoadedEvent, New RoutedEventHandler(Sub(sender, args) resumeObserving()))
        DirectCast(target, IInputElement).AddHandler(FrameworkElement.UnloadedEvent, pauseObserving)
        ' An element that is already loaded starts being watched at once.
        resumeObserving()
    End Sub

    ''' <summary>
    ''' The flag is raised while the setter runs because value-changed handlers fire during the set
    ''' itself; Finally lowers it even if the setter throws.
    ''' </summary>
    Private Sub SetTranslatedValue(ByVal target As DependencyObject, ByVal setter As Action)

        Dim bag = ObservedValues.GetValue(target, Function(key) New ObservedValueBag())

        bag.IsApplying = True

        Try
            setter()

        Finally
            bag.IsApplying = False
        End Try
    End Sub

    ''' <summary>
    ''' Any binding, multi-binding or priority binding counts; a bound property is left to its
    ''' source.
    ''' </summary>
    Private Function HasBinding(ByVal target As DependencyObject, ByVal propertyToCheck As DependencyProperty) As Boolean
        Return BindingOperations.GetBindingExpressionBase(target, propertyToCheck) IsNot Nothing
    End Function

    ''' <summary>
    ''' Only a FrameworkElement can opt out itself, by a string Tag equal to NoAutoTranslate in any
    ''' letter case; content elements such as a Run are skipped only through an opted-out ancestor.
    ''' </summary>
    Private Function IsAutoTranslationDisabled(ByVal target As DependencyObject) As Boolean
        Dim element = TryCast(target, FrameworkElement)

        If element Is Nothing Then
            Return False
        End If

        Return String.Equals(TryCast(element.Tag, String), "NoAutoTranslate", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' GetOrAdd keeps the first text seen per property name; SetValue, called by the watcher,
    ''' replaces it when text is set from outside.
    ''' </summary>
    Private NotInheritable Class OriginalValueBag
        Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.Ordinal)

        Public Function GetOrAdd(ByVal propertyName As String, ByVal value As String) As String
            Dim existingValue As String = Nothing

            If Values.TryGetValue(propertyName, existingValue) Then
                Return existingValue
            End If

            Values(propertyName) = value

            Return value
        End Function

        Public Sub SetValue(ByVal propertyName As String, ByVal value As String)
            Values(propertyName) = value
        End Sub
    End Class

    Private NotInheritable Class ObservedValueBag
        ''' <summary>
        ''' Property names that already have a watcher, so one is attached at most once per object
        ''' and property.
        ''' </summary>
        Public ReadOnly ObservedProperties As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>
        ''' Per property, the action that reattaches its watcher after the element was unloaded.
        ''' </summary>
        Public ReadOnly ResumeActions As New Dictionary(Of String, Action)(StringComparer.Ordinal)
        ''' <summary>
        ''' True only while SetTranslatedValue runs its setter; the watcher ignores changes made
        ''' then.
        ''' </summary>
        Public Property IsApplying As Boolean
    End Class

End Module
