' Builds a breakpoint collection for a sketch from the Visual Studio debugger's breakpoints,
' giving each one a lasting Id stored in its Tag. For every breakpoint it records a source excerpt
' around the line, its settings, and a parsed form of its message, where {name} placeholders
' become numbered slots and $ tokens are filled in. Placeholders that ask for digital, analog, I2C
' or free memory reports raise flags on the manager. After the loop those flags are written to the
' program settings as compile properties. A second routine steps into the debugger, adds two fixed
' breakpoints and gathers all breakpoint names.
Imports Visual.Micro.BreakPointManager
Imports Visual.Micro.ProgramConfiguration
Imports System.Xml
Imports System.IO

Public Class AddInSketchDebugInfo

#Region "Collections"
    ''' <summary>
    ''' Besides returning a manager filled from dte's breakpoints, this may rewrite breakpoint Tags
    ''' and always sets four compile properties on ps.
    ''' </summary>
    Public Shared Function GetSketchBreakPoints(ByRef dte As EnvDTE80.DTE2, ByVal ps As ProgramSettings, oProject As EnvDTE.Project) As BreakPointManager.BreakPointManager

        Dim bm As New BreakPointManager.BreakPointManager(ps)
        ' Starts from an empty set so the result reflects only the debugger's current breakpoints.
        bm.ClearAllBreakPoints()
        Dim dbg2 As EnvDTE80.Debugger2 = dte.Debugger
        For Each ebp As EnvDTE80.Breakpoint2 In dbg2.Breakpoints

            Dim bpid As String = ""
            ' A Tag without a vmbp element gets one appended with a fresh GUID, so later calls
            ' find and reuse the same Id.
            If ebp.Tag.IndexOf("<vmbp ") = -1 Then
                bpid = Guid.NewGuid.ToString
                ebp.Tag = ebp.Tag & "<vmbp Id='" & bpid & "'/>"
            Else
                Try
                    Dim xmlbpinfo As XmlDocument = New XmlDocument
                    ' The Tag may hold several elements or other text, so it is wrapped in one
                    ' root before parsing; a Tag that is still not well-formed XML goes to the
                    ' Catch.
                    xmlbpinfo.LoadXml("<vmbpinfo>" & ebp.Tag & "</vmbpinfo>")
                    bpid = xml.XmlHelper.GetAttribute(xmlbpinfo.DocumentElement.SelectSingleNode("vmbp"), "Id")

                Catch ex As Exception
                    bpid = Guid.NewGuid.ToString
                    ' On a parse failure the whole Tag is replaced rather than appended to, which
                    ' drops the content that broke parsing.
                    ebp.Tag = "<vmbp Id='" & bpid & "'/>"
                End Try
            End If


            Dim xn As XmlNode = bm.AddBreakPoint(ebp.Name, bpid)
            ' Any failure reading the file leaves the node without a Source element and does not
            ' stop the loop.
            Try
                Dim fln = ebp.FileLine - 8
                Dim lln = ebp.FileLine + 8
                If fln < 0 Then fln = 0
                Dim ln() As String = File.ReadAllLines(ebp.File)
                If lln > (ln.Length - 1) Then lln = ln.Length - 1
                Dim sw As New StringWriter

                For i = fln To lln
                    Dim indicator As String = ""

                    ' FileLine is 1-based while i indexes the zero-based line array, hence the +1.
                    If ebp.FileLine = i + 1 Then
                        indicator = "-->"
                    Else
                        indicator = ""
                    End If

                    sw.WriteLine(indicator + (i + 1).ToString + vbTab + ln(i))

                Next

                Dim bpSource As String = sw.ToString

                xml.XmlHelper.CreateElement(xn, "Source").InnerText = bpSource
            Catch ex As Exception
            End Try


            Try


                xml.XmlHelper.SetAttribute(xn, "CurrentHits", ebp.CurrentHits.ToString)

                If ebp.Enabled Then
                    xml.XmlHelper.SetAttribute(xn, "Enabled", "1")
                Else
                    xml.XmlHelper.SetAttribute(xn, "Enabled", "0")
                End If

                xml.XmlHelper.SetAttribute(xn, "Message", ebp.Message)

                ' op is the outgoing text whose placeholders get renumbered; pp is a working copy
                ' that may also receive auto report placeholders, which are parsed but never added
                ' to op.
                Dim op As String = ebp.Message
                Dim pp As String = ebp.Message

                If ps.GetDebugProperty("AutoReportAllDigitalsOnBP") = "1" Then
                    If pp.IndexOf("{@ReportDigital}") = -1 Then pp = pp & " {@ReportDigital}"
                End If

                If ps.GetDebugProperty("AutoReportAllAnalogsOnBP") = "1" Then
                    If pp.IndexOf("{@ReportAnalog}") = -1 Then pp = pp & " {@ReportAnalog}"
                End If

                ' Each placeholder name sits at the start of a segment up to its first "}";
                ' segments without "}" are plain text and skipped. E.g. "a={x} b={y=?}" gives x
                ' index 1 and y index 2.
                Dim ss() As String = pp.Split("{"c)

                Dim allPlaceholders As String = ""

                If ss.Length > 1 Then

                    Dim VarsNode As XmlNode = xn.OwnerDocument.CreateElement("MessageVariables")
                    xn.AppendChild(VarsNode)

                    Dim i As Integer = 0

                    For Each vari As String In ss
                        If vari.IndexOf("}") <> -1 Then
                            i = i + 1

                            Dim varnm As String = vari.Substring(0, vari.IndexOf("}"))
                            Dim VarNode As XmlNode = xn.OwnerDocument.CreateElement("MessageVariable")


                            VarsNode.AppendChild(VarNode)

                            Dim varnm2 = varnm

                            ' A trailing "=?" marks this variable, and the whole breakpoint node,
                            ' as writable; the stored name drops the suffix.
                            If varnm.EndsWith("=?") Then
                                xml.XmlHelper.SetAttribute(VarNode, "CanWriteVar", "1")
                                xml.XmlHelper.SetAttribute(xn, "CanWriteVars", "1")

                                varnm = varnm.Replace("=?", "")
                            End If


                            xml.XmlHelper.SetAttribute(VarNode, "Name", varnm)
                            xml.XmlHelper.SetAttribute(VarNode, "Index", i.ToString)

                            ' Report flags, which later drive compile properties, are raised only
                            ' by enabled breakpoints unless IncludeDisabledBreakpoints is "1"; the
                            ' variable node is written either way.
                            If ebp.Enabled Or ps.GetDebugProperty("IncludeDisabledBreakpoints") = "1" Then

                                If varnm.ToLower = "@reportdigital" Then

                                    bm.BP_HasReportDigital = True
                                    xml.XmlHelper.SetAttribute(VarNode, "ReportDigitalPins", i.ToString)

                                ElseIf varnm.ToLower = "@reportanalog" Then

                                    bm.BP_HasReportAnalog = True
                                    xml.XmlHelper.SetAttribute(VarNode, "ReportAnalogPins", i.ToString)

                                ElseIf varnm.ToLower = "@reporti2c" Then

                                    bm.BP_HasReportI2C = True
                                    xml.XmlHelper.SetAttribute(VarNode, "ReportI2C", i.ToString)

                                ElseIf varnm.ToLower = "@reportfreememory" Then

                                    bm.BP_HasReportFreeMemory = True
                                    xml.XmlHelper.SetAttribute(VarNode, "ReportFreeMemory", i.ToString)

                                End If
                            End If

                            allPlaceholders += "{" & varnm2 & "}"
                            ' The placeholder text as written, including any "=?", becomes a
                            ' zero-based slot, so "a={x} b={y=?}" turns into "a={0} b={1}".
                            op = op.Replace("{" + varnm2 + "}", "{" & (i - 1).ToString & "}")

                        End If
                    Next
                End If


                Dim mtt As BreakPointMessageTextTypes
                If Not String.IsNullOrEmpty(pp) Then
                    ' A message made only of placeholders, ignoring spaces, is ConstantText.
                    ' Auto-added placeholders are in allPlaceholders but not in the message, so they prevent
                    ' this match.
                    If allPlaceholders = ebp.Message.Trim.Replace(" ", "") Or allPlaceholders = ebp.Message Then

                        mtt = BreakPointMessageTextTypes.ConstantText
                    Else
                        mtt = BreakPointMessageTextTypes.HasReferenceToVars

                    End If
                Else
                    ' Reached only when the message is empty and neither auto report setting added
                    ' a placeholder.
                    mtt = BreakPointMessageTextTypes.ExecOnly
                End If

                xml.XmlHelper.SetAttribute(xn, "MessageTextType", Convert.ToInt32(mtt).ToString)
                ' $CONDITIONTYPE must be replaced before $CONDITION and $HITCOUNTTARGET and
                ' $HITCOUNTTYPE before $HITCOUNT, or the shorter token would eat the start of the
                ' longer one.
                op = op.Replace("$BPNAME", ebp.Name)
                op = op.Replace("$FILE", ebp.File)
                op = op.Replace("$LINE", CStr(ebp.FileLine))
                op = op.Replace("$FUNCTION", ebp.FunctionName)
                op = op.Replace("$CONDITIONTYPE", CStr(ebp.ConditionType))
                op = op.Replace("$CONDITION", ebp.Condition)
                op = op.Replace("$TNAME", ps.GetProgramProperty("Name"))
                op = op.Replace("$TID", ebp.Name)
                op = op.Replace("$PNAME", ps.GetProgramProperty("Name"))
                op = op.Replace("$PFULLNAME", ps.GetProgramProperty("FullName"))
                op = op.Replace("$HITCOUNTTARGET", ebp.HitCountTarget.ToString)
                op = op.Replace("$HITCOUNTTYPE", ebp.HitCountType.ToString)
                op = op.Replace("$HITCOUNT", ebp.CurrentHits.ToString)

                xml.XmlHelper.SetAttribute(xn, "PreProcessedMessage", op)
                xml.XmlHelper.SetAttribute(xn, "Condition", ebp.Condition)
                xml.XmlHelper.SetAttribute(xn, "ConditionType", Convert.ToInt32(ebp.ConditionType).ToString)
                xml.XmlHelper.SetAttribute(xn, "CurrentHits", ebp.CurrentHits.ToString)
                ' The path is lowercased here, while the Source excerpt was read using the path as
                ' given.
                xml.XmlHelper.SetAttribute(xn, "File", ebp.File.ToLower)
                xml.XmlHelper.SetAttribute(xn, "FileLine", ebp.FileLine.ToString)
                xml.XmlHelper.SetAttribute(xn, "FileColumn", ebp.FileColumn.ToString)
                xml.XmlHelper.SetAttribute(xn, "FunctionName", ebp.FunctionName)
                xml.XmlHelper.SetAttribute(xn, "FunctionLineOffset", ebp.FunctionLineOffset.ToString)
                xml.XmlHelper.SetAttribute(xn, "FunctionColumnOffset", ebp.FunctionColumnOffset.ToString)
                xml.XmlHelper.SetAttribute(xn, "HitCountTarget", CStr(ebp.HitCountTarget))
                xml.XmlHelper.SetAttribute(xn, "HitCountType", CStr(ebp.HitCountType))
                xml.XmlHelper.SetAttribute(xn, "Language", ebp.Language)
                xml.XmlHelper.SetAttribute(xn, "LocationType", CStr(ebp.LocationType))
                xml.XmlHelper.SetAttribute(xn, "Tag", ebp.Tag)
                xml.XmlHelper.SetAttribute(xn, "Type", CStr(ebp.Type))


                xml.XmlHelper.SetAttribute(xn, "ToString", ebp.ToString)
                Dim bwh As String = "0"
                ' A breakpoint with no message always breaks; one with a message breaks only if
                ' BreakWhenHit is set.
                If (String.IsNullOrEmpty(ebp.Message) Or ebp.BreakWhenHit) Then bwh = "1"
                xml.XmlHelper.SetAttribute(xn, "BreakWhenHit", bwh)
            Catch ex As Exception
                ' Attributes written before the failure stay on the node; only PreProcessedMessage
                ' gets this text.
                xml.XmlHelper.SetAttribute(xn, "PreProcessedMessage", "Message preprocessing error")
            End Try

        Next

        ' Each value is "1" if any counted breakpoint asked for that report, else "0", so values
        ' from an earlier call are overwritten.
        ps.SetCompileProperty("ReportDigitalPins", CStr(IIf(bm.BP_HasReportDigital, "1", "0")))
        ps.SetCompileProperty("ReportAnalogPins", CStr(IIf(bm.BP_HasReportAnalog, "1", "0")))
        ps.SetCompileProperty("ReportI2C", CStr(IIf(bm.BP_HasReportI2C, "1", "0")))
        ps.SetCompileProperty("ReportFreeMemory", CStr(IIf(bm.BP_HasReportFreeMemory, "1", "0")))

        Return bm

    End Function
    Public Shared Sub Collection(ByRef dte As EnvDTE.DTE)

        Dim fn As String = ""
        dte.Debugger.StepInto(True)

        dte.Debugger.Breakpoints.Add("", "Target001.cs", 14, 1, "", EnvDTE.dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, EnvDTE.dbgHitCountType.dbgHitCountTypeNone)
        dte.Debugger.Breakpoints.Add("", "Target001.cs", 15, 1, "", EnvDTE.dbgBreakpointConditionType.dbgBreakpointConditionTypeWhenTrue, "C#", "", 0, "", 0, EnvDTE.dbgHitCountType.dbgHitCountTypeNone)


        For Each bp As EnvDTE.Breakpoint In dte.Debugger.Breakpoints
            fn += bp.Name & vbCrLf
        Next


    End Sub
#End Region
End Class
