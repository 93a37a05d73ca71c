/*
 * Turns the breakpoint entries kept in the program settings XML into runtime objects, and
 * generates the C++ statements that are injected into the target program for each breakpoint.
 * BreakPointManager takes the breakpoint collection node from the settings, wraps each child in a
 * BreakPoint, and appends new entries with a fresh Index. Most BreakPoint properties read their
 * attribute from the node on every access, so edits to the XML show through at once. The class
 * also writes back to the node: preprocessing stores a trace format string, and setting the hit
 * values records the hit time and values. The generated scripts talk to the MicroDebug runtime
 * through single-character commands ('v' write a variable, 'e' done, 'c' continue), with
 * breakpoint and variable indexes read by MicroDebug.read().
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Visual.Micro.Xml;
using System.Runtime;

namespace Visual.Micro.BreakPointManager
{
    /// <summary>
    /// Wraps one breakpoint XML node. Most numeric and flag properties parse an attribute on each
    /// read and fall back to a default when it is missing or cannot be parsed.
    /// </summary>
    public class BreakPoint
    {
        /// <summary>
        /// Name of the runtime delay routine. The emitted scripts append the argument list, so
        /// STR_CPP_DELAY + "(10);" becomes a call with argument 10.
        /// </summary>
        private const string STR_CPP_DELAY = "MicroDebug.DBG_YieldAndWait";
        private Visual.Micro.ProgramConfiguration.ProgramSettingsReader _ProgramSettings = null;
        /// <summary>
        /// The breakpoint element that every property reads and writes. With the settings-only
        /// constructor it is the whole breakpoint collection node instead.
        /// </summary>
        private System.Xml.XmlNode _bp = null;
        private BreakPointManager _bpm = null;
        /// <summary>
        /// Filled by PreProcessVariablesList in MessageVariable order. It stays null until that
        /// runs, which only the manager constructor and the two write-script builders trigger.
        /// </summary>
        public List<string> VariableNames;
        /// <summary>
        /// Subset of VariableNames whose CanWriteVar attribute is "1". A variable's position in
        /// this list is the case number that the generated write switch uses.
        /// </summary>
        public List<string> CanWriteVariableNames;
        private List<Visual.Micro.Debugger.Extensions.MicroDebugDataExtensionAssemblyInfo> _requiredExtensionList = null;
        public string PreProcessedTextMsg = null;
        public object LastHitPacket = null;
        public string[] LastHitAllArgs = null;
        private string[] _LastHitVariableArgs;
        public DateTime LastHitTime;
        public long LastHitCounter;
        public ulong McuMillis = 0;
        public ulong McuBreakStartedMillis = 0;
        public ulong McuBreakPrevMillis = 0;


        internal Visual.Micro.ProgramConfiguration.ProgramSettingsReader ProgramSettings
        {
            get { return _ProgramSettings; }
        }

        /// <summary>
        /// Setting the values also stamps LastHitTime and LastHitVariableValues onto the XML node;
        /// for example {"3","7"} is stored as "3|7".
        /// </summary>
        public string[] LastHitVariableArgs
        {
            get
            {
                return _LastHitVariableArgs;
            }
            set
            {
                _LastHitVariableArgs = value;
                XmlHelper.SetAttribute(_bp, "LastHitTime", DateTime.Now.ToString());
                XmlHelper.SetAttribute(_bp, "LastHitVariableValues", string.Join("|", _LastHitVariableArgs));
            }
        }

        /// <summary>
        /// Attribute names shared by the preprocessing and formatting code, so that the value
        /// written to FormattedTraceMsg is read back under the same name.
        /// </summary>
        internal struct BreakPointManagerXmlPropertyNames
        {
            internal static string Name = "Name";
            internal static string FormattedTraceMsg = "FormattedTraceMsg";
        }

        public string LastTraceText = "";
        /// <summary>
        /// Wraps the settings' breakpoint collection node itself and does not preprocess, so
        /// VariableNames and the extension list stay unset.
        /// </summary>
        public BreakPoint(Visual.Micro.ProgramConfiguration.ProgramSettingsReader ps)
        {
            _ProgramSettings = ps;
            _bp = ps.BreakPoints;
        }
        /// <summary>
        /// Bare wrapper with no manager and no preprocessing.
        /// </summary>
        public BreakPoint(System.Xml.XmlNode bp)
        {
            _bp = bp;
        }
        /// <summary>
        /// Only this constructor preprocesses, so the node must carry PreProcessedMessage and
        /// FunctionName attributes.
        /// </summary>
        public BreakPoint(System.Xml.XmlNode bp, BreakPointManager bpm)
        {
            _bp = bp;
            _bpm = bpm;
            PreProcess();
        }
        public BreakPointManager BreakPointManager()
        {
            return _bpm;
        }
        /// <summary>
        /// Order matters: the trace builder indexes VariableNames, which PreProcessVariablesList
        /// must fill first, and the extension lookup also needs those names.
        /// </summary>
        private void PreProcess()
        {
            PreProcessVariablesList();
            PreProcessTraceOutput();
            this.PreProcessedTextMsg = _bp.Attributes.GetNamedItem("PreProcessedMessage").InnerText;
            this._requiredExtensionList = Debugger.Extensions.MicroDebugDataExtensionsFinder.GetExtensionsOfBreakpointVars(this.VariableNames);
        }
        private void PreProcessVariablesList()
        {
            int c = Variables.Count;
            int i = 0;
            VariableNames = new List<string>();
            CanWriteVariableNames = new List<string>();
            for (i = 0; i <= c - 1; i++)
            {
                XmlNode n = Variables.Item(i);
                string vname = XmlHelper.GetAttribute(n, BreakPointManagerXmlPropertyNames.Name);
                if (XmlHelper.GetAttribute(n, "CanWriteVar") == "1")
                {
                    CanWriteVariableNames.Add(vname);
                }
                VariableNames.Add(vname);
            }

        }
        private void PreProcessTraceOutput()
        {
            System.Text.StringBuilder msg = new System.Text.StringBuilder();
            // compute the trace message...
            msg.Append(Name + "\t" + FunctionName);
            for (int i = 0; i < Variables.Count; i++)
            {
                string vname = VariableNames[i];
                if (vname[0] != '@')
                {
                    msg.Append("\t" + vname + "={" + i.ToString() + "}");
                }
            }
            XmlHelper.SetAttribute(_bp, BreakPointManagerXmlPropertyNames.FormattedTraceMsg, msg.ToString());
        }
        /// <summary>
        /// Fills the message placeholders from the last hit values. Any formatting failure, such as
        /// {3} with only two values, returns the raw message behind an "Invalid Breakpoint Syntax:
        /// " prefix. Before the first hit the raw message is returned.
        /// </summary>
        public string PreProcessedTextMsgFinal
        {
            get
            {
                if (_LastHitVariableArgs != null)
                {
                    try
                    {
                        return string.Format(PreProcessedTextMsg, _LastHitVariableArgs);
                    }
                    catch
                    {
                        return "Invalid Breakpoint Syntax: " + PreProcessedTextMsg;
                    }
                }
                else
                {
                    return PreProcessedTextMsg;
                }
            }
        }
        /// <summary>
        /// Same for the trace template, but here a formatting failure is not caught. With no hit
        /// yet, the template is formatted with no arguments.
        /// </summary>
        public string PreProcessedTraceMsgFinal
        {
            get
            {
                if (_LastHitVariableArgs != null)
                {
                    return string.Format(XmlHelper.GetAttribute(_bp, BreakPointManagerXmlPropertyNames.FormattedTraceMsg), _LastHitVariableArgs);
                }
                else
                {
                    return string.Format(XmlHelper.GetAttribute(_bp, BreakPointManagerXmlPropertyNames.FormattedTraceMsg));
                }
            }
        }

        public string ToXmlString()
        {
            return _bp.OuterXml;
        }
        /// <summary>
        /// Returns "Unknown!!" only when the attribute helper throws.
        /// </summary>
        public string Name
        {
            get
            {
                try
                {
                    return XmlHelper.GetAttribute(_bp, "Name");
                }
                catch
                {
                    return "Unknown!!";
                }
            }
        }
        public XmlNodeList Variables
        {
            get
            {
                // Selects MessageVariable nodes at any depth under MessageVariables and re-queries
                // them on every access; their count and order drive all the index numbering in
                // this class.
                return _bp.SelectNodes(@"MessageVariables//MessageVariable");
            }
        }
        public string Condition
        {
            get
            {
                try
                {
                    return _bp.Attributes.GetNamedItem("Condition").InnerText;
                }
                catch
                {
                    return "";
                }
            }
        }
        /// <summary>
        /// Defaults to 1 when the attribute is missing or not numeric, unlike the other numeric
        /// attributes, which default to 0.
        /// </summary>
        public int ConditionType
        {
            get
            {
                try
                {
                    return Convert.ToInt32(_bp.Attributes.GetNamedItem("ConditionType").InnerText);
                }
                catch
                {
                    return 1;
                }
            }
        }
        /// <summary>
        /// False when the message is empty or starts with '{', that is, when it opens with a
        /// placeholder; any other text counts as plain text.
        /// </summary>
        public bool MessageAsText
        {
            get
            {
                if (Message.StartsWith("{") || Message == "")
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }
        public BreakPointMessageTextTypes MessageTextType
        {
            get
            {
                string type = _bp.Attributes.GetNamedItem("MessageTextType").InnerText;
                // An empty attribute is treated as 0. The number is then cast to the enum without
                // a range check.
                if (type == "")
                {
                    type = "0";
                }
                return (BreakPointMessageTextTypes)Convert.ToUInt16(type);
            }
        }
        public string Message
        {
            get
            {
                return _bp.Attributes.GetNamedItem("Message").InnerText;
            }
        }
        /// <summary>
        /// True only for the exact value "1"; a missing attribute gives false.
        /// </summary>
        public bool BreakWhenHit
        {
            get
            {
                try
                {
                    if (_bp.Attributes.GetNamedItem("BreakWhenHit").InnerText == "1")
                    {
                        return true;
                    }
                }
                catch
                {
                }
                return false;
            }
        }
        public bool CanWriteVars
        {
            get
            {
                if (XmlHelper.GetAttribute(_bp, "CanWriteVars") == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
        public string FileName
        {
            get
            {
                return XmlHelper.GetAttribute(_bp, "File");
            }
        }
        /// <summary>
        /// Builds a fast check for the main loop. If data is waiting and the next byte is 'v', it
        /// takes the command and the target breakpoint index. Only when that index equals this
        /// Index does it read a variable index, run the matching write from the template and reset
        /// the command to 'e'. With writable variables x and y, the switch holds case 0: with the
        /// template's {VariableName} replaced by x and then break;, followed by the same for y
        /// under case 1.
        /// </summary>
        public string GetBreakCheckForVarDataScript(string SetVariableCodeInjectionTemplate)
        {
            // Refreshes the name lists from the current XML so the case numbers match the present
            // variables.
            PreProcessVariablesList();

            System.IO.StringWriter s = new System.IO.StringWriter();

	        // note: we want to ultra fast check this every yield loop, hence all the peeking.
	        s.Write("if (MicroDebug.available()) {");
            // The remoteCommand!='v' test keeps a second 'v' from being read while one is still
            // pending.
            s.Write(STR_CPP_DELAY+"(30);if (MicroDebug.remoteCommand!='v' && MicroDebug.peek()=='v'){MicroDebug.remoteCommand=MicroDebug.read();MicroDebug.remoteCommandBpIndex = MicroDebug.read();}");
            s.Write("if (MicroDebug.remoteCommand=='v' ) { " + STR_CPP_DELAY + "(10);");
	        s.Write("if (MicroDebug.remoteCommandBpIndex=="+Index+"){");
            s.Write("MicroDebug.remoteCommandVarIndex = MicroDebug.read();");
            s.Write("switch (MicroDebug.remoteCommandVarIndex) {");
	        for (int i=0;i<CanWriteVariableNames.Count;i++)
	        {
		        s.Write("case " + i + ":");
                s.Write(SetVariableCodeInjectionTemplate.Replace("{VariableName}", CanWriteVariableNames[i]));
		        // Without it the C++ switch falls through and also runs the next variable's write.
		        s.Write("break;"); // !Important.
	        }
	        s.Write("} "); 
	        s.Write("MicroDebug.remoteCommand = 'e';");// tell the pc we are done so the next command won't be blocked.
	        s.Write("}");
			s.Write("}");
			s.Write("}");
            return s.ToString();
        }

        public string GetBreakWhenHitPrintVariablesFromRemote(string CodeName_SerialPort, string bp_nowait, string sMsg)
        {
            System.IO.StringWriter s = new System.IO.StringWriter();
            s.Write("if (MicroDebug.outPacketStart(" + bp_nowait + ")) {MicroDebug.OnBreakPointPrintBegin(" + Index + ");");
            foreach (XmlNode n in Variables)
            {
                string vname = XmlHelper.GetAttribute(n, BreakPointManagerXmlPropertyNames.Name);
                s.Write(CodeName_SerialPort + "print(\"|\");");
                switch (vname.ToLower())
                {
                    case "@reportdigital":
                        s.Write("MicroDebug.printPortsDigital();");
                        break;
                    case "@reportanalog":
                        s.Write("MicroDebug.printPinsAnalog();");
                        break;
                    case "@reportfreememory":
                        s.Write("MicroDebug.printFreeMemory();");
                        break;
                    case "@reporti2c":
                        s.Write("MicroDebug.printI2CDeviceList();");
                        break;
                    default:
                        {
                            string repAtExpr = vname;
                            // An '@' name containing a space carries a flag word. Every occurrence
                            // of that first word is removed, so "@hex count" prints " count". An
                            // '@' name without a space is printed as written.
                            if (vname.IndexOf("@") == 0)
                            {
                                string[] repAtExprL = repAtExpr.Split(" ".ToCharArray());
                                if (repAtExprL.Length > 1)
                                {// its a flag so chop it off 
                                    repAtExpr = vname.Replace(repAtExprL[0], "");
                                }
                            }


                            s.Write(CodeName_SerialPort + "print(" + repAtExpr + ");");
                            break;
                        }
                }
            }
            s.Write("MicroDebug.OnBreakPointPrintEnd();MicroDebug.outPacketEnd();}");

            return s.ToString();
        }

        /// <summary>
        /// When the field is null the getter replaces it with an empty list, so callers never get
        /// null from it.
        /// </summary>
        public List<Debugger.Extensions.MicroDebugDataExtensionAssemblyInfo> RequiredExtensionList
        {
            get
            {
                if (_requiredExtensionList == null)
                {
                    this.RequiredExtensionList = new List<Debugger.Extensions.MicroDebugDataExtensionAssemblyInfo>();
                }
                return _requiredExtensionList;
            }
            set
            {
                _requiredExtensionList = value;
            }
        }

        /// <summary>
        /// Emits the in-break loop, which runs until breakWait returns 'c'. While the command is
        /// 'e', the loop counts messages and, when repeats are on or the count is zero, runs the
        /// print template and then the optional repeat delay. Each pass then waits, asks breakWait
        /// for the next command and, on 'v', reads a breakpoint index and a variable id and runs
        /// the matching write. Because 'v' is still set at the top of the next pass, that pass
        /// skips printing.
        /// </summary>
        public string GetBreakWaitForCommandVarDataOrContinueScript(int iDelayBetweenInBreakRepeats, string SetVariableCodeInjectionTemplate, string PrintVariablesCodeInjectionTemplate)
        {
            PreProcessVariablesList();
            System.IO.StringWriter s = new System.IO.StringWriter();
            // Starting at 'e' makes the first pass enter the print branch.
            s.Write("MicroDebug.remoteCommand='e';");
            s.Write("while(MicroDebug.remoteCommand!='c') {");


            if (!string.IsNullOrEmpty(PrintVariablesCodeInjectionTemplate))
            {
                // initially, or if there is a repeat requested, print breakpoint and variable data.
                s.Write("if(MicroDebug.remoteCommand=='e') {");
                s.Write("MicroDebug.InBreakMsgSent+=1;");
                s.Write("if(MicroDebug.InBreakMsgRepeatMS>0||MicroDebug.InBreakMsgSent==0) {");
                s.Write(PrintVariablesCodeInjectionTemplate);
                if (iDelayBetweenInBreakRepeats > 0)
                    s.Write("MicroDebug.DBG_YieldAndWait(" + iDelayBetweenInBreakRepeats + ", true);");
                s.Write("}");
                s.Write("}");
            }
            s.Write("MicroDebug.DBG_YieldAndWait(10);MicroDebug.remoteCommand=MicroDebug.breakWait(" + Index + ");");

            // With no writable variables, no write handling is emitted.
            if (CanWriteVariableNames.Count > 0)
            {
                s.Write("if (MicroDebug.remoteCommand=='v') { " + STR_CPP_DELAY + "(10);");
                // The breakpoint index is read only to consume it; unlike the main-loop check, it
                // is not compared with Index.
                s.Write("MicroDebug.remoteCommandBpIndex = MicroDebug.read();");


                s.Write("int _vm_varId = MicroDebug.read();");
                s.Write("switch (_vm_varId) {");
                for (int i = 0; i < CanWriteVariableNames.Count; i++)
                {
                    s.Write("case " + i + ":");
                    s.Write(SetVariableCodeInjectionTemplate.Replace("{VariableName}", CanWriteVariableNames[i]));
                    s.Write("break;"); // !Important.
                }
                s.Write("} ");
                s.Write("}");
            }
            s.Write("}");
            return s.ToString();
        }

        public string OriginalSource
        {
            get
            {
                return XmlHelper.GetItemStringValue(_bp, "Source");
            }
        }
        /// <summary>
        /// Defaults to 0 when the attribute is missing or not numeric.
        /// </summary>
        public int HitCountType
        {
            get
            {
                try
                {
                    return Convert.ToInt32(_bp.Attributes.GetNamedItem("HitCountType").InnerText);
                }
                catch
                {
                    return 0;
                }
            }
        }
        public int HitCountTarget
        {
            get
            {
                try
                {
                    return Convert.ToInt32(_bp.Attributes.GetNamedItem("HitCountTarget").InnerText);
                }
                catch
                {
                    return 0;
                }
            }
        }
        /// <summary>
        /// True only for "1"; a missing attribute or any other value gives false.
        /// </summary>
        public bool Enabled
        {
            get
            {
                try
                {
                    if (_bp.Attributes.GetNamedItem("Enabled").InnerText == "1")
                    {
                        return true;
                    }
                }
                catch
                {
                    return false;
                }
                return false;
            }
        }
        /// <summary>
        /// AddBreakPoint makes this 1-based; it is 0 if missing or not numeric. The generated
        /// scripts embed it to identify this breakpoint to the runtime.
        /// </summary>
        public int Index
        {
            get
            {
                try
                {
                    return Convert.ToInt32(_bp.Attributes.GetNamedItem("Index").InnerText);
                }
                catch
                {
                    return 0;
                }
            }
        }
        public string FunctionName
        {
            get
            {
                return _bp.Attributes.GetNamedItem("FunctionName").InnerText;
            }
        }
        public int FunctionLineOffset
        {
            get
            {
                try
                {
                    return Convert.ToInt32(_bp.Attributes.GetNamedItem("FunctionLineOffset").InnerText);
                }
                catch
                {
                    return 0;
                }
            }
        }
        public int FileLine
        {
            get
            {
                try
                {
                    return Convert.ToInt32(_bp.Attributes.GetNamedItem("FileLine").InnerText);
                }
                catch
                {
                    return 0;
                }
            }
        }
    }

    /// <summary>
    /// Owns the runtime BreakPoint list built from the settings' breakpoint node and edits that
    /// node directly. The list is filled once in the constructor and is not updated by
    /// ClearAllBreakPoints or AddBreakPoint.
    /// </summary>
    public class BreakPointManager
    {
        public bool BP_HasReportI2C = false;
        public bool BP_HasReportDigital = false;
        public bool BP_HasReportAnalog = false;
        public bool BP_HasReportFreeMemory = false;

        public bool HasTextMessages = false;

        private XmlNode _breakpoints = null;

        private List<BreakPoint> _runtimeBreakPoints;

        private Visual.Micro.ProgramConfiguration.ProgramSettingsReader _ProgramSettings = null;
        public Visual.Micro.ProgramConfiguration.ProgramSettingsReader ProgramSettings
        {
            get
            {
                return _ProgramSettings;
            }
            set
            {
                _ProgramSettings = value;
            }
        }
        public List<BreakPoint> RuntimeBreakPoints
        {
            get
            {
                return _runtimeBreakPoints;
            }
            set
            {
                _runtimeBreakPoints = value;
            }
        }

        /// <summary>
        /// Index is the position in the list, which follows XML child order, not the breakpoint's
        /// Index attribute.
        /// </summary>
        public BreakPoint RuntimeBreakPoint(int Index)
        {
            return RuntimeBreakPoints[Index];
        }
        /// <summary>
        /// Registers itself on the settings before loading. Any exception while wrapping a node
        /// shows a message box and stops loading, keeping the breakpoints already added.
        /// HasTextMessages becomes true if any breakpoint's text type is not VariablesOnly.
        /// </summary>
        public BreakPointManager(Visual.Micro.ProgramConfiguration.ProgramSettingsReader ps)
        {
            ProgramSettings = ps;
            ps.RuntimeBreakPointManager = this;
            _runtimeBreakPoints = new List<BreakPoint>();
            _breakpoints = ps.BreakPoints;
            try
            {
                foreach (XmlNode bp in _breakpoints.ChildNodes)
                {
                    BreakPoint b = new BreakPoint(bp, this);
                    _runtimeBreakPoints.Add(b);
                    if (b.MessageTextType != BreakPointMessageTextTypes.VariablesOnly)
                    {
                        HasTextMessages = true;
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to load breakpoints from xml settings\r\n" + ex.ToString(), "Visual Micro");
            }
        }
        public XmlNode BreakPoints
        {
            get
            {
                return _breakpoints;
            }
        }
        public string XmlString
        {
            get
            {
                return _breakpoints.OuterXml;
            }
        }
        /// <summary>
        /// XmlNode.RemoveAll drops every child and every attribute of the collection node.
        /// </summary>
        public void ClearAllBreakPoints()
        {
            ProgramSettings.IsDirty = true;
            BreakPoints.RemoveAll();
        }
        /// <summary>
        /// Marks the settings dirty. Index is 1-based: one above the highest index stored, so it
        /// stays unique after nodes were removed from the middle.
        /// </summary>
        public XmlNode AddBreakPoint(string bpName, string id)
        {
            ProgramSettings.IsDirty = true;
            XmlNode child = null;
            {
                int index = 0;
                // Only BreakPoint children with a numeric Index count. With Index values 1, 2 and
                // 5 the new node gets 6, and with none it gets 1.
                foreach (XmlNode n in BreakPoints.SelectNodes("BreakPoint"))
                    if (int.TryParse(Xml.XmlHelper.GetAttribute(n, "Index"), out int i) && i > index) index = i;
                child = _breakpoints.OwnerDocument.CreateElement("BreakPoint");
                BreakPoints.AppendChild(child);
                Xml.XmlHelper.SetAttribute(child, "Index", (index + 1).ToString());
                Xml.XmlHelper.SetAttribute(child, "Name", bpName);

                Xml.XmlHelper.SetAttribute(child, "Id", id);
            }
            return child;


        }

        /// <summary>
        /// The name is lowercased and compared exactly in XPath, so only File attributes stored in
        /// lowercase match.
        /// </summary>
        public XmlNodeList BreakPointsOfFile(string fn)
        {
            return BreakPoints.SelectNodes("BreakPoint[@File=\"" + fn.ToLower() + "\"]");
        }


    }
}
