using NLog;
using System;
using System.Linq;
using IF20 = TMGIOLUSBIF20_DOTNET;
using static TMGIOLUSBIF20_DOTNET.clsTMGIOLUSBIF20;

namespace IOLink_SignalGenerator
{
    /// <summary>
    /// enum representing the different signal shapes which the signal generator can output
    /// </summary>
    public enum SignalShape
    {
        Constant,
        Sinusoidal,
        TriangularWave,
        SquareWave
    }

    /// <summary>
    /// class that encapsulates the IOLink driver and init sequence
    /// </summary>
    public class TMGMaster
    {
        //Logger object
        private Logger Logger = LogManager.GetCurrentClassLogger();

        //Object Instances
        private IF20.clsTMGIOLUSBIF20 IF20 = new IF20.clsTMGIOLUSBIF20();
        /// <summary>
        /// Stays null until a master has been found, so Close on a never-connected instance goes
        /// through its exception handler.
        /// </summary>
        private IF20.clsTMGIOLUSBIF20.clsUSBIOLMaster Master = null;

        //index of currently active port
        private int ActivePort=0;

        //the last time that a lost connection was reported
        private DateTime LastLostReport;


        /// <summary>
        /// shows if there is a connection tot the IO-Link V2 USB Master
        /// </summary>
        public bool IsMasterConnected { get; private set; }

        /// <summary>
        /// shows if there is a connection to the IO-Link device
        /// </summary>
        public bool IsDeviceConnected { get; private set; }

        /// <summary>
        /// holds the reference value to be written to the pd out data
        /// </summary>
        public double Reference { get; set; }

        /// <summary>
        /// holds the control word of the device
        /// </summary>
        public ushort ControlWord { get; set; }

        /// <summary>
        /// holds the monitor value of the masters process data in 
        /// </summary>
        public double Monitor { get; private set; }

        /// <summary>
        /// holds the status word of the device
        /// </summary>
        public ushort StatusWord { get; private set; }

        /// <summary>
        /// holds the string representation of the in pd
        /// </summary>
        public String PDInString { get; private set; }

        /// <summary>
        /// holds the string representation of the out pd
        /// </summary>
        public String PDOutString { get; private set; }

        /// <summary>
        /// returns if the device and master are connected
        /// </summary>
        public bool IsFunctional
        {
            // Both flags must hold; DeviceUpdate treats anything else as a reason to reconnect.
            get { return IsMasterConnected && IsDeviceConnected; }
        }
        
        /// <summary>
        /// reconnect to IO-Link masters and devices
        /// </summary>
        /// <returns></returns>
        public bool Reconnect()
        {
            // Closing first releases a previously created master before a new one is picked, and
            // clears both connection flags.
            if (Master != null)
            {
                //first close anything we might have opened before
                Close();
            }

            //now open to get info about our DLL
            eError iError = eError.OK;
            IF20.clsTMGIOLUSBIF20.clsDllInfo DllInfo = new IF20.clsTMGIOLUSBIF20.clsDllInfo();
            Logger.Info("\nInfo about IOLUSBIF20.DLL:     " +
                  "\n    Revision of C DLL:         " + DllInfo.C_DLL_Version +
                  "\n    Revision of .NET DLL:      " + DllInfo.NET_DLL_Version);

            //now find masters on all usb ports
            IF20.clsTMGIOLUSBIF20.clsUSBIOLMaster[] availableMasters = IF20.GetUSBMaster();
            if (availableMasters.Length == 0)
            {
                //if there are no devices connected print a message and return;
                Logger.Error("Unable to find any IOLink master.");
                // No master found leaves IsMasterConnected false, since Close has already cleared
                // it.
                return IsMasterConnected;
            }
            //otherwise get the information from the first found master
            Master = availableMasters[0];
            //and prepare them for usage
            iError = Master.IOL_Create();
            if (iError != eError.OK)
            {
                //if this operation fails print an error message and return
                Logger.Error(string.Format("Unable to open iolink master: {0}", iError));
                return IsMasterConnected;
            }
            else
            {
                Logger.Info("\nUsing first master found\n" +
                "    IO-Link USB V2 Master\n" +
                "    Firmware Revision:      " + Master.RevisionFirmware + "\n" +
                "    IO-Link Stack Revision: " + Master.RevisionIOLStack);
                // The master flag is set before the port is activated, so a master without a
                // device still reports connected.
                IsMasterConnected = true;
            }

            if (IsMasterConnected)
                ActivatePort(0);

            // True only when a device also answered on port 0.
            return IsMasterConnected && IsDeviceConnected;
        }

