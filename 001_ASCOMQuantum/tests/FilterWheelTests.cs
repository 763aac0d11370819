// Run through stubs/plug.sh under Xvfb (see README): each test plugs in its own wheel stand-in.
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ASCOM.Quantum;
using Microsoft.Win32;
using Xunit;

/// <summary>
/// Each wheel string gives the product id, serial number, firmware version and one NAME=OFFSET per
/// filter. The tests write to HKLM, and all but two of them plug in a wheel.
/// </summary>
public class FilterWheelTests
{
    // Plugs a wheel in until disposed; the driver reads its names on the next connect, as in a new process.
    private static IDisposable Plug(string wheel)
    {
        // This walks four directories up from the test binaries' directory to reach stubs/plug.sh.
        string plug = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/plug.sh");
        // Standard input is redirected so Unplug can close it. Standard error is redirected so the
        // ready line can be read.
        Process process = Process.Start(new ProcessStartInfo("bash", plug + " " + wheel + " -- cat")
        {
            UseShellExecute = false,
            RedirectStandardInput = true,
            RedirectStandardError = true
        });
        // This blocks until plug.sh reports the wheel plugged in, so no test connects before the
        // wheel is ready.
        Assert.Contains("plugged in", process.StandardError.ReadLine());
        // sFilterNames is static and shared by every FilterWheel instance, so a previous test's
        // names would carry over without this reset.
        FilterWheel.sFilterNames = new string[1];
        return new Unplug(process);
    }

    private class Unplug : IDisposable
    {
        private readonly Process process;
        public Unplug(Process process) { this.process = process; }
        public void Dispose()
        {
            // WaitForExit blocks until plug.sh has exited after its input closes, so the next
            // test's wheel does not overlap this one.
            process.StandardInput.Close();
            process.WaitForExit();
        }
    }

    [Fact]
    public void RegistersAndUnregistersInTheProfile()
    {
        // This is the key Profile builds from DeviceType "FilterWheel" and the driver's full type
        // name.
        const string key = "SOFTWARE\\ASCOM\\FilterWheel Drivers\\ASCOM.Quantum.FilterWheel";
        FilterWheel.RegisterASCOM(typeof(FilterWheel));
        using (RegistryKey driver = Registry.LocalMachine.OpenSubKey(key))
            Assert.Equal("Quantum FilterWheel", driver.GetValue(""));
        FilterWheel.UnregisterASCOM(typeof(FilterWheel));
        Assert.Null(Registry.LocalMachine.OpenSubKey(key));
    }

    [Fact]
    public void ConnectReadsNamesAndOffsets()
    {
        // The negative offset for B checks that offsets come back as signed integers.
        using (Plug("F99F SN1 1.0 L=0 R=10 G=20 B=-5 Ha=7"))
        {
            FilterWheel wheel = new FilterWheel();
            wheel.Connected = true;
            Assert.True(wheel.Connected);
            Assert.Equal(new[] { "L", "R", "G", "B", "Ha" }, wheel.Names);
            Assert.Equal(new[] { 0, 10, 20, -5, 7 }, wheel.FocusOffsets);
            wheel.Connected = false;
            Assert.False(wheel.Connected);
        }
    }

    [Fact]
    public void MovesToThePosition()
    {
        using (Plug("F99F SN4 1.0 L=0 R=10 G=20 B=-5"))
        {
            FilterWheel wheel = new FilterWheel();
            wheel.Connected = true;
            // Moving from slot 0 to slot 3 makes the wheel report P1, P2 and P3 in turn. The
            // assert checks the driver ends on the last report.
            wheel.Position = 3;
            Assert.Equal(3, wheel.Position);
            wheel.Connected = false;
        }
    }

