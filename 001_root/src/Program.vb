' Starts the WPF application on an STA thread, merging AppResources.xaml into the application
' resources before ControlsTestWindow is created so that its resource lookups resolve. Any startup
' exception is written to startup-error.log beside the executable and then shown in a message box.
Imports System.IO
Imports System.Windows

Module Program
    <STAThread>
    Sub Main()
        Try
            Dim app = New Application()
            app.Resources.MergedDictionaries.Add(CType(Application.LoadComponent(New Uri("/root;component/AppResources.xaml", UriKind.Relative)), ResourceDictionary))
            Dim startupWindow = New ControlsTestWindow()
            app.MainWindow = startupWindow
            app.Run(startupWindow)
        Catch ex As Exception
            Dim errorText = ex.ToString()
            File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "startup-error.log"), errorText)
            MessageBox.Show(errorText, "Startup error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Module
