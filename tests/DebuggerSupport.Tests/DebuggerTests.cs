/*
 * Checks that DebuggerExample.exe, run under mono, prints the formatted line for its two
 * arguments, and that OutputDebugStringVarArg returns without throwing when the format string has
 * an unclosed brace.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

public class DebuggerTests
{
    [Fact]
    public void ExamplePrintsTheFormattedMessage()
    {
        var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DebuggerExample.exe");
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" Alice 10:30") { UseShellExecute = false, RedirectStandardOutput = true };
        using (var p = Process.Start(psi))
        {
            // The output is read to the end before WaitForExit, so a full pipe cannot block the
            // child.
            var output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            Assert.Equal("Alice arrived at 10:30", output.Trim());
        }
    }

    [Fact]
    public void MalformedFormatIsDropped()
    {
        DebuggerSupport.Debugger.OutputDebugStringVarArg("{0} arrived at {1", "Alice");
    }
}
