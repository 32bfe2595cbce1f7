// STAND-IN: replaces the USB IO-Link master driver (TMGIOLUSBIF20_DOTNET) and its hardware, which can't be had here.
// It simulates one IO-Link USB master with one device on port 0 and holds only the members that TMGMaster calls.
// MasterPlugged and DevicePlugged unplug the simulated master and device, for tests.
using System;
using System.Linq;

namespace TMGIOLUSBIF20_DOTNET
{
    public class clsTMGIOLUSBIF20
    {
        public enum eError { OK = 0, DeviceNotConfigured, NoMaster }
        public enum eDeviceState { NoDevice, Operate }
        public enum eConfiguredMode { IOL_INACTIVE, IOL_MANUAL }

        public static volatile bool MasterPlugged = true;
        public static volatile bool DevicePlugged = true;
        private static readonly clsUSBIOLMaster Simulated = new clsUSBIOLMaster();

        public clsUtils Utils { get; } = new clsUtils();

        public clsUSBIOLMaster[] GetUSBMaster()
        {
            return MasterPlugged ? new[] { Simulated } : new clsUSBIOLMaster[0];
        }

        public class clsUtils
        {
            public string GetHexStringFromBytes(ref byte[] bytes)
            {
                return string.Join(" ", bytes.Select(b => b.ToString("X2")));
            }
        }

        public class clsDllInfo
        {
            public string C_DLL_Version { get; } = "simulated";
            public string NET_DLL_Version { get; } = "simulated";
        }

        public class clsUSBIOLMaster
        {
            public string RevisionFirmware { get; } = "simulated";
            public string RevisionIOLStack { get; } = "simulated";
            public clsPort[] Port { get; } = { new clsPort() };

            public eError IOL_Create() { return MasterPlugged ? eError.OK : eError.NoMaster; }
            public eError IOL_Destroy() { return eError.OK; }
        }

        public class clsProcessData
        {
            public byte Length;
            public byte[] Data = new byte[32];
        }

        public class clsDeviceStateInfo
        {
            internal bool Detected;
            public eDeviceState DeviceState
            {
                get { return Detected && MasterPlugged && DevicePlugged ? eDeviceState.Operate : eDeviceState.NoDevice; }
            }
        }

        public class clsPort
        {
            public clsConfiguration Configuration { get; } = new clsConfiguration();
            public clsMode Mode { get; }
            public clsDeviceStateInfo DeviceState { get; } = new clsDeviceStateInfo();
            public clsProcessData Inputs { get; } = new clsProcessData();
            public clsProcessData Outputs { get; } = new clsProcessData { Length = 4 };

            internal clsPort() { Mode = new clsMode(this); }

            // The simulated device answers with the first bytes it last received.
            public eError IOL_ReadInputs()
            {
                if (!MasterPlugged) return eError.DeviceNotConfigured;
                Inputs.Length = 4;
                Array.Copy(Outputs.Data, Inputs.Data, Inputs.Length);
                return eError.OK;
            }

            public eError IOL_WriteOutputs()
            {
                return MasterPlugged && DeviceState.DeviceState != eDeviceState.NoDevice ? eError.OK : eError.DeviceNotConfigured;
            }
        }

        public class clsConfiguration
        {
            public eConfiguredMode ConfiguredMode;
            internal bool Active;

            public void Clear() { ConfiguredMode = eConfiguredMode.IOL_INACTIVE; }
            public eError IOL_SetPortConfig()
            {
                if (!MasterPlugged) return eError.NoMaster;
                Active = ConfiguredMode != eConfiguredMode.IOL_INACTIVE;
                return eError.OK;
            }
            public void Deactivate() { Active = false; }
        }

        public class clsMode
        {
            private readonly clsPort Owner;
            public clsDirectParameterPage DirectParameterPage1 { get; } = new clsDirectParameterPage();

            internal clsMode(clsPort owner) { Owner = owner; }

            public eError IOL_GetMode(bool quick)
            {
                Owner.DeviceState.Detected = Owner.Configuration.Active && DevicePlugged;
                return MasterPlugged ? eError.OK : eError.NoMaster;
            }
        }

        public class clsDirectParameterPage
        {
            public int VendorId() { return 1; }
            public int DeviceId() { return 1; }
            public int RevisionId() { return 0x11; }
            public int PDInLength() { return 4; }
            public int PDOutLength() { return 4; }
            public bool SIOModeSupported() { return false; }
        }
    }
}
