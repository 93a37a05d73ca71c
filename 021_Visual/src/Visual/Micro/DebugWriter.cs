/*
 * Rewrites the text of one sketch source file so that, once compiled, it talks to an on-device
 * debug library: setup() gets startup calls, loop() gets periodic report code, and in
 * AddDebugCommandsToSource each matched breakpoint line gets inline code that reports, may wait,
 * and is wrapped in condition and hit-count tests. Both rewrite methods pick a port name, a print
 * prefix and a baud rate from board and debug properties, walk a comment-stripped copy line by
 * line, and collect file-scope declarations in a separate preamble that is inserted after the
 * file's leading comments and directives. Generated statements are appended to the line they
 * belong to, so only the preamble shifts line numbers, and that shift is returned through
 * dbg_preprog_line_count. The master file should be processed first, because it stores the baud
 * rate that later files read back. A cached host CPU speed picks the throttle delay written after
 * each breakpoint report.
 */
using System;
using System.IO;
using System.Xml;
using System.Text.RegularExpressions;
using Microsoft.Win32;
using static Visual.Micro.LibShared;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Diagnostics;
using System.Management;
using Visual.Micro.BreakPointManager;
using Visual.Micro.ProgramConfiguration;
using Visual.Micro.ProgramConfiguration.Constants;
using Visual.Micro.Utils;


namespace Visual.Micro
{
	/// <summary>
	/// Instance state is limited to the last-millis name cache and the setter template field; the
	/// CPU speed cache is static and shared by all instances.
	/// </summary>
	class DebugWriter
	{
		/// <summary>
		/// Cached host processor speed in whole gigahertz; 0 means not yet measured, so a
		/// measurement that comes out as 0 is simply retried on the next read.
		/// </summary>
		static uint _CPUSpeed;
		const string  STR_CPP_DELAY = "MicroDebug.DBG_YieldAndWait";
		/// <summary>
		/// Cache for makeGlobalLastMillisUniqueName; the empty string marks it as not yet set.
		/// </summary>
		string GlobalLastMillisName = "";
		/// <summary>
		/// Queries the processor of the machine running this code through WMI and keeps the first
		/// nonzero result for the life of the process.
		/// </summary>
		static uint CPUSpeed 
		{
			get
			{
				
				if (_CPUSpeed != 0)
				{
					return _CPUSpeed;
				}
				else
				{
					
					
					try
					{
						ManagementObject Mo = new ManagementObject("Win32_Processor.DeviceID='CPU0'");
						// WMI reports CurrentClockSpeed in megahertz; the cast unboxes the value,
						// so a boxed value of any other type throws into the catch below.
						_CPUSpeed = (uint)(Mo["CurrentClockSpeed"]); //Note, this clock speed is not accurate if the system us using Intel SpeedStep
						
						// Integer division to whole gigahertz: 2400 MHz gives 2 and 3600 gives 3,
						// while anything under 1000 MHz gives 0 and leaves the cache empty.
						if (_CPUSpeed != 0)
							_CPUSpeed /= 1000;
						Mo.Dispose();
					}
					catch
					{
						// Any WMI failure records 1, which is cached and later counts as a slow
						// host, so breakpoints get the longer 5 ms throttle wait.
						_CPUSpeed = 1;
					}
					
					return _CPUSpeed;
					
				}
			}
		}
		
		/// <summary>
		/// Scales a millisecond value down by the host speed in gigahertz: 3000 with a speed of 3
		/// gives 1000, and 1000 with a speed of 2 gives 500. A value of 0 is returned unchanged
		/// without reading CPUSpeed. If the speed reads as 0 the division throws, the empty catch
		/// absorbs it, and ms comes back unscaled.
		/// </summary>
		internal static uint factorMillisByCpuSpeed(uint ms)
		{
			try
			{
				if (ms != 0)
					return ms / CPUSpeed;
			}
			catch {}
			return ms;
		}

		
		/// <summary>
		/// True when the trimmed line begins with if, for, while or case. It is a case-sensitive
		/// prefix test with no word boundary, so a line like "format(x);" also counts.
		/// </summary>
		private static bool syntaxIsPossibleCodeBlockStartKeyWord(string sLine)
		{
			string [] k = {"if", "for", "while", "case"};
			foreach (string s in k)
				if (sLine.StartsWith(s))
					return true;
			return false;
		}


		/// <summary>
		/// Splits a line at the parenthesis that closes the first bracketed group, keeping nested
		/// pairs together: "if(a&gt;(b))x=1;" gives DeclPart "if(a&gt;(b))" and BodyPart "x=1;".
		/// Returns false, leaving both refs as passed in, when the depth never returns to zero
		/// after a closing parenthesis, as in "x=1;" or "if(a".
		/// </summary>
		private static bool syntaxGetOneLinerDeclAndBody(string sLine, ref string DeclPart, ref string BodyPart)
		{
			int iMustClose = 0;
			int iIndex = 0;
			foreach (char c in sLine)
			{

				if (c == '(')
					iMustClose++;
				if (c == ')')
				{
					iMustClose--;
					if (iMustClose == 0)
					{
						DeclPart = sLine.Substring(0, iIndex + 1);
						BodyPart = sLine.Substring(iIndex + 1);
						return true;
					}
				}

				iIndex++;
			}
			return false;
		}

		/// <summary>
		/// Looks for begin calls on the port named "Serial".
		/// </summary>
		public int getUsersDefaultSerialSpeedFromSourceCode(string program)
		{
			return getUsersDefaultSerialSpeedFromSourceCode(program, "Serial");
		}

		/// <summary>
		/// Guesses the baud rate a sketch passes to portName.begin(...), falling back to 115200
		/// when no listed rate is found.
		/// </summary>
		public int getUsersDefaultSerialSpeedFromSourceCode(string program, string portName)
		{
			// Removes spaces, tabs and line breaks and lowercases everything, so "Serial.begin(
			// 9600 );" split across lines still becomes "serial.begin(9600);" for the searches
			// below.
			string s = program.Replace(" ", "").Replace("\r", "").Replace("\n", "").Replace("\t", "").ToLower();
			List<int> l = SerialIO.StandardBaudRates;
			
			// A call only counts when it directly follows a semicolon, an opening brace or the
			// quoted marker in the first pattern, so "{Serial.begin(9600)" matches while
			// "mySerial.begin(9600)" does not. Rates are tried in the order of
			// SerialIO.StandardBaudRates and the first hit wins; the closing parenthesis in each
			// pattern keeps 9600 from matching 96000.
			foreach (int BaudRate in l)
			{
				if (s.IndexOf("\"*/\"" + portName.ToLower() + ".begin(" + BaudRate.ToString() + ")") != -1)
					return BaudRate;
				if (s.IndexOf( ";" + portName.ToLower() + ".begin(" + BaudRate.ToString() + ")") != -1)
					return BaudRate;
				if (s.IndexOf( "{" + portName.ToLower() + ".begin(" + BaudRate.ToString() + ")") != -1)
					return BaudRate;
			}
			// Fallback when no begin call with a listed rate is found, including for an empty
			// program.
			return 115200;
		}

		/// <summary>
		/// Returns the name fixed on the first call; later calls return that same string whatever
		/// bpIndex they pass.
		/// </summary>
		private string makeGlobalLastMillisUniqueName(int bpIndex)
		{
			if (GlobalLastMillisName != "")
				return GlobalLastMillisName;

			GlobalLastMillisName = bpIndex.ToString();

			return GlobalLastMillisName;
		}

		/// <summary>
		/// Returns the offset just past the leading run of whitespace, comments and preprocessor
		/// lines, which is where injected declarations are placed ahead of the first real
		/// statement. Example: "#include &lt;x.h&gt;\n\nint a;" returns 16, the index of "int".
		/// Returns 0 when the text starts with code or is empty.
		/// </summary>
		public int firstRealCodeStatement(string sIn)
		{
			//none of the items that kill the Arduino Language Server
			// | //Comment single line
			// | /*Comment Multi-Line */
			// | Blank Lines
			// | Compiler Directives
			const string sKillsArduinoLanguageServer = @"\s+"//Whitespace
					 + @"|(/\*[^*]*(?:\*(?!/)[^*]*)*\*/)|(//.*?$)" // comment multi and single 
					+ @"|(#(?:\\\n|.)*)";	;//compiler directive

					
			// Multiline makes $ match before each newline, so a // comment stops at its line end;
			// the directive branch also follows backslash-newline continuations.
			Regex ritcRemoveCommentedOutCOmpilerDirectives = new Regex( sKillsArduinoLanguageServer, RegexOptions.Multiline);
			MatchCollection amc = ritcRemoveCommentedOutCOmpilerDirectives.Matches(sIn);
			int iFirstNonMatch = 0;
			// Matches are consumed only while they touch end to end from index 0; the first gap
			// marks the start of real code.
			for (int i = 0; i < amc.Count; i++)
			{
				if (amc[i].Index != iFirstNonMatch)
					break;
				iFirstNonMatch = amc[i].Index + amc[i].Length;
			}
			
			try
			{
				// An #endif ahead of any #if in the remaining code means the leading run stopped
				// inside an open conditional block.
				int iEndIf = sIn.Substring(iFirstNonMatch).IndexOf("#endif");
				int iIf = sIn.Substring(iFirstNonMatch).IndexOf("#if");
				if (iEndIf != -1 && (iIf == -1 || iIf > iEndIf))
				{
					// Moves the insertion point back to the last #if, #ifdef or #ifndef in the
					// leading part, so the injected text lands before that block rather than
					// inside one branch of it.
					int iLastIf = sIn.Substring(0, iFirstNonMatch).LastIndexOf("#if");
					if (iLastIf >= 0)
						iFirstNonMatch = iLastIf;
				}
			}
			catch {}
			
			
			return iFirstNonMatch;


		}
		
