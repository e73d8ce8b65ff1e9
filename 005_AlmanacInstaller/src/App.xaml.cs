using System;
using System.Linq;

namespace AlmanacInstaller
{
    /// <summary>
    /// Provides application-specific behavior to supplement the default Application class.
    /// </summary>
    public partial class App: global::Microsoft.UI.Xaml.Application, global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider
    {
        // Keep a strong ref on the window so it isn't collected while running.

private SetupWindow _window;
        /// <summary>
        /// Initializes the singleton application object.  This is the first line of authored code
        /// executed, and as such is the logical equivalent of main() or WinMain().
        /// </summary>
        public App()
        {

            InitializeComponent();
        }
        

        /// <summary>
        /// Invoked when the application is launched.
        /// </summary>
        /// <param name="args">Details about the launch request and process.</param>
        protected override void OnLaunched(Microsoft.UI.Xaml.LaunchActivatedEventArgs args)
        {
            // GetCommandLineArgs includes the executable path at index 0; the slice drops it, so
            // the switch test sees only user arguments.
            string[] commandLineArgs = Environment.GetCommandLineArgs()[1..];

            // Only an exact first argument selects silent mode; the switch elsewhere opens the
            // window.
            if (commandLineArgs.FirstOrDefault() == "--silent-update")
            {
                // The process exit code carries the update's result, since no window reports it.
                Environment.ExitCode = SilentUpdate.Run(commandLineArgs);
                // Exit before creating any window so nothing shows.
                this.Exit();
                return;
            }

            _window = new SetupWindow();
            _window.Activate();
            
        }
    }
}
