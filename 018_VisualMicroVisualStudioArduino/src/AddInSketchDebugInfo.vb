' Turns every Visual Studio breakpoint into a node of a BreakPointManager. Each breakpoint gets a
' stable Id kept in an XML fragment inside its Tag, and the node records its properties, a window
' of nearby source and a parsed form of its message. Brace placeholders in the message are
' renumbered to positions and flagged when writable ("=?") or when they request pin, I2C or
' free-memory reports. Those report flags are then saved as compile properties in the program
' settings. Errors while reading source or parsing a message are caught per breakpoint, so one bad
' breakpoint does not stop the rest.
Imports System.Xml
Imports System.IO
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars
Imports Microsoft.Win32

Imports Visual.Micro.Utils
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.IO
Imports Visual.Micro.Xml
Imports Visual.Micro.Xml.XmlHelper
Imports Visual.Micro.BreakPointManager

Public Class AddInSketchDebugInfo

    ''' <summary>
    ''' Annotate and add all breakpoints in the project.
    ''' </summary>
    ''' <param name="dte">DTE access ointer</param>
    ''' <param name="ps">Program settings instance</param>
    ''' <param name="oProject">Ardunio main project</param>
    Public Shared Function GetSketchBreakPoints(ByRef dte As DTE2, ps As ProgramSettings, oProject As Project) As BreakPointManager.BreakPointManager
        Dim sTabHData As String = ""

        ' ClearAllBreakPoints runs before any AddBreakPoint call, and the report flags are read
        ' only after the loop has finished.
        Dim oSketchBreakpointCollector As New BreakPointManager.BreakPointManager(CType(ps, ProgramSettingsReader))

        oSketchBreakpointCollector.ClearAllBreakPoints()

        Dim oDebugger As Debugger2 = CType(dte.Debugger, Debugger2)
        For Each oBreakPoint As EnvDTE80.Breakpoint2 In oDebugger.Breakpoints
            Dim sID As String = ""

            ' A breakpoint with no "<vmbp " marker gets a new GUID Id appended to its Tag, which
            ' keeps any existing Tag text. Later calls read the same Id back.
            If oBreakPoint.Tag.IndexOf("<vmbp ") = -1 Then
                sID = Guid.NewGuid.ToString
                oBreakPoint.Tag &= "<vmbp Id='" & sID & "'/>"
            Else
                Try
                    Dim oTmpXmlDoc As New XmlDocument
                    ' No external resources are resolved while the Tag text is parsed.
                    oTmpXmlDoc.XmlResolver = Nothing
                    ' The Tag is wrapped in a root element because it can hold more than one
                    ' fragment at top level. For example, "<vmbp Id='x'/>" parses to a root with
                    ' one vmbp child.
                    oTmpXmlDoc.LoadXml("<vmbpinfo>" & oBreakPoint.Tag & "</vmbpinfo>")

                    Dim oTmpXmlNode As XmlNode = oTmpXmlDoc.DocumentElement.SelectSingleNode("vmbp")
                    sID = XmlHelper.GetAttribute(oTmpXmlNode, "Id")

                Catch ex As Exception
                    ' If the Tag cannot be parsed, it is replaced entirely by a fresh fragment,
                    ' and any earlier Tag content is lost.
                    sID = Guid.NewGuid.ToString
                    oBreakPoint.Tag = "<vmbp Id='" & sID & "'/>"

                End Try
            End If

            Dim oXmlNode As XmlNode

            ' The node returned here receives every attribute and child element written below.
            oXmlNode = oSketchBreakpointCollector.AddBreakPoint(oBreakPoint.Name, sID)

            Try
                Dim iStart As Integer = oBreakPoint.FileLine - 8
                Dim iEnd As Integer = oBreakPoint.FileLine + 8
                Dim i As Integer

                If iStart < 0 Then
                    iStart = 0
                End If

                ' The source is read from disk, so unsaved editor changes are not shown. If the
                ' read fails, no Source element is added.
                Dim sFileText() As String = System.IO.File.ReadAllLines(oBreakPoint.File)

                If iEnd > (sFileText.Length - 1) Then
                    iEnd = CInt(sFileText.Length - 1)
                End If

                Dim oStringWriterCodeHelper As New StringWriter

                For i = iStart To iEnd

                    Dim sCurrentLine As String = ""

                    If oBreakPoint.FileLine = i + 1 Then
                        sCurrentLine = "-->"
                    Else
                        sCurrentLine = ""
                    End If

                    ' Each line is written as an optional "-->" marker, the 1-based line number, a
                    ' tab and the text, for example "-->10<tab>code".
                    oStringWriterCodeHelper.WriteLine(sCurrentLine & CInt(i + 1).ToString & vbTab & sFileText(i))

                Next i

                Dim sCodeHelper As String = oStringWriterCodeHelper.ToString

                Dim oTmpXmlNodeLineSourceCode As XmlNode = XmlHelper.CreateElement(oXmlNode, "Source")
                oTmpXmlNodeLineSourceCode.InnerText = sCodeHelper

            Catch ex As Exception
            End Try ' try to get surrounding source code


            Try



                SetAttribute(oXmlNode, "CurrentHits", oBreakPoint.CurrentHits.ToString)

                If oBreakPoint.Enabled Then
                    SetAttribute(oXmlNode, "Enabled", "1")
                Else
                    SetAttribute(oXmlNode, "Enabled", "0")
                End If

                SetAttribute(oXmlNode, "Message", oBreakPoint.Message)

                Dim sMessage As String = oBreakPoint.Message
                ' Splitting on "{" gives one segment per placeholder. For example, "x={a} y={b=?}"
                ' becomes "x=", "a} y=" and "b=?}".
                Dim sMessagesSplit() As String = oBreakPoint.Message.Split(CType("{", Char))

                Dim sMessageVariablesFound As String = ""

                If sMessagesSplit.Length > 1 Then

                    Dim oNodeVars As XmlNode = oXmlNode.OwnerDocument.CreateElement("MessageVariables")
                    oXmlNode.AppendChild(oNodeVars)
                    Dim iIndex As Integer = 0

                    For Each sVar As String In sMessagesSplit
                        Dim sVar2 As String
                        ' Only segments containing "}" hold a variable, and its name is the text
                        ' before the first "}". The text before the first "{" is skipped.
                        If sVar.IndexOf("}") <> -1 Then
                            iIndex += 1

                            sVar2 = sVar.Substring(0, CInt(sVar.IndexOf("}")))
                            Dim oNodeVar As XmlNode = oXmlNode.OwnerDocument.CreateElement("MessageVariable")
                            oNodeVars.AppendChild(oNodeVar)

                            Dim sVarOriginal As String = sVar2

                            ' The "=?" suffix marks a writable variable. It is stripped from Name,
                            ' but the original text is kept so the placeholder can be found again.
                            If sVar2.EndsWith("=?") Then
                                SetAttribute(oNodeVar, "CanWriteVar", "1")
                                SetAttribute(oXmlNode, "CanWriteVars", "1")
                                sVar2 = sVar2.Replace("=?", "")
                            End If

                            SetAttribute(oNodeVar, "Name", sVar2)
                            SetAttribute(oNodeVar, "Index", iIndex.ToString)

                            ' Report flags are set only for enabled breakpoints, unless the debug
                            ' property IncludeDisabledBreakpoints is "1".
                            If oBreakPoint.Enabled Or (ps.GetDebugProperty("IncludeDisabledBreakpoints") = "1") Then

                                If sVar2.ToLower = "@reportdigital" Then
                                    oSketchBreakpointCollector.BP_HasReportDigital = True
                                    SetAttribute(oNodeVar, "ReportDigitalPins", iIndex.ToString)
                                ElseIf sVar2.ToLower = "@reportanalog" Then
                                    oSketchBreakpointCollector.BP_HasReportAnalog = True
                                    SetAttribute(oNodeVar, "ReportAnalogPins", iIndex.ToString)
                                ElseIf sVar2.ToLower = "@reporti2c" Then
                                    oSketchBreakpointCollector.BP_HasReportI2C = True
                                    SetAttribute(oNodeVar, "ReportI2C", iIndex.ToString)
                                ElseIf sVar2.ToLower = "@reportfreememory" Then
                                    oSketchBreakpointCollector.BP_HasReportFreeMemory = True
                                    SetAttribute(oNodeVar, "ReportFreeMemory", iIndex.ToString)
                                ElseIf sVar2.IndexOf("@") = 0 Then
                                End If
                            End If
                            sMessageVariablesFound &= "{" & sVarOriginal & "}"
                            ' Each placeholder becomes its zero-based position, so "x={a} y={b=?}"
                            ' becomes "x={0} y={1}". A repeated placeholder is replaced everywhere
                            ' on its first occurrence and takes that index, even though it still
                            ' gets its own MessageVariable node.
                            sMessage = sMessage.Replace("{" & sVarOriginal & "}", "{" & (iIndex - 1).ToString & "}")
                        End If
                    Next sVar
                End If

                Dim sMessageTextType As BreakPointMessageTextTypes

                If sMessagesSplit.Length > 1 Then
                    ' Spaces are ignored when comparing. A message made only of variables, such as
                    ' "{a} {b}", is CalcString. Any other text
                    ' makes it UserString.
                    If sMessageVariablesFound = oBreakPoint.Message.Trim.Replace(" ", "") Then
                        sMessageTextType = BreakPointMessageTextTypes.HasMessage_CalcString
                    Else
                        sMessageTextType = BreakPointMessageTextTypes.HasMessage_UserString
                    End If
                Else

                    sMessageTextType = BreakPointMessageTextTypes.HasMessage_NoVars
                End If

                SetAttribute(oXmlNode, "MessageTextType", Convert.ToInt32(sMessageTextType).ToString)

                ' Tokens that share a prefix must be replaced longest first: $CONDITIONTYPE before
                ' $CONDITION, and $HITCOUNTTARGET and $HITCOUNTTYPE before $HITCOUNT. Otherwise
                ' "$CONDITIONTYPE" would become the condition text followed by "TYPE".
                sMessage = sMessage.Replace("$BPNAME", oBreakPoint.Name)
                sMessage = sMessage.Replace("$FILE", oBreakPoint.File)
                sMessage = sMessage.Replace("$LINE", oBreakPoint.FileLine)
                sMessage = sMessage.Replace("$FUNCTION", oBreakPoint.FunctionName)
                sMessage = sMessage.Replace("$CONDITIONTYPE", oBreakPoint.ConditionType)
                sMessage = sMessage.Replace("$CONDITION", oBreakPoint.Condition)
                ' $TNAME and $PNAME both take the program's Name, and $TID takes the breakpoint
                ' name.
                sMessage = sMessage.Replace("$TNAME", ps.GetProgramProperty("Name"))
                sMessage = sMessage.Replace("$TID", oBreakPoint.Name)
                sMessage = sMessage.Replace("$PNAME", ps.GetProgramProperty("Name"))
                sMessage = sMessage.Replace("$PFULLNAME", ps.GetProgramProperty("FullName"))
                sMessage = sMessage.Replace("$HITCOUNTTARGET", oBreakPoint.HitCountTarget.ToString)
                sMessage = sMessage.Replace("$HITCOUNTTYPE", oBreakPoint.HitCountType.ToString)
                sMessage = sMessage.Replace("$HITCOUNT", oBreakPoint.CurrentHits.ToString)

                SetAttribute(oXmlNode, "PreProcessedMessage", sMessage)

                SetAttribute(oXmlNode, "Condition", oBreakPoint.Condition)
                SetAttribute(oXmlNode, "ConditionType", Convert.ToInt32(oBreakPoint.ConditionType).ToString)
                SetAttribute(oXmlNode, "CurrentHits", oBreakPoint.CurrentHits.ToString)

                ' The file path is stored in lowercase, so anything matched against it must be
                ' lowercased too.
                SetAttribute(oXmlNode, "File", oBreakPoint.File.ToLower)
                SetAttribute(oXmlNode, "FileLine", oBreakPoint.FileLine.ToString)
                SetAttribute(oXmlNode, "FileColumn", oBreakPoint.FileColumn.ToString)
                SetAttribute(oXmlNode, "FunctionName", oBreakPoint.FunctionName)
                SetAttribute(oXmlNode, "FunctionLineOffset", oBreakPoint.FunctionLineOffset.ToString)
                SetAttribute(oXmlNode, "FunctionColumnOffset", oBreakPoint.FunctionColumnOffset.ToString)
                SetAttribute(oXmlNode, "HitCountTarget", oBreakPoint.HitCountTarget)
                SetAttribute(oXmlNode, "HitCountType", oBreakPoint.HitCountType)

                SetAttribute(oXmlNode, "Language", oBreakPoint.Language)
                SetAttribute(oXmlNode, "LocationType", oBreakPoint.LocationType)
                SetAttribute(oXmlNode, "Tag", oBreakPoint.Tag)
                SetAttribute(oXmlNode, "Type", oBreakPoint.Type)
                SetAttribute(oXmlNode, "ToString", oBreakPoint.ToString)

                Dim sBoolText As String = "0"

                ' The value is "0" only when there is a message and the breakpoint is set not to
                ' break; a breakpoint with no message always gets "1".
                If (Not String.IsNullOrEmpty(oBreakPoint.Message) And oBreakPoint.BreakWhenHit = False) Then
                Else
                    sBoolText = "1"
                End If
                SetAttribute(oXmlNode, "BreakWhenHit", sBoolText)

            Catch ex As Exception
                Dim sTmp As String = ""
                ' Attributes written before the failure stay on the node, and only
                ' PreProcessedMessage is overwritten with the error text.
                SetAttribute(oXmlNode, "PreProcessedMessage", "Message preprocessing error")
            End Try
        Next oBreakPoint

        ' The flags cover all breakpoints, so a single report variable anywhere sets the matching
        ' compile property to "1".
        ps.SetCompileProperty("ReportDigitalPins", IIf(oSketchBreakpointCollector.BP_HasReportDigital, "1", "0"))
        ps.SetCompileProperty("ReportAnalogPins", IIf(oSketchBreakpointCollector.BP_HasReportAnalog, "1", "0"))
        ps.SetCompileProperty("ReportI2C", IIf(oSketchBreakpointCollector.BP_HasReportI2C, "1", "0"))
        ps.SetCompileProperty("ReportFreeMemory", IIf(oSketchBreakpointCollector.BP_HasReportFreeMemory, "1", "0"))

        Return oSketchBreakpointCollector

    End Function

    Public Shared Sub Collection(ByRef dte As DTE)
        Dim s As String = ""
        dte.Debugger.StepInto(True)
        dte.Debugger.Breakpoints.Add("", "Target001.cs", 14, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, dbgHitCountType.dbgHitCountTypeNone)
        dte.Debugger.Breakpoints.Add("", "Target001.cs", 15, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, dbgHitCountType.dbgHitCountTypeNone)

        For Each bpItem As Breakpoint In dte.Debugger.Breakpoints
            s &= bpItem.Name & vbNewLine
        Next

    End Sub

End Class
