// STAND-IN for DTEAddinFake: the EnvDTE.AddIn object that the package host would hand the add-in
// engine (028's Helper keeps one in _addInInstance). No package defines it. It holds the values
// set on it and reports itself connected to the DTE it was given.
using EnvDTE;

namespace Visual.Micro.Visual.Studio.Arduino
{
    public class DTEAddinFake : AddIn
    {
        public DTEAddinFake() { }
        public DTEAddinFake(DTE dte) { DTE = dte; }

        public string Description { get; set; } = "";
        public AddIns Collection => null;
        public string ProgID { get; set; } = "Visual.Micro.Visual.Studio.Arduino.Helper";
        public string Guid { get; set; } = "";
        public bool Connected { get; set; } = true;
        public object Object { get; set; }
        public string Name { get; set; } = "";
        public DTE DTE { get; set; }
        public string SatelliteDllPath { get; set; } = "";
        public void Remove() { Connected = false; }
    }
}
