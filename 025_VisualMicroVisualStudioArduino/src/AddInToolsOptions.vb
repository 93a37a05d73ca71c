' Presents the add-in's user options as attributed properties for a property grid, with a keyed
' cache in front of AddInShared.UserConfigSettings. Getters go through [Get], which returns a
' cached value or loads one from the store with a default and caches it under "section\name".
' [Set] changes only the cache. SaveAll splits every cache key back into section and name, writes
' each entry to the store and then notifies Helper.AddInApp, while ReloadAll empties the cache so
' the next reads go back to the store. Many setters also write to the store at once, and two
' nested editors put modal dialog buttons on the license and application rows.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Xml
Imports Visual.Micro.TorneZaAPI
Imports Visual.Micro.Utils.Licensing
Imports Visual.Micro.ProgramConfiguration
Imports Visual.Micro.ProgramConfiguration.Constants.DebugConstants

Public Class AddInToolsOptions
    Private _addInApp As AddInApp
    ''' <summary>
    ''' Cache of option values keyed "section\name", e.g. "Compile\Verbose". Values are untyped
    ''' objects that come from the store or from setters, and Nothing is a legal value. The field is
    ''' Public, and SaveAll writes every entry it holds, including entries that were only read.
    ''' </summary>
    Public _Properties As Hashtable = New Hashtable
    Private _doCache As Boolean = True


    ''' <summary>
    ''' Modal editor attached to DebuggerLicenseKey. Clicking the row's button opens the
    ''' unlicensed-debugger dialog, and the edited value is handed back unchanged, so any license
    ''' change is made by the dialog itself rather than by the grid assigning a new value.
    ''' </summary>
    Public Class TryBuyActivateEditor
        Inherits UITypeEditor
        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            ' Modal makes the grid show a '...' button on the row, and clicking it calls
            ' EditValue.
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim editorService As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            ' The dialog opens only when the grid supplies IWindowsFormsEditorService, which it
            ' does for interactive editing; without that service the call just returns the value.
            If (editorService IsNot Nothing) Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
            End If

            Return value
        End Function
    End Class
    ''' <summary>
    ''' Modal editor for the Applications row. It opens the application-locations dialog and marks
    ''' the application configuration as changed, returning the row's text unchanged.
    ''' </summary>
    Public Class ConfigurePluginEditor
        Inherits UITypeEditor
        ''' <summary>
        ''' Instance flag, so the disabled-add-in message box appears at most once per editor
        ''' instance; later clicks while the add-in is disabled return silently without opening
        ''' anything.
        ''' </summary>
        Private AddInDisabledWarningIssued As Boolean = False
        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim editorService As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            If (editorService IsNot Nothing) Then
                Try
                    ' A missing SketchBase.GlobalProperties is treated as the add-in being
                    ' disabled, so the dialog is not opened and the original value comes back.
                    If SketchBase.GlobalProperties Is Nothing Then
                        If Not AddInDisabledWarningIssued Then
                            MsgBox("Visual Micro is currently disabled. Please go to 'Tools>Add-in Manager' and enable Visual Micro by clicking the three check boxes then try again", , "Visual Micro")
                            AddInDisabledWarningIssued = True
                        End If
                        Return value
                    End If
                Catch

                End Try
                Call AddinDialogs.RunConfigurePluginDialog()
                ' Set after the dialog closes, whatever the user did in it, so the configuration
                ' counts as changed even when nothing was altered.
                AddInApp.McuAppConfigChanged = True
            End If


            Return value

        End Function
    End Class
    Public Sub New(ByVal addInApp As AddInApp)
        _addInApp = addInApp
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Replaces the cache with an empty table. Changes made only through [Set] are discarded, and
    ''' the next read of each option goes back to UserConfigSettings and caches its result again.
    ''' </summary>
    Public Sub ReloadAll()
        _Properties = New Hashtable
    End Sub
    ''' <summary>
    ''' Writes every cached entry back to the store, including values that were only read and never
    ''' changed, so defaults returned by the store are written back too. Setters that touch only the
    ''' cache depend on this call, otherwise their changes stay in memory only.
    ''' </summary>
    Public Sub SaveAll()
        For Each key As String In _Properties.Keys
            Dim oValue = _Properties(key)
            Dim sName As String = ""
            Dim sSection As String = ""
            ' The key is split on backslashes and its last segment becomes the name. For
            ' "Compile\Verbose", aSplit is {"Compile","Verbose"} and the name is "Verbose". The
            ' last slot is then blanked to give {"Compile",""}, the join yields "Compile\", and
            ' Trim strips the outer backslash, leaving the section "Compile". A section that
            ' itself contains backslashes keeps its inner ones.
            Dim aSplit() As String = key.Split("\")
            sSection = ""
            sName = ""
            sName = aSplit(aSplit.Length - 1)
            aSplit(aSplit.Length - 1) = ""
            sSection = String.Join("\", aSplit).Trim("\")

            AddInShared.UserConfigSettings.Set(sSection, sName, oValue)
        Next
        ' The application is notified only when Helper.AddInApp exists, and only after the loop
        ' has written all entries.
        If Helper.AddInApp Is Nothing = False Then
            Helper.AddInApp.OnAddInPropertiesChanged(Me)
        End If

    End Sub
    ''' <summary>
    ''' Version strings returned as they are by AppVersion and AppMinorVersion. They are fixed in
    ''' code and not read from the assembly or the store.
    ''' </summary>
    Private _appVersion As String = "1.1508.30"
    Private _appMinorVersion As String = "1"

#Region "Gets/Sets"

    ''' <summary>
    ''' Read-through cache. On a hit the cached object is returned, except that a String default
    ''' replaces a cached value that is Nothing or empty, which is how setters that store Nothing
    ''' get their "" default back. On a miss the store is asked with the same default and the result
    ''' is cached, so each key reaches the store once until ReloadAll clears the cache.
    ''' </summary>
    Private Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object
        Dim sFullName As String = sSection & "\" & sName

        If _Properties.ContainsKey(sFullName) Then
            Dim value = _Properties(sFullName)
            ' The default's type is tested by its full name, so only String defaults get the
            ' empty-value fallback, and a Boolean or Integer default never replaces a cached
            ' value. The fallback applies only to cached entries, not to the value the store
            ' returns on first read.
            If Not oDefault Is Nothing AndAlso oDefault.GetType().ToString() = "System.String" AndAlso String.IsNullOrEmpty(value) Then
                value = oDefault
            End If
            Return value
        End If
        Dim oGot = AddInShared.UserConfigSettings.Get(sSection, sName, oDefault)
        ' The key was just found absent, so Add cannot collide. Whatever the store returned,
        ' default included, is cached and will be written back by SaveAll.
        _Properties.Add(sFullName, oGot)

        Return oGot
    End Function
    ''' <summary>
    ''' Cache-only write that adds or replaces the entry. The store is not touched until SaveAll
    ''' unless the setter also calls UserConfigSettings.Set itself, as many below do. Storing
    ''' Nothing keeps the key, so a later [Get] with a String default returns that default.
    ''' </summary>
    Private Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
        Dim sFullNameIndex As String = sSection & "\" & sName
        If _Properties.ContainsKey(sFullNameIndex) Then
            _Properties(sFullNameIndex) = Value
        Else
            _Properties.Add(sFullNameIndex, Value)
        End If

    End Sub
#End Region

#Region "Power Tools"
    <DisplayName("License Status")>
    <Category("Application Features")>
    <Description("This is the current state of the 'productivity pack with usb debugger' license")>
    Public ReadOnly Property DebuggerLicenseStatus() As String
        Get

            ' Computed on every read straight from ProductManager and never cached. Unlike the
            ' neighbouring license properties it has no exception handling, so any failure in the
            ' lookup propagates to the caller.
            Return Helper.AddInApp.ProductManager.ProductActivationStatus("10001")
        End Get
    End Property
    <DisplayName("Rollout Mode")>
    <Category("Application Features")>
    <Description("This mode automatically attempts to register unlicensed machines when the application starts. It is useful for mass rollout of enterprise/educational licences. " & vbCrLf &
                 "When 'True' the license key and rollout mode are read from \\ProgramData\TorveZa\Settings.xml. See http://visualmicro.com for a complete list of settings or copy \\Users\user_name\AppData\Local\TorveZa\Settings.xml." & vbCrLf &
                 "Tip: ProgramData\TorveZa\Settings.xml can also be used to install settings and the debugger for all user profiles.")>
    Public ReadOnly Property AutoInstallAndRegister() As Boolean
        Get
            ' Any failure reaching ProductManager, including a missing application instance, is
            ' swallowed and reported as False.
            Try
                Return Helper.AddInApp.ProductManager.AutoRollout
            Catch ex As Exception
            End Try

            Return False
        End Get
    End Property
    <DisplayName("License Key")>
    <Editor(GetType(TryBuyActivateEditor), GetType(UITypeEditor))>
    <Category("Application Features")>
    <Description("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again.")>
    Public Property DebuggerLicenseKey() As String
        Get

            ' In rollout mode the key is not shown and an empty string is returned. A failure
            ' anywhere in the lookup also gives an empty string.
            Try
                If Helper.AddInApp.ProductManager.AutoRollout Then
                    Return ""
                End If
                Return Helper.AddInApp.ProductManager.getLicenseKey("10001")
            Catch ex As Exception

            End Try

            Return ""
        End Get

        Set(value As String)

            Try
                ' In rollout mode an empty value is ignored, so the empty key that the getter
                ' shows cannot start a removal. And evaluates both sides; if the rollout check
                ' throws, the exception is swallowed and an empty value goes on to the removal
                ' prompt below.
                If value = "" And Helper.AddInApp.ProductManager.AutoRollout Then
                    Exit Property
                End If
            Catch ex As Exception

            End Try

            ' A non-empty value is treated as a key to activate. The message returned by
            ' ActivateProduct is shown, and the debug tool is enabled only if the product then
            ' reports itself activated. Errors during activation are swallowed and leave
            ' DebugToolEnabled as it was.
            If value <> "" Then

                Try
                    MessageBox.Show(Helper.AddInApp.ProductManager.ActivateProduct("10001", value))
                    If Not Helper.AddInApp.ProductManager.ProductActivated("10001") Then
                        Exit Property
                    End If
                    Helper.AddInApp.DebugToolEnabled = True

                Catch ex As Exception

                End Try
            Else
                ' An empty value means removal, which needs a Yes from the user. On Yes the
                ' registration is deleted and the debug tool is switched off. This branch has no
                ' Try, so its failures propagate to the caller.
                If MessageBox.Show("Remove the license for this product?", "Visual Micro", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Exit Property
                End If

                Helper.AddInApp.ProductManager.DeleteProductRegistration("10001")
                Helper.AddInApp.DebugToolEnabled = False

            End If
        End Set
    End Property

    <Category("Micro Debug - Automated")>
    <DisplayName("loop() - Auto Create Breakpoint")>
    <Description("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")>
    Public Property DebuggerAutoCreateTracePoint() As Boolean
        Get
            ' Defaults to True. The setter updates the cache and writes the store straight away,
            ' so the change persists without waiting for SaveAll.
            Return [Get]("Debug Auto Breakpoints", "loop(): TracePoint2", True)

        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): TracePoint2", value)
            AddInShared.UserConfigSettings.Set("Debug Auto Breakpoints", "loop(): TracePoint2", value)
        End Set
    End Property

    <Category("Micro Debug - Automated")>
    <DisplayName("loop() - Message/Watch Enabled")>
    <Description("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")>
    Public Property DebuggerAutoCreateTracePointMessageEnabled() As Boolean
        Get
            ' Defaults to True. The setter changes only the cache, so the value reaches the store
            ' at the next SaveAll.
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Enabled", True)

        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Message Enabled", value)
        End Set
    End Property

    <DisplayName("loop() - Message/Watch")>
    <Category("Micro Debug - Automated")>
    <Description("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control.")>
    Public Property DebuggerAutoCreateTracePointMessage As String
        Get
            ' Defaults to empty text.
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Text", "")

        End Get
        Set(value As String)
            ' Empty text is cached as Nothing rather than "". The store receives Nothing at
            ' SaveAll, while [Get] keeps returning the "" default through its String fallback.
            If String.IsNullOrEmpty(value) Then
                value = Nothing
            End If
            [Set]("Debug Auto Breakpoints", "loop(): Message Text", value)
        End Set
    End Property

    <DisplayName("loop() - Condition Enabled")>
    <Category("Micro Debug - Automated")>
    <Description("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s).")>
    Public Property DebuggerAutoCreateTracePointConditionEnabled() As Boolean
        Get
            ' Defaults to True; the setter is cache-only.
            Return [Get]("Debug Auto Breakpoints", "loop(): Condition", True)

        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Condition", value)

        End Set
    End Property

    <DisplayName("loop() - Conditional Expression")>
    <Category("Micro Debug - Automated")>
    <Description("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only")>
    Public Property DebuggerAutoCreateTracePointConditionalExpression As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Conditional Expression", "")

        End Get
        Set(value As String)
            ' Same empty-to-Nothing rule as DebuggerAutoCreateTracePointMessage, so a cleared
            ' expression reads back as "".
            If String.IsNullOrEmpty(value) Then
                value = Nothing
            End If
            [Set]("Debug Auto Breakpoints", "loop(): Conditional Expression", value)

        End Set
    End Property


    <DisplayName("loop() - Hit Counter")>
    <Category("Micro Debug - Automated")>
    <Description("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)")>
    Public Property DebuggerAutoCreateHitCounterEnabled() As Boolean
        Get
            ' Defaults to True; the setter is cache-only.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True)

        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", value)

        End Set
    End Property

    <DisplayName("loop() - Hit Count Frequency (ms)")>
    <Category("Micro Debug - Automated")>
    <Description("The number of milliseconds between execution of the automatic breakpoint")>
    Public Property DebuggerAutoCreateHitCountFrequency() As Integer
        Get
            ' The default is 0. [Get] returns Object and the getter converts it to Integer on
            ' return, so a stored value that is not numeric text throws InvalidCastException here.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0)

        End Get
        Set(value As Integer)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", value)

        End Set
    End Property

    <Browsable(False)>
    <Category("Micro Debug - Advanced")>
    <DisplayName("Automatic Debugging")>
    <Description("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific.")>
    Public Property DebuggerAutoEnable() As Boolean
        Get
            ' Browsable(False) hides this row from the grid, but code can still read and set it.
            ' Defaults to True, and the setter persists immediately.
            Return [Get]("Debug Settings", "Always Debug", True)

        End Get
        Set(value As Boolean)
            [Set]("Debug Settings", "Always Debug", value)
            AddInShared.UserConfigSettings.Set("Debug Settings", "Always Debug", value)
        End Set
    End Property

    <DisplayName("Hit Counters")>
    <Category("Micro Debug")>
    <Description("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'")>
    Public Property MicroDebugHitCounterType() As HitCounterType
        Get
            ' [Get] may return the enum itself (the default, or a value put in the cache by the
            ' setter) or another type from the store, such as text.
            Dim oValue = [Get]("Debug Settings", "Hit Counter", HitCounterType.Milliseconds)
            Dim output As HitCounterType
            Try
                ' A direct conversion comes first and succeeds for the enum or a numeric value.
                output = oValue
            Catch ex As Exception
                Try
                    ' Then the text is parsed by member name. A stored "Milliseconds" fails the
                    ' direct conversion but parses here, and anything that fails both steps yields
                    ' Milliseconds.
                    output = [Enum].Parse(GetType(HitCounterType), oValue.ToString)
                Catch
                    output = HitCounterType.Milliseconds
                End Try
            End Try
            Return output
        End Get
        Set(value As HitCounterType)
            ' The enum value goes into the cache unchanged, and SaveAll hands it to the store as
            ' an object. The getter's two conversion steps cover both enum and text forms on the
            ' way back.
            [Set]("Debug Settings", "Hit Counter", value)
        End Set
    End Property


    <DisplayName("Break/Pause")>
    <Category("Micro Debug - Advanced")>
    <Browsable(False)>
    <Description("Allow code to stop at breakpoints. This is the default setting and can be overridden in 'properties window' of each project. F5 or Start Debug will then continue to the next breakpoint")>
    Public Property MicroDebugDefaultBreakPause() As Boolean
        Get
            ' Browsable(False) hides this row. Defaults to True and is written through to the
            ' store on set.
            Return [Get]("Debug Settings", "Break/Pause", True)

        End Get
        Set(value As Boolean)
            [Set]("Debug Settings", "Break/Pause", value)
            AddInShared.UserConfigSettings.Set("Debug Settings", "Break/Pause", value)
        End Set
    End Property
    <Browsable(True)>
    <DisplayName("Tutorial Mode")>
    <Description("A quick way to enable/disable features for novice users such as hints, tips and the automatic creation of a loop - breakpoint.")>
    <Category("Micro Debug - Advanced")>
    Public Property MicroTutorialMode() As Boolean
        Get
            ' Defaults to True and is written through to the store on set, so it persists at once.
            Return [Get]("General", "Tutorial Mode", True)

        End Get
        Set(value As Boolean)
            [Set]("General", "Tutorial Mode", value)
            AddInShared.UserConfigSettings.Set("General", "Tutorial Mode", value)
        End Set
    End Property
#End Region

#Region "Arduino Locations"

    <DisplayName("Application Ide Locations")>
    <Editor(GetType(ConfigurePluginEditor), GetType(UITypeEditor))>
    <[ReadOnly](True)>
    <Description("Configure the locations where ide apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions.")>
    <Category("Applications && Locations")>
    Public ReadOnly Property Applications As String
        Get
            ' Fixed prompt text that is never stored. The row exists to carry
            ' ConfigurePluginEditor, whose button opens the locations dialog.
            Return "Click to configure Ide locations"
        End Get
    End Property

    <DisplayName("Arduino Application")>
    <Category("Applications && Locations")>
    <Browsable(False)>
    <[ReadOnly](True)>
    <Description("The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging.")>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property ArduinoDirectory As String
        Get
            ' Hidden and read-only in the grid but still settable from code. Defaults to empty
            ' text.
            Return [Get]("Locations", "Arduino Application", "")
        End Get
        Set(value As String)
            ' A non-empty folder X is accepted only if X\hardware exists; otherwise a message is
            ' shown and the cached value stays as it was. An empty value skips the check, so
            ' assigning "" always clears the setting in the cache.
            If value <> "" Then
                Dim d As New System.IO.DirectoryInfo(value & "\hardware")
                If Not d.Exists Then
                    MsgBox("Unable to find a valid folder at this location")
                    Exit Property
                End If
            End If
            [Set]("Locations", "Arduino Application", value)
        End Set
    End Property
    <DisplayName("My Visual Micro Configs")>
    <Category("Applications && Locations")>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    <Description("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new ide apps and override hardware settings")>
    Public Property MyVisualMicroConfigPath As String
        Get
            Return [Get]("Locations", "My Visual Micro Config", "")
        End Get
        Set(value As String)
            ' For a missing folder the user is offered creation. Cancelling, or a failed Create
            ' (reported with the exception message), does not stop the assignment below, so the
            ' setting may name a folder that does not exist.
            If String.IsNullOrEmpty(value) = False Then
                Dim d As New System.IO.DirectoryInfo(value)
                If Not d.Exists Then
                    If MsgBox("The folder does not exist. Would you like to create " & value, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok Then
                        Try
                            d.Create()
                        Catch ex As Exception
                            MsgBox("Unable to create folder " & value & vbCrLf & vbCrLf & ex.Message, , "Visual Micro")
                        End Try
                    End If
                End If

            End If

            [Set]("Locations", "My Visual Micro Config", value)
        End Set
    End Property
    <DisplayName("Sketchbook Fallback")>
    <Category("Applications && Locations")>
    <Browsable(False)>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    <Description("This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored.")>
    Public Property ArduinoDirectorySketchbook As String
        Get
            ' Hidden from the grid. Cache-only setter with no folder check, unlike
            ' ArduinoDirectory.
            Return [Get]("Locations", "Arduino Sketchbook", "")
        End Get
        Set(value As String)

            [Set]("Locations", "Arduino Sketchbook", value)
        End Set
    End Property
    <DisplayName("Cygwin")>
    <Category("Applications && Locations")>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    <Description("The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)")>
    Public Property CygwinDirectory As String
        Get
            ' Optional path, default empty; the setter is cache-only and does no validation.
            Return [Get]("Locations", "Cygwin", "")
        End Get
        Set(value As String)

            [Set]("Locations", "Cygwin", value)
        End Set
    End Property
    <Category("Toolchain Locations")>
    <DisplayName("avr")>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    <Description("Leave this empty for standard Arduino and Arduino 1.5+. This is for Arduino 1.0.x custom tool chain. You must have also installed your own version of WinAVR from http://sourceforge.net/projects/winavr")>
    Public Property WinAVRDirectory As String
        Get
            ' Default empty; the setter is cache-only and does no validation.
            Return [Get]("Locations", "WinAVR Application", "")
        End Get
        Set(value As String)

            [Set]("Locations", "WinAVR Application", value)
        End Set
    End Property
    <DisplayName("Parent Libraries")>
    <Category("Mcu General")>
    <Description("Search for library files in the sketch parent folder")>
    Public Property AllowParentLibraries As Boolean
        Get
            ' Defaults to False. It is stored under the Locations section even though the grid
            ' shows it under Mcu General.
            Return [Get]("Locations", "AllowParentLibraries", False)
        End Get
        Set(value As Boolean)

            [Set]("Locations", "AllowParentLibraries", value)
        End Set
    End Property
    Public Sub BoardCustomMenuOptionSaveValue(ByVal oBoard As Board, ByVal menuId As String, ByVal optionaValue As String)
        ' The key joins board id and menu id, e.g. board id "b1" with menu "cpu" gives
        ' "custom_b1_cpu" in section "Board Custom Options". It is written to both cache and
        ' store, so each chosen option persists at once.
        Dim oName As String = "custom_" & oBoard.getId() & "_" & menuId
        Dim oValue As String = optionaValue
        [Set]("Board Custom Options", oName, oValue)
        AddInShared.UserConfigSettings.Set("Board Custom Options", oName, oValue)


    End Sub
    Public Function BoardCustomMenuOptionGetValue(ByVal oBoard As Board, ByVal menuId As String, ByVal oDefault As String) As String

        Dim oName As String = "custom_" & oBoard.getId() & "_" & menuId
        ' Reads with an empty default, so the cache holds what the store has rather than the
        ' caller's default. A missing or empty choice is then replaced by oDefault, so different
        ' callers can pass different defaults for the same key.
        Dim oValue = [Get]("Board Custom Options", oName, "")

        If String.IsNullOrEmpty(oValue) Then oValue = oDefault

        Return oValue

    End Function
    <DisplayName("Last Board")>
    <Category("Mcu General")>
    <Browsable(False)>
    <[ReadOnly](True)>
    <Description("Last Board")>
    Public Property LastBoardName As String
        Get
            Return [Get]("Arduino General", "Board Name", "")

        End Get
        Set(value As String)
            ' Compares with the current value first, so assigning the same board again writes
            ' nothing; only a change updates the cache and the store.
            If [Get]("Arduino General", "Board Name", "") <> value Then
                [Set]("Arduino General", "Board Name", value)
                AddInShared.UserConfigSettings.Set("Arduino General", "Board Name", value)
            End If
        End Set
    End Property

    <Category("Mcu General")>
    <Browsable(False)>
    <[ReadOnly](True)>
    <DisplayName("Last Ide Application")>
    <Description("Last Application")>
    Public Property LastApplicationName As String
        Get
            Return [Get]("General", "Application Name", "")

        End Get
        Set(value As String)
            ' Same change check as LastBoardName: equal values cause no write.
            If [Get]("General", "Application Name", "") <> value Then
                [Set]("General", "Application Name", value)
                AddInShared.UserConfigSettings.Set("General", "Application Name", value)
            End If
        End Set
    End Property

#End Region

#Region "Projects"

    <Browsable(False)>
    Public Property AutoOpen() As Boolean
        Get
            ' Browsable(False) hides these project flags from the grid. Each defaults to True, and
            ' each setter updates only the cache, so changes reach the store at SaveAll.
            Return [Get]("Projects", "Auto Open", True)
        End Get
        Set(value As Boolean)
            [Set]("Projects", "Auto Open", value)

        End Set
    End Property
    <Browsable(False)>
    Public Property AutoCreate() As Boolean
        Get
            Return [Get]("Projects", "Auto Create", True)

        End Get
        Set(value As Boolean)
            [Set]("Projects", "Auto Create", value)

        End Set
    End Property
    <Browsable(False)>
    Public Property AllowCompile() As Boolean
        Get
            Return [Get]("Projects", "Allow Compile", True)
        End Get
        Set(value As Boolean)
            [Set]("Projects", "Allow Compile", value)

        End Set
    End Property

    <Browsable(False)>
    Public Property AllowUpload() As Boolean
        Get
            Return [Get]("Projects", "Allow Upload", True)

        End Get
        Set(value As Boolean)
            [Set]("Projects", "Allow Upload", value)
        End Set
    End Property


#End Region

#Region "Compiler"

    <DisplayName("Use Temporary Folder")>
    <Category("Compiler")>
    <[ReadOnly](True)>
    <Description("Build in a temporary folder. If False then the projects output folder is used")>
    Public Property CompilerBuildInTemp() As Boolean
        Get
            ' ReadOnly(True) blocks editing in the grid only; code can still assign it, and the
            ' setter persists immediately. Defaults to True.
            Return [Get]("Compile", "Use Temporary Folder", True)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Use Temporary Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Use Temporary Folder", value)
        End Set
    End Property
    <DisplayName("Temporary Build Folder")>
    <Category("Compiler")>
    <Description("Build in specific folder. The default is users/user_name/appdata/local")>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property CompilerBuildTempFolderName As String
        Get
            ' Default empty; the setter writes through to the store.
            Return [Get]("Compile", "Temp Build Folder", "")
        End Get
        Set(value As String)
            [Set]("Compile", "Temp Build Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Temp Build Folder", value)
        End Set
    End Property
    <DisplayName("Contributions Folder")>
    <Category("Applications && Locations")>
    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    <Description("The locations where .json/packages and downloaded library and hardware staging files are stored. The default us user/appdata/roaming/arduiuno15")>
    Public Property ContributionsFolderName As String
        Get
            Return [Get]("Contributions", "Contributions Path", "")
        End Get
        Set(value As String)
            [Set]("Contributions", "Contributions Path", value)
            AddInShared.UserConfigSettings.Set("Contributions", "Contributions Path", value)
            ' Changing the contributions path also raises McuAppConfigChanged, the same flag
            ' ConfigurePluginEditor sets after its dialog.
            AddInApp.McuAppConfigChanged = True
        End Set
    End Property
    <DisplayName("Warnings")>
    <Category("Compiler")>
    <Description("Show compiler warnings")>
    Public Property CompilerVerboseWarnings As Boolean
        Get
            ' Defaults to False; written through to the store on set.
            Return [Get]("Compile", "Verbose Warnings", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Verbose Warnings", value)
            AddInShared.UserConfigSettings.Set("Compile", "Verbose Warnings", value)
        End Set
    End Property
    <DisplayName("Show Build Properties")>
    <Category("Compiler")>
    <Description("Show the build properties for the current hardware in the build output")>
    Public Property CompilerShowBuildProperties As Boolean
        Get
            Return [Get]("Compile", "Show Build Properties", False)
        End Get
        Set(value As Boolean)
            ' Unlike Warnings and Verbose, this setter does not write the store directly; the
            ' value waits in the cache for SaveAll.
            [Set]("Compile", "Show Build Properties", value)

        End Set
    End Property

    <DisplayName("Verbose")>
    <Category("Compiler")>
    <Description("Show detailed compiler output")>
    Public Property CompilerVerbose As Boolean
        Get
            Return [Get]("Compile", "Verbose", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Verbose", value)
            AddInShared.UserConfigSettings.Set("Compile", "Verbose", value)
        End Set
    End Property
    <DisplayName("Show Build Folder")>
    <Category("Compiler")>
    <Description("Show the build folder after compilation in the output window")>
    Public Property CompilerShowBuildFolder As Boolean
        Get
            Return [Get]("Compile", "Show Build Folder", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Show Build Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Show Build Folder", value)
        End Set
    End Property

    <DisplayName("Release Configuration")>
    <Category("Compiler")>
    <Description("Compile and upload for specific configuration name")>
    Public Property CompileNormalConfigurationName As String
        Get
            ' Default empty. Both configuration names are cache-only and reach the store at
            ' SaveAll.
            Return [Get]("Compile", "Normal Configuration", "")
        End Get
        Set(value As String)
            [Set]("Compile", "Normal Configuration", value)
        End Set
    End Property

    <DisplayName("Debug Configuration")>
    <Category("Compiler")>
    <Description("Debug compile and upload for specific configuration name")>
    Public Property CompileDebugConfigurationName As String
        Get
            Return [Get]("Compile", "Debug Configuration", "")
        End Get
        Set(value As String)
            [Set]("Compile", "Debug Configuration", value)
        End Set
    End Property

    <DisplayName("Stop On Error")>
    <Category("Compiler")>
    <Description("Stop the compile immediately if core or libs return an error")>
    Public Property CompilerStopOnError As Boolean
        Get
            ' Defaults to False; the setter is cache-only.
            Return [Get]("Compile", "Stop On Error", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Stop On Error", value)

        End Set
    End Property


#End Region

#Region "Compiler Optimisation"

    <DisplayName("Core Modified")>
    <Category("Compiler Optimisation")>
    <Description("Only compile the core that has changed since the last compile")>
    Public Property CompilerOptimiseCore As Boolean
        Get
            ' Both optimisation flags default to True and are cache-only.
            Return [Get]("Compile", "Core Modified", True)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Core Modified", value)
        End Set
    End Property

    <DisplayName("Library Modified")>
    <Category("Compiler Optimisation")>
    <Description("Only compile libraries that have changed since the last compile")>
    Public Property CompilerOptimiseLibs As Boolean
        Get
            Return [Get]("Compile", "Library Modified", True)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Library Modified", value)

        End Set
    End Property

#End Region

#Region "Intellisense"
    <DisplayName("Always Re-Add Header")>
    <Category("Intellisense")>
    <Description("In some versions of Visual Studio, intellisense will only refresh reliably when Visual Micro removes and re-adds the auto generated vsarduino.h header. Disable this feature to prevent this feature. If the intellisense becomes wrong then switching board or re-opening the project will fix the problem. It is recommended to leave this setting On (default)")>
    Public Property AlwaysReAddHeader As Boolean
        Get
            ' Defaults to False; the setter is cache-only.
            Return [Get]("Intellisense", "Always ReAdd Header", False)
        End Get
        Set(value As Boolean)
            [Set]("Intellisense", "Always ReAdd Header", value)
        End Set
    End Property

#End Region

#Region "Application Shutdown"
    <DisplayName("Delete Commands")>
    <Category("On Shutdown")>
    <Description("Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]")>
    <[ReadOnly](True)>
    Public Property OnShutdownDeleteCommands() As Boolean
        Get
            ' Read-only in the grid, default False; it can still be set from code, and that change
            ' is cache-only.
            Return [Get]("OnShutdown", "DeleteCommands", False)
        End Get
        Set(value As Boolean)
            [Set]("OnShutdown", "DeleteCommands", value)
        End Set
    End Property

#End Region

#Region "Micro Explorer"
    <DisplayName("View Project Properties")>
    <Category("Micro Explorer")>
    <Description("When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)")>
    Public Property MicroExplorerOpensProjectProperties As Boolean
        Get
            ' Defaults to True; the setter is cache-only.
            Return [Get]("Micro Explorer", "ViewProjectPropertiesWindow", True)
        End Get
        Set(value As Boolean)
            [Set]("Micro Explorer", "ViewProjectPropertiesWindow", value)
        End Set
    End Property

#End Region

#Region "User Experience"

    <DisplayName("Show on Main Menu")>
    <Category("User Interface")>
    <[ReadOnly](True)>
    <Description("Show Visual Micro commands menu on the main menu bar")>
    Public Property ShowOnMainMenuBar() As Boolean
        Get
            ' Both menu-placement flags are read-only in the grid and written through to the store
            ' on set. The main-menu default is False and the tools-menu default is True.
            Return [Get]("User Interface", "UseMainMenuBar", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "UseMainMenuBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "UseMainMenuBar", value)
        End Set
    End Property
    <DisplayName("Show on Tools Menu")>
    <Category("User Interface")>
    <[ReadOnly](True)>
    <Description("Show Visual Micro commands menu on the tools menu")>
    Public Property ShowOnToolsMenuBar() As Boolean
        Get
            Return [Get]("User Interface", "UseToolsMenuBar", True)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "UseToolsMenuBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "UseToolsMenuBar", value)

        End Set
    End Property

    <DisplayName("UIVersion")>
    <[ReadOnly](True)>
    <Category("User Interface")>
    <Description("An internal version allowing the UI to be manipulated once for each version")>
    Public Property UIVer() As Integer
        Get
            ' Integer, default 0. Read-only in the grid, and cache-only when set from code.
            Return [Get]("User Interface", "UIVer", 0)
        End Get
        Set(value As Integer)
            [Set]("User Interface", "UIVer", value)

        End Set
    End Property

    <DisplayName("Auto Hide Boards Bar")>
    <Category("User Interface")>
    <Description("Auto hide the boards tool bar unless working with an arduino project")>
    <[ReadOnly](True)>
    Public Property AutoHideBoardsBar() As Boolean
        Get
            ' Both auto-hide flags default to False and write through to the store.
            Return [Get]("User Interface", "AutoHideBoardsBar", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "AutoHideBoardsBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "AutoHideBoardsBar", value)
        End Set
    End Property
    <[ReadOnly](True)>
    <Description("Auto hide the serial monitor tool bar unless working with an arduino project")>
    <Category("User Interface")>
    <DisplayName("Auto Hide Serial Bar")>
    Public Property AutoHideSerialBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideSerialBar", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "AutoHideSerialBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "AutoHideSerialBar", value)

        End Set
    End Property
    <Description("If false, then visual micro will uninstall all customisations it has added to your visual studio application. If you subsequently switch the addin back on you might be missing a few menu items. In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]")>
    <Category("User Interface")>
    <[ReadOnly](True)>
    <DisplayName("Installed")>
    Public Property AddInInstalled() As Boolean
        Get
            ' Defaults to True. The setter is cache-only, so a change reaches the store at
            ' SaveAll.
            Return [Get]("User Interface", "Installed", True)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Installed", value)
        End Set
    End Property

    <Category("System")>
    <[ReadOnly](True)>
    <DisplayName("User Interface")>
    <Description("Has run once so don't auto prompt ide locations etc.")>
    Public Property HasRunOnce() As Boolean
        Get
            ' Defaults to False and is written through on set, so the flag persists at once.
            Return [Get]("User Interface", "Has Run Once 2", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Has Run Once 2", value)
            AddInShared.UserConfigSettings.Set("User Interface", "Has Run Once 2", value)
        End Set
    End Property


    <DisplayName("Trace")>
    <Description("Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required.")>
    <Category("User Interface")>
    Public Property AddInTrace() As Boolean
        Get
            ' Defaults to False; the setter is cache-only.
            Return [Get]("User Interface", "Trace", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Trace", value)

        End Set
    End Property
#End Region

#Region "Communications"

    <Category("Communications")>
    <DisplayName("Line Endings")>
    <[ReadOnly](True)>
    <Description("Line endings")>
    Public Property ComLineEndings() As Integer
        Get
            ' Integer, default 0, written through to the store on set.
            Return [Get]("Communications", "Line Endings", 0)
        End Get
        Set(value As Integer)
            [Set]("Communications", "Line Endings", value)
            AddInShared.UserConfigSettings.Set("Communications", "Line Endings", value)

        End Set
    End Property
    <[ReadOnly](True)>
    <Description("Baud rate")>
    <DisplayName("Baud Rate")>
    <Category("Communications")>
    Public Property ComBaudRate() As Integer
        Get
            ' Defaults to 115200; written through to the store on set.
            Return [Get]("Communications", "Baud Rate", 115200)
        End Get
        Set(value As Integer)
            [Set]("Communications", "Baud Rate", value)
            AddInShared.UserConfigSettings.Set("Communications", "Baud Rate", value)

        End Set
    End Property

    <DisplayName("Rx date format")>
    <Category("Communications")>
    <Description("Rx line prefix date format")>
    Public Property ComRxLinePrefixDateFormat() As String
        Get
            ' Default empty; written through to the store on set.
            Return [Get]("Communications", "Rx Date Format", "")
        End Get
        Set(value As String)
            [Set]("Communications", "Rx Date Format", value)
            AddInShared.UserConfigSettings.Set("Communications", "Rx Date Format", value)

        End Set
    End Property

    <[ReadOnly](True)>
    <Description("Last Port")>
    <DisplayName("Last Port")>
    <Category("Communications")>
    Public Property ComLastPort() As String
        Get

            Return [Get]("Communications", "Last Port", "")
        End Get
        Set(value As String)
            ' Same change-only write as LastBoardName, so assigning the same port again does not
            ' touch the store.
            If [Get]("Communications", "Last Port", "") <> value Then
                [Set]("Communications", "Last Port", value)
                AddInShared.UserConfigSettings.Set("Communications", "Last Port", value)
            End If

        End Set
    End Property
    <DisplayName("Screen Buffer Size")>
    <Category("Communications")>
    <Description("Serial viewer max size")>
    Public Property ComScreenBufferSize() As Integer

        Get
            Dim oValue As Integer = [Get]("Communications", "Screen Buffer Size", 100000)
            ' Stored values below 1000 read as 10000, while a missing key gives the 100000
            ' default. A stored 500 or 0 reads as 10000, and a stored 1000 stays 1000. The setter
            ' stores any value unchanged, so this clamp is applied on every read.
            If oValue < 1000 Then oValue = 10000
            Return oValue
        End Get
        Set(value As Integer)
            [Set]("Communications", "Screen Buffer Size", value)

        End Set
    End Property
    <DisplayName("Single Instance")>
    <Category("Communications")>
    <Description("Single instance")>
    Public Property ComSingleInstance() As Boolean
        Get
            ' Defaults to False; the setter is cache-only.
            Return [Get]("Communications", "Single Instance", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Single Instance", value)

        End Set
    End Property

    <DisplayName("Outbound Suggestions")>
    <Category("Communications")>
    <Description("Outbound Suggestions")>
    Public Property OutboundSuggestions() As Boolean
        Get
            ' Returns False while the debug tool is disabled, whatever is stored. The setter still
            ' records the choice, and the stored value (default True) applies once the tool is
            ' enabled. The gate reads Helper.AddInApp without a Try, so that instance must exist.
            If Helper.AddInApp.DebugToolEnabled = False Then Return False
            Return [Get]("Communications", "Outbound Suggestions", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Outbound Suggestions", value)
            AddInShared.UserConfigSettings.Set("Communications", "Outbound Suggestions", value)

        End Set
    End Property


    <Category("Communications")>
    <DisplayName("Auto Clear")>
    <Description("Auto Clear")>
    Public Property ComAutoClear() As Boolean
        Get
            ' Defaults to False; written through to the store on set.
            Return [Get]("Communications", "Auto Clear", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Auto Clear", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto Clear", value)

        End Set
    End Property


    <DisplayName("Network Discovery")>
    <Category("Communications")>
    <Description("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found.")>
    Public Property AllowNetworkDiscovery() As Boolean
        Get
            ' Gated on DebugToolEnabled in the same way as OutboundSuggestions; defaults to True
            ' when the tool is enabled.
            If Helper.AddInApp.DebugToolEnabled = False Then Return False
            Return [Get]("Communications", "Network Discovery", True)
        End Get
        Set(value As Boolean)

            [Set]("Communications", "Network Discovery", value)
            AddInShared.UserConfigSettings.Set("Communications", "Network Discovery", value)
        End Set
    End Property

    <Category("Communications")>
    <DisplayName("Friendly Port Lists")>
    <Description("Show additional information in serial port tool bar list and window titles.  This property is ignored if 'Network Discovery' is enabled.")>
    Public Property ComFriendlyPortNames() As Boolean
        Get

            ' Same debug-tool gate; defaults to True when the tool is enabled.
            If Helper.AddInApp.DebugToolEnabled = False Then Return False
            Return [Get]("Communications", "Friendly Port Names", True)
        End Get
        Set(value As Boolean)

            [Set]("Communications", "Friendly Port Names", value)
            AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Names", value)
        End Set
    End Property
    <Category("Communications")>
    <DisplayName("Friendly Port Menus")>
    <Description("Show friendly names in serial port menus. This property is ignored if 'Network Discovery' is enabled.")>
    Public Property ComFriendlyPortNamesOnMenus() As Boolean
        Get

            ' Same debug-tool gate as the port list option, under its own key.
            If Helper.AddInApp.DebugToolEnabled = False Then Return False
            Return [Get]("Communications", "Friendly Port Name Menu", True)
        End Get
        Set(value As Boolean)

            [Set]("Communications", "Friendly Port Name Menu", value)
            AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Name Menu", value)
        End Set
    End Property

    <DisplayName("Port Discovery Error")>
    <Description("The last error that was encountered during a port discovery event. If an error was encountered then friendly port names and network ip discovery are set to false. Re-enable as required.")>
    <Category("Communications")>
    Public Property ComDiscoveryLastError As String
        Get
            ' Default empty; written through to the store on set.
            Return [Get]("Communications", "Last Discovery Error", "")
        End Get
        Set(value As String)
            [Set]("Communications", "Last Discovery Error", value)
            AddInShared.UserConfigSettings.Set("Communications", "Last Discovery Error", value)
        End Set
    End Property
    <Category("Communications")>
    <DisplayName("Auto Scroll")>
    <Description("Auto Scroll")>
    Public Property ComAutoScroll() As Boolean
        Get
            ' Defaults to True; written through to the store on set.
            Return [Get]("Communications", "Auto Scroll", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Auto Scroll", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto Scroll", value)

        End Set
    End Property
    <Category("Communications")>
    <DisplayName("Auto Re-Connect")>
    <Description("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. ")>
    Public Property ComReConnect() As Boolean
        Get
            ' Defaults to False; written through to the store on set.
            Return [Get]("Communications", "Auto ReConnect", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Auto ReConnect", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto ReConnect", value)

        End Set
    End Property
    <DisplayName("Dtr")>
    <Category("Communications")>
    <Description("Dtr")>
    Public Property ComDtr() As Boolean
        Get
            ' Defaults to False; written through to the store on set.
            Return [Get]("Communications", "Dtr", False)

        End Get
        Set(value As Boolean)
            [Set]("Communications", "Dtr", value)
            AddInShared.UserConfigSettings.Set("Communications", "Dtr", value)

        End Set
    End Property
    <Category("Communications")>
    <DisplayName("Ssh Connection Timeout")>
    <Description("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)")>
    Public Property SshConnectionTimeout As Integer
        Get
            ' Integer milliseconds, default 0, stored as given and written through to the store on
            ' set.
            Return [Get]("Communications", "Ssh Connection Timeout", 0)
        End Get
        Set(value As Integer)
            [Set]("Communications", "Ssh Connection Timeout", value)
            AddInShared.UserConfigSettings.Set("Communications", "Ssh Connection Timeout", value)

        End Set
    End Property

#End Region

#Region "Programmer"

    <DisplayName("Last Programmer")>
    <Category("Programmers")>
    <Description("Last Programmer")>
    <[ReadOnly](True)>
    Public Property ProgrammerLastProgrammer() As String
        Get
            ' Default empty. Read-only in the grid, and written through to the store when set from
            ' code.
            Return [Get]("Programmers", "Last Programmer", "")

        End Get
        Set(value As String)
            [Set]("Programmers", "Last Programmer", value)
            AddInShared.UserConfigSettings.Set("Programmers", "Last Programmer", value)

        End Set
    End Property
    <DisplayName("Upload Using")>
    <Category("Programmers")>
    <Description("Upload Using Programmer")>
    Public Property ProgrammerUploadUsing() As Boolean
        Get
            ' Defaults to False; written through to the store on set.
            Return [Get]("Programmers", "Upload Using Programmer", False)

        End Get
        Set(value As Boolean)
            [Set]("Programmers", "Upload Using Programmer", value)
            AddInShared.UserConfigSettings.Set("Programmers", "Upload Using Programmer", value)

        End Set
    End Property

#End Region

#Region "Initialisation"

    <Description("If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio. Intellisense updates will only happen when you switch board or compile.")>
    <DisplayName("Auto Detect")>
    <[ReadOnly](True)>
    <Category("User Interface")>
    Public Property AddInAutoDetect() As Boolean
        Get
            ' Defaults to True. Read-only in the grid, and cache-only when set from code.
            Return [Get]("User Interface", "Auto Detect", True)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Auto Detect", value)
        End Set
    End Property

    <[ReadOnly](True)>
    <DisplayName("Platform Explorer Used")>
    <Category("User Interface")>
    Public Property PlatformExplorerFirstLoaded() As Boolean
        Get
            ' Bypasses the cache: both accessors talk to the store directly under "User
            ' Experience". As a result ReloadAll and SaveAll never affect this value, and each
            ' read queries the store.
            Return AddInShared.UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False)
        End Get
        Set(value As Boolean)
            AddInShared.UserConfigSettings.Set("User Experience", "Platform Explorer Loaded", value)
        End Set
    End Property

#End Region

#Region "System"
    <[ReadOnly](True)>
    <Category("Version")>
    <DisplayName("Version")>
    Public ReadOnly Property AppVersion As String
        Get
            Return _appVersion
        End Get
    End Property

    <[ReadOnly](True)>
    <DisplayName("Version Minor")>
    <Category("Version")>
    Public ReadOnly Property AppMinorVersion As String
        Get
            Return _appMinorVersion
        End Get
    End Property

    <DefaultValue("")>
    <Category("Version")>
    <DisplayName("Assembly Location")>
    <[ReadOnly](True)>
    Public ReadOnly Property AssemblyLocation As String
        Get
            ' Resolved on each read from the assembly that contains this class.
            Return Assembly.GetExecutingAssembly.Location
        End Get
    End Property
    <DisplayName("Available Version")>
    <Category("System")>
    <[ReadOnly](True)>
    Public Property AvailableAppVersion As String
        Get
            ' Default empty; written through to the store on set.
            Return [Get]("System", "Available Version", "")

        End Get
        Set(value As String)
            [Set]("System", "Available Version", value)
            AddInShared.UserConfigSettings.Set("System", "Available Version", value)

        End Set
    End Property
    <Category("System")>
    <DisplayName("Hardware Id")>
    <DefaultValue("")>
    Public ReadOnly Property HardwareId As String
        Get
            ' A stored id is reused and copied into KeyHelper.StaticHardwareId. With none stored,
            ' KeyHelper computes one, or a random GUID is used if that throws, and the result is
            ' persisted so later reads take the stored branch. The read that generates the id does
            ' not assign StaticHardwareId.
            Dim value As String = [Get]("System", "Hardware Id", "")
            If value = "" Then
                Try
                    value = KeyHelper.GetCurrentHardwareId()
                Catch ex As Exception
                    value = Guid.NewGuid.ToString
                End Try
                [Set]("System", "Hardware Id", value)
                AddInShared.UserConfigSettings.Set("System", "Hardware Id", value)
            Else
                KeyHelper.StaticHardwareId = value
            End If
            Return value
        End Get
    End Property

    <DisplayName("Serial No.")>
    <Category("System")>
    <DefaultValue("")>
    Public ReadOnly Property SerialNumber() As String
        Get
            Dim value As String = [Get]("System", "Serial Number", "")
            Try
                ' Constructing a Guid serves only to validate the stored text; an empty or
                ' malformed value throws and is cleared.
                Dim parsedGuid As New Guid(value)
            Catch ex As Exception
                value = ""
            End Try
            ' A cleared or missing value is replaced with a new random GUID and persisted, so
            ' every read returns text that parses as a GUID and that stays the same on later
            ' reads.
            If value = "" Then
                value = Guid.NewGuid.ToString
                [Set]("System", "Serial Number", value)
                AddInShared.UserConfigSettings.Set("System", "Serial Number", value)
            End If
            Return value
        End Get
    End Property

    <DisplayName("Stop trying to sell me stuff")>
    <Description("Stop try to sell me upgrades, do not automatically open offer or reminder windows. Leave me alone :)")>
    <Category("System")>
    <DefaultValue(False)>
    Public ReadOnly Property StopTryingToSellMeStuff() As Boolean
        Get
            ' No setter, so the value changes only through the store or the cache. Defaults to
            ' False.
            Return [Get]("Auto Prompts", "Stop Trying To Sell Me Stuff", False)
        End Get
    End Property

    <DisplayName("Check for updates")>
    <Category("System")>
    <Description("Automatic discovery of new updates and features.")>
    <DefaultValue(True)>
    Public ReadOnly Property CheckForUpdates() As Boolean
        Get
            ' No setter. Defaults to True.
            Return [Get]("System", "Check for updates", True)
        End Get
    End Property

    Public Property LastUpdateCheckDateTime() As DateTime
        Get
            ' Stored as text in XML round-trip form. Missing or unparsable text returns a fixed
            ' early date, so it compares earlier than any real check time.
            Dim sCheck As String = [Get]("System", "Last check for updates", "")
            If sCheck <> "" Then
                Try
                    Dim lastCheck = System.Xml.XmlConvert.ToDateTime(sCheck, XmlDateTimeSerializationMode.RoundtripKind)
                    Return lastCheck
                Catch ex As Exception
                    Return New DateTime(1900, 1, 1)
                End Try
            End If
            Return New DateTime(1900, 1, 1)
        End Get
        Set(value As DateTime)
            ' RoundtripKind keeps the DateTimeKind in the text, e.g. a UTC value is written with a
            ' trailing Z, so the getter reads back the same kind. The value is written through so
            ' the check time persists immediately.
            Dim sValue As String = System.Xml.XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for updates", sValue)
            AddInShared.UserConfigSettings.Set("System", "Last check for updates", sValue)
        End Set
    End Property

    Public Property LastPowerToolsDebuggerCheckDateTime() As DateTime
        Get
            ' Same format and early-date fallback as LastUpdateCheckDateTime, under its own key.
            Dim sCheck As String = [Get]("System", "Last check for power tools license", "")
            If sCheck <> "" Then
                Try
                    Dim lastCheck = System.Xml.XmlConvert.ToDateTime(sCheck, XmlDateTimeSerializationMode.RoundtripKind)
                    Return lastCheck
                Catch ex As Exception
                    Return New DateTime(1900, 1, 1)
                End Try
            End If
            Return New DateTime(1900, 1, 1)
        End Get
        Set(value As DateTime)
            Dim sValue As String = System.Xml.XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for power tools license", sValue)
            AddInShared.UserConfigSettings.Set("System", "Last check for power tools license", sValue)
        End Set
    End Property

    <DisplayName("Url Override")>
    <Category("System")>
    <Description("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin.")>
    <DefaultValue("")>
    Public ReadOnly Property AutoUpdateUrlOverride() As String
        Get
            ' No setter. Defaults to empty text.
            Return [Get]("System", "Url Override", "")
        End Get
    End Property

#End Region

End Class