    [Fact]
    public void SetupDialogWritesTheEditsToTheWheel()
    {
        using (Plug("F99F SN7 2.5 L=0 R=10 G=20 B=-5"))
        {
            FilterWheel wheel = new FilterWheel();
            string details = null;
            EventHandler edit = null;
            // The handler runs on the dialog's message loop once the form exists. It removes
            // itself so the edits happen only once.
            edit = (sender, e) =>
            {
                Form form = Application.OpenForms.OfType<SetupDialogForm>().FirstOrDefault();
                if (form == null)
                    return;
                Application.Idle -= edit;
                // The form's first control is the table, and the table's first control is the
                // details label.
                details = form.Controls[0].Controls[0].Text;
                form.Controls.Find("name0", true)[0].Text = "Ha";
                // Offset1 changes from 10 to 42. Clicking OK then runs OK_Click, which closes the
                // dialog so SetupDialog returns.
                form.Controls.Find("offset1", true)[0].Text = "42";
                ((Button)form.AcceptButton).PerformClick();
            };
            Application.Idle += edit;
            // This blocks until the dialog closes, with the Idle handler above filling it in and
            // accepting it.
            wheel.SetupDialog();
            Assert.Contains("SN7", details);
            Assert.Contains("2.5", details);
            // This makes the next connect read names and offsets from the wheel again, so the
            // asserts check values read back rather than the edited arrays.
            FilterWheel.sFilterNames = new string[1];
            wheel.Connected = true;
            Assert.Equal(new[] { "Ha", "R", "G", "B" }, wheel.Names);
            Assert.Equal(new[] { 0, 42, 20, -5 }, wheel.FocusOffsets);
            wheel.Connected = false;
        }
    }

    [Fact]
    public void IdentifiesItself()
    {
        FilterWheel wheel = new FilterWheel();
        Assert.Equal("Quantum", wheel.Name);
        Assert.Equal("Quantum Filter Wheel", wheel.DriverInfo);
        Assert.Contains("Quantum", wheel.Description);
        Assert.Equal("1.0", wheel.DriverVersion);
        Assert.Equal(2, wheel.InterfaceVersion);
        Assert.Empty(wheel.SupportedActions);
        // CommandString throws even for a command the wheel answers, such as VR.
        Assert.Throws<ASCOM.MethodNotImplementedException>(() => wheel.CommandString("VR", false));
    }

    [Fact]
    public void NoWheelIsADriverException()
    {
        // With no wheel plugged in, connecting must fail with a DriverException carrying this
        // message.
        var error = Assert.Throws<ASCOM.DriverException>(() => new FilterWheel().Connected = true);
        Assert.Contains("Quantum Filter Wheel NOT found!", error.Message);
    }

    [Fact]
    public void ConnectReleasesThePortWhenTheWheelDoesNotAnswer()
    {
        using (Plug("F99F SN5 1.0 L=0 R=10"))
        {
            FilterWheel wheel = new FilterWheel();
            // SIGSTOP freezes the wheel process so it never replies, making the driver's read time
            // out.
            Process.Start("pkill", "-STOP -f QuantumWheel.exe").WaitForExit();
            try
            {
                Assert.Throws<TimeoutException>(() => wheel.Connected = true);
            }
            finally
            {
                // The process is resumed in finally so a failed assert cannot leave it stopped,
                // which would keep Unplug's WaitForExit waiting forever.
                Process.Start("pkill", "-CONT -f QuantumWheel.exe").WaitForExit();
            }
            Assert.False(wheel.Connected);
            // SPort is a private instance field, read by reflection to check that the port was
            // closed after the timeout.
            SerialPort port = (SerialPort)typeof(FilterWheel).GetField("SPort", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(wheel);
            Assert.False(port.IsOpen);
        }
    }

    [Fact]
    public void FindsAWheelOnTheSecondProductId()
    {
        // FD80 replaces F99F as the product id, so the driver must search both.
        using (Plug("FD80 SN2 1.0 L=0 R=10 G=20"))
        {
            FilterWheel wheel = new FilterWheel();
            wheel.Connected = true;
            Assert.Equal(new[] { "L", "R", "G" }, wheel.Names);
            wheel.Connected = false;
        }
    }

    [Fact]
    public void RejectsPositionsOutOfRange()
    {
        // Without a connection, even position 0 is rejected.
        Assert.Throws<ASCOM.InvalidValueException>(() => new FilterWheel().Position = 0);
        using (Plug("F99F SN3 1.0 L=0 R=10"))
        {
            FilterWheel wheel = new FilterWheel();
            wheel.Connected = true;
            // Two filters give positions 0 and 1, so 2 is the first value out of range.
            Assert.Throws<ASCOM.InvalidValueException>(() => wheel.Position = 2);
            wheel.Connected = false;
        }
    }
}
