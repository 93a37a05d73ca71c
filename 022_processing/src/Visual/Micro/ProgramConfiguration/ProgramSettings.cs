/*
 * Turns the settings of one program, read through the base reader, into debugger choices: the
 * remote port name and transport, the folder holding the debugger library, and a
 * semicolon-separated list of preprocessor definitions for a debug build. GetPreProcDebugConstants
 * reads compile, debug and board properties. It picks a debugger class type from the transport,
 * the port and board hints, then adds optional reporting flags. It stores the resulting list back
 * as a compile property before returning it. SaveAsType writes the loaded settings document beside
 * the current settings file under a new name and clears the dirty flag.
 */
using System;
using System.IO;
using System.Reflection;
using System.Linq;

namespace Visual.Micro.ProgramConfiguration
{
    public class ProgramSettings : ProgramSettingsReader
    {
        
		public ProgramSettings(string programFullName, string _SettingsExt) : base(programFullName,_SettingsExt) { }
		public ProgramSettings(string settingsFullName) : base(settingsFullName) {}

        
		#region Debugger
        
		public string RemoteDebugPort
		{ 
			// The port name is chosen in this order. An explicit RemotePort debug property wins.
			// Otherwise the board's vm.debug.main_port_name is used, or "Serial" if that is empty.
			// A Bridge or Console transport then replaces either fallback with "Console". Example:
			// with no RemotePort, a board naming "Serial1" and transport "Bridge", the result is
			// "Console".
			get
			{
				String name=GetDebugProperty("RemotePort");
				if (name == "")
				{
					String defaultSerial="Serial";
					if (GetBoardProperty("vm.debug.main_port_name")!="")
					{
						defaultSerial=GetBoardProperty("vm.debug.main_port_name");
					}
					if (GetDebugProperty("RemotePortTransport") == "Bridge" || GetDebugProperty("RemotePortTransport") == "Console")
					{
						defaultSerial="Console";
					}
					name=defaultSerial;
				}
				return name;
			} 
		}

		public string RemoteDebugTransportType
		{ 
			// An empty RemotePortTransport falls back to "HardwareSerial", which the switch in
			// GetPreProcDebugConstants sends to the board-driven default branch.
			get
			{
				string debugSerial=GetDebugProperty("RemotePortTransport");
				if (debugSerial=="") debugSerial="HardwareSerial";
				return debugSerial;
			} 
		}


