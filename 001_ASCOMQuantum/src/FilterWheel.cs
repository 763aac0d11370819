/*
 * An ASCOM filter wheel driver, exposed over COM, that drives a wheel attached as a USB serial
 * port. It finds the port by searching the registry under two USB id strings, then talks to the
 * unit in short text commands, each followed by one reply line. Filter names, focus offsets,
 * serial number and firmware version are kept in public static fields, so they outlive connections
 * and are shared by every instance. Connecting first reads the filter count and then, if the
 * arrays are not yet loaded, the names and offsets. The setup dialog uses change flags to decide
 * whether to write names or offsets back, opening a temporary connection when needed.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Windows.Forms;
using System.Globalization;
using System.IO.Ports;
using Microsoft.Win32;

namespace ASCOM.Quantum
{
#region "FilterWheel specific start-up, closing and shutdown/cleanup code. Do not fiddle with this code!!"
[ComVisible(true)]
[Guid("721a7480-a000-4a9a-8fcc-8e08fa994546")]
[ClassInterface(ClassInterfaceType.None)]
public class FilterWheel : ASCOM.DeviceInterface.IFilterWheelV2
{
    /// <summary>
    /// Nothing touches the hardware here; the port is opened only by the Connected setter or
    /// SetupDialog.
    /// </summary>
    public FilterWheel()
    {
    }
#region "Identifying hardware features"

    // Device specific DriverID that must be unique
  private const string driverId = "ASCOM.Quantum.FilterWheel";
  private const string driverDescription = "Quantum FilterWheel";
  private const string FW_Name = "Quantum";
  /// <summary>
  /// HW_Connect searches for this id first and falls back to the second.
  /// </summary>
  private const string USB_Vid_Pid1 = "Vid_04d8&Pid_F99F";
  private const string USB_Vid_Pid2 = "Vid_04d8&Pid_FD80";
  private const string USB_DeviceName = "Quantum Filter Wheel";
	/// <summary>
	/// Only a load threshold in HW_Connect; the real filter count comes from the unit's EN reply.
	/// </summary>
	private const int Nbr_Positions = 4;
  /// <summary>
  /// Read timeout in milliseconds for every ReadLine on the port.
  /// </summary>
  private const int SP_RTimeOut = 2000;

#endregion
#region "ASCOM Registration" 
#pragma warning disable IDE1006
	/// <summary>
	/// Adds or removes the driver's entry in the ASCOM profile store under the FilterWheel device
	/// type.
	/// </summary>
	private static void RegUnregASCOM(bool bRegister)
	{
		using (Profile profile = new Profile())
		{
			profile.DeviceType = "FilterWheel";
            if(bRegister)
			{
				profile.Register(driverId, driverDescription);
			}
			else
			{
				profile.Unregister(driverId);
			}
		}
	}

	[ComRegisterFunction]
	public static void RegisterASCOM(Type t)
	{
		RegUnregASCOM(true);
	}

	[ComUnregisterFunction]
	public static void UnregisterASCOM(Type t)
	{
		RegUnregASCOM(false);
	}
#pragma warning restore IDE1006
#endregion	

#region "SETUP-SHOW"
  /// <summary>
  /// Without a live connection it connects just long enough to read serial and version, and that
  /// connect may also load names and offsets.
  /// </summary>
  public void SetupDialog()
  {
    // Refresh Unit info if needed
		if (!bConnected)
    {
  	  HW_Connect(true);
  	  HW_GetDetails();
  	  HW_Connect(false);
    }
    else if (sFW_SN == " ")
    {
      // A single space is the field's initial value, so this reads details only if they were never
      // fetched.
      HW_GetDetails();
    }
    // Set Filter Names & focus offsets
		using (SetupDialogForm F = new SetupDialogForm())
		{
				F.ShowDialog();
		}
    // Writes names back after the dialog closes, connecting temporarily so the edits reach the
    // unit either way.
    if (bFilterNamesChanged )
    {
	    if (!bConnected)
	    {
		  HW_Connect(true);
         HW_Set_Names();
	      HW_Connect(false);
	    }
       else
       {
         HW_Set_Names();
       }
    }
    if (bFocusOffsetsChanged )
    {
	    if (!bConnected)
	    {
		  HW_Connect(true);
         HW_Set_Offset();
	      HW_Connect(false);
	    }
       else
       {
         HW_Set_Offset();
       }
    }
  }
#endregion

#region "Read Hardware Fw"

    /// <summary>
    /// Walks each device instance under Enum\USB\&lt;id&gt;. For one whose FriendlyName starts with
    /// the device name, it takes Device Parameters\PortName only if that port is present now. Every
    /// matching instance is checked, so the last match wins.
    /// </summary>
    private string GetCOMPort(string USB_Vid_Pid)
    {
        string sKeyFriendlyName;
        string sGetPortName = "COMNF";
        // Ports present now, used to skip registry entries left by devices that are no longer
        // plugged in.
        string[] port = SerialPort.GetPortNames();
        try 
        {
            RegistryKey RegUsbVidPidKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Enum\\USB\\" + USB_Vid_Pid);
            foreach (string UsbSubKeyName in RegUsbVidPidKey.GetSubKeyNames())
            {
                RegistryKey RegUsbDeviceKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Enum\\USB\\" + USB_Vid_Pid + "\\" + UsbSubKeyName);
                sKeyFriendlyName = (string) RegUsbDeviceKey.GetValue("FriendlyName");
                // Entries of other devices, or with no port parameters, are passed over.
                if ((sKeyFriendlyName != null) && sKeyFriendlyName.StartsWith(USB_DeviceName, StringComparison.Ordinal))
                {
                    RegistryKey RegDevicePortName = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Enum\\USB\\" + USB_Vid_Pid + "\\" + UsbSubKeyName + "\\Device Parameters\\");
                    foreach (string PortName in port)
                    {
                        if ((RegDevicePortName != null) && PortName == (string) RegDevicePortName.GetValue("PortName"))
                        {
                            sGetPortName = (string) RegDevicePortName.GetValue("PortName");
                            break;
                        }
                    }
                    RegDevicePortName?.Close();
                }
                RegUsbDeviceKey.Close();
            }
            RegUsbVidPidKey.Close();
        }
        catch {}
        // Any registry failure, such as OpenSubKey returning null for an absent id, is swallowed
        // by the empty catch. The caller then gets "COMNF" or a port found before the failure.
        return (sGetPortName);
    }

// Implementation of FilterWheel control changes : ports , names and offsets ....

    public static bool bFilterNamesChanged;
    /// <summary>
    /// Public static, so these and the arrays and strings below are shared by every driver instance
    /// in the process.
    /// </summary>
    public static bool bFocusOffsetsChanged;
    private static bool bConnected = false;
    /// <summary>
    /// A one-element placeholder: length 1 is below Nbr_Positions, so the first connect loads the
    /// real lists.
    /// </summary>
    public static string[] sFilterNames = new string[1];
    public static int[] iFocusOffsets = new int[1];
    public static string sFW_SN = " ";
    public static string sFW_Ver = " ";
    private SerialPort SPort;
    private string SPRead;
    /// <summary>
    /// True only while the Position setter waits in HW_Goto.
    /// </summary>
    private bool bMoving;
    /// <summary>
    /// Set from the EN reply; it bounds Position and the name and offset loops.
    /// </summary>
    private short sNbrFilters;
    private short sGotoPos;

    /// <summary>
    /// Returns its argument, so the Connected setter stores true after opening and false after
    /// closing. A thrown exception leaves bConnected unchanged.
    /// </summary>
    private bool HW_Connect(bool bHW_Conn)
    {
        if (bHW_Conn)
        // switch on device, open connection and verify filter wheel
        {
            string sDevCOM;

            // Get Device Address, start by finding COM port

            sDevCOM = GetCOMPort(USB_Vid_Pid1);
            if (sDevCOM == "COMNF")
			{
                sDevCOM = GetCOMPort(USB_Vid_Pid2);
                if (sDevCOM == "COMNF")
                {
					throw new ASCOM.DriverException("\n" + USB_DeviceName + " NOT found!");
				}
            }
    
            // 115200 baud, 8 data bits, no parity, one stop bit.
            SPort = new SerialPort(sDevCOM, 115200, Parity.None, 8, StopBits.One);

            // Set receive timeout to assure recovery
            SPort.ReadTimeout = SP_RTimeOut;

            // Open connection
            try
            {
                SPort.Open();
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // Clear any delta in communication
            SPort.DiscardInBuffer();

            // Verify Quantum device
            SPort.WriteLine("EN\r\n");

            // Read back the reply and Timeout if any
            try
            {
                // ReadLine stops at '\n', so replies keep their trailing '\r'. On timeout the port
                // is closed so a later connect can reopen it.
                SPRead = SPort.ReadLine();
            }
            catch (Exception ex)
            {
                SPort.Close();
                throw ex;
            }
            // A reply like "N4" gives 4 filters. Only one digit is read, so at most 9 filters. Any
            // other first letter keeps the previous count, which is 0 on a fresh instance.
            if (SPRead[0] == 'N')
            {
                sNbrFilters = short.Parse(SPRead.Substring(1, 1));
            }
            // Loading is skipped once the arrays hold at least four entries. A wheel reporting
            // fewer filters reloads them on every connect.
            if (sFilterNames.Length < Nbr_Positions)
			{
                HW_Get_Names();
                HW_Get_Offset();
            }
        }
        else
        // switch off device, close connection
        {
            // Tells the unit to disconnect and waits for its reply before the port is closed; the
            // port is closed even if no reply comes before the timeout.
            SPort.WriteLine("DS\r\n");

            // Read back the reply and Timeout if any
            try
            {
                // Only a timeout is ignored; any other read error propagates with the port still
                // open.
                SPRead = SPort.ReadLine();
            }
            catch (TimeoutException)
            {
            }

            SPort.Close();
        }
        return bHW_Conn;
    }
    /// <summary>
    /// Sends "G&lt;n&gt;" and discards reply lines until one starts with "P&lt;n&gt;". For position
    /// 2 it waits for "P2". Each read can time out after 2000 ms, and the exception propagates.
    /// </summary>
    private bool HW_Goto(short sHW_Position)
    {
        SPort.WriteLine("G"+sHW_Position+"\r\n");
        do
        {
            try
            {
                SPRead = SPort.ReadLine();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        } while 
        (SPRead.Substring(0,2) != "P"+sHW_Position);
        return true;
    }
    /// <summary>
    /// Sends "F&lt;i&gt;" per slot. A reply "F0Red\r" has '\r' at index 5, so Substring(2, 3) gives
    /// "Red". A reply with another prefix leaves that slot null. A reply with no '\r' makes the
    /// length negative and Substring throws.
    /// </summary>
    private bool HW_Get_Names()
    {
        sFilterNames = new string[sNbrFilters];
        for (int i = 0 ; i < sNbrFilters ; i++)
		{
            SPort.WriteLine("F" + i + "\r\n");
            // Read back the reply & Timeout if any
            try
            {
                SPRead = SPort.ReadLine();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            if (SPRead.Substring(0, 2) == "F" + i)
			{
                sFilterNames[i] = SPRead.Substring(2, SPRead.IndexOf('\r') - 2);
            }
        }
        return true;
    }
	/// <summary>
	/// Sends "f&lt;i&gt;&lt;name&gt;" for each slot and reads one reply line without checking it.
	/// sFilterNames must hold at least sNbrFilters entries.
	/// </summary>
	private bool HW_Set_Names()
	{
		for (int i = 0; i < sNbrFilters; i++)
		{
            SPort.WriteLine("f" + i + sFilterNames[i] + "\r\n");
            // Read back the reply & Timeout if any
            try
            {
                SPRead = SPort.ReadLine();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
		return true;
	}
    /// <summary>
    /// Same exchange as HW_Get_Names with "O&lt;i&gt;". The text between prefix and '\r' must parse
    /// as an int, or int.Parse throws.
    /// </summary>
    private bool HW_Get_Offset()
    {
        iFocusOffsets = new int[sNbrFilters];
        for (int i = 0 ; i < sNbrFilters ; i++)
		{
            SPort.WriteLine("O" + i + "\r\n");
            // Read back the reply & Timeout if any
            try
            {
                SPRead = SPort.ReadLine();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            if (SPRead.Substring(0, 2) == "O" + i)
			{
                iFocusOffsets[i] = int.Parse(SPRead.Substring(2, SPRead.IndexOf('\r') - 2));
            }
        }
        return true;
    }
    private bool HW_Set_Offset()
    {
        for (int i = 0; i < sNbrFilters; i++)
        {
            // An offset of -25 in slot 1 is sent as "o1-25".
            SPort.WriteLine("o" + i + iFocusOffsets[i] + "\r\n");
            // Read back the reply & Timeout if any
            try
            {
                SPRead = SPort.ReadLine();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        return true;
    }
    /// <summary>
    /// Needs the port already open. Both the SN and VR replies are cut to the text between the
    /// two-letter prefix and '\r'.
    /// </summary>
    private bool HW_GetDetails()
    {
        SPort.WriteLine("SN\r\n");
        // Read back the reply & Timeout if any
        try
        {
            SPRead = SPort.ReadLine();
        }
        catch (Exception ex)
        {
            throw ex;
        }
        if (SPRead.Substring(0, 2) == "SN")
		{
            sFW_SN = SPRead.Substring(2, SPRead.IndexOf('\r') - 2);
        }
        SPort.WriteLine("VR\r\n");
        // Read back the reply & Timeout if any
        try
        {
            SPRead = SPort.ReadLine();
        }
        catch (Exception ex)
        {
            throw ex;
        }
        if (SPRead.Substring(0, 2) == "VR")
		{
            sFW_Ver = SPRead.Substring(2, SPRead.IndexOf('\r') - 2);
        }
        return true;
    }

#endregion
 

#region "ICommon interface members"

    // Public Access to Version for both GUI & log
    public string DrvVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

  public string Action(string actionName, string actionParameters)
  {
    // SupportedActions is empty, which is consistent with Action refusing every call.
    throw new ASCOM.MethodNotImplementedException("Action");
  }

  public void CommandBlind(string command, bool raw)
  {
    throw new ASCOM.MethodNotImplementedException("CommandBlind");
  }

  public bool CommandBool(string command, bool raw)
  {
    throw new ASCOM.MethodNotImplementedException("CommandBool");
  }

  public string CommandString(string command, bool raw)
  {
    throw new ASCOM.MethodNotImplementedException("CommandString");
  }

  /// <summary>
  /// Goes through the Connected setter so bConnected is reset along with the port.
  /// </summary>
  public void Dispose()
  {
    if ((SPort != null) && SPort.IsOpen)
    {
      Connected = false;
    }
  }

#endregion
#region "ICommon Get & Set & I.Hidden"

  public bool Connected
  {
    get
    {
		return bConnected;
    }
    set
    {
      // Setting the current value does nothing, so the port is never opened or closed twice.
      if ( value != bConnected )
		{
          bConnected = HW_Connect(value);
		}
    }
  }

  public string Description
  {
    get
    {
      return "Quantum Filter Wheel\nby TelbeDor";
    }
  }

  public string DriverInfo
  {
    get
    {
      return USB_DeviceName;
    }
  }

  public string DriverVersion
  {
    get
    {
      // Get our own assembly and report its version number
      System.Version version =
        System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
      // Reports only major.minor, for example "1.2".
      return string.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
    }
  }

  public short InterfaceVersion
  {
	  get
	  {
	    // Interface version 2, matching IFilterWheelV2.
	    return 2;
	  }
  }
  public string Name
  {
    get
    {
      return FW_Name;
    }
  }

  public ArrayList SupportedActions
  {
    get
    {
      return new ArrayList();
    }
  }
#endregion

#region "IFilterWheel Get & Set"


  public int[] FocusOffsets
  {
    get
    {
		// Returns the shared static array itself, so changes made by the caller reach every
		// instance.
		return iFocusOffsets;
    }
  }

  public string[] Names
  {
    get
    {
      return sFilterNames;
    }
  }

  public short Position
  {
    get
    {
      if (bMoving)
      {
        // ASCOM reports -1 while the wheel is moving. Because the setter blocks, only another
        // thread can see -1.
        return -1;
      }  
      else
      {
        // The last requested slot, not read back from the unit; it is 0 before any move.
        return sGotoPos;
     }
   }
   set
     {
      // With 4 filters the valid range is 0 to 3. A value of 4 throws, and the message reports 3
      // as the limit.
      if ((value >= 0) && (value < sNbrFilters))
      {
          sGotoPos = value;
          bMoving = true;
          HW_Goto(value);
          // Reached only if HW_Goto returns. If it throws, bMoving stays true and reads keep
          // returning -1 until a later move completes.
          bMoving = false;
      }
      else
      {
        throw new ASCOM.InvalidValueException("Position", Convert.ToString(value), Convert.ToString(sNbrFilters - 1));
      }
    }
  }
#endregion
}
#endregion
}
