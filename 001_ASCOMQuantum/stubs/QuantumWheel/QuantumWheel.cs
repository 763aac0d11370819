// Stand-in for the Quantum filter wheel (the device): plays its firmware on standard input/output,
// which plug.sh links to a serial port with socat, and enumerates itself as a USB device in the
// registry while plugged in.
// Arguments: PORT PRODUCTID SERIAL VERSION NAME=OFFSET... (one NAME=OFFSET a filter).
using System;
using System.Linq;
using Microsoft.Win32;

static class QuantumWheel
{
    static void Main(string[] args)
    {
        string usbKey = "SYSTEM\\CurrentControlSet\\Enum\\USB\\Vid_04d8&Pid_" + args[1] + "\\" + args[2];
        string[] names = args.Skip(4).Select(a => a.Split('=')[0]).ToArray();
        string[] offsets = args.Skip(4).Select(a => a.Split('=')[1]).ToArray();
        int position = 0;
        using (RegistryKey device = Registry.LocalMachine.CreateSubKey(usbKey))
        using (RegistryKey parameters = device.CreateSubKey("Device Parameters"))
        {
            device.SetValue("FriendlyName", "Quantum Filter Wheel (" + args[0] + ")");
            parameters.SetValue("PortName", args[0]);
        }
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            // Commands end "\r\n" and the driver's WriteLine adds "\n": skip the empty lines.
            line = line.TrimEnd('\r');
            if (line.Length < 2)
                continue;
            int i = line[1] - '0';
            switch (line[0])
            {
                case 'E': Reply("N" + names.Length); break;
                case 'D': Reply("DS"); break;
                case 'S': Reply("SN" + args[2]); break;
                case 'V': Reply("VR" + args[3]); break;
                case 'F': Reply(line + names[i]); break;
                case 'O': Reply(line + offsets[i]); break;
                case 'f': names[i] = line.Substring(2); Reply(line); break;
                case 'o': offsets[i] = line.Substring(2); Reply(line); break;
                case 'G':
                    // The wheel turns one way, reporting each slot it reaches.
                    if (position == i)
                        Reply("P" + i);
                    while (position != i)
                    {
                        position = (position + 1) % names.Length;
                        Reply("P" + position);
                    }
                    break;
            }
        }
        Registry.LocalMachine.DeleteSubKeyTree(usbKey);
    }

    static void Reply(string reply)
    {
        Console.Write(reply + "\r\n");
    }
}
