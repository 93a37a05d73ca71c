/*
 * Builds the debugger's preprocessor definitions and saves setting presets for a program, using
 * board, debug and compile properties read through the base reader. RemoteDebugPort and
 * RemoteDebugTransportType resolve the port and transport from debug settings, falling back to
 * board-based defaults. GetPreProcDebugConstants combines them with board properties to pick a
 * VM_DBT transport constant, then adds throttle, break and auto-reporting macros. The resulting
 * semicolon-separated string is stored as the compile property LastDebugPreProcessorDefinitions
 * before it is returned. SaveAsType copies the in-memory settings XML to a sibling file named
 * after a given extension, writes only when the content differs, and clears the dirty flag.
 */
using System.Xml;
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using Microsoft.Win32;
using Visual.Micro.McuUtils;
using System.Runtime.CompilerServices;
using Renci.SshNet;
using Renci.SshNet.Sftp;
using System.Runtime.Versioning;
using System.Management;
using System.Xml.Serialization;
using YamlDotNet.Serialization;
using Newtonsoft.Json;

using System.Windows.Forms;
using System.Xml.XPath;

using System.Security.Principal;
using System.IO.Compression;



namespace Visual.Micro.ProgramConfiguration
{
    /// <summary>
    /// ProgramSettings manages program configuration data.
    /// </summary>
    public class ProgramSettings : ProgramSettingsReader
    {

        /// <summary>
        /// Initializes a new instance of the ProgramSettings class that represents the application program.
        /// </summary>
        public ProgramSettings(string programFullName, string _SettingsExt) : base(programFullName, _SettingsExt)
        {
        }

        /// <summary>
        /// Initializes a new instance of the ProgramSettings class that represents the application program.
        /// </summary>
        public ProgramSettings(string settingsFullName) : base(settingsFullName)
        {
            //we let base do it.
        }


        /// <summary>
        /// Gets the name to a Serial port or Memory spool
        /// </summary>
        public string RemoteDebugPort
        {
            // An explicit RemotePort debug setting always wins. Otherwise the port starts as
            // "Serial" and each later check overwrites the earlier ones, so the last matching rule
            // decides. For example, an "STM_" board with upload.native_usb "true" and none of the
            // excluded vendors or variants ends as "SerialUSB", not "Serial1". A non-empty
            // vm.debug.main_port_name beats everything except the explicit setting.
            get
            {
                string def = base.GetDebugProperty("RemotePort");
                if (def == "")
                {

                    string port = "Serial"; //default  
                    if (base.GetBoardProperty("build.board").IndexOf("STM_") > -1 || base.GetBoardProperty("build.board") == "SAMD_SMARTEVERYTHING") port = "Serial1"; //stm32
                    if ((base.GetBoardProperty("upload.native_usb") == "true" && base.GetBoardProperty("build.usb_manufacturer").IndexOf("Adafruit") == -1 && base.GetBoardProperty("build.variant").ToLower().IndexOf("linkit_one") == -1 && base.GetBoardProperty("build.variant").ToUpper().IndexOf("UNOWIFIR4") == -1 && base.GetBoardProperty("build.variant").ToUpper().IndexOf("ARDUINO_UNO_Q") == -1) ) port = "SerialUSB";

                    // The transport overrides come after the board checks, so a Udp, Bridge or
                    // Console transport replaces any board-derived serial name.
                    if (base.GetDebugProperty("RemotePortTransport") == "Udp") port = "MicroDebug.VM_DEBUG_UDP";
                    if (base.GetDebugProperty("RemotePortTransport") == "Bridge" || base.GetDebugProperty("RemotePortTransport") == "Console") port = "Console";

                    if (base.GetBoardProperty("vm.debug.main_port_name")!="") port = base.GetBoardProperty("vm.debug.main_port_name");

                    def = port;
                }
                return def;
            }
        }

        /// <summary>
        /// Gets the remote debug transport type
        /// </summary>
        public string RemoteDebugTransportType
        {
            // An unset transport reads as "HardwareSerial". GetPreProcDebugConstants does not name
            // that value in its switch, so it takes the default branch.
            get
            {
                string def = base.GetDebugProperty("RemotePortTransport");
                if (def == "") def = "HardwareSerial";
                return def;
            }
        }

