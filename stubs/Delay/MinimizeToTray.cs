// Stand-in for Delay.MinimizeToTray, a tray helper that is not served on NuGet. Written from its callers
// (022_VStudio and 020_VDriver call MinimizeToTray.Enable(window)): a minimised window is hidden and
// shows a tray icon instead; clicking the icon brings the window back.
using System;
using System.Reflection;
using System.Windows;
using Forms = System.Windows.Forms;

namespace Delay
{
    public static class MinimizeToTray
    {
        public static void Enable(Window window)
        {
            new TrayHandler(window);
        }

        private class TrayHandler
        {
            private readonly Window _window;
            private Forms.NotifyIcon _icon;

            public TrayHandler(Window window)
            {
                _window = window;
                _window.StateChanged += OnStateChanged;
                _window.Closed += (s, e) => { if (_icon != null) { _icon.Dispose(); _icon = null; } };
            }

            private void OnStateChanged(object sender, EventArgs e)
            {
                bool minimized = _window.WindowState == WindowState.Minimized;
                if (minimized && _icon == null)
                {
                    _icon = new Forms.NotifyIcon();
                    var exe = Assembly.GetEntryAssembly();
                    if (exe != null)
                    {
                        try { _icon.Icon = System.Drawing.Icon.ExtractAssociatedIcon(exe.Location); } catch (Exception) { }
                    }
                    _icon.MouseClick += (s, a) =>
                    {
                        _window.Show();
                        _window.WindowState = WindowState.Normal;
                        _window.Activate();
                    };
                }
                if (_icon != null)
                {
                    _icon.Text = (_window.Title ?? "").Length > 63 ? _window.Title.Substring(0, 63) : (_window.Title ?? "");
                    _icon.Visible = minimized;
                }
                if (minimized)
                {
                    _window.Hide();
                }
            }
        }
    }
}