		/// <summary>
		/// Rewrites program in place with debugger startup, report and breakpoint code and returns
		/// true. Returns false for an empty program or file name, header-style extensions, the
		/// startup-message case below, or a secondary file with no breakpoints. Any exception after
		/// these checks lands in the final catch and still yields true, with program keeping
		/// whatever had been assigned to it by then.
		/// </summary>
		internal bool AddDebugCommandsToSource(ProgramSettings _ProgramSettings, ref string program, string fileName, XmlNodeList BreakPoints, bool isMasterCodeFile, ref int dbg_preprog_line_count)
		{
			bool isSerialST = false;

			// The only line separator this method emits.
			string slnr = "\n";


			try
			{
				//Setup:
				//   Set Debug properties that are used to add debugging to source code
				string sEnableBreak = _ProgramSettings.GetDebugProperty( "EnableBreak");
				// When InBreakLiveView is "1", each breakpoint later gets a 500 ms live view
				// delay.
				string sLiveView = _ProgramSettings.GetDebugProperty("InBreakLiveView");
				string sPerfStats = _ProgramSettings.GetDebugProperty("PerfStats");
				
				if (program == "")
					return false;
			
				if (fileName == "")
					return false;

				// Files with these header extensions are left untouched and reported as not
				// rewritten.
				if (fileName.ToLower().EndsWith(".hh"))
					return false;
				if (fileName.ToLower().EndsWith(".hpp"))
					return false;
				if (fileName.ToLower().EndsWith(".ipp"))
					return false;

				// With no breakpoint list, the file is skipped unless a startup pause is requested
				// or StartUpMessage is empty.
				if (BreakPoints == null && _ProgramSettings.GetDebugProperty( "StartUpPause") != "1" && _ProgramSettings.GetDebugProperty( "StartUpMessage") != "" )
					return false;

				// Carriage returns become spaces, so each line keeps its length and '\n' is the
				// only separator for the two splits below.
				program = program.Replace("\r", " " );
				
				//remove everything after comments
				string programWithoutComments = program;
				CodeTextManipluation.stripComments(ref programWithoutComments);
								
				// aProgramNoComments drives the loop and receives the edits; aProgram, the raw
				// text, is only consulted to see whether a line held nothing but a comment. Both
				// are indexed by the same i, and the raw lookup sits in a try, so a shorter raw
				// array just leaves savProgramLine empty.
				string[] aProgramNoComments = programWithoutComments.Split( new Char[] { '\n' }); 
				string[] aProgram = program.Split( new Char[] { '\n' }); 



				// Stays 0 in this method, so breakpoint lines match source lines directly.
				int BreakPointIndexOffset = 0;
				// Collects file-scope declarations (the header include, report timer, last-value
				// and hit-counter variables) that must sit ahead of the rewritten code.
				StringWriter PreProgramSrc = new StringWriter();
				// Set by every write to PreProgramSrc below; when it stays false, the preamble is
				// discarded and dbg_preprog_line_count is left as passed in.
				bool used_DBG_millis = false;
				string CodeName_SerialPort = "Serial";
				// A board definition may name the port object directly; the checks below can still
				// replace it.
				if ( _ProgramSettings.GetBoardProperty("vm.debug.main_port_name") != "")
				{
					CodeName_SerialPort = _ProgramSettings.GetBoardProperty("vm.debug.main_port_name");
				}

				// Boards with native USB default to SerialUSB, except those whose manufacturer or
				// variant contains one of the three excluded strings.
				if (_ProgramSettings.GetBoardProperty("upload.native_usb") == "true" && _ProgramSettings.GetBoardProperty("build.usb_manufacturer").IndexOf("Adafruit") == -1
					&& _ProgramSettings.GetBoardProperty("build.variant").ToLower().IndexOf("linkit_one") == -1
					&& _ProgramSettings.GetBoardProperty("build.variant").ToUpper().IndexOf("UNOWIFIR4") == -1)
				{
					CodeName_SerialPort = "SerialUSB"; //we put this in by default for Arduino, because Serial is probably nto ncessarilky there
				}

				
				// Certain board ids, and one USB type on a matching architecture, use Serial1
				// instead.
				if (_ProgramSettings.GetBoardProperty("build.board").IndexOf("STM_") > -1 || _ProgramSettings.GetBoardProperty("build.board") == "SAMD_SMARTEVERYTHING" 
				|| (_ProgramSettings.GetBoardProperty("build.usbtype") == "USB_MIDI" && _ProgramSettings.GetBoardProperty("build.arch").IndexOf("TEENSY") == 0)
				) 
				{
					CodeName_SerialPort = "Serial1";
				}
				
				// The UDP, Bridge and Console transports replace the default port name only when
				// no RemotePort property is set.
				if (_ProgramSettings.RemoteDebugTransportType == "Udp")
				{
					if (string.IsNullOrEmpty(_ProgramSettings.GetDebugProperty("RemotePort")))
						CodeName_SerialPort = "MicroDebug.VM_DEBUG_UDP";
				}
				
				if (_ProgramSettings.RemoteDebugTransportType == "Bridge" || _ProgramSettings.RemoteDebugTransportType == "Console")
				{
					if (string.IsNullOrEmpty(_ProgramSettings.GetDebugProperty("RemotePort")))
						CodeName_SerialPort = "Console";
				}
				
				// RemotePort starts as the default port and is replaced by the RemotePort property
				// when that is set; the startup delay rule later compares the two.
				string RemotePort = CodeName_SerialPort;
				
				//a custom override
				if (_ProgramSettings.GetDebugProperty("RemotePort") != "")
					RemotePort = _ProgramSettings.GetDebugProperty( "RemotePort");
					
				
				string theInject = "";
				bool bEmbedded = false;
				
				string sTransportType = _ProgramSettings.RemoteDebugTransportType;
				
				// Any transport other than SoftwareSerial counts as embedded unless the port name
				// mentions console or udp. Embedded output prints through
				// VM_DEBUGGER_SOFT_TRANSPORT., and the rest through MicroDebug.transport->; this
				// prefix is pasted in front of print(...) in the generated reports.
				if (sTransportType != "SoftwareSerial" && !RemotePort.ToLower().Contains("console") && !RemotePort.ToLower().Contains("udp"))
				{
					bEmbedded = true;
					theInject = "VM_DEBUGGER_SOFT_TRANSPORT.";
				}
				else
				{
					bEmbedded = false;
					theInject = "MicroDebug.transport->";
				}

				int iPortSpeed = 0;
				if (isMasterCodeFile)
				{
					// The master file detects the rate from its own comment-free source for the
					// chosen port. A RemotePortSpeed property replaces it, and a non-numeric value
					// there throws into the final catch.
					iPortSpeed = getUsersDefaultSerialSpeedFromSourceCode(programWithoutComments , RemotePort);
					if ( _ProgramSettings.GetDebugProperty( "RemotePortSpeed" ) != "")
					{
						iPortSpeed = Convert.ToInt32( _ProgramSettings.GetDebugProperty( "RemotePortSpeed") );
					}
					// Stored so that secondary files processed later write the same rate into
					// their code.
					_ProgramSettings.SetDebugProperty("RemotePortSpeedWrittenToDebugSource",iPortSpeed.ToString());
				}
				else //slave file get the info from the parent
				{
					// Secondary files reuse the stored rate and then the RemotePortSpeed property;
					// with neither, the rate stays 0.
					int.TryParse(_ProgramSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource"), out iPortSpeed);
					if (iPortSpeed == 0)
						if ( _ProgramSettings.GetDebugProperty( "RemotePortSpeed" ) != "")
					    	iPortSpeed = Convert.ToInt32( _ProgramSettings.GetDebugProperty( "RemotePortSpeed") );
				}
				
				if (!isMasterCodeFile)
				{
					// Secondary files are rewritten only when they carry breakpoints.
					if (BreakPoints == null || BreakPoints.Count == 0)
						return false;
				}

				//add any headers and just get stuff 
				if (fileName.ToLower().EndsWith(".cpp",StringComparison.InvariantCultureIgnoreCase) || fileName.ToLower().EndsWith(".c",StringComparison.InvariantCultureIgnoreCase))
				{
					// Only .c and .cpp files get the library header include in their preamble;
					// setting the flag keeps that preamble.
					PreProgramSrc.Write(slnr + "#include <" + _ProgramSettings.RemoteDebugLibHName + ">" + slnr );
					used_DBG_millis = true;
				}
				
				// For SoftwareSerial, a RemotePort property that is a plain name is kept as is; an
				// empty value, or one containing a comma, switches the port to VM_DBG_Transport.
				switch(_ProgramSettings.RemoteDebugTransportType)
				{
					case "SoftwareSerial":
						
						string sRemotePort = _ProgramSettings.GetDebugProperty("RemotePort");
						if (sRemotePort != "" && sRemotePort.IndexOf(",") == -1)
						{
						}
						else
						{
							RemotePort = "VM_DBG_Transport";
						}
						break;
				}

				// Receives the rewritten lines. Each pass writes the part before any breakpoint
				// code, then the breakpoint code, then the rest of the line and one newline.
				StringWriter sw = new StringWriter();
				for (int i=0; i < aProgramNoComments.Length; i++)
				{
					// Reset on every line, so the last-millis global below is declared once per
					// breakpoint rather than once per file.
					bool firstBreakPoint = false;
					
					string savProgramLine = "";
					bool mayTouch = true;
					string pureProgramLine = "";
					string originalNextProgramLine = "";

					string lastTheOutPutLine = "";
					string theOutPutLine = "";
					pureProgramLine = aProgramNoComments[i].Trim();
					
					try 
					{
						savProgramLine = aProgram[i].Trim();
						// A line that is empty after comment stripping but not in the raw text
						// held only a comment; mayTouch then keeps breakpoints off it.
						if (string.IsNullOrEmpty(pureProgramLine) && !string.IsNullOrEmpty(savProgramLine))
							mayTouch = false;
					}
					catch {}
					
					if (i < aProgramNoComments.Length - 1)
						originalNextProgramLine = aProgramNoComments[i+1].Trim();
					bool isBreakPointLine = false;
					BreakPoint breakPointOnLine =null;
					// Both operands are plain bools, so & acts as a non-short-circuit and; with no
					// breakpoint list, nothing is matched.
					if (BreakPoints != null & mayTouch)
					{
						foreach(XmlNode bp in BreakPoints)
						{	
							BreakPoint xbp = new BreakPoint(bp);
							if (xbp.FileLine + BreakPointIndexOffset ==i+1)
							{	//this is a break point, add debug commands
								if (xbp.Enabled || _ProgramSettings.GetDebugProperty("IncludeDisabledBreakpoints") == "1")
								{
									isBreakPointLine = true;
									breakPointOnLine = xbp;
								}
								// The search stops at the first breakpoint on this line even when
								// it is disabled, so a later entry for the same line is never
								// considered.
								break;
							}

						}
					}
					try
					{
						// When the next line starts with "{" and this is a breakpoint line or a
						// setup() definition, the brace is pulled up onto this line so that code
						// appended after it lands inside the body. Spaces and tabs are removed and
						// setup prototypes erased first, so "void setup();" never matches while
						// "void setup ()" does. Example: "void setup()" followed by "{" becomes
						// "void setup(){" followed by "".
						if (originalNextProgramLine.StartsWith("{") && (isBreakPointLine   //pure comment lines are not valid prototypes and will confuse VM
							|| pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidsetup();","").Replace("voidsetup(void);","").IndexOf( "voidsetup(")==0)
							)
						{
							pureProgramLine += "{";
					    	originalNextProgramLine = originalNextProgramLine.Substring(1);
					    	savProgramLine += "{"; 
					    	// The raw next line loses its brace too, so that line, now empty in
					    	// both copies, is not mistaken for a comment-only line on the next
					    	// pass.
					    	if (aProgram.Length > i+2) aProgram[i+1] = aProgram[i+1].Substring(1);
						}

						// Only .ino files get setup() and loop() instrumentation. This repeats the
						// brace pull-up with loop() added, and it normally does nothing when the
						// first pull-up has already moved the brace.
						if (fileName.ToLower().EndsWith(".ino")) 
						{
							if (originalNextProgramLine.Trim().StartsWith("{") && (   isBreakPointLine || pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidsetup();","").Replace("voidsetup(void);","").IndexOf( "voidsetup(")==0
							                                                                ||  pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidloop();","").Replace("voidloop(void);","").IndexOf( "voidloop(")==0 )
							   ) 
							{
								//move the start { to this line
								pureProgramLine += "{";
								originalNextProgramLine = originalNextProgramLine.Substring(1);
								savProgramLine += "{";
								if (aProgram.Length > i+2) aProgram[i+1] = aProgram[i+1].Substring(1);
							}
							
							if (pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidloop();","").Replace("voidloop(void);","").IndexOf( "voidloop(")==0 )
							{
								
								// Recorded as a debug property once a loop() definition has been
								// seen.
								_ProgramSettings.SetDebugProperty("RuntimeWriterFoundLoopStart","1");
								
								{
									// Report code is added to loop() only when at least one of the
									// four auto-report options is "1".
									if (_ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1" || _ProgramSettings.GetDebugProperty("AutoReportDigitalPins") == "1" || _ProgramSettings.GetDebugProperty("AutoReportAnalogPins") == "1" || _ProgramSettings.GetDebugProperty("AutoReportFreeMemory") == "1"     )
									{ 
										string sReportHeader = "";
										string sReportFooter = "";
										// The analog-pin frequency type and value govern the
										// timing of all four reports; an empty type becomes 0.
										DebugConstants.AutoReportFrequencyType autoReportFreqType
											= (DebugConstants.AutoReportFrequencyType)(
												_ProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequencyType") == ""
													? 0
													: Convert.ToInt32(_ProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequencyType")));

										string autoReportFreq = _ProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequency");
										if (autoReportFreq == "")
											autoReportFreq = "0";
										
											
										bool codeBlockHit =  true;
										if (codeBlockHit)
										{
											// Builds an elapsed-time test against a global timer.
											// Example: Milliseconds with no frequency set turns ""
											// into "0" and then "150", giving "if
											// ((millis()-_VM_AUTO_REPORT_LAST_MS_)>=150) {...".
											// The seconds and minutes forms divide the elapsed
											// time first and default to 1.
											switch (autoReportFreqType)
											{

											case DebugConstants.AutoReportFrequencyType.Milliseconds:
												if (autoReportFreq == "0") //MIGRATION:  classicly the gui would always set this to a default. We now want to allow no feature if needed.
													autoReportFreq = "150";
												sReportHeader = "if ((millis()-_VM_AUTO_REPORT_LAST_MS_)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
												sReportFooter = "}";
												break;
											case DebugConstants.AutoReportFrequencyType.SecondsSinceStart:
												if (autoReportFreq == "0")
													autoReportFreq = "1";
												sReportHeader = "if (((millis()-_VM_AUTO_REPORT_LAST_MS_)/1000)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
												sReportFooter = "}";
												break;
											case DebugConstants.AutoReportFrequencyType.MinutesSinceStart:
												if (autoReportFreq == "0")
													autoReportFreq = "1";
												sReportHeader = "if (((millis()-_VM_AUTO_REPORT_LAST_MS_)/1000/60)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
												sReportFooter = "}";
												break;
											// EveryLoopInSketch leaves header and footer empty, so
											// the report runs on every pass through loop() and no
											// timer is declared.
											case DebugConstants.AutoReportFrequencyType.EveryLoopInSketch:
												break;
											}
											
											if (sReportHeader != "")
											{
												// The timer global is only needed when a timed
												// header was built.
												PreProgramSrc.Write("unsigned long _VM_AUTO_REPORT_LAST_MS_	=	0L;" + slnr);
												used_DBG_millis = true;
											}
										}
										
										// Appended right after loop()'s opening brace: the
										// optional timer test, a 1 ms yield, then the report
										// inside an output packet opened by outPacketStart.
										pureProgramLine = pureProgramLine + sReportHeader +
													"MicroDebug.DBG_YieldAndWait(1);" +
													"if (MicroDebug.outPacketStart(true)) {";
										pureProgramLine = addAutoReportsDebugCode(_ProgramSettings, theInject, pureProgramLine, false, false);
										pureProgramLine  = pureProgramLine + "MicroDebug.outPacketEnd();" +
													"}"; 
										// Closes the timer block opened by the header.
										if (sReportFooter.EndsWith("}"))
										{
											sReportFooter += "if(true){}"; //last bracket can have no code after it, this is a dummy know one
										}
										pureProgramLine  = pureProgramLine + sReportFooter;
									}
								}
							}

							// Also matches a setup() line whose brace was pulled up above, since
							// only the start of the squeezed text is compared.
							if (pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidsetup();","").Replace("voidsetup(void);","").IndexOf( "voidsetup(" )==0 )
							{
								// Recorded as a debug property once a setup() definition has been
								// seen.
								_ProgramSettings.SetDebugProperty("RuntimeWriterFoundSetupStart","1");
								
								#region inject Debugger startup code into void setup...
								//We will make some changes at this point
								//1. call MicroDebug.init()
								//2. output the startup info header
								string sStartUpDelayOrDtrEnabled = _ProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled");
								string sStartUpDelay= _ProgramSettings.GetDebugProperty("StartUpDelay");
								int iStartupDelay = 0;
								// An empty or non-numeric StartUpDelay parses as 0.
								int.TryParse(sStartUpDelay, out iStartupDelay);
								int iDefaultDelay = 3000;
								
								// With the startup-delay option on (any value but "0", including
								// empty) and a port that differs from the default, the delay is
								// raised to at least 3000 ms; otherwise only a non-positive delay
								// becomes 3000. Example: StartUpDelay "500" gives 3000 on an
								// overridden port and stays 500 on the default one.
								if (sStartUpDelayOrDtrEnabled != "0" && RemotePort != CodeName_SerialPort)
								{
									if (iStartupDelay < iDefaultDelay)
										iStartupDelay = iDefaultDelay;
								}
								else
								{
									if (iStartupDelay <=0)
										iStartupDelay = iDefaultDelay;
								}
								
								// Order in the generated setup() code: init, begin, version
								// packet, start, then startup reports.
								pureProgramLine = pureProgramLine + " MicroDebug.init("+ (iStartupDelay).ToString()+");"; 
								// A non-embedded transport gets the address of the port object
								// plus the rate, as in "MicroDebug.begin(&Serial,115200);"; the
								// embedded one gets only the rate.
								if (!bEmbedded)
								{
									pureProgramLine = pureProgramLine + " MicroDebug.begin(&" + RemotePort + "," + iPortSpeed.ToString()  + ");";
								}
								else
								{
									pureProgramLine = pureProgramLine + " MicroDebug.begin(" + iPortSpeed.ToString()  + ");";
									// Marks the embedded transport; after the loop, together with
									// the board's vm.patch.prevent_serial_begin option set to
									// "true", this comments out every "Serial.begin(" in the
									// result.
									isSerialST = true;
								}


								bool isEspishIncompetentHack = true;
								if (_ProgramSettings.GetBoardProperty("build.board").IndexOf("ESP8266") != -1  || _ProgramSettings.GetBoardProperty("build.board").IndexOf("ESP32") != -1)
								{
									//this is ridiculous, but we cannot unexport the serial symbol if EXPORT_VM_SERIAL is defined!
                                	//we could keep a global var for it, but that would tank performance
								}


								// Writes a version packet carrying the EnableBreak value, then the
								// start call, then the startup reports, each packet between
								// outPacketStart and outPacketEnd.
								if (isEspishIncompetentHack)
								{
									//KEEP THE BIT AFTER BEGIN, otherwise MSFT IMEDIATE WINDOW PUTS CRAP IN COM PORT OUTPUT
									pureProgramLine = pureProgramLine + "if (MicroDebug.outPacketStart(true)) {";

									// One board id skips the version line and its 10 ms wait,
									// leaving an empty packet.
									if (_ProgramSettings.GetBoardProperty("build.board") != "SAMD_ZERO")
									{
										pureProgramLine = pureProgramLine + theInject + "print(\"VMDPV_1|" + sEnableBreak + "_VMDPV\\n\");";
										pureProgramLine = pureProgramLine + "MicroDebug.DBG_YieldAndWait(10);";
									}

									
									pureProgramLine = pureProgramLine + "MicroDebug.outPacketEnd();"
										+ "}";
									
									
									
									
									// start receives the pause flag from StartUpPause and its
									// second flag from EnableBreak, each written as true or false.
									string sPause = "false";
									string sStartLiveView = "false";
									if (_ProgramSettings.GetDebugProperty( "StartUpPause") == "1")
										sPause = "true";
									if (sEnableBreak == "1")
										sStartLiveView = "true";
									pureProgramLine = pureProgramLine + " MicroDebug.start(" + sPause + "," + sStartLiveView + ");";


									pureProgramLine = pureProgramLine + "if (MicroDebug.outPacketStart(true)) {";
									// At startup only the I2C list (after initI2C) and free memory
									// can appear, since digital and analog pin reports are skipped
									// when isStartup is true.
									pureProgramLine = addAutoReportsDebugCode(_ProgramSettings, theInject, pureProgramLine, true, false);
									pureProgramLine = pureProgramLine + "MicroDebug.outPacketEnd();"
										+ "}";
									
									
								}


								#endregion
							}
						}
						
						// Ordinary lines go out whole through lastTheOutPutLine; the edited next
						// line is written back so a brace moved onto this line is not emitted
						// twice.
						if (!isBreakPointLine)
						{
							lastTheOutPutLine = pureProgramLine;
							aProgramNoComments[i] = pureProgramLine;
							
							if (i < aProgramNoComments.Length -1) //if not last line, then, natural pad the "next" line, if not concerned with breakpoints
								aProgramNoComments[i+1] = originalNextProgramLine; //move the funny business to before the first char of the next line
						}
						else //this is a break point line
						{
							#region insert breakpoint code into line
						
							// A one-line "if (x) y=1;" is braced to "if (x) { y=1;}" so that the
							// breakpoint code sits inside the same block as the statement.
							if (syntaxIsPossibleCodeBlockStartKeyWord(pureProgramLine) && pureProgramLine.IndexOf("{") == -1  && pureProgramLine.EndsWith(";"))
							{
								string decl = "";
								string body = "";

								if (syntaxGetOneLinerDeclAndBody(pureProgramLine, ref decl, ref body))
								{
									pureProgramLine = decl + " {" + body + "}";
								}
							}
							
							//edge condition, '{' not on this line and not on next
							if (syntaxIsPossibleCodeBlockStartKeyWord(pureProgramLine) && pureProgramLine.IndexOf("{") == -1 
							 && originalNextProgramLine.IndexOf("{") != 0 )
							{
                                // A keyword line with no brace, here or at the start of the next
                                // line, gets one, and the next line is closed after its statement:
                                // "if (x)" plus "y=1" become "if (x){" and "y=1;}".
                                pureProgramLine += "{";
								
								if (!originalNextProgramLine.EndsWith(";"))
									originalNextProgramLine += ";";
								originalNextProgramLine +=  "}";
							}
							
							// Stored back so that the next pass reads the edited next line.
							aProgramNoComments[i] = pureProgramLine;
							if (i < aProgramNoComments.Length -1)
								aProgramNoComments[i+1] = originalNextProgramLine; //move the funny business to before the first char of the next line

							// A line ending in "}" or "};" is split at its last "}" so the
							// breakpoint code goes inside the block: "if(x) { y=1;}" yields "if(x)
							// { y=1;" and "}". A "}" at index 0 is not split, so the code follows
							// a lone closing brace.
							if (pureProgramLine.LastIndexOf("}") > 0 && (pureProgramLine.EndsWith("}") || pureProgramLine.EndsWith("};"))) //handle inline break point, GAWL!!
							{
								theOutPutLine = pureProgramLine.Substring(0, pureProgramLine.LastIndexOf("}"));
								// A semicolon is added unless the first part already ends a
								// statement or opens a block, so the injected statements do not
								// run into it.
								if (!theOutPutLine.TrimEnd().EndsWith(";") && !theOutPutLine.TrimEnd().EndsWith("{"))
									theOutPutLine += ";";
								lastTheOutPutLine = pureProgramLine.Substring(pureProgramLine.LastIndexOf("}"));
							}
							else
							{
								theOutPutLine = pureProgramLine;
							}

							// A trailing break is moved after the breakpoint code, since control
							// would otherwise leave before that code runs: "y=1; break;" becomes
							// "y=1; ", then the code, then "break;".
							if(theOutPutLine.TrimEnd(';').EndsWith("break"))
							{
								theOutPutLine = theOutPutLine.Substring(0,theOutPutLine.LastIndexOf("break"));
								lastTheOutPutLine = "break;" + lastTheOutPutLine;
							}
							
							// The same move for a trailing continue.
							if(theOutPutLine.TrimEnd(';').EndsWith("continue"))
							{
								theOutPutLine = theOutPutLine.Substring(0,theOutPutLine.LastIndexOf("continue"));
								lastTheOutPutLine = "continue;" + lastTheOutPutLine;
							}
							
							#endregion
						}

					}
					catch (Exception) //some programs have quite a range of strange syntax
					{
					}
					
					// On a breakpoint line this is the text before the injected code; on other
					// lines it is empty. If a step above threw, only the parts already set are
					// written.
					sw.Write(theOutPutLine);
					
					if (isBreakPointLine)
					{	//This is the Break Point!!
		            
		            	BreakPoint theBreakPoint = breakPointOnLine;
		            	// Per-breakpoint prefix for generated globals; breakpoint 4 gives
		            	// "__VisualMicro_DEBUG_4".
		            	string BreakLocalDataName = "__VisualMicro_DEBUG_" + theBreakPoint.Index.ToString();
		            	// Counts the generated "if (...) {" blocks so that the same number of
		            	// closing braces can be written after OnBreakPointEnd.
		            	int breakConditionalArgs = 0;
		            	
		            	if (theBreakPoint.Condition != "")
		            	{
		            		// Condition type 2 fires only when the expression's value differs from
		            		// the last one seen, which is kept in a float global starting at 0;
		            		// any other type fires while the expression is true.
		            		switch(theBreakPoint.ConditionType)
		            		{
		            			case 2:
		            				string loc = BreakLocalDataName + "_LASTVALUE__";
		            				PreProgramSrc.Write("float " + loc +"	=	0.00f;" + slnr);
		            				used_DBG_millis = true;
		            				sw.Write("if (" + theBreakPoint.Condition + "!=" + loc +") {");
		            				breakConditionalArgs ++;
		            				sw.Write(loc + "=" + theBreakPoint.Condition + ";");
		            			break;
		            			default:
				            		sw.Write("if (" + theBreakPoint.Condition + ") {");
				            		breakConditionalArgs ++;
				            	break;
				            }

		            	}
		            	
		            	// Hit-count types above 1 add a counter and a one-shot flag as globals.
		            	if (theBreakPoint.HitCountType > 1)
		            	{
		            		string HitCounter = BreakLocalDataName + "_HITCOUNTER__";
		            		
		            		// These declarations carry no newline, so they add no preamble line of
		            		// their own and share a line with whatever is written next.
		            		PreProgramSrc.Write("unsigned long " + HitCounter +"=0L;" );
		            		PreProgramSrc.Write("bool " + HitCounter +"_COMPLETE=0;" );
		            		used_DBG_millis = true;
		            		

		            		string counter = HitCounter;
		            		string equator;
		            		string prefix = "";
		            		
		            		int hitCounterType = 0;
		            		try
		            		{
			            		// An empty HitCounterType property counts as 1; a non-numeric one
			            		// leaves 0.
			            		string htt = _ProgramSettings.GetDebugProperty("HitCounterType");
			            		if (string.IsNullOrEmpty(htt))
			            			htt = "1";
		            			int.TryParse(htt, out hitCounterType);
		            		}
		            		catch {}
		            		
			            	string GlobalLastMillis = BreakLocalDataName + "_GLastMillis__";
		            		switch (hitCounterType)
		        			{
		        				case (int)DebugConstants.HitCounterType.Milliseconds: //'seconds':
		        					if (!firstBreakPoint)
		        					{
		        						PreProgramSrc.WriteLine("unsigned long " + GlobalLastMillis +"=0L; ");
		        						firstBreakPoint = true;
		        					}
		        						// Time mode: each pass stores DBG_Millis() in the
		        						// last-millis global and pulls the counter down to it if
		        						// the clock is behind, so comparisons use elapsed or
		        						// absolute time instead of a pass count. Every hit-count
		        						// type compares with >= here.
		        						prefix = GlobalLastMillis + "=MicroDebug.DBG_Millis();if ( " + GlobalLastMillis +"<" + HitCounter +" ){"+ HitCounter + "=" + GlobalLastMillis +";}";
				            			counter = "(" + GlobalLastMillis +"-" + HitCounter +")";
				            			
				            			switch(theBreakPoint.HitCountType)
				            			{
				            				case 2: //equalto
				            					counter =  GlobalLastMillis;
				            					equator = ">=";
				            					break;
				            				case 3: //multiple of
				            					counter =  GlobalLastMillis;
				            					equator = ">=";
				            					break;
				            				default:
				            					equator = ">=";
				            					break;
				            			}
		        					break;
		        				default:
				            		// Count mode: the counter goes up by one per pass; "multiple
				            		// of" fires from the target onward with >=, and the other
				            		// types fire only at exactly the target.
				            		sw.Write(HitCounter + " +=1;"); 
					            	if (theBreakPoint.HitCountType == 3) //multiple of
					            		equator = ">=";
					            	else
					            		equator = "==";
						            break;
						    }
		            		

		            		bool IsOneTimer = false;
		            		// "Equal to" fires once: with target 5 in count mode, and H standing
		            		// for the counter name, the test is "if ((H==5)  && (H_COMPLETE==0) )
		            		// {", and the flag is set inside, so the block never runs again.
		            		if (theBreakPoint.HitCountType == 2) //==equalTo
		            			IsOneTimer = true;
		            		
		            		//Complex condition
		            		sw.Write(prefix+ "if ((" + counter + equator + theBreakPoint.HitCountTarget.ToString() +") ");
		            		if (IsOneTimer)
		            			sw.Write(" && (" + HitCounter + "_COMPLETE==0)");
		            		sw.Write(" ) { ");
		            		breakConditionalArgs ++;
		            		
		            		if (IsOneTimer)
		            			sw.Write(HitCounter + "_COMPLETE=1;");
		            		
		            		// "Restart" resets the counter inside the block, to the current time
		            		// in time mode or to 0 otherwise, so the target has to be reached
		            		// again.
		            		if(theBreakPoint.HitCountType == 4)//'restart ':
		            		{
		        					switch (hitCounterType)
		        					{
		        						case (int)DebugConstants.HitCounterType.Milliseconds: //'seconds':
		        							sw.Write(HitCounter + "=" + GlobalLastMillis +";");
			            					break;
			            				default:
					            			sw.Write(HitCounter + "=0L;");
						            		break;
						            }

		            				
		            		}
		            		
		            	}
		            	

		            	
		            	// Passed as text to the report builder: "true" when a hit-count test
		            	// guards this breakpoint.
		            	string has_switch_value = "";
		            	if (theBreakPoint.HitCountType > 1)
		            		has_switch_value = "true";
		            	else
		            		has_switch_value = "false";


		            	int LiveViewDelay = 0;
		            	if (sLiveView == "1")
		            	{
		            		LiveViewDelay = 500;
		            	}
		            	// Opens the breakpoint section, with a 500 ms live view delay when
		            	// InBreakLiveView is "1" and 0 otherwise.
		            	sw.Write("MicroDebug.OnBreakPointBegin(" + LiveViewDelay.ToString() + ");");
		            	
		            	//SEND BACK BREAK POINT AND ADDITIONAL INFORMATION 
						{
			            	string PrintVariable = "";
			            	string sVarMessage = "";

							// The event tag sent for this breakpoint, such as "VMDPE_4".
							PrintVariable =  PrintVariable  + "VMDPE_" + theBreakPoint.Index.ToString(); 

							// Built once, then written directly below or passed into the wait
							// script.
							sVarMessage = theBreakPoint.GetBreakWhenHitPrintVariablesFromRemote(theInject, has_switch_value, PrintVariable);
		            		
		           		
							{
								
								if ((sEnableBreak != "1"  || !theBreakPoint.BreakWhenHit)) //if running from stand alone and break point only struck once, then only send once
								{ sw.Write(sVarMessage); 
								}
								

								// Throttling is on unless the property is exactly "0"; hosts
								// reading under 3 GHz, including a failed probe, get the 5 ms
								// wait.
								if (_ProgramSettings.GetDebugProperty("BandWidthThrottleEnabled") != "0") 
								{
									if (CPUSpeed < 3)
										sw.Write("MicroDebug.DBG_YieldAndWait(5);");
									else
										sw.Write("MicroDebug.DBG_YieldAndWait(2);");
								}
								else
								{
								}
								
								// Breakpoints that can write variables pass the setVariable
								// template to the script builders; when the sketch does not stop
								// here, a single check for pending variable data is written
								// instead.
								if (theBreakPoint.CanWriteVars)
								{
                                    try
                                    {
                                        if (sEnableBreak == "1" && theBreakPoint.BreakWhenHit)
                                        {
                                            sw.Write("MicroDebug.DBG_YieldAndWait(10);" 
                                                + theBreakPoint.GetBreakWaitForCommandVarDataOrContinueScript(LiveViewDelay, SetVariableCodeInjectionTemplate, sVarMessage));
                                        }
                                        else
                                        {
                                            //found a bug that if you return due to a single shot variable read, then you missed the writes!!!
                                            //so, now, remote can send RC_VAR write, and read as a single shot for each break, instead of just read as a single shot for each break
											sw.Write( theBreakPoint.GetBreakCheckForVarDataScript(SetVariableCodeInjectionTemplate));
                                        }
                                    }
                                    catch { }
								}
								else
								{
									// Without write access, a stopping breakpoint still gets the
									// wait script, with an empty template; a non-stopping one gets
									// no wait.
									if (sEnableBreak == "1" && theBreakPoint.BreakWhenHit)
									{
										sw.Write("MicroDebug.DBG_YieldAndWait(10);" 
											+ theBreakPoint.GetBreakWaitForCommandVarDataOrContinueScript(LiveViewDelay, "", sVarMessage));
									}
								}
							}

							sw.Write ("MicroDebug.OnBreakPointEnd();");
		            		
		            		
		            		// Closes every condition block opened above; a condition plus a hit
		            		// count writes "}}".
		            		if (breakConditionalArgs > 0)
		            			sw.Write(new String('}',breakConditionalArgs));
		            		
						}
		            	
		            }
					// The rest of the line (closing brace, moved break or continue, or the whole
					// ordinary line) plus one newline, so the last input line also ends with one.
					sw.Write(lastTheOutPutLine + slnr);
					
				}
				// The preamble gets a trailing newline so that the first code line starts on its
				// own line.
				if (used_DBG_millis)
				{
					PreProgramSrc.Write(slnr);
					// The number of newline characters in the preamble, which is how far the
					// rewritten code is pushed down: "\n#include <h>\n" plus the final "\n" gives
					// 3.
					dbg_preprog_line_count = PreProgramSrc.ToString().Split(new Char[] { '\n' }).Length - 1;
				}
				else
					PreProgramSrc = new StringWriter();
					
				bool charactersInjected = false;
				
				string sPreDebugProgram = sw.ToString();
				string sPreDebugIncludes	=	PreProgramSrc.ToString();
				
				// By default the preamble goes at the very top.
				string pro = sPreDebugIncludes + sPreDebugProgram;
				
				
				
				// && binds tighter than ||, so the master file and any file not ending in .pde or
				// .ino get the preamble after their leading comments and directives; a secondary
				// .ino or .pde file keeps it at the top.
				if (isMasterCodeFile || Path.GetExtension(fileName) != ".pde" && Path.GetExtension(fileName) != ".ino")
				{
					try
					{
						int firstcodeStatement = 0;
						// The offset is taken from the rewritten text, since that is the text
						// being split.
						firstcodeStatement = firstRealCodeStatement(sPreDebugProgram);
						if (firstcodeStatement >= 0 )
						{
							charactersInjected = true;
							string InjectIntoStart = sPreDebugProgram.Substring(0,firstcodeStatement);
							string InjectIntoEnd = sPreDebugProgram.Substring(firstcodeStatement);
							pro = InjectIntoStart + sPreDebugIncludes+ InjectIntoEnd;
						}
						
					}
					catch {}
				}


				//workaround for capsense on some hardware
				if (isSerialST && _ProgramSettings.GetBoardProperty("vm.patch.prevent_serial_begin") == "true" )
					pro =  pro.Replace("Serial.begin(", "//VM_PREVENT_CRASH Serial.begin(");

				// Only here does the caller's program receive the rewritten text; earlier returns
				// leave at most the carriage-return replacement.
				program = pro;

				
				
			}
			catch (Exception){}
			
			
			
			// Reached both on success and after any exception caught above.
			return true;
		}
		
		/// <summary>
		/// Builds the same timer header and footer as the inline switches in the rewrite methods.
		/// autoReportFreq is passed by ref because a "0" is replaced with the type's default: 150
		/// ms, or 1 second or 1 minute.
		/// </summary>
		private static void getAutoReportHeader(ref string sReportHeader, ref string sReportFooter, DebugConstants.AutoReportFrequencyType autoReportFreqType, ref string autoReportFreq)
		{
		    switch (autoReportFreqType)
			{
				case DebugConstants.AutoReportFrequencyType.Milliseconds:
					if (autoReportFreq == "0") //MIGRATION:  classicly the gui would always set this to a default. We now want to allow no feature if needed.
						autoReportFreq = "150";
					
					sReportHeader = "if ((millis()-_VM_AUTO_REPORT_LAST_MS_)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
					sReportFooter = "}";
					break;
				case DebugConstants.AutoReportFrequencyType.SecondsSinceStart:
					if (autoReportFreq == "0")
						autoReportFreq = "1";
					sReportHeader = "if (((millis()-_VM_AUTO_REPORT_LAST_MS_)/1000)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
					sReportFooter = "}";
					break;
				case DebugConstants.AutoReportFrequencyType.MinutesSinceStart:
					if (autoReportFreq == "0")
						autoReportFreq = "1";
					sReportHeader = "if (((millis()-_VM_AUTO_REPORT_LAST_MS_)/1000/60)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
					sReportFooter = "}";
					break;
				case DebugConstants.AutoReportFrequencyType.EveryLoopInSketch:
					break;
			}
		}
		
		
		/// <summary>
		/// Appends one report packet body to progLine. The CodeName_SerialPort parameter receives
		/// the print prefix, so each marker is written as prefix + print(...). Fields come in a
		/// fixed order (I2C list, digital ports, analog pins, free memory), each followed by "|":
		/// with only free memory enabled the output is VMDPR_|||&lt;memory&gt;|_VMDPR and a
		/// newline. "VMDPR_" is written even when no option is enabled.
		/// </summary>
		private static string addAutoReportsDebugCode(ProgramSettings _ProgramSettings, string CodeName_SerialPort, string progLine,bool isStartup,bool throttle )
		{
			string throttleLine= "";
			string throttleLine2= "";
			// Yields go in only for loop() reports with throttle on: 1 ms after each report and 10
			// ms after the closing marker.
			if (!isStartup & throttle)
			{
				throttleLine= "MicroDebug.DBG_YieldAndWait(1);";
				throttleLine2= "MicroDebug.DBG_YieldAndWait(10);";
			}
			progLine = progLine + CodeName_SerialPort  + "print(\"VMDPR_\");";
			if ( _ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1" 
			    || _ProgramSettings.GetDebugProperty("AutoReportDigitalPins") == "1" || _ProgramSettings.GetDebugProperty("AutoReportAnalogPins") == "1" 
			    || _ProgramSettings.GetDebugProperty("AutoReportFreeMemory") == "1")
			{
				
				// At startup, an enabled I2C scan first initialises the bus.
				if (isStartup && _ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1")
				{ //implcitly set up devices?
					progLine = progLine + " MicroDebug.initI2C();";
				}

				
				if (_ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1")
				{ 
					progLine = progLine + "MicroDebug.printI2CDeviceList();" + throttleLine;
				}   
				progLine  = progLine +  CodeName_SerialPort  + "print(\"|\");";
				
				
				// Digital and analog pin states are skipped at startup and reported only from
				// loop().
				if (_ProgramSettings.GetDebugProperty("AutoReportDigitalPins") == "1" && !isStartup)
				{ 
					progLine = progLine + " MicroDebug.printPortsDigital();" + throttleLine; //define loop, so called from here, should not constantly change
				} 
				progLine  = progLine + CodeName_SerialPort  + "print(\"|\");";

				
				if (_ProgramSettings.GetDebugProperty("AutoReportAnalogPins") == "1"  && !isStartup)
				{ 
					progLine = progLine + " MicroDebug.printPinsAnalog();" + throttleLine;
				} 
				
				progLine  = progLine + CodeName_SerialPort  + "print(\"|\");";
				
				if (_ProgramSettings.GetDebugProperty("AutoReportFreeMemory") == "1" )
				{ 
					progLine = progLine + " MicroDebug.printFreeMemory();" + throttleLine;
				}

				progLine  = progLine + CodeName_SerialPort  + "print(\"|\");";
				

				// The closing marker; the \\n in C# source becomes a \n escape inside the
				// generated C++ string.
				progLine  = progLine + CodeName_SerialPort  + "print(\"_VMDPR\\n\");" + throttleLine2; 
			}
			return progLine;
		}
		
		/// <summary>
		/// Rebuilt into the backing field on every read; the text contains the literal placeholder
		/// {VariableName}.
		/// </summary>
		public String SetVariableCodeInjectionTemplate
        {
			get
			{
				_SetVariableCodeInjectionTemplate = "MicroDebug.setVariable("
                    + "{VariableName}, 0 );"; //we always pass this as long and interpret it at the other end
				
				return _SetVariableCodeInjectionTemplate;
			}
        }
        
        /// <summary>
        /// Written only by the getter above.
        /// </summary>
        string _SetVariableCodeInjectionTemplate ="";
		
		
		/// <summary>
		/// A second rewrite of the same shape, with the same checks, port and speed choice, brace
		/// handling, preamble placement and return values as AddDebugCommandsToSource. In the code
		/// shown it differs as follows: there is no carriage-return replacement, reports print
		/// through MicroDebug.transport-&gt; with throttling in loop(), setup() and loop() handling
		/// follows isMasterCodeFile rather than the .ino extension, and there are no setup or loop
		/// flags and no Serial.begin rewrite.
		/// </summary>
		internal bool AddDebugAnalyticaCommandsToSource(ProgramSettings _ProgramSettings, ref string program, string fileName, XmlNodeList BreakPoints, bool isMasterCodeFile, ref int dbg_preprog_line_count)
		{
			bool isSoftwareSerial = false;
			bool isSerialST = false;
			bool isROM_Bootloader= false;

			string slnr = "\n";


			try
			{
				//Setup:
				//   Set Debug properties that are used to add debugging to source code
				string sEnableBreak = _ProgramSettings.GetDebugProperty( "EnableBreak");
				string sLiveView = _ProgramSettings.GetDebugProperty("InBreakLiveView");
				string sPerfStats = _ProgramSettings.GetDebugProperty("PerfStats");
				
				if (program == "")
					return false;
			
				if (fileName == "")
					return false;

				if (fileName.ToLower().EndsWith(".hh"))
					return false;
				if (fileName.ToLower().EndsWith(".hpp"))
					return false;
				if (fileName.ToLower().EndsWith(".ipp"))
					return false;

				if (BreakPoints == null && _ProgramSettings.GetDebugProperty( "StartUpPause") != "1" && _ProgramSettings.GetDebugProperty( "StartUpMessage") != "" )
					return false;


				//remove everything after comments
				string programWithoutComments = program;
				CodeTextManipluation.stripComments(ref programWithoutComments);
								
				string[] aProgramNoComments = programWithoutComments.Split( new Char[] { '\n' }); 
				string[] aProgram = program.Split( new Char[] { '\n' }); 



				int BreakPointIndexOffset = 0;
				StringWriter PreProgramSrc = new StringWriter();
				bool used_DBG_millis = false;
				// A fixed print prefix; this method makes no embedded-transport choice.
				string theInject = "MicroDebug.transport->";
				string CodeName_SerialPort = "Serial";
				if ( _ProgramSettings.GetBoardProperty("vm.debug.main_port_name") != "")
				{
					CodeName_SerialPort = _ProgramSettings.GetBoardProperty("vm.debug.main_port_name");
				}
				
				if (_ProgramSettings.GetBoardProperty("upload.native_usb") == "true" && _ProgramSettings.GetBoardProperty("build.usb_manufacturer").IndexOf("Adafruit") == -1
					&& _ProgramSettings.GetBoardProperty("build.variant").ToLower().IndexOf("linkit_one") == -1
					&& _ProgramSettings.GetBoardProperty("build.variant").ToUpper().IndexOf("UNOWIFIR4") == -1)
				{
					CodeName_SerialPort = "SerialUSB"; //we put this in by default for Arduino, because Serial is probably nto ncessarilky there
				}

				
				if (_ProgramSettings.GetBoardProperty("build.board").IndexOf("STM_") > -1 || _ProgramSettings.GetBoardProperty("build.board") == "SAMD_SMARTEVERYTHING" 
				|| (_ProgramSettings.GetBoardProperty("build.usbtype") == "USB_MIDI" && _ProgramSettings.GetBoardProperty("build.arch").IndexOf("TEENSY") == 0) //craziness that is be true on T4.1
				) 
				{
					CodeName_SerialPort = "Serial1";
				}
				
				// A core whose name contains the checked text uses "uart" as its port name.
				if (_ProgramSettings.GetBoardProperty("build.core").ToLower().IndexOf("cosa") > -1) //cosa requires this now
					CodeName_SerialPort = "uart";
				
				if (_ProgramSettings.RemoteDebugTransportType == "Udp")
				{
					if (string.IsNullOrEmpty(_ProgramSettings.GetDebugProperty("RemotePort")))
						CodeName_SerialPort = "MicroDebug.VM_DEBUG_UDP";
				}
				
				if (_ProgramSettings.RemoteDebugTransportType == "Bridge" || _ProgramSettings.RemoteDebugTransportType == "Console")
				{
					if (string.IsNullOrEmpty(_ProgramSettings.GetDebugProperty("RemotePort")))
						CodeName_SerialPort = "Console";
				}
				
				string RemotePort =	CodeName_SerialPort;
				
				//a custom override
				if (_ProgramSettings.GetDebugProperty("RemotePort") != "")
					RemotePort = _ProgramSettings.GetDebugProperty( "RemotePort");

				
				int iPortSpeed = 0;
				if (isMasterCodeFile)
				{
					iPortSpeed = getUsersDefaultSerialSpeedFromSourceCode(programWithoutComments , RemotePort);
					if ( _ProgramSettings.GetDebugProperty( "RemotePortSpeed" ) != "")
					{
						iPortSpeed = Convert.ToInt32( _ProgramSettings.GetDebugProperty( "RemotePortSpeed") );
					}
					_ProgramSettings.SetDebugProperty("RemotePortSpeedWrittenToDebugSource",iPortSpeed.ToString());
				}
				else //slave file get the info from the parent
				{
					int.TryParse(_ProgramSettings.GetDebugProperty("RemotePortSpeedWrittenToDebugSource"), out iPortSpeed);
					if (iPortSpeed == 0)
						if ( _ProgramSettings.GetDebugProperty( "RemotePortSpeed" ) != "")
					    	iPortSpeed = Convert.ToInt32( _ProgramSettings.GetDebugProperty( "RemotePortSpeed") );
				}
				
				if (!isMasterCodeFile)
				{
					if (BreakPoints == null || BreakPoints.Count == 0)
						return false;
				}

				//add any headers and just get stuff 
				if (fileName.ToLower().EndsWith(".cpp",StringComparison.InvariantCultureIgnoreCase) || fileName.ToLower().EndsWith(".c",StringComparison.InvariantCultureIgnoreCase))
				{
					PreProgramSrc.Write(slnr + "#include <" + _ProgramSettings.RemoteDebugLibHName + ">" + slnr );
					used_DBG_millis = true;
				}
				// Here the SoftwareSerial port switch applies only to the master file.
				if (isMasterCodeFile)
				{
					bool isTransportEmbedded =  false;
					switch(_ProgramSettings.RemoteDebugTransportType)
					{
						case "SoftwareSerial":
							
							string sRemotePort = _ProgramSettings.GetDebugProperty("RemotePort");
							if (sRemotePort != "" && sRemotePort.IndexOf(",") == -1)
							{
								isTransportEmbedded = true;
							}
							
							if (isTransportEmbedded)
							{
							}
							else
							{
								RemotePort = "VM_DBG_Transport";
							}
							break;
					}
				}

				StringWriter sw = new StringWriter();
				
				for (int i=0; i < aProgramNoComments.Length; i++)
				{
					bool firstBreakPoint = false;
					
					string savProgramLine = "";
					bool mayTouch = true;
					string pureProgramLine = "";
					string originalNextProgramLine = "";
					string lastTheOutPutLine = "";
					string theOutPutLine = "";
					pureProgramLine = aProgramNoComments[i].Trim();
					
					try 
					{
						savProgramLine = aProgram[i].Trim();
						if (string.IsNullOrEmpty(pureProgramLine) && !string.IsNullOrEmpty(savProgramLine))
							mayTouch = false;
					}
					catch {}
					
					if (i < aProgramNoComments.Length - 1)
						originalNextProgramLine = aProgramNoComments[i+1].Trim();
					bool isBreakPointLine = false;
					BreakPoint breakPointOnLine =null;
					if (BreakPoints != null & mayTouch)
					{
						foreach(XmlNode bp in BreakPoints)
						{	
							BreakPoint xbp = new BreakPoint(bp);
							if (xbp.FileLine +  BreakPointIndexOffset == i+1)
							{
								break;
							}

						}
					}
					try
					{
						if (originalNextProgramLine.StartsWith("{") && (isBreakPointLine   //pure comment lines are not valid prototypes and will confuse VM
							|| pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidsetup();","").Replace("voidsetup(void);","").IndexOf( "voidsetup(")==0)
							)
						{
							pureProgramLine += "{";
					    	originalNextProgramLine = originalNextProgramLine.Substring(1);
					    	savProgramLine += "{"; 
					    	if (aProgram.Length > i+2) aProgram[i+1] = aProgram[i+1].Substring(1);
						}
						// setup() and loop() handling follows the master flag, so a master file of
						// any extension gets it and a secondary .ino file does not.
						if (isMasterCodeFile)
						{
							if (originalNextProgramLine.Trim().StartsWith("{") && (  isBreakPointLine || pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidsetup();","").Replace("voidsetup(void);","").IndexOf( "voidsetup(")==0
								||  pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidloop();","").Replace("voidloop(void);","").IndexOf( "voidloop(")==0 )
								) 
							{
								//move the start { to this line
								pureProgramLine += "{";
								originalNextProgramLine = originalNextProgramLine.Substring(1);
								savProgramLine += "{";
								if (aProgram.Length > i+2) aProgram[i+1] = aProgram[i+1].Substring(1);
							}
							
							
							if (pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidloop();","").Replace("voidloop(void);","").IndexOf( "voidloop(")==0 )
							{		
								{
									if (_ProgramSettings.GetDebugProperty("AutoReportI2CScan") == "1" || _ProgramSettings.GetDebugProperty("AutoReportDigitalPins") == "1" || _ProgramSettings.GetDebugProperty("AutoReportAnalogPins") == "1" || _ProgramSettings.GetDebugProperty("AutoReportFreeMemory") == "1"     )
									{ 
										string sReportHeader = "";
										string sReportFooter = "";
										DebugConstants.AutoReportFrequencyType autoReportFreqType
											= (DebugConstants.AutoReportFrequencyType)(
												_ProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequencyType") == ""
													? 0
													: Convert.ToInt32(_ProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequencyType")));

										string autoReportFreq = _ProgramSettings.GetDebugProperty("AutoReportAnalogPinsFrequency");
										if (autoReportFreq == "")
											autoReportFreq = "0";
										
										bool codeBlockHit =  true;
										if (codeBlockHit)
										{
											switch (autoReportFreqType)
											{

											case DebugConstants.AutoReportFrequencyType.Milliseconds:
												if (autoReportFreq == "0") //MIGRATION:  classicly the gui would always set this to a default. We now want to allow no feature if needed.
													autoReportFreq = "150";
												
												sReportHeader = "if ((millis()-_VM_AUTO_REPORT_LAST_MS_)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
												sReportFooter = "}";
												break;
											case DebugConstants.AutoReportFrequencyType.SecondsSinceStart:
												if (autoReportFreq == "0")
													autoReportFreq = "1";
												sReportHeader = "if (((millis()-_VM_AUTO_REPORT_LAST_MS_)/1000)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
												sReportFooter = "}";
												break;
											case DebugConstants.AutoReportFrequencyType.MinutesSinceStart:
												if (autoReportFreq == "0")
													autoReportFreq = "1";
												
												sReportHeader = "if (((millis()-_VM_AUTO_REPORT_LAST_MS_)/1000/60)>=" + autoReportFreq + ") {_VM_AUTO_REPORT_LAST_MS_=MicroDebug.DBG_Millis();";
												sReportFooter = "}";
												break;
											case DebugConstants.AutoReportFrequencyType.EveryLoopInSketch:
												break;
											}
											
											if (sReportHeader != "")
											{
												PreProgramSrc.Write("unsigned long _VM_AUTO_REPORT_LAST_MS_	=	0L;" + slnr);
												used_DBG_millis = true;
											}
										}
										
										pureProgramLine = pureProgramLine + sReportHeader +
													"MicroDebug.DBG_YieldAndWait(1);" +
													"if (MicroDebug.outPacketStart(true)) {";
										// Unlike AddDebugCommandsToSource, throttle is true here,
										// so each report is followed by yields.
										pureProgramLine = addAutoReportsDebugCode(_ProgramSettings, theInject, pureProgramLine, false, true);
										pureProgramLine  = pureProgramLine + "MicroDebug.outPacketEnd();" +
													"}"; 
										if (sReportFooter.EndsWith("}"))
										{
											sReportFooter += "if(true){}"; //last bracket can have no code after it, this is a dummy know one
										}
										pureProgramLine  = pureProgramLine + sReportFooter;		
									}
								}
							}

							if (pureProgramLine.TrimStart().Replace(" ", "").Replace("\t", "").Replace("voidsetup();","").Replace("voidsetup(void);","").IndexOf( "voidsetup(" )==0 )
							{

								#region inject Debugger startup code into void setup...
								//We will make some changes at this point
								//1. call MicroDebug.init()
								//2. output the startup info header
								string sStartUpDelayOrDtrEnabled = _ProgramSettings.GetDebugProperty("StartUpDelayOrDtrEnabled");
								string sStartUpDelay= _ProgramSettings.GetDebugProperty("StartUpDelay");
								int iStartupDelay = 0;
								int.TryParse(sStartUpDelay, out iStartupDelay);
								int iDefaultDelay = 3000;
								
								if (sStartUpDelayOrDtrEnabled != "0" && RemotePort != CodeName_SerialPort)
								{
									if (iStartupDelay < iDefaultDelay)
										iStartupDelay = iDefaultDelay;
								}
								else
								{
									if (iStartupDelay <=0)
										iStartupDelay = iDefaultDelay;
								}
								
								// Uses the same delay rule as AddDebugCommandsToSource; init is
								// written on each setup() definition line found in the master
								// file.
								pureProgramLine = pureProgramLine + " MicroDebug.init("+ (iStartupDelay).ToString()+");"; 

								if (isROM_Bootloader)
								{
									pureProgramLine = pureProgramLine + " MicroDebug.begin(&" + RemotePort + "," + iPortSpeed.ToString()  + ");";

									bool isEspishIncompetentHack = true;
									if (_ProgramSettings.GetBoardProperty("build.board").IndexOf("ESP8266") != -1 || _ProgramSettings.GetBoardProperty("build.board").IndexOf("ESP32") != -1)
									{
										//this is ridiculous, but we cannot unexport the serial symbol if EXPORT_VM_SERIAL is defined!
	                                	//we could keep a global var for it, but that would tank performance
									}

									if (isEspishIncompetentHack)
									{
										//KEEP THE BIT AFTER BEGIN, otherwise MSFT IMEDIATE WINDOW PUTS CRAP IN COM PORT OUTPUT
										pureProgramLine = pureProgramLine + "if (MicroDebug.outPacketStart(true)) {";
										
										if (_ProgramSettings.GetBoardProperty("build.board") != "SAMD_ZERO")
										{
											pureProgramLine = pureProgramLine + theInject + "print(\"VMDPV_1|" + sEnableBreak + "_VMDPV\\n\");";
											pureProgramLine = pureProgramLine + "MicroDebug.DBG_YieldAndWait(10);";
										}

										pureProgramLine = pureProgramLine + "MicroDebug.outPacketEnd();"
											+ "}";
										
										
										
										
										string sPause = "false";
										string sStartLiveView = "false";
										if (_ProgramSettings.GetDebugProperty( "StartUpPause") == "1")
											sPause = "true";
										if (sEnableBreak == "1")
											sStartLiveView = "true";
										pureProgramLine = pureProgramLine + " MicroDebug.start(" + sPause + "," + sStartLiveView + ");";
										
										
										pureProgramLine = pureProgramLine + "if (MicroDebug.outPacketStart(true)) {";
										pureProgramLine = addAutoReportsDebugCode(_ProgramSettings, theInject, pureProgramLine, true, false);
										pureProgramLine = pureProgramLine + "MicroDebug.outPacketEnd();" + "}";
									}
								}


								#endregion
							}
						}

						// The same line splitting as AddDebugCommandsToSource.
						if (!isBreakPointLine)
						{
							lastTheOutPutLine = pureProgramLine;
							aProgramNoComments[i] = pureProgramLine;
							
							if (i < aProgramNoComments.Length -1) //if not last line, then, natural pad the "next" line, if not concerned with breakpoints
								aProgramNoComments[i+1] = originalNextProgramLine; //move the funny business to before the first char of the next line
						}
						else //this is a break point line
						{
							#region insert breakpoint code into line
						
							if (syntaxIsPossibleCodeBlockStartKeyWord(pureProgramLine) && pureProgramLine.IndexOf("{") == -1  && pureProgramLine.EndsWith(";"))
							{
								string decl = "";
								string body = "";

								if (syntaxGetOneLinerDeclAndBody(pureProgramLine, ref decl, ref body))
								{
									pureProgramLine = decl + " {" + body + "}";
								}
							}
							
							//edge condition, '{' not on this line and not on next
							if (syntaxIsPossibleCodeBlockStartKeyWord(pureProgramLine) && pureProgramLine.IndexOf("{") == -1 
							 && originalNextProgramLine.IndexOf("{") != 0 )
							{
									pureProgramLine += "{";
								
								
								if (!originalNextProgramLine.EndsWith(";"))
									originalNextProgramLine += ";";
								originalNextProgramLine +=  "}";
							}
							
							aProgramNoComments[i] = pureProgramLine;
							if (i < aProgramNoComments.Length -1)
								aProgramNoComments[i+1] = originalNextProgramLine; //move the funny business to before the first char of the next line

							if (pureProgramLine.LastIndexOf("}") > 0 && (pureProgramLine.EndsWith("}") || pureProgramLine.EndsWith("};"))) //handle inline break point, GAWL!!
							{
								theOutPutLine = pureProgramLine.Substring(0, pureProgramLine.LastIndexOf("}"));
								if (!theOutPutLine.TrimEnd().EndsWith(";") && !theOutPutLine.TrimEnd().EndsWith("{"))
									theOutPutLine += ";";
								lastTheOutPutLine = pureProgramLine.Substring(pureProgramLine.LastIndexOf("}"));
							}
							else
							{
								theOutPutLine = pureProgramLine;
							}

							if(theOutPutLine.TrimEnd(';').EndsWith("break"))
							{
								theOutPutLine = theOutPutLine.Substring(0,theOutPutLine.LastIndexOf("break"));
								lastTheOutPutLine = "break;" + lastTheOutPutLine;
							}
							
							if(theOutPutLine.TrimEnd(';').EndsWith("continue"))
							{
								theOutPutLine = theOutPutLine.Substring(0,theOutPutLine.LastIndexOf("continue"));
								lastTheOutPutLine = "continue;" + lastTheOutPutLine;
							}
							
							#endregion
						}

					}
					catch (Exception) //some programs have quite a range of strange syntax
					{
					}
					
					sw.Write(theOutPutLine);
					
					if (isBreakPointLine)
					{	//This is the Break Point!!
		            
		            	BreakPoint theBreakPoint = breakPointOnLine;
		            	string BreakLocalDataName = "__VisualMicro_DEBUG_" + theBreakPoint.Index.ToString();
		            	int breakConditionalArgs = 0;
		            	
		            	if (theBreakPoint.Condition != "")
		            	{
		            		switch(theBreakPoint.ConditionType)
		            		{
		            			case 2:
		            				string loc = BreakLocalDataName + "_LASTVALUE__";
		            				PreProgramSrc.Write("float " + loc +"	=	0.00f;" + slnr);
		            				used_DBG_millis = true;
		            				sw.Write("if (" + theBreakPoint.Condition + "!=" + loc +") {");
		            				breakConditionalArgs ++;
		            				sw.Write(loc + "=" + theBreakPoint.Condition + ";");
		            			break;
		            			default:
				            		sw.Write("if (" + theBreakPoint.Condition + ") {");
				            		breakConditionalArgs ++;
				            	break;
				            }

		            	}
		            	
		            	if (theBreakPoint.HitCountType > 1)
		            	{
		            		string HitCounter = BreakLocalDataName + "_HITCOUNTER__";
		            		
		            		PreProgramSrc.Write("unsigned long " + HitCounter +"=0L;" );
		            		PreProgramSrc.Write("bool " + HitCounter +"_COMPLETE=0;" );
		            		used_DBG_millis = true;
		            		

		            		string counter = HitCounter;
		            		string equator;
		            		string prefix = "";
		            		
		            		int hitCounterType = 0;
		            		try
		            		{
			            		string htt = _ProgramSettings.GetDebugProperty("HitCounterType");
			            		if (string.IsNullOrEmpty(htt))
			            			htt = "1";
		            			int.TryParse(htt, out hitCounterType);
		            		}
		            		catch {}
		            		
			            	string GlobalLastMillis = BreakLocalDataName + "_GLastMillis__";
		            		switch (hitCounterType)
		        			{
		        				case (int)DebugConstants.HitCounterType.Milliseconds: //'seconds':
		        					if (!firstBreakPoint)
		        					{
		        						PreProgramSrc.WriteLine("unsigned long " + GlobalLastMillis +"=0L; ");
		        						firstBreakPoint = true;
		        					}
		        						prefix = GlobalLastMillis + "=MicroDebug.DBG_Millis();if ( " + GlobalLastMillis +"<" + HitCounter +" ){"+ HitCounter + "=" + GlobalLastMillis +";}";
				            			counter = "(" + GlobalLastMillis +"-" + HitCounter +")";
				            			
				            			switch(theBreakPoint.HitCountType)
				            			{
				            				case 2: //equalto
				            					counter =  GlobalLastMillis;
				            					equator = ">=";
				            					break;
				            				case 3: //multiple of
				            					counter =  GlobalLastMillis;
				            					equator = ">=";
				            					break;
				            				default:
				            					equator = ">=";
				            					break;
				            			}
		        					break;
		        				default:
				            		sw.Write(HitCounter + " +=1;"); 
					            	if (theBreakPoint.HitCountType == 3) //multiple of
					            		equator = ">=";
					            	else
					            		equator = "==";
						            break;
						    }
		            		

		            		bool IsOneTimer = false;
		            		if (theBreakPoint.HitCountType == 2) //==equalTo
		            			IsOneTimer = true;
		            		
		            		//Complex condition
		            		sw.Write(prefix+ "if ((" + counter + equator + theBreakPoint.HitCountTarget.ToString() +") ");
		            		if (IsOneTimer)
		            			sw.Write(" && (" + HitCounter + "_COMPLETE==0)");
		            		sw.Write(" ) { ");
		            		breakConditionalArgs ++;
		            		
		            		if (IsOneTimer)
		            			sw.Write(HitCounter + "_COMPLETE=1;");
		            		
		            		if(theBreakPoint.HitCountType == 4)//'restart ':
		            		{
		        					switch (hitCounterType)
		        					{
		        						case (int)DebugConstants.HitCounterType.Milliseconds: //'seconds':
		        							sw.Write(HitCounter + "=" + GlobalLastMillis +";");
			            					break;
			            				default:
					            			sw.Write(HitCounter + "=0L;");
						            		break;
						            }

		            				
		            		}
		            		
		            	}
		            	

		            	
		            	string has_switch_value = "";
		            	if (theBreakPoint.HitCountType > 1)
		            		has_switch_value = "true";
		            	else
		            		has_switch_value = "false";


		            	int LiveViewDelay = 0;
		            	if (sLiveView == "1")
		            	{
		            		LiveViewDelay = 500;
		            	}
		            	sw.Write("MicroDebug.OnBreakPointBegin(" + LiveViewDelay.ToString() + ");");
		            	
		            	//SEND BACK BREAK POINT AND ADDITIONAL INFORMATION 
						{
			            	string PrintVariable = "";
			            	string sVarMessage = "";

							PrintVariable =  PrintVariable  + "VMDPE_" + theBreakPoint.Index.ToString(); 

							sVarMessage = theBreakPoint.GetBreakWhenHitPrintVariablesFromRemote(theInject, has_switch_value, PrintVariable);
		            		
		            		
									
							{
								
								if ((sEnableBreak != "1"  || !theBreakPoint.BreakWhenHit)) //if running from stand alone and break point only struck once, then only send once
								{ sw.Write(sVarMessage); 
								}
								
								if (_ProgramSettings.GetDebugProperty("BandWidthThrottleEnabled") != "0") 
								{
									if (CPUSpeed < 3)
										sw.Write("MicroDebug.DBG_YieldAndWait(5);");
									else
										sw.Write("MicroDebug.DBG_YieldAndWait(2);");
								}
								else
								{
								}
								
								if (theBreakPoint.CanWriteVars)
								{
									try
									{
										if (sEnableBreak == "1" && theBreakPoint.BreakWhenHit)
										{
											sw.Write("MicroDebug.DBG_YieldAndWait(10);"
												+ theBreakPoint.GetBreakWaitForCommandVarDataOrContinueScript(LiveViewDelay, SetVariableCodeInjectionTemplate, sVarMessage));
										}
										else
										{
                                            //found a bug that if you return due to a single shot variable read, then you missed the writes!!!
                                            //so, now, remote can send RC_VAR write, and read as a single shot for each break, instead of just read as a single shot for each break
											sw.Write( theBreakPoint.GetBreakCheckForVarDataScript(SetVariableCodeInjectionTemplate));
										}
									}
									catch {}
								}
								else
								{
									if (sEnableBreak == "1" && theBreakPoint.BreakWhenHit)
									{
										sw.Write("MicroDebug.DBG_YieldAndWait(10);"
											+ theBreakPoint.GetBreakWaitForCommandVarDataOrContinueScript(LiveViewDelay, "", sVarMessage));
									}
								}
							}

							sw.Write ("MicroDebug.OnBreakPointEnd();");
		            		
		            		
		            		if (breakConditionalArgs > 0)
		            			sw.Write(new String('}',breakConditionalArgs));
		            		
						}
		            	
		            }
					sw.Write(lastTheOutPutLine + slnr);
					
				}
				// Same preamble rule: it is kept with a trailing newline and counted only when
				// something was written to it.
				if (used_DBG_millis)
				{
					PreProgramSrc.Write(slnr);
					dbg_preprog_line_count = PreProgramSrc.ToString().Split(new Char[] { '\n' }).Length - 1;
				}
				else
					PreProgramSrc = new StringWriter();
					
				bool charactersInjected = false;
				
				string sPreDebugProgram = sw.ToString();
				string sPreDebugIncludes	=	PreProgramSrc.ToString();
				
				string pro = sPreDebugIncludes + sPreDebugProgram;
				
				
				
				// Same placement rule as AddDebugCommandsToSource.
				if (isMasterCodeFile || Path.GetExtension(fileName) != ".pde" && Path.GetExtension(fileName) != ".ino")
				{
					try
					{
						int firstcodeStatement = 0;
						firstcodeStatement = firstRealCodeStatement(sPreDebugProgram);
						if (firstcodeStatement >= 0 )
						{
							charactersInjected = true;
							string InjectIntoStart = sPreDebugProgram.Substring(0,firstcodeStatement);
							string InjectIntoEnd = sPreDebugProgram.Substring(firstcodeStatement);
							pro = InjectIntoStart + sPreDebugIncludes+ InjectIntoEnd;
						}
						
					}
					catch {}					
				}




				// The caller's program is replaced only here.
				program = pro;

				
				
			}
			catch (Exception){}
			
			
			return true;
		}
		
	}
}
