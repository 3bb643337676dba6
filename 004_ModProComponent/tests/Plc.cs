using System;
using System.Diagnostics;
using System.IO;

namespace ModProComponent.Tests
{
    /// <summary>
    /// Runs the PLC stand-in (stubs/plc/plc.py) with its COM1 in the current folder, until disposed.
    /// </summary>
    sealed class Plc : IDisposable
    {
        private readonly Process process;

        public Plc(string options)
        {
            string script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plc.py");
            // The arguments are the script path, ".", then the caller's options.
            ProcessStartInfo start = new ProcessStartInfo("/usr/bin/python3", script + " . " + options);
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            process = Process.Start(start);
            // ReadLine blocks until a line arrives; if the script exits first, it returns null and
            // the constructor throws.
            if (process.StandardOutput.ReadLine() != "ready")
                throw new InvalidOperationException("the PLC stand-in did not start");
        }

        public void Dispose()
        {
            Process.Start("kill", "-TERM " + process.Id).WaitForExit();
            process.WaitForExit();
        }
    }
}
