// Stand-in for the ASCOM platform, which no package serves: the exceptions, the filter-wheel
// interface and the profile that the Quantum driver uses, with only the members it calls.
using System;
using System.Collections;
using Microsoft.Win32;

namespace ASCOM
{
    /// <summary>
    /// This is the base of the other two exceptions, so catching DriverException also catches both
    /// of them.
    /// </summary>
    public class DriverException : Exception
    {
        public DriverException(string message) : base(message) { }
    }

    public class MethodNotImplementedException : DriverException
    {
        /// <summary>
        /// For example, "CommandString" gives "CommandString is not implemented".
        /// </summary>
        public MethodNotImplementedException(string method) : base(method + " is not implemented") { }
    }

    public class InvalidValueException : DriverException
    {
        /// <summary>
        /// Only the upper bound is passed. For example, ("Position", "2", "1") gives "Position: 2
        /// is not valid, the range is 0 to 1".
        /// </summary>
        public InvalidValueException(string propertyOrMethod, string value, string range)
            : base(propertyOrMethod + ": " + value + " is not valid, the range is 0 to " + range) { }
    }
}

namespace ASCOM.DeviceInterface
{
    public interface IFilterWheelV2
    {
        void SetupDialog();
        string Action(string actionName, string actionParameters);
        void CommandBlind(string command, bool raw);
        bool CommandBool(string command, bool raw);
        string CommandString(string command, bool raw);
        void Dispose();
        bool Connected { get; set; }
        string Description { get; }
        string DriverInfo { get; }
        string DriverVersion { get; }
        short InterfaceVersion { get; }
        string Name { get; }
        ArrayList SupportedActions { get; }
        int[] FocusOffsets { get; }
        string[] Names { get; }
        short Position { get; set; }
    }
}

namespace ASCOM.Utilities
{
    /// <summary>Records drivers under HKLM\SOFTWARE\ASCOM\&lt;DeviceType&gt; Drivers\&lt;id&gt;.</summary>
    public class Profile : IDisposable
    {
        public string DeviceType { get; set; }

        /// <summary>
        /// For example, DeviceType "FilterWheel" gives SOFTWARE\ASCOM\FilterWheel Drivers under
        /// HKLM.
        /// </summary>
        private string Key => "SOFTWARE\\ASCOM\\" + DeviceType + " Drivers";

        public void Register(string driverId, string descriptiveName)
        {
            // CreateSubKey opens the key if it already exists, so registering again overwrites the
            // descriptive name in the default value.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Key + "\\" + driverId))
                key.SetValue("", descriptiveName);
        }

        public void Unregister(string driverId)
        {
            // Passing false means a missing key raises no error, so unregistering twice does not
            // throw.
            Registry.LocalMachine.DeleteSubKeyTree(Key + "\\" + driverId, false);
        }

        /// <summary>
        /// There is nothing to release, because each registry key is closed inside its own call.
        /// </summary>
        public void Dispose() { }
    }
}