        /// <summary>
        /// heartbeat for the master, needs to be called periodically to update the data exchange between
        /// master and device
        /// </summary>
        public void HeartBeat()
        {
            if (IsMasterConnected)
            {
                //check if there is still a connection to the device and update status accordingly
                if (Master.Port[ActivePort].DeviceState.DeviceState == eDeviceState.NoDevice)
                {
                    this.IsDeviceConnected = false;
                    // Lost-device logging and the device retry run at most once every 10 seconds;
                    // the first loss is reported immediately.
                    if (DateTime.Now > LastLostReport.AddSeconds(10))
                    {
                        //if yes report the failure and try to reconnect to the device
                        LastLostReport = DateTime.Now;
                        Logger.Error("No connection to slave device! Trying reconnect...");
                        GetDeviceInfo();
                    }
                }
                else
                {
                    //otherwise we can update the data exchange
                    this.IsDeviceConnected = true;
                    eError iError = Master.Port[ActivePort].IOL_ReadInputs();
                    // This error is taken to mean the master itself went away, so DeviceUpdate
                    // will do a full Reconnect on its next call.
                    if (iError == eError.DeviceNotConfigured)
                    {
                        Logger.Error("Connection lost to the connected USB IO-Link Master");
                        IsMasterConnected = false;
                    }
                    if (iError == eError.OK)
                    {
                        //get the actual length of the input data
                        byte length = Master.Port[ActivePort].Inputs.Length;

                        //copy it over into a byte buffer
                        byte[] inBytes = Master.Port[ActivePort].Inputs.Data.Take(length).ToArray();

                        //update the string representation of the data for user viewing
                        PDInString = IF20.Utils.GetHexStringFromBytes(ref inBytes);

                                                
                        //translate our reference target value into a 16 bit number
                        short signalValue = (short)Math.Round(Reference * 10000);
                       
                        //fill a byte buffer with our control word and reference value
                        byte[] outBytes = new byte[4] { 0x7F, 0x7F, 0x7F, 0x7F };
                        // Frame layout is big endian: bytes 0-1 hold the control word and bytes
                        // 2-3 the signal, e.g. control word 3 gives 0x00 0x03.
                        outBytes[0] = (byte)((ControlWord>>8) & 0xFF);
                        outBytes[1] = (byte) (ControlWord & 0xFF);
                        outBytes[2] = (byte)((signalValue >> 8) & 0xFF);
                        outBytes[3] = (byte)(signalValue & 0xFF);
                        // Only the first four output bytes are overwritten; any further bytes in
                        // the port buffer keep their previous content.
                        outBytes.CopyTo(Master.Port[ActivePort].Outputs.Data, 0);


                        //and send it to the device
                        iError = Master.Port[ActivePort].IOL_WriteOutputs();
                        // Any write error is treated as a lost master and triggers a reconnect
                        // through DeviceUpdate.
                        if (iError != eError.OK)
                        {
                            Logger.Error(string.Format("Error while setting pdout: {0}", iError));
                            IsMasterConnected = false;
                        }

                        // Set even when the write failed, so it shows what was attempted rather
                        // than what the device received.
                        PDOutString = IF20.Utils.GetHexStringFromBytes(ref outBytes);           
                    }
                }
            }
            else
            {
                //if something went wrong close everything and return
                Close();
            }
        }
        /// <summary>
        /// activate a specific port on the IO-Link master and search for a connected device
        /// </summary>
        /// <param name="port">index of the port (zero based index)</param>
        /// <returns>if a device has been found or not</returns>
        private bool ActivatePort(int port)
        {
            //setup port configuration
            ActivePort = port;
            Master.Port[ActivePort].Configuration.Clear();
            // Manual mode is set after Clear so the port starts from an empty configuration.
            Master.Port[ActivePort].Configuration.ConfiguredMode = eConfiguredMode.IOL_MANUAL;
            eError iError = Master.Port[ActivePort].Configuration.IOL_SetPortConfig();
            if (iError != eError.OK)
            {
                Logger.Error("Error Message: " + iError.ToString(), "Critical Warning");
                return false;
            }
            // Blocks the calling thread, which is the signal worker during a reconnect.
            System.Threading.Thread.Sleep(1000);
            //after activating the port wait 1000 ms for everything to settle
            //and try to read device information

            GetDeviceInfo();

            return IsDeviceConnected;
        }

        /// <summary>
        /// try to establish IO-Link communication with a device
        /// and read information about it
        /// </summary>
        private void GetDeviceInfo()
        {
            //to find a device connected to the port
            //we need to switch the port to iolink
            Master.Port[ActivePort].Mode.IOL_GetMode(false);
            // IsDeviceConnected is set here, and both ActivatePort and the heartbeat retry rely on
            // this method to update it.
            if (Master.Port[ActivePort].DeviceState.DeviceState != eDeviceState.NoDevice)
            {
                String Info = "IO-Link Device connected:" +
                    "\n   VendorId:                  " + Master.Port[ActivePort].Mode.DirectParameterPage1.VendorId().ToString() +
                    "\n   DeviceId:                  " + Master.Port[ActivePort].Mode.DirectParameterPage1.DeviceId().ToString() +
                    "\n   IO-Link Revision:          " + Master.Port[ActivePort].Mode.DirectParameterPage1.RevisionId().ToString() +
                    "\n   ProcessData Input Length:  " + Master.Port[ActivePort].Mode.DirectParameterPage1.PDInLength().ToString() +
                    "\n   ProcessData Output Length: " + Master.Port[ActivePort].Mode.DirectParameterPage1.PDOutLength().ToString() +
                    "\n   SIO mode supported:        " + Master.Port[ActivePort].Mode.DirectParameterPage1.SIOModeSupported().ToString();

                //report our findings to the user
                Logger.Info(Info);
                IsDeviceConnected = true;
            }
            else
            {
                //tell the caller that we didnt find anything
                IsDeviceConnected = false;
                Logger.Info("No Device Connected");
            }
        }

        /// <summary>
        /// closes the IO-Link master connection
        /// </summary>
        public void Close()
        {
            // Any exception during shutdown, including a null Master, is logged and not rethrown.
            try
            {
                Master.Port[ActivePort]?.Configuration?.Deactivate();
                Master.IOL_Destroy();
            }
            catch (Exception ex)
            {
                Logger.Error("Error while closing driver: " + ex.Message);
            }
            finally
            {
                // The flags are cleared in finally so a failed close still forces a later
                // Reconnect.
                IsMasterConnected = false;
                IsDeviceConnected = false;
            }
        }
    }
}
