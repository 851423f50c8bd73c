// UpdateManager.Form1: the host program of eradll (the firmware updater, not in the repository).
// Only the member eradll calls is written here: the serial ports the boards can be on, as "COMn".
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace UpdateManager
{
    public partial class Form1
    {
        /// <summary>The serial ports of the machine named "COM" and a number (the form eradll parses).</summary>
        public static string[] GetFullUSBComPortDevices()
        {
            List<string> porte = new List<string>();
            foreach (string p in SerialPort.GetPortNames())
            {
                int n;
                if (p.StartsWith("COM", StringComparison.OrdinalIgnoreCase) && int.TryParse(p.Substring(3), out n))
                    porte.Add(p);
            }
            return porte.ToArray();
        }
    }
}
