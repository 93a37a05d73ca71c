' Collects every Visual Studio breakpoint into a new BreakPointManager, with one XML node per
' breakpoint holding a source excerpt, its properties and a parsed form of its message. Each
' breakpoint keeps a stable id in a vmbp element inside its Tag, so later calls find the same id
' again. Message placeholders in braces become MessageVariable children, and special @report names
' set flags on the manager. Those flags are written into the compile properties of the
' ProgramSettings only after all breakpoints are read. Collection steps into the debugger and adds
' two fixed breakpoints.
Imports System.IO
Imports System.Xml
Imports EnvDTE
Imports EnvDTE80
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.Xml

Public Class AddInSketchDebugInfo
    ''' <summary>
    ''' Besides returning the filled manager, this changes the Tag of breakpoints that lack a valid
    ''' id and sets four compile properties on ps; oProject is not read.
    ''' </summary>
    Public Shared Function GetSketchBreakPoints(ByRef dte As EnvDTE80.DTE2, ps As ProgramSettings, oProject As Project) As BreakPointManager.BreakPointManager
        Dim BPM As New BreakPointManager.BreakPointManager(ps)
        ' Starts from empty so the returned set reflects only the breakpoints currently in the
        ' IDE.
        BPM.ClearAllBreakPoints()

        Dim dbg2 As Debugger2 = CType(dte.Debugger, Debugger2)

        For Each bp As Breakpoint2 In dbg2.Breakpoints
            Dim BPID As String = ""
            Dim appXml As XmlNode
            ' A breakpoint without a vmbp element gets a new GUID appended to whatever Tag text it
            ' already had.
            If bp.Tag.IndexOf("<vmbp ") = -1 Then
                BPID = Guid.NewGuid.ToString()
                TryCast(bp, Breakpoint2).Tag = TryCast(bp, Breakpoint2).Tag + ("<vmbp Id='" + BPID + "'/>")
            Else
                Try
                    Dim XmlDoc As New XmlDocument()
                    ' The vmbpinfo root lets a Tag hold several sibling elements and still parse;
                    ' if parsing fails, the whole Tag is replaced by a fresh id element.
                    XmlDoc.LoadXml("<vmbpinfo>" & bp.Tag & "</vmbpinfo>")
                    BPID = XmlHelper.GetAttribute(XmlDoc.DocumentElement.SelectSingleNode("vmbp"), "Id")
                Catch ex As Exception
                    BPID = Guid.NewGuid.ToString()
                    bp.Tag = "<vmbp Id='" + BPID + "'/>"
                End Try
            End If

            appXml = BPM.AddBreakPoint(TryCast(bp, Breakpoint2).Name, BPID)
            Try
                Dim top As Integer = bp.FileLine - 8
                Dim bot As Integer = bp.FileLine + 8
                If top < 0 Then top = 0


                Dim tst() As String = File.ReadAllLines(bp.File)

                ' Clamps to the last index, so a 5-line file gives bot 4.
                If bot > tst.Length - 1 Then bot = tst.Length - 1
                Dim tt As New StringWriter
                For i As Integer = top To bot
                    Dim lt As String = ""
                    If bp.FileLine = i + 1 Then
                        lt = "-->"
                    Else
                        lt = ""
                    End If

                    tt.WriteLine(lt + (i + 1).ToString + vbTab + tst(i))
                Next
                Dim s As String = tt.ToString
                XmlHelper.CreateElement(appXml, "Source").InnerText = s
            Catch ex As Exception
            End Try

            Try

                XmlHelper.SetAttribute(appXml, "CurrentHits", bp.CurrentHits.ToString())
                If bp.Enabled = True Then
                    XmlHelper.SetAttribute(appXml, "Enabled", "1")
                Else
                    XmlHelper.SetAttribute(appXml, "Enabled", "0")
                End If
                XmlHelper.SetAttribute(appXml, "Message", bp.Message)
                Dim BPN As String = bp.Message
                ' For "x={a} y={b}" this gives "x=", "a} y=", "b}"; a length above 1 only means
                ' some "{" exists.
                Dim BPNV() As String = bp.Message.Split("{"c)
                Dim IncNumberedVariables As String = ""
                If BPNV.Length > 1 Then

                    Dim aXN As XmlNode = appXml.OwnerDocument.CreateElement("MessageVariables")
                    appXml.AppendChild(aXN)
                    Dim VarIndex As Integer = 0
                    For Each bpnvi As String In BPNV
                        ' Each segment containing "}" yields one variable named by the text before
                        ' its first "}", numbered from 1.
                        If bpnvi.IndexOf("}") <> -1 Then
                            VarIndex += 1
                            Dim VarName As String = bpnvi.Substring(0, bpnvi.IndexOf("}"))
                            Dim aXNew As XmlNode = appXml.OwnerDocument.CreateElement("MessageVariable")
                            aXN.AppendChild(aXNew)
                            Dim sOrgName As String = VarName
                            ' The "=?" suffix marks a writable variable on both the variable and
                            ' the breakpoint; the stored Name drops it, but sOrgName keeps it so
                            ' the message rewrite below still matches.
                            If VarName.EndsWith("=?") Then
                                XmlHelper.SetAttribute(aXNew, "CanWriteVar", "1")
                                XmlHelper.SetAttribute(appXml, "CanWriteVars", "1")
                                VarName = VarName.Replace("=?", "")
                            End If
                            XmlHelper.SetAttribute(aXNew, "Name", VarName)
                            XmlHelper.SetAttribute(aXNew, "Index", VarIndex.ToString)
                            ' Report flags count only for enabled breakpoints unless the debug
                            ' property IncludeDisabledBreakpoints is "1"; names are compared after
                            ' ToLower.
                            If bp.Enabled Or ps.GetDebugProperty("IncludeDisabledBreakpoints") = "1" Then
                                If VarName.ToLower = "@reportdigital" Then
                                    BPM.BP_HasReportDigital = True
                                    XmlHelper.SetAttribute(aXNew, "ReportDigitalPins", VarIndex.ToString)
                                ElseIf VarName.ToLower = "@reportanalog" Then
                                    BPM.BP_HasReportAnalog = True
                                    XmlHelper.SetAttribute(aXNew, "ReportAnalogPins", VarIndex.ToString)
                                ElseIf VarName.ToLower = "@reporti2c" Then
                                    BPM.BP_HasReportI2C = True
                                    XmlHelper.SetAttribute(aXNew, "ReportI2C", VarIndex.ToString)
                                ElseIf VarName.ToLower = "@reportfreememory" Then
                                    BPM.BP_HasReportFreeMemory = True
                                    XmlHelper.SetAttribute(aXNew, "ReportFreeMemory", VarIndex.ToString)
                                ElseIf VarName.IndexOf("@") <> -1 Then
                                End If
                            End If
                            IncNumberedVariables = IncNumberedVariables & "{" & sOrgName & "}"
                            ' Rewrites placeholders to 0-based positions, so "{a} {b=?}" becomes
                            ' "{0} {1}".
                            BPN = BPN.Replace("{" & sOrgName & "}", "{" & (VarIndex - 1).ToString() & "}")
                        End If
                    Next

                End If
                If BPNV.Length > 1 Then
                    ' A message made only of placeholders, such as "{a} {b}" (spaces removed gives
                    ' "{a}{b}"), is NamedVariable_Index; "a={a}" is NamedVariable; a message with
                    ' no "{" is Text.
                    If (IncNumberedVariables = bp.Message.Trim.Replace(" ", "")) Or IncNumberedVariables = bp.Message Then
                        XmlHelper.SetAttribute(appXml, "MessageTextType", Convert.ToInt32(BreakPointMessageTextTypes.bpmessage_NamedVariable_Index).ToString())
                    Else
                        XmlHelper.SetAttribute(appXml, "MessageTextType", Convert.ToInt32(BreakPointMessageTextTypes.bpmessage_NamedVariable).ToString())
                    End If
                Else
                    XmlHelper.SetAttribute(appXml, "MessageTextType", Convert.ToInt32(BreakPointMessageTextTypes.bpmessage_Text).ToString())
                End If

                ' Longer tokens are replaced before their prefixes ($CONDITIONTYPE before
                ' $CONDITION, $HITCOUNTTARGET and $HITCOUNTTYPE before $HITCOUNT) so they are not
                ' partly consumed; $TNAME and $PNAME both give the program Name.
                BPN = BPN.Replace("$BPNAME", bp.Name)
                BPN = BPN.Replace("$FILE", bp.File)
                BPN = BPN.Replace("$LINE", CStr(bp.FileLine))
                BPN = BPN.Replace("$FUNCTION", bp.FunctionName)
                BPN = BPN.Replace("$CONDITIONTYPE", CStr(CInt(bp.ConditionType)))
                BPN = BPN.Replace("$CONDITION", bp.Condition)
                BPN = BPN.Replace("$TNAME", ps.GetProgramProperty("Name"))
                BPN = BPN.Replace("$TID", bp.Name)
                BPN = BPN.Replace("$PNAME", ps.GetProgramProperty("Name"))
                BPN = BPN.Replace("$PFULLNAME", ps.GetProgramProperty("FullName"))
                BPN = BPN.Replace("$HITCOUNTTARGET", bp.HitCountTarget.ToString())
                BPN = BPN.Replace("$HITCOUNTTYPE", bp.HitCountType.ToString())
                BPN = BPN.Replace("$HITCOUNT", bp.CurrentHits.ToString())
                XmlHelper.SetAttribute(appXml, "PreProcessedMessage", BPN)

                XmlHelper.SetAttribute(appXml, "Condition", bp.Condition)
                XmlHelper.SetAttribute(appXml, "ConditionType", Convert.ToInt32(bp.ConditionType).ToString())
                XmlHelper.SetAttribute(appXml, "CurrentHits", bp.CurrentHits.ToString())

                ' The path is stored lowercased, so anything matching against this attribute must
                ' compare lowercased paths.
                XmlHelper.SetAttribute(appXml, "File", bp.File.ToLower())
                XmlHelper.SetAttribute(appXml, "FileLine", bp.FileLine.ToString())
                XmlHelper.SetAttribute(appXml, "FileColumn", bp.FileColumn.ToString())
                XmlHelper.SetAttribute(appXml, "FunctionName", bp.FunctionName)
                XmlHelper.SetAttribute(appXml, "FunctionLineOffset", bp.FunctionLineOffset.ToString())
                XmlHelper.SetAttribute(appXml, "FunctionColumnOffset", bp.FunctionColumnOffset.ToString())
                XmlHelper.SetAttribute(appXml, "HitCountTarget", CStr(bp.HitCountTarget))
                XmlHelper.SetAttribute(appXml, "HitCountType", CStr(CInt(bp.HitCountType)))
                XmlHelper.SetAttribute(appXml, "Language", bp.Language)
                XmlHelper.SetAttribute(appXml, "LocationType", CStr(CInt(bp.LocationType)))

                XmlHelper.SetAttribute(appXml, "Tag", bp.Tag)
                XmlHelper.SetAttribute(appXml, "Type", CStr(CInt(bp.Type)))
                XmlHelper.SetAttribute(appXml, "ToString", bp.ToString())
                Dim BWH As String = "0"
                ' "0" only when the message is non-empty and BreakWhenHit is False; an empty
                ' message always gives "1".
                If Not ((Not String.IsNullOrEmpty(bp.Message)) And bp.BreakWhenHit = False) Then BWH = "1"
                XmlHelper.SetAttribute(appXml, "BreakWhenHit", BWH)


            Catch ex As Exception
                ' Attributes already set stay on the node, and the loop goes on with the next
                ' breakpoint.
                XmlHelper.SetAttribute(appXml, "PreProcessedMessage", "Message preprocessing error")

            End Try
        Next
        ' Flags accumulate over all breakpoints, so a single qualifying breakpoint sets its
        ' property to "1".
        ps.SetCompileProperty("ReportDigitalPins", CStr(IIf(BPM.BP_HasReportDigital, "1", "0")))
        ps.SetCompileProperty("ReportAnalogPins", CStr(IIf(BPM.BP_HasReportAnalog, "1", "0")))
        ps.SetCompileProperty("ReportI2C", CStr(IIf(BPM.BP_HasReportI2C, "1", "0")))
        ps.SetCompileProperty("ReportFreeMemory", CStr(IIf(BPM.BP_HasReportFreeMemory, "1", "0")))
        Return BPM

    End Function



    Public Shared Sub Collection(ByRef dte As DTE)
        Dim me1 As String = ""
        dte.Debugger.StepInto(True)

        dte.Debugger.Breakpoints.Add("", "Target001.cs", 14, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, dbgHitCountType.dbgHitCountTypeNone)

        dte.Debugger.Breakpoints.Add("", "Target001.cs", 15, 1, "", dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, dbgHitCountType.dbgHitCountTypeNone)
        For Each oBreakpoint As Breakpoint In dte.Debugger.Breakpoints
            me1 += oBreakpoint.Name + vbCrLf

        Next
    End Sub

End Class
