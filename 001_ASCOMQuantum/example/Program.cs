// Plays an ASCOM client's part for the Quantum driver.
// Usage: QuantumExample.exe register | unregister | [setup] [POSITION...]
using System;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Quantum;

/// <summary>
/// Runs the Quantum filter wheel driver from the command line. A lone "register" or "unregister"
/// argument adds or removes it in the ASCOM profile. Any other arguments connect a wheel, print its
/// identity and each filter, then act on each argument in order. A DriverException ends the run
/// with its message on standard error and exit code 1.
/// </summary>
static class Program
{
    static int Main(string[] args)
    {
        try
        {
            if (args.Length == 1 && args[0] == "register")
                FilterWheel.RegisterASCOM(typeof(FilterWheel));
            else if (args.Length == 1 && args[0] == "unregister")
                FilterWheel.UnregisterASCOM(typeof(FilterWheel));
            else
                Use(new FilterWheel(), args);
            return 0;
        }
        catch (DriverException ex)
        {
            Console.Error.WriteLine(ex.Message.Trim());
            return 1;
        }
    }

    static void Use(IFilterWheelV2 wheel, string[] args)
    {
        wheel.Connected = true;
        try
        {
            Console.WriteLine(wheel.Name + " - " + wheel.Description.Replace('\n', ' ') + " - " + wheel.DriverInfo +
                " " + wheel.DriverVersion + ", interface " + wheel.InterfaceVersion + ", actions: " + wheel.SupportedActions.Count);
            // Index i pairs Names[i] with FocusOffsets[i], so the two arrays are read as parallel
            // lists.
            for (int i = 0; i < wheel.Names.Length; i++)
                Console.WriteLine("Filter " + i + ": " + wheel.Names[i] + ", focus offset " + wheel.FocusOffsets[i]);
            foreach (string arg in args)
            {
                if (arg == "setup")
                {
                    wheel.SetupDialog();
                    continue;
                }
                // Setting Position moves the wheel, and the getter then reports where it ended.
                wheel.Position = short.Parse(arg);
                Console.WriteLine("Position: " + wheel.Position);
            }
        }
        finally
        {
            // This runs even when a step throws, so the wheel is disconnected before the exception
            // leaves Use.
            wheel.Connected = false;
        }
    }
}
