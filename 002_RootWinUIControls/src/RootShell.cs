using System;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Root.WinUI.Controls;
using WinRT.Interop;

namespace Root.WinUI;

/// <summary>
/// Sets a window up with its RootTitleBox as the custom title bar.
/// </summary>
public static class RootShell
{
    /// <summary>
    /// The title box's drag region becomes the window's title bar, and the system title bar is
    /// dropped while the border stays, so the caption buttons in the window's own markup take its
    /// place. hwnd is the window's handle; IntPtr.Zero takes it from the window.
    /// </summary>
    public static void Apply(Window window, RootTitleBox titleBox, IntPtr hwnd)
    {
        window.ExtendsContentIntoTitleBar = true;
        window.SetTitleBar(titleBox.DragRegion);

        IntPtr handle = hwnd == IntPtr.Zero ? WindowNative.GetWindowHandle(window) : hwnd;
        AppWindow appWindow = AppWindow.GetFromWindowId(Win32Interop.GetWindowIdFromWindow(handle));
        if (appWindow.Presenter is OverlappedPresenter presenter)
        {
            presenter.SetBorderAndTitleBar(true, false);
            presenter.IsResizable = true;
            presenter.IsMaximizable = true;
        }
    }
}