        /// <summary>
        /// Gets the name to the remote debug lib 
        /// </summary>
        public string RemoteDebugLibName
        {
            // A fixed name. RemoteDebugLibHName derives the header name "VM_DBG.h" from it.
            get
            {
                return "VM_DBG";
            }
        }

        /// <summary>
        /// Gets the name to the remote debug lib header
        /// </summary>
        public string RemoteDebugLibHName
        {
            get
            {
                return RemoteDebugLibName + ".h";
            }
        }


        /// <summary>
        /// Creates the arguments to #define during build
        /// </summary>
        public string GetPreProcDebugConstants()
        {
            // Entries are separated by semicolons. Name and value are split by a space in most
            // entries, but by "=" in the "request" branch below.
            StringWriter macroas = new StringWriter();
            // When soft debug is off, the method returns an empty string before anything is
            // written, and LastDebugPreProcessorDefinitions is left unchanged.
            if (IncludeSoftDebug == false) return "";

            // The numbered transport constants 0 to 21 are emitted on both the "request" path and
            // the full debug path. This lets a later VM_DBT entry refer to one by name, e.g.
            // "VM_DBT VM_DBT_USB;" picks 3.
            macroas.Write("VM_DBT_HARDWARESERIAL 0;");
            macroas.Write("VM_DBT_SOFTWARESERIAL 1;");
            macroas.Write("VM_DBT_FASTSERIAL 2;");
            macroas.Write("VM_DBT_USB 3;");
            macroas.Write("VM_DBT_TEENSY 4;");
            macroas.Write("VM_DBT_UART 5;");
            macroas.Write("VM_DBT_USART 6;");
            macroas.Write("VM_DBT_USBSERIAL 7;");
            macroas.Write("VM_DBT_TTYUART 8;");
            macroas.Write("VM_DBT_NET_CONSOLE 9;");
            macroas.Write("VM_DBT_Uart 10;");
            macroas.Write("VM_DBT_COSA 11;");
            macroas.Write("VM_DBT_CDCSerialClass 12;");
            macroas.Write("VM_DBT_HARDWARESERIAL1 13;");
            macroas.Write("VM_DBT_HARDWARESERIAL2 14;");
            macroas.Write("VM_DBT_HARDWARESERIAL3 15;");
            macroas.Write("VM_DBT_NET_UDP 16;");
            macroas.Write("VM_DBT_USBAPI 17;");
            macroas.Write("VM_DBT_SERIALUSB 18;");
            macroas.Write("VM_DBT_MS430_SERIAL_ 19;");
            macroas.Write("VM_DBT_NO_SERIAL 20;");
            macroas.Write("VM_DBT_GENERIC_OBJECT 21;");


            // In "request" mode a fixed set of definitions is written: no serial transport and the
            // _dbg_fake_transport object. It is recorded and returned at once, skipping the port,
            // throttle, break and reporting logic.
            if(GetCompileProperty("IncludeDebug")=="request")
            {
                macroas.Write("VM_GDB_DEBUG;");

                macroas.Write("VM_DBG_RT_ANALYTICS=1;");
                macroas.Write("VM_DBT=VM_DBT_NO_SERIAL;");
                macroas.Write("VM_DEBUGGER_SOFT_TRANSPORT=_dbg_fake_transport;");
                SetCompileProperty("LastDebugPreProcessorDefinitions", macroas.ToString());
                return (macroas.ToString());
            }



            // Any IncludeDebug value other than "request" or "1", including empty, yields an empty
            // string after the constants were built. The stored last definitions stay as they
            // were.
            if (GetCompileProperty("IncludeDebug") != "1") return "";

            
            macroas.Write("VM_DEBUG_ENABLE 1;");
            macroas.Write("VM_DEBUG;");




            bool useConsole = false;
            bool console = false;
            if (this.RemoteDebugPort == "Console" || this.RemoteDebugTransportType == "Bridge")
            {
                console = true;
                useConsole = true;
            }

            // Throttling is on unless BandWidthThrottleEnabled is set to something other than "1".
            // An empty value counts as enabled.
            string bandWidthEnabled = base.GetDebugProperty("BandWidthThrottleEnabled");
            if (bandWidthEnabled == "") bandWidthEnabled = "1";

            if (bandWidthEnabled == "1")
            {

                string bandWidth = base.GetDebugProperty("BandWidthThrottle");
                // An unset or zero throttle is replaced by the result of
                // DebugWriter.factorMillisByCpuSpeed(100). An explicit value such as "50" is
                // emitted as is, giving "VM_DEBUG_BANDWIDTH_THROTTLE_MS 50;".
                if (bandWidth == "") bandWidth = "0";

                if (bandWidth == "0")
                {
                    bandWidth = DebugWriter.factorMillisByCpuSpeed(100).ToString();
                }

                macroas.Write("VM_DEBUG_BANDWIDTH_THROTTLE_MS " + bandWidth + ";");
            }

            // Only "None" and "SoftwareSerial" have their own cases. HardwareSerial, Udp, Bridge,
            // Console and any other transport name all go through the default branch.
            switch (this.RemoteDebugTransportType)
            {
                default:
                    // The resolved port name is written literally as both the transport object and
                    // its writer, e.g. "VM_DEBUGGER_SOFT_TRANSPORT Serial1;".
                    macroas.Write("VM_DEBUGGER_SOFT_TRANSPORT " + this.RemoteDebugPort + ";");
                    macroas.Write("VM_DEBUGGER_SOFT_TRANSPORT_WRITER " + this.RemoteDebugPort + ";");

                    string type = "";

                    // A port-specific class type is looked up first, e.g.
                    // "vm.debug.class_type.Serial1", then the board-wide key. Any non-empty result
                    // selects the generic object transport and bypasses all board matching.
                    type = base.GetBoardProperty("vm.debug.class_type." + this.RemoteDebugPort);
                    if(string.IsNullOrEmpty(type) )type = base.GetBoardProperty("vm.debug.class_type");

                    if (!string.IsNullOrEmpty(type) )
                    {
                        macroas.Write("VM_DBT VM_DBT_GENERIC_OBJECT;");
                    }else
                    {
                        // These bootloader paths are consulted only by the last USB check near the
                        // end of the chain.
                        string[] exceptions = {"caterina-LilyPadUSB", "caterina", "caterina-Arduino_Robot" };
                        // The else-if chain stops at the first match, so its order decides between
                        // overlapping boards. For example, a Teensy core is matched before the
                        // generic "cortex" MCU test, and Feather/DFRobot SAMD boards before the
                        // general samd rule.
                        if (RemoteDebugPort == "MicroDebug.VM_DEBUG_UDP" || this.RemoteDebugTransportType == "Udp")
                        {
                            macroas.Write("VM_DBT VM_DBT_NET_UDP;");
                        }
                        else if (RemoteDebugPort == "Console" || this.RemoteDebugTransportType == "Bridge")
                        {
                            macroas.Write("VM_DBT VM_DBT_NET_CONSOLE;");
                        }
                        else if (RemoteDebugPort != "")
                        {
                            macroas.Write("VM_DBT VM_DBT_GENERIC_OBJECT;");

                        }
                        else if ((base.GetBoardProperty("build.core").ToLower().IndexOf("teensy") == 0 || base.GetBoardProperty("build.arch").IndexOf("TEENSY") == 0) && base.GetBoardProperty("build.usbtype") != "USB_MIDI")
                        {
                            switch (this.RemoteDebugPort)
                            {
                                case "Serial1":
                                    macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL;");
                                    break;
                                case "Serial2":
                                    macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL2;");
                                    break;
                                case "Serial3":
                                    macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL3;");
                                    break;
                                default:
                                    macroas.Write("VM_DBT VM_DBT_TEENSY;");
                                    break;
                            }
                        }
                        else if (base.GetBoardProperty("build.core").ToLower().IndexOf("cosa") > -1)
                        {
                            macroas.Write("VM_DBT VM_DBT_COSA;");
                        }
                        else if (base.GetBoardProperty("build.mcu").IndexOf("i") == 0 && base.GetBoardProperty("build.mcu").EndsWith("86"))  //intel galileo
                        {
                            macroas.Write("VM_DBT VM_DBT_TTYUART;");
                        }
                        else if (base.GetBoardProperty("build.arch").StartsWith("MSP") || base.GetBoardProperty("build.arch") == "CC13XX")
                        {
                            macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL;");
                        }

                        else if (base.GetBoardProperty("build.arch") == "ARM_CORTEXA")
                        {
                            macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL;");
                        }

                        else if (base.GetBoardProperty("build.board").ToUpper().IndexOf("SAMD_FEATHER") > -1 || (base.GetBoardProperty("build.board").ToUpper().IndexOf("DFROBOT") > -1 && base.GetBoardProperty("build.mcu").IndexOf("cortex") == 0))
                        {
                            switch (this.RemoteDebugPort)
                            {
                                case "Serial":
                                    macroas.Write("VM_DBT VM_DBT_USB;");
                                    break;
                                case "Serial1":
                                    macroas.Write("VM_DBT VM_DBT_Uart;");
                                    break;
                                default:
                                    macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL;");
                                    break;
                            }
                        }
                        else if (base.GetBoardProperty("build.board").ToUpper() == "FEATHER51" || base.GetBoardProperty("build.board").ToUpper() == "FEATHER52" || base.GetBoardProperty("build.board").ToUpper() == "NRF52_FEATHER" || base.GetBoardProperty("build.board").ToUpper() == "NRF52_PRIMO" || base.GetBoardProperty("build.board").ToUpper() == "NRF52_PRIMO_CORE" || base.GetBoardProperty("build.board").ToUpper().IndexOf("NRF5") > -1 || base.GetBoardProperty("build.core").ToUpper().IndexOf("NRF5") > -1)
                        {
                            macroas.Write("VM_DBT VM_DBT_Uart;");
                        }
                        else if (base.GetBoardProperty("build.board").ToLower().IndexOf("samd") == 0 || base.GetBoardProperty("build.board").ToLower() == "sam_zero")
                        {
                            // SAMD boards get the USB transport unless the board name contains
                            // "ZERO" and the port name has no "usb". So "SAMD_ZERO" with "Serial1"
                            // gives VM_DBT_Uart, while "SAMD_MKR1000" gives VM_DBT_USB.
                            if (base.GetBoardProperty("build.board").IndexOf("ZERO") == -1 || RemoteDebugPort.ToLower().Contains("usb"))
                            {
                                macroas.Write("VM_DBT VM_DBT_USB;");
                            }
                            else
                            {
                                macroas.Write("VM_DBT VM_DBT_Uart;");
                            }
                        }
                        else if ( base.GetBoardProperty("build.arch") == "STM32L4"  )
                        {
                           
                                    // On STM32L4, "Serial" maps to the USB API transport and every
                                    // other port to Uart.
                                    if (RemoteDebugPort == "Serial")
                                    {
                                        macroas.Write("VM_DBT VM_DBT_USBAPI;");
                                }
                                    else
                                    {
                                        macroas.Write("VM_DBT VM_DBT_Uart;");
                            }
                        }
                        else if (base.GetBoardProperty("build.board").IndexOf("DASHPRO") > -1 || base.GetBoardProperty("build.board") == "DASH")
                        {
                            switch (this.RemoteDebugPort)
                            {
                                case "Serial":
                                    macroas.Write("VM_DBT VM_DBT_SERIALUSB;");
                                    break;
                                default:
                                    macroas.Write("VM_DBT VM_DBT_Uart;");
                                    break;
                            }
                        }
                        else if (base.GetBoardProperty("build.board").ToLower().IndexOf("nucleo") > -1 || base.GetBoardProperty("build.board").ToLower().IndexOf("disco_f7") > -1 || base.GetBoardProperty("build.board").ToLower().IndexOf("disco_f4") > -1 || base.GetBoardProperty("build.board").ToLower().IndexOf("discovery_f407") > -1 || base.GetBoardProperty("build.board").ToLower().IndexOf("stm32f4stampf405") > -1)
                        {
                            macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL;");

                        }
                        else if (base.GetBoardProperty("build.board").ToLower() == "redbear_duo" || base.GetBoardProperty("build.board").IndexOf("STM32") > -1 || base.GetBoardProperty("build.board").IndexOf("STM_") > -1 || base.GetBoardProperty("build.variant").IndexOf("linkit_one") > -1 || (base.GetBoardProperty("build.core") == "pic32" && (base.GetBoardProperty("build.extra_flags").IndexOf("-D_USE_USB_FOR_SERIAL_") > -1) && RemoteDebugPort == "Serial")) //USB Serial
                        {
                            switch (this.RemoteDebugPort)
                            {
                                case "Serial":
                                    macroas.Write("VM_DBT VM_DBT_USBSERIAL;");
                                    break;
                                default:
                                    macroas.Write("VM_DBT VM_DBT_Uart;");
                                    break;
                            }
                        }
                        else if (base.GetBoardProperty("build.board").IndexOf("ARC32") > -1)
                        {
                            switch (this.RemoteDebugPort)
                            {
                                case "Serial":
                                    macroas.Write("VM_DBT VM_DBT_CDCSerialClass;");
                                    break;
                                case "Serial1":
                                    macroas.Write("VM_DBT VM_DBT_UART;");
                                    break;
                                default:
                                    macroas.Write("VM_DBT VM_DBT_USART;");
                                    break;
                            }
                        }
                        else if (base.GetBoardProperty("build.mcu").IndexOf("cortex") == 0)
                        {
                            // For "cortex" MCUs, only SerialUSB adds the VM_DEBUGGER_SUB_TYPE
                            // entry alongside the USB transport.
                            switch (this.RemoteDebugPort)
                            {
                                case "Serial":
                                    macroas.Write("VM_DBT VM_DBT_UART;");
                                    break;
                                case "SerialUSB":
                                    macroas.Write("VM_DBT VM_DBT_USB;");
                                    macroas.Write("VM_DEBUGGER_SUB_TYPE VM_DBT_USB_SAM;");
                                    break;
                                default:
                                    macroas.Write("VM_DBT VM_DBT_USART;");
                                    break;
                            }
                        }
                        else if ((base.GetBoardProperty("build.arch").IndexOf("TEENSY") == 0 && base.GetBoardProperty("build.usbtype") != "USB_MIDI") || base.GetBoardProperty("build.board").IndexOf("TEEONARDU") > -1)
                        {
                            macroas.Write("VM_DBT VM_DBT_TEENSY;");
                        }
                        else if (base.GetBoardProperty("build.core").Contains("usb") || (exceptions.Contains(base.GetBoardProperty("bootloader.path")) || base.GetBoardProperty("upload.use_1200bps_touch") == "true" || base.GetBoardProperty("upload__use_1200bps_touch") != "") && RemoteDebugPort == "Serial")
                        {
                            macroas.Write("VM_DBT VM_DBT_USB;");
                        }
                        else
                        {
                            // Boards matched by no rule fall back to the plain hardware serial
                            // transport.
                            macroas.Write("VM_DBT VM_DBT_HARDWARESERIAL;");
                        }
                    }

                    break;
                case "None":
                    // With transport "None", no-serial is chosen but the port name is still
                    // emitted as transport and writer.
                    macroas.Write("VM_DBT VM_DBT_NO_SERIAL;");
                    macroas.Write("VM_DEBUGGER_SOFT_TRANSPORT " + this.RemoteDebugPort + ";");
                    macroas.Write("VM_DEBUGGER_SOFT_TRANSPORT_WRITER " + this.RemoteDebugPort + ";");
                    break;
                case "SoftwareSerial":
                    macroas.Write("VM_DBT VM_DBT_SOFTWARESERIAL;");
                    break;
            }

            // A single break-pause macro covers both settings: it is written when either
            // EnableBreak or StartUpPause is "1".
            if (base.GetDebugProperty("EnableBreak") == "1" || base.GetDebugProperty("StartUpPause") == "1")
                macroas.Write("VM_DEBUG_BREAKPAUSE;");

            bool bAutoReporting;

            bool reportAnalogs;
            bool reportDigitals;
            bool reportI2C;
            bool reportFreeMemory;

            bAutoReporting = false;
            reportAnalogs = false;
            reportDigitals = false;
            reportI2C = false;
            reportFreeMemory = false;


            // Each report flag is on only when its compile property is exactly "1". The matching
            // AutoReport debug properties below can enable the same report independently.
            reportDigitals=GetCompileProperty("ReportDigitalPins")=="1";
            reportAnalogs=GetCompileProperty("ReportAnalogPins")=="1";
            reportI2C=GetCompileProperty("ReportI2C") =="1";
            reportFreeMemory= GetCompileProperty("ReportFreeMemory") == "1";


            if (reportAnalogs || reportDigitals || reportI2C || reportFreeMemory) bAutoReporting = true;
            
            // VM_DEBUG_AUTO_REPORTING is written once when any of the eight flags is set. Each
            // specific macro then follows from either its compile flag or its debug flag.
            if (bAutoReporting == true || base.GetDebugProperty("AutoReportI2CScan") == "1" || base.GetDebugProperty("AutoReportDigitalPins") == "1" || base.GetDebugProperty("AutoReportAnalogPins") == "1" || base.GetDebugProperty("AutoReportFreeMemory") == "1")
            {
                macroas.Write("VM_DEBUG_AUTO_REPORTING;");

                if (reportDigitals || base.GetDebugProperty("AutoReportDigitalPins") == "1")
                {
                    macroas.Write("VM_DEBUG_READ_DIGITAL_PORTS 1;");
                }

                if (reportAnalogs || base.GetDebugProperty("AutoReportAnalogPins") == "1")
                {
                    macroas.Write("VM_DEBUG_READ_ANALOG_PINS 1;");
                }

                if (reportI2C || base.GetDebugProperty("AutoReportI2CScan") == "1")
                {
                    // I2C reporting needs two entries: the I2C enable and the device read count.
                    macroas.Write("VM_DEBUG_I2C;");
                    macroas.Write("VM_DEBUG_READ_I2C_DEVICES 1;");
                }

                if (reportFreeMemory || base.GetDebugProperty("AutoReportFreeMemory") == "1")
                {
                    macroas.Write("VM_DEBUG_MEM_CHECK 1;");
                }
            }

            // Stores exactly the string being returned, so the recorded value always matches the
            // definitions produced by the last full debug build.
            SetCompileProperty("LastDebugPreProcessorDefinitions", macroas.ToString());
            return (macroas.ToString());
        }


