' Collects information about an Arduino project from the Visual Studio automation model and writes
' it into XML held by ProgramSettings. ExtractFileCodeModel waits for the C++ IntelliSense model
' to synchronize, then copies the project's own preprocessor macros into the settings.
' GetSketchBreakPoints goes through every debugger breakpoint. It gives each one a lasting id
' stored in its Tag, then records its location, nearby source, message variables and hit settings
' in a new BreakPointManager. At the end of that call, the report flags gathered from message
' variables are written back as compile properties.
Imports Visual.Micro.Settings.Setting
Imports Visual.Micro.Settings
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Xml.XmlHelper
Imports EnvDTE
Imports EnvDTE80
Imports System.Windows.Forms
Imports System.IO
Imports System
Imports Visual.Micro.TaskDialogNamespace
Imports Visual.Micro.BreakPointManager
''' <summary>
''' Holds only shared routines and no state, so each member works solely through the dte, settings
''' and project passed to it.
''' </summary>
Public Class AddInSketchDebugInfo

    ''' <summary>
    ''' This routine is used to extract the structure of macros created by the arduino user.
    ''' </summary>
    ''' <param name="dte">VS main automation object</param>
    ''' <param name="oProject">The Arduino source code Project</param>
    Public Shared Sub ExtractFileCodeModel(ByRef dte As DTE2, ByVal ps As ProgramSettings, ByVal oProject As Project)

        ' Any exception anywhere in the routine is caught and ignored, so the caller gets no sign
        ' of whether any macros were copied.
        Try
            Dim objVCCodeModel As Microsoft.VisualStudio.VCCodeModel.VCCodeModel
            Dim xmlMacros As System.Xml.XmlNode

            objVCCodeModel = oProject.CodeModel

            ' Wait for the Intellisense to get updated before opening the file. 
            Try
                ' If IntelliSense is still building, SynchronizeCancellable shows a wait the user
                ' can cancel. If the model is still out of sync afterward, the exception is caught
                ' just below, and the routine goes on with whatever macros the model holds.
                If (Not objVCCodeModel.IsSynchronized) Then
                    objVCCodeModel.SynchronizeCancellable("Fabrikam Tools is waiting for the intellisense database to complete a build.", "Cancel compile?")
                    If (Not objVCCodeModel.IsSynchronized) Then
                        Throw New Exception("Unable to process Arduino C++ code model for " & oProject.Name & vbCrLf & "Visual Studio is currently busy building the intellisense database.")
                    End If
                End If
            Catch ex As Exception

            End Try

            xmlMacros = ps.VCCodeMacros
            For Each vcmacro As Microsoft.VisualStudio.VCCodeModel.VCCodeMacro In objVCCodeModel.Macros
                ' Keeps only macros whose defining file path begins with the program's Location
                ' property, and skips vsarduino.h. With Location C:\Sketch, a macro in
                ' C:\Sketch\a.h is kept, but one defined outside that folder is not. The prefix
                ' test is case-sensitive.
                If vcmacro.File.IndexOf(ps.GetProgramProperty("Location")) = 0 And Not vcmacro.File.EndsWith("vsarduino.h") Then
                    Dim xmlNode = CreateElement(xmlMacros, "VCCodeMacro")
                    SetAttribute(xmlNode, "Name", vcmacro.Name)
                    SetAttribute(xmlNode, "Value", vcmacro.Value)
                End If
            Next

            ' The variables node is emptied after the macros are stored, so it holds no entries
            ' from an earlier run.
            xmlMacros = ps.VCCodeVariables
            xmlMacros.RemoveAll()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch on each call: a fresh manager over the same settings is
    ''' cleared, then one entry is added per debugger breakpoint.
    ''' </summary>
    Public Shared Function GetSketchBreakPoints(ByRef dte As DTE2, ByVal ps As ProgramSettings, ByVal oProject As Project) As BreakPointManager.BreakPointManager

        Dim breakPointManager As BreakPointManager.BreakPointManager
        Dim debugger As Debugger2
        Dim currentBPName As String = ""

        breakPointManager = New BreakPointManager.BreakPointManager(ps)
        breakPointManager.ClearAllBreakPoints()

        debugger = dte.Debugger

        For Each bp As Breakpoint2 In debugger.Breakpoints
            Dim xmlbpNode As System.Xml.XmlNode

            Dim bpID = "" 'internal_ID

            ' A vmbp marker in the Tag holds an id that survives between calls, so the same IDE
            ' breakpoint maps to the same id each time. A breakpoint seen for the first time gets
            ' a new GUID appended to its existing Tag text.
            If bp.Tag.IndexOf("<vmbp ") = -1 Then
                bpID = Guid.NewGuid.ToString
                bp.Tag = bp.Tag & "<vmbp Id='" & bpID & "'/>"
            Else
                Try
                    Dim xmldoc = New System.Xml.XmlDocument
                    ' The Tag is wrapped in a root element because it may hold text beside the
                    ' marker. If parsing still fails, the Tag is replaced outright with a fresh
                    ' marker, which drops its other text and changes the id.
                    xmldoc.LoadXml("<vmbpinfo>" & bp.Tag & "</vmbpinfo>")
                    Dim xmlbp = xmldoc.DocumentElement.SelectSingleNode("vmbp")
                    bpID = GetAttribute(xmlbp, "Id")
                Catch ex As Exception
                    bpID = Guid.NewGuid.ToString
                    bp.Tag = "<vmbp Id='" & bpID & "'/>"
                End Try
            End If

            xmlbpNode = breakPointManager.AddBreakPoint(bp.Name, bpID)

            Try
                Dim linestart As Integer = bp.FileLine - 8
                Dim lineEnd As Integer = bp.FileLine + 8
                If linestart < 0 Then linestart = 0
                Dim lines As String() = System.IO.File.ReadAllLines(bp.File)

                If lineEnd > lines.Length - 1 Then lineEnd = lines.Length - 1
                Dim output As New StringWriter
                For i As Integer = linestart To lineEnd
                    Dim p As String = ""
                    If bp.FileLine = i + 1 Then
                        p = "-->"
                    Else
                        p = ""
                    End If

                    output.WriteLine(p & (i + 1).ToString & vbTab & lines(i))
                Next

                Dim msg As String = output.ToString()
                CreateElement(xmlbpNode, "Source").InnerText = msg
            Catch

            End Try

            Try
                SetAttribute(xmlbpNode, "CurrentHits", bp.CurrentHits.ToString)
                If bp.Enabled Then
                    SetAttribute(xmlbpNode, "Enabled", "1")
                Else
                    SetAttribute(xmlbpNode, "Enabled", "0")
                End If

                SetAttribute(xmlbpNode, "Message", bp.Message)

                Dim procmessage As String
                procmessage = bp.Message
                ' Variables appear in the message as {name}. Splitting on { gives the text before
                ' the first brace, then one piece per variable that starts with its name and ends
                ' at }.
                Dim bits As String() = bp.Message.Split(New Char() {"{"c})
                Dim newmessage As String = ""
                If bits.Length > 1 Then
                    Dim vars As System.Xml.XmlNode
                    vars = xmlbpNode.OwnerDocument.CreateElement("MessageVariables")
                    xmlbpNode.AppendChild(vars)

                    Dim varindex As Integer = 0
                    Dim cantwrite As String
                    ' For example, x={count} y={val=?} splits into x=, count} y= and val=?}. These
                    ' become variable 1, count, and variable 2, val, which is marked writable by
                    ' its =? suffix. procmessage ends as the zero-based format x={0} y={1}, and
                    ' newmessage as {count}{val=?}.
                    For Each bit As String In bits
                        If bit.IndexOf("}") <> -1 Then
                            varindex = varindex + 1
                            Dim varName As String
                            varName = bit.Substring(0, bit.IndexOf("}"))
                            Dim varNode = xmlbpNode.OwnerDocument.CreateElement("MessageVariable")
                            vars.AppendChild(varNode)

                            ' cantwrite keeps any =? suffix, so the original {name=?} text can
                            ' still be found and replaced below.
                            cantwrite = varName
                            If varName.EndsWith("=?") Then
                                SetAttribute(varNode, "CanWriteVar", "1")
                                SetAttribute(xmlbpNode, "CanWriteVars", "1")
                                varName = varName.Replace("=?", "")
                            End If

                            SetAttribute(varNode, "Name", varName)
                            SetAttribute(varNode, "Index", varindex.ToString)
                            ' Report variables raise the manager's flags only for enabled
                            ' breakpoints, or for every breakpoint when IncludeDisabledBreakpoints
                            ' is 1. Each report attribute stores the variable's 1-based index.
                            If bp.Enabled Or ps.GetDebugProperty("IncludeDisabledBreakpoints") = "1" Then
                                If varName.ToLower = "@reportdigital" Then
                                    breakPointManager.BP_HasReportDigital = True
                                    SetAttribute(varNode, "ReportDigitalPins", varindex.ToString)
                                End If

                                If varName.ToLower = "@reportanalog" Then
                                    breakPointManager.BP_HasReportAnalog = True
                                    SetAttribute(varNode, "ReportAnalogPins", varindex.ToString)
                                End If

                                If varName.ToLower = "@reporti2c" Then
                                    breakPointManager.BP_HasReportI2C = True
                                    SetAttribute(varNode, "ReportI2C", varindex.ToString)
                                End If

                                If varName.ToLower = "@reportfreememory" Then
                                    breakPointManager.BP_HasReportFreeMemory = True
                                    SetAttribute(varNode, "ReportFreeMemory", varindex.ToString)
                                End If

                            End If

                            newmessage = newmessage & "{" & cantwrite & "}"
                            procmessage = procmessage.Replace("{" & cantwrite & "}", "{" & (varindex - 1).ToString & "}")
                        End If
                    Next

                End If

                Dim messageTextType As BreakPointManager.BreakPointMessageTextTypes
                If bits.Length > 1 Then
                    ' With no braces the kind is Simple. A message made only of variables,
                    ' ignoring spaces, is Custom: {a} {b} strips to {a}{b}, which equals
                    ' newmessage. Variables mixed with other text, as in x={a}, give FromVariable.
                    If newmessage = bp.Message.Trim.Replace(" ", "") Then
                        messageTextType = BreakPointManager.BreakPointMessageTextTypes.Custom
                    Else
                        messageTextType = BreakPointManager.BreakPointMessageTextTypes.FromVariable
                    End If
                Else
                    messageTextType = BreakPointManager.BreakPointMessageTextTypes.Simple
                End If

                SetAttribute(xmlbpNode, "MessageTextType", Convert.ToInt32(messageTextType).ToString)

                ' Keywords that share a prefix are replaced longest first. $CONDITIONTYPE goes
                ' before $CONDITION, and both $HITCOUNT variants go before $HITCOUNT; otherwise
                ' the shorter keyword would eat the start of the longer one.
                procmessage = procmessage.Replace("$BPNAME", bp.Name)
                procmessage = procmessage.Replace("$FILE", bp.File)
                procmessage = procmessage.Replace("$LINE", bp.FileLine)
                procmessage = procmessage.Replace("$FUNCTION", bp.FunctionName)
                procmessage = procmessage.Replace("$CONDITIONTYPE", bp.ConditionType)
                procmessage = procmessage.Replace("$CONDITION", bp.Condition)
                procmessage = procmessage.Replace("$TNAME", ps.GetProgramProperty("Name"))
                procmessage = procmessage.Replace("$TID", bp.Name)

                procmessage = procmessage.Replace("$PNAME", ps.GetProgramProperty("Name"))
                procmessage = procmessage.Replace("$PFULLNAME", ps.GetProgramProperty("FullName"))

                procmessage = procmessage.Replace("$HITCOUNTTARGET", bp.HitCountTarget.ToString)
                procmessage = procmessage.Replace("$HITCOUNTTYPE", bp.HitCountType.ToString)
                procmessage = procmessage.Replace("$HITCOUNT", bp.CurrentHits.ToString)

                SetAttribute(xmlbpNode, "PreProcessedMessage", procmessage)
                SetAttribute(xmlbpNode, "Condition", bp.Condition)
                SetAttribute(xmlbpNode, "ConditionType", Convert.ToInt32(bp.ConditionType).ToString)
                SetAttribute(xmlbpNode, "CurrentHits", bp.CurrentHits.ToString)
                ' The path is stored lower-cased, while the Source window above was read from the
                ' original path.
                SetAttribute(xmlbpNode, "File", bp.File.ToLower)
                SetAttribute(xmlbpNode, "FileLine", bp.FileLine.ToString)
                SetAttribute(xmlbpNode, "FileColumn", bp.FileColumn.ToString)
                SetAttribute(xmlbpNode, "FunctionName", bp.FunctionName)
                SetAttribute(xmlbpNode, "FunctionLineOffset", bp.FunctionLineOffset.ToString)
                SetAttribute(xmlbpNode, "FunctionColumnOffset", bp.FunctionColumnOffset.ToString)
                SetAttribute(xmlbpNode, "HitCountTarget", bp.HitCountTarget)
                SetAttribute(xmlbpNode, "HitCountType", bp.HitCountType)
                SetAttribute(xmlbpNode, "Language", bp.Language)
                SetAttribute(xmlbpNode, "LocationType", bp.LocationType)
                SetAttribute(xmlbpNode, "Tag", bp.Tag)
                SetAttribute(xmlbpNode, "Type", bp.Type)
                SetAttribute(xmlbpNode, "ToString", bp.ToString)
                ' Only a breakpoint that has a message and is set not to break is recorded as 0. A
                ' breakpoint without a message is recorded as pausing, whatever its own setting.
                Dim pausewhenhit = "0"
                If Not String.IsNullOrEmpty(bp.Message) And bp.BreakWhenHit = False Then
                Else
                    pausewhenhit = "1"
                End If
                SetAttribute(xmlbpNode, "BreakWhenHit", pausewhenhit)
            Catch ex As Exception
                ' A failure part way through keeps the attributes already set and marks the
                ' message as unprocessed; the loop then moves on to the next breakpoint.
                Dim procmessage As String = ""
                SetAttribute(xmlbpNode, "PreProcessedMessage", "Message preprocessing error")
            End Try

        Next
        ' Each report compile property is 1 if at least one counted breakpoint in this pass asked
        ' for it, and 0 otherwise.
        ps.SetCompileProperty("ReportDigitalPins", IIf(breakPointManager.BP_HasReportDigital, "1", "0"))
        ps.SetCompileProperty("ReportAnalogPins", IIf(breakPointManager.BP_HasReportAnalog, "1", "0"))
        ps.SetCompileProperty("ReportI2C", IIf(breakPointManager.BP_HasReportI2C, "1", "0"))
        ps.SetCompileProperty("ReportFreeMemory", IIf(breakPointManager.BP_HasReportFreeMemory, "1", "0"))
        Return breakPointManager

    End Function
    Public Shared Sub Collection(ByRef dte As DTE)

        Dim MSG = ""

        dte.Debugger.StepInto(True)
        dte.Debugger.Breakpoints.Add("", "Target001.cs", 14, 1, "", _
            dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, _
            dbgHitCountType.dbgHitCountTypeNone)
        dte.Debugger.Breakpoints.Add("", "Target001.cs", 15, 1, "", _
            dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, _
            dbgHitCountType.dbgHitCountTypeNone)


        For Each bp As EnvDTE.Breakpoint In dte.Debugger.Breakpoints
            MSG = MSG + bp.Name + vbCrLf
        Next

    End Sub
End Class
Public Class AddInSketchSolution

End Class
