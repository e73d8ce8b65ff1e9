using System.CodeDom.Compiler;
using System.Diagnostics;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using System.Threading;

namespace AlmanacInstaller
{
    /// <summary>
    /// Entry point for the Almanac Installer application.
    /// </summary>
    public static class Program
    {
        [global::System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE1006:Naming Styles", Justification = "Generated Code")]
        [GeneratedCode("Microsoft.UI.Xaml.Markup.Compiler", " 3.0.0.2609")]
        [global::System.Diagnostics.DebuggerNonUserCode()]
        [global::System.STAThread()]
        static void Main(string[] args)
        {
            WinRT.ComWrappersSupport.InitializeComWrappers();
            Application.Start((p) => {
                var context = new DispatcherQueueSynchronizationContext(DispatcherQueue.GetForCurrentThread());
                SynchronizationContext.SetSynchronizationContext(context);
                _ = new App();
            });
        }
    }
}
namespace AlmanacInstaller.Almanac_Installer_XamlTypeInfo
{
    [global::System.CodeDom.Compiler.GeneratedCode("Microsoft.UI.Xaml.Markup.Compiler", " 3.0.0.2609")]
    [global::System.Diagnostics.DebuggerNonUserCode]
    [global::WinRT.WinRTExposedType(typeof(global::WinRT.Almanac_InstallerVtableClasses.AlmanacInstaller_Almanac_Installer_XamlTypeInfo_XamlMetaDataProviderWinRTTypeDetails))]
    [global::WinRT.WinRTRuntimeClassName("Microsoft.UI.Xaml.Markup.IXamlMetadataProvider")]
    public sealed partial class XamlMetaDataProvider : global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider
    {
        global::AlmanacInstaller.Almanac_Installer_XamlTypeInfo.XamlTypeInfoProvider _provider;
        global::AlmanacInstaller.Almanac_Installer_XamlTypeInfo.XamlTypeInfoProvider Provider
        {
            get 
            {
                if (_provider == null)
                {
                    _provider = new global::AlmanacInstaller.Almanac_Installer_XamlTypeInfo.XamlTypeInfoProvider();
                }
                return _provider;
            }
        }

        [global::Windows.Foundation.Metadata.DefaultOverload]
        public global::Microsoft.UI.Xaml.Markup.IXamlType GetXamlType(global::System.Type type)
        {
            return Provider.GetXamlTypeByType(type);
        }
        public global::Microsoft.UI.Xaml.Markup.IXamlType GetXamlType(global::System.String fullName)
        {
            return Provider.GetXamlTypeByName(fullName);
        }

        public global::Microsoft.UI.Xaml.Markup.XmlnsDefinition[] GetXmlnsDefinitions()
        {
            return new global::Microsoft.UI.Xaml.Markup.XmlnsDefinition[0];
        }
    }

}