		public string RemoteDebugLibName { get { return "VM_DBG"; } }
		public string RemoteDebugLibHName { get { return RemoteDebugLibName + ".h"; } }
		public string RemoteDebuggersCurrentPath { get { return _debuggersRootPath + @"\" + RemoteDebugLibName; } }
		public string RemoteDebuggersBasePath { get { return _debuggersRootPath; } }
		
		public string DebuggersRootPath { get { return _debuggersRootPath; } }

		private string _debuggersRootPath
		{
			// The path is computed once per instance and cached in _debuggersRootPath_saved. It is
			// relative to the folder of the executing assembly and ends in a backslash, so
			// RemoteDebugLibFolder and RemoteDebugLibH append names directly.
			get 
			{
				if (!String.IsNullOrEmpty(_debuggersRootPath_saved))
					return _debuggersRootPath_saved;

				FileInfo thisExe = new FileInfo(Assembly.GetExecutingAssembly().Location);
				_debuggersRootPath_saved = thisExe.DirectoryName + @"\Micro Platforms\Arduino\Templates\Hardware\Debuggers\";
				DirectoryInfo debuggersFolder=new DirectoryInfo(_debuggersRootPath_saved);
				return _debuggersRootPath_saved ;
			} 
		}
		
		/// <summary>
		/// Stays empty until the first read of _debuggersRootPath; an empty value also counts as
		/// not yet computed.
		/// </summary>
		private String _debuggersRootPath_saved;

		public DirectoryInfo RemoteDebugLibFolder { get { return new DirectoryInfo(_debuggersRootPath + RemoteDebugLibName); } }
		public FileInfo RemoteDebugLibH { get { return new FileInfo(_debuggersRootPath + RemoteDebugLibName + @"\" + RemoteDebugLibHName); } }
		
		/// <summary>
		/// Returns "" unless the IncludeDebug compile property is "1". Otherwise each definition is
		/// written as "NAME" or "NAME VALUE" followed by ';'. The caller gets one flat string such
		/// as "VM_DEBUG;VM_DEBUG_ENABLE 1;...".
		/// </summary>
		public string GetPreProcDebugConstants()
		{
			#region compose debug flags
			if (GetCompileProperty("IncludeDebug")!="1") return "";

			bool softwareSerialDebugging = false;
			bool networkDebugging = false;

			// A Console port or a Bridge transport counts as network debugging, which changes the
			// default throttle below.
			if (RemoteDebugPort == "Console" || RemoteDebugTransportType == "Bridge")
			{
				networkDebugging = true;
				softwareSerialDebugging = true;
			}

			StringWriter preProcessorDebug = new StringWriter();

			preProcessorDebug.Write("VM_DEBUG;");
			preProcessorDebug.Write("VM_DEBUG_ENABLE 1;");
			
			// Throttling stays on unless BandWidthThrottleEnabled is set to something other than
			// "1". An empty or "0" throttle value takes a default of 40 for network debugging and
			// 80 otherwise. Example: a Console port with no BandWidthThrottle yields
			// "VM_DEBUG_BANDWIDTH_THROTTLE_MS 40;".
			string BandWidthThrottleEnabled=GetDebugProperty("BandWidthThrottleEnabled");
			if (BandWidthThrottleEnabled=="") BandWidthThrottleEnabled="1";
			
			if (BandWidthThrottleEnabled=="1")
			{
				string BandWidthThrottle=GetDebugProperty("BandWidthThrottle");
				if (BandWidthThrottle=="") BandWidthThrottle="0";
				if (BandWidthThrottle=="0")
				{
					if(networkDebugging)
						BandWidthThrottle="40";
					else
						BandWidthThrottle="80";
				}
				
				preProcessorDebug.Write("VM_DEBUG_BANDWIDTH_THROTTLE_MS " + BandWidthThrottle + ";");
			}
			
			// All numbered type constants are emitted on every debug build, so the
			// VM_DEBUGGER_TYPE defined below as one of these names resolves to a number.
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_HARDWARESERIAL 0;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_SOFTWARESERIAL 1;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_FASTSERIAL 2;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_USB 3;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_TEENSY 4;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_UART 5;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_USART 6;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_USBSERIAL 7;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_TTYUART 8;");
			preProcessorDebug.Write("VM_DEBUGGER_TYPE_NET_CONSOLE 9;");
			
			#region define debugger class types type
            // An explicit SoftwareSerial or FastSerial transport fixes the type. Any other
            // transport, including the HardwareSerial default, lets the board properties decide.
            switch (RemoteDebugTransportType)
            {
                case "SoftwareSerial":
                    preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_SOFTWARESERIAL;");
                    break;
                case "FastSerial":
                    preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_FASTSERIAL;");
                    break;
                default:
                    {
                        string class_type = "";
                        // A port-specific board key such as vm.debug.class_type.Serial1 overrides
                        // the general vm.debug.class_type. Either value is written verbatim as the
                        // type.
                        class_type = GetBoardProperty("vm.debug.class_type." + RemoteDebugPort);
                        if (String.IsNullOrEmpty(class_type))
                            class_type = GetBoardProperty("vm.debug.class_type");
                        if (!String.IsNullOrEmpty(class_type))
                        {
                            preProcessorDebug.Write("VM_DEBUGGER_TYPE " + class_type + ";");
                        }
                        else
                        {
                            // With no board class type, the checks run in order and the first
                            // match wins: network console; an mcu name starting with "i" and
                            // ending in "86"; a cortex mcu (UART for port "Serial", USART for any
                            // other port); a bootloader.path of "undefined"; a USB-style board on
                            // port "Serial"; and finally hardware serial. Example: bootloader.path
                            // "caterina" with port "Serial1" falls through to hardware serial.
                            String[] caterinas = new String[] { "caterina-LilyPadUSB", "caterina", "caterina-Arduino_Robot" };
                            //by default, use a hardware port
                            if (RemoteDebugPort == "Console" || RemoteDebugTransportType == "Bridge")
                            {
                                preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_NET_CONSOLE;");
                            }
                            //x86
                            else if (GetBoardProperty("build.mcu").IndexOf("i") == 0 &&
                                 GetBoardProperty("build.mcu").EndsWith("86"))
                            {
                                preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_TTYUART;");
                            }
                            else if (GetBoardProperty("build.mcu").IndexOf("cortex") == 0)
                            {

                                switch (RemoteDebugPort)
                                {
                                    case "Serial":
                                        preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_UART;");
                                        break;
                                    default:
                                        preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_USART;");
                                        break;
                                }
                            }
                            else if (GetBoardProperty("bootloader.path") == "undefined")
                            {
                                preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_TEENSY;");
                            }
                            else if (
                                (
                                caterinas.Contains(GetBoardProperty("bootloader.path")) ||
                                GetBoardProperty("upload.use_1200bps_touch") == "true" ||
                                GetBoardProperty("upload__use_1200bps_touch") != ""
                                )
                                &&
                                RemoteDebugPort == "Serial"
                                )
                            {
                                // A USB-style board is one with a listed caterina bootloader path,
                                // upload.use_1200bps_touch equal to "true", or any non-empty
                                // upload__use_1200bps_touch value.
                                preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_USB;");
                            }
                            else
                            {
                                preProcessorDebug.Write("VM_DEBUGGER_TYPE VM_DEBUGGER_TYPE_HARDWARESERIAL;");
                            }
                        }
                    }
                    break;
            }
			#endregion
		
			#region additional debugging options
			// Either EnableBreak or StartUpPause turns on the single VM_DEBUG_BREAKPAUSE
			// definition.
			if (GetDebugProperty("EnableBreak")=="1" ||
				GetDebugProperty("StartUpPause")=="1")
				preProcessorDebug.Write("VM_DEBUG_BREAKPAUSE;");


			bool needsi2c=false;
			bool hasPins = false;
			bool hasAnalogPins = false;
			bool hasi2c=false;
			bool hasMemCheck=false;
			hasPins=(GetCompileProperty("ReportDigitalPins")=="1");
			hasAnalogPins=(GetCompileProperty("ReportAnalogPins")=="1");
			hasi2c=(GetCompileProperty("ReportI2C")=="1");
			hasMemCheck=(GetCompileProperty("ReportFreeMemory")=="1");

			// needsi2c becomes true when any of the four compile Report flags is on, not only the
			// I2C one. Together with any AutoReport debug flag, it enables
			// VM_DEBUG_AUTO_REPORTING.
			if (hasPins || hasAnalogPins || hasi2c|| hasMemCheck) needsi2c=true;
										
			if (needsi2c || 
				GetDebugProperty("AutoReportI2CScan")=="1" ||
				GetDebugProperty("AutoReportDigitalPins")=="1" ||
				GetDebugProperty("AutoReportAnalogPins")=="1" ||
				GetDebugProperty("AutoReportFreeMemory")=="1"
				)
			{
				preProcessorDebug.Write("VM_DEBUG_AUTO_REPORTING;");
			}

			
			// Each reading feature is switched on by its compile Report flag or its matching
			// AutoReport debug flag. I2C adds two definitions instead of one.
			if (hasPins || GetDebugProperty("AutoReportDigitalPins")=="1")
			{
				preProcessorDebug.Write("VM_DEBUG_READ_DIGITAL_PORTS 1;");
			}
			if (hasAnalogPins || GetDebugProperty("AutoReportAnalogPins")=="1")
			{
				preProcessorDebug.Write("VM_DEBUG_READ_ANALOG_PINS 1;");
			}
			
			if (hasi2c || GetDebugProperty("AutoReportI2CScan")=="1")
			{
				preProcessorDebug.Write("VM_DEBUG_I2C;");
				preProcessorDebug.Write("VM_DEBUG_READ_I2C_DEVICES 1;");
			}
			
			if (hasMemCheck || GetDebugProperty("AutoReportFreeMemory")=="1")
			{
				preProcessorDebug.Write("VM_DEBUG_MEM_CHECK 1;");
			}
			#endregion			
			#endregion
			// The list is saved as LastDebugPreProcessorDefinitions before returning. The early
			// return for non-debug builds skips this, leaving the previously stored value in
			// place.
			SetCompileProperty("LastDebugPreProcessorDefinitions", preProcessorDebug.ToString());
			return preProcessorDebug.ToString();
		}
		#endregion

        /// <summary>
        /// Saves the in-memory settings document, rather than copying the file, as
        /// "&lt;ext&gt;.vmps.xml" in the folder of the current settings file. The current file must
        /// exist or an exception is thrown. A save failure is rethrown with the target path and the
        /// original exception as inner. IsDirty is cleared only after a successful save. Example:
        /// ext "Debug" next to a settings file in folder p gives p\Debug.vmps.xml.
        /// </summary>
        public String SaveAsType(string _SettingsExt)
		{
			FileInfo f = new FileInfo(SettingsFullName);
			if (!f.Exists)
			{
				throw new Exception("Nimbus Studio: Source settings not found  during clone to new type" + "\r\n" + SettingsFullName);
			}
			
			string newExt=_SettingsExt+ ".vmps.xml";
			string newFullName=f.Directory.FullName + @"\"+ newExt;
			
			try
			{
                _SettingsXmlDoc.Save(newFullName);
			}
			catch(Exception e)
			{
				throw new Exception("Nimbus Studio: Unable to save new program settings file" + "\r\n" + newFullName,e);
			}
			IsDirty=false;
			return newFullName;
		}
    }
}
