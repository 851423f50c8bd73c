using System;
using System.Diagnostics;
using Xunit;

namespace ISOVisual.Tests
{
    /// <summary>
    /// Gives the tests an X display (Windows Forms under Mono needs one): a private Xvfb when DISPLAY is unset.
    /// </summary>
    public class XvfbFixture : IDisposable
    {
        private readonly Process xvfb;

        public XvfbFixture()
        {
            if (!string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))) return;
            ProcessStartInfo psi = new ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1600x1000x24 -nolisten tcp");
            psi.UseShellExecute = false;
            psi.RedirectStandardOutput = true;
            xvfb = Process.Start(psi);
            Environment.SetEnvironmentVariable("DISPLAY", ":" + xvfb.StandardOutput.ReadLine().Trim());
        }

        public void Dispose()
        {
            if (xvfb != null && !xvfb.HasExited) xvfb.Kill();
        }
    }

    /// <summary>All form tests share one display and run one after another (one Windows Forms run-time per process).</summary>
    [CollectionDefinition("X display")]
    public class XDisplay : ICollectionFixture<XvfbFixture>
    {
    }
}
