// STAND-IN: replaces the valve controller board's communication library (EBCLib) and the board itself,
// which can't be had here. The board is simulated in memory: any non-empty port name reaches it.
// Only the members that the valve configurator calls are here.
using System.Collections.Generic;

namespace EBCLib.Communication.EBCProtocol
{
    public class ClsHwCom
    {
        public enum en_Store { enSTORE_PAR, enSTORE_USER, enSTORE_CALIB, enSTORE_ALL }

        public class Parameter
        {
            public string Name { get; set; }
            public en_Store Store { get; set; }
            public double Value { get; set; }
        }

        public class MonitorSubscription
        {
            public string Name { get; set; }
            public double Value { get; set; }
        }

        // the simulated board: RAM values by name, EEPROM values by name, drive and forcing state
        private readonly Dictionary<string, Parameter> Ram = new Dictionary<string, Parameter>();
        private readonly Dictionary<string, double> EEPROM = new Dictionary<string, double>();
        private bool DrvEnabled;
        private double? Forced;
        private byte[] Firmware;

        public int BoardType { get; set; }
        public int BoardTBootType { get; set; }
        public bool IsOpen { get; private set; }

        public bool Open(string port)
        {
            IsOpen = !string.IsNullOrEmpty(port);
            return IsOpen;
        }

        public void Close() { IsOpen = false; }

        public bool Cmd_SetPar(Parameter par)
        {
            if (IsOpen) Ram[par.Name] = new Parameter { Name = par.Name, Store = par.Store, Value = par.Value };
            return IsOpen;
        }

        // a board that refuses the update-all command, as a real one may
        public bool RefusesUpdateAll { get; set; }

        public bool Cmd_UpdateParAll() { return IsOpen && !RefusesUpdateAll; }

        public bool Cmd_EEStore(en_Store area)
        {
            if (!IsOpen) return false;
            foreach (var par in Ram.Values)
                if (par.Store == area) EEPROM[par.Name] = par.Value;
            return true;
        }

        public bool Cmd_ForceRef(bool enb, int sel, double val, int time)
        {
            if (IsOpen) Forced = enb ? val : (double?)null;
            return IsOpen;
        }

        public bool Cmd_DrvEnable(bool enb)
        {
            if (IsOpen) DrvEnabled = enb;
            return IsOpen;
        }

        public bool Cmd_GetMon(MonitorSubscription mon)
        {
            if (!IsOpen) return false;
            Parameter par;
            if (mon.Name == "DrvEnable") mon.Value = DrvEnabled ? 1 : 0;
            else if (mon.Name == "ForceRef") mon.Value = Forced ?? 0;
            else mon.Value = Ram.TryGetValue(mon.Name, out par) ? par.Value : 0;
            return true;
        }

        public bool Cmd_BootLoad(byte[] image)
        {
            if (!IsOpen || image == null || image.Length == 0) return false;
            Firmware = image;
            return true;
        }
    }
}