        /// <summary>
        /// Saves the data to a file with a specific extension.
        /// </summary>
        /// <param name="_SettingsExt">The complete extension to describe the settings file being saved</param>
        /// <returns>file it saved to</returns>
        /// <remarks>Can be used to save presets, like save[compilersettings] without changing the runtime settings.</remarks>
        public string SaveAsType( string _SettingsExt)
        {
            // If the current settings file does not exist yet, it is saved first so there is a
            // directory to place the copy in. An exception is thrown if saving still leaves no
            // file.
            FileInfo fi = new FileInfo(SettingsFullName);
            if (fi.Exists == false)
            {
                Save();
                fi = new FileInfo(SettingsFullName);
                if (fi.Exists == false)
                {
                    throw new Exception("Visual Micro: Source settings not found  during clone to new type" + "\r\n" + SettingsFullName);
                }
            }


            // The target name is the given extension plus ".vmps.xml", placed in the same
            // directory as the settings file, e.g. "compilersettings" gives
            // "compilersettings.vmps.xml".
            string _NewName = _SettingsExt + ".vmps.xml";


                string fn = fi.Directory.FullName + "\\" + _NewName;

                try
                {
                    bool savedi = true;
                    if (File.Exists(fn))
                    {
                        try
                        {
                            // Attributes are reset so that a read-only copy can be overwritten. A
                            // failure here is ignored and left to surface at Save.
                            File.SetAttributes(fn, FileAttributes.Normal);
                        }
                        catch { }

                        // An existing file is parsed and compared by OuterXml, and the write is
                        // skipped when the content is identical. A file that is not valid XML
                        // makes Load throw, which is wrapped below.
                        XmlDocument oldxml = new XmlDocument();
                        oldxml.Load(fn);
                        if (oldxml.OuterXml == _SettingsXmlDoc.OuterXml)
                            savedi = false;
                    }

                    if (savedi)
                    {
                        _SettingsXmlDoc.Save(fn);
                    }
                }
                catch (Exception ex)
                {
                    // Every load or save failure is rethrown with the target path, keeping the
                    // original as the inner exception, so IsDirty is not cleared.
                    throw new Exception("Visual Micro: Unable to save new program settings file" + "\r\n" + fn, ex);
                }
                // The dirty flag is cleared whether the file was written or skipped as identical.
                base.IsDirty = false;
            

           
            // Returns the target path even when no write was needed.
            return fn;
        }
    }
}
