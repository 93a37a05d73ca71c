' Presents the add-in's user options as attributed properties for a property grid and keeps their
' values in a per-instance cache over AddInShared.UserConfigSettings. Each cached property goes
' through the private Get and Set pair. Get loads a "section\name" key from the store once, with a
' default, and Set changes only the cache. SaveAll later splits each cached key back into section
' and name, writes the entries to the store and notifies the application, while ReloadAll drops
' the cache so the next reads go to the store again. Many setters also write to the store at once,
' and two nested editors open modal dialogs from the grid.
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Drawing.Design
Imports System.Windows.Forms

''' <summary>
''' The Category, DisplayName, Description, Browsable and ReadOnly attributes on the properties
''' decide how and whether each one appears in the grid. Properties marked Browsable(False) are
''' still reachable from code through the same cache.
''' </summary>
Public Class AddInToolsOptions


#Region "Visual Studio Bindings"

    Private _addInApp As AddInApp
    ''' <summary>
    ''' Returned unchanged by AppVersion and never read from or written to user settings, so it
    ''' changes only when this code does.
    ''' </summary>
    Private _appVersion As String = "1.1507.26"
    ''' <summary>
    ''' Returned unchanged by AppMinorVersion and, like the field above, fixed in code.
    ''' </summary>
    Private _appMinorVersion As String = "0"


    ''' <summary>
    ''' Either constructor leaves the cache empty, so the first read of each property goes to the
    ''' user config store.
    ''' </summary>
    Public Sub New(ByVal addInApp As AddInApp)
        _addInApp = addInApp
    End Sub

    Public Sub New()
    End Sub


#End Region

#Region "Private Methods and Properties"

    ''' <summary>
    ''' Maps "section\name" keys to the last value read or assigned, holding Booleans, Integers,
    ''' Strings and enum values side by side. An entry appears on its first Get or Set and stays
    ''' until ReloadAll replaces the table.
    ''' </summary>
    Private _Properties As New Hashtable()
    Private _doCache As Boolean = True

    ''' <summary>
    ''' Replacing the table discards any values assigned through Set that SaveAll has not yet
    ''' written. Values from setters that also call UserConfigSettings.Set directly are already in
    ''' the store and survive.
    ''' </summary>
    Public Sub ReloadAll()
        _Properties = New Hashtable()
    End Sub

    Public Sub SaveAll()
        ' Iterates every cached entry, including entries that were only read, so a value Get
        ' obtained from the store, or its default, is written back as well.
        For Each sKey As String In _Properties.Keys
            Dim oValue As Object = _Properties(sKey)
            ' Splits on every backslash, so only the last segment becomes the name and the rest is
            ' rejoined as the section. Example: "A\B\C" gives aKey {"A","B","C"} and name "C".
            ' After the last slot is blanked, the join "A\B\" is trimmed to the section "A\B".
            Dim aKey As String() = sKey.Split("\".ToCharArray())
            Dim asSection As String = ""
            Dim sName As String = ""
            sName = aKey(aKey.Length - 1)
            ' Blanking the last element before the join leaves a trailing backslash, which the
            ' Trim then removes together with any leading one.
            aKey(aKey.Length - 1) = ""
            asSection = String.Join("\", aKey).Trim("\".ToCharArray)

            ' The cached object is handed to the store as it is, whether Boolean, Integer, String
            ' or enum, with no conversion here.
            AddInShared.UserConfigSettings.Set(asSection, sName, oValue)
        Next
        ' Runs only after every entry has been written, so handlers see the saved state. If
        ' Helper.AddInApp is Nothing, the save still completes without any notification.
        If Not Helper.AddInApp Is Nothing Then
            Helper.AddInApp.OnAddInPropertiesChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached value when there is one, otherwise loads the value from the store and
    ''' caches it. The result is an Object that each property converts to its own type.
    ''' </summary>
    Private Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object

        ' Section and name are joined with a backslash, and SaveAll splits at the last backslash.
        ' A name that itself contained a backslash would therefore be saved under a different
        ' section and name.
        Dim sKey As String = sSection & "\" & sName
        ' On a cache hit the store is not consulted, so changes other code makes to the store are
        ' not seen until ReloadAll.
        If _Properties.ContainsKey(sKey) Then
            Dim cachedValue = _Properties(sKey)
            ' Only when the default is a String does an empty or Nothing cached value fall back to
            ' the default. Example: DebuggerAutoCreateTracePointMessage caches Nothing for an
            ' empty entry, and the next read with default "" returns "" rather than Nothing. A
            ' non-string default never replaces a cached value.
            If Not oDefault Is Nothing AndAlso oDefault.GetType.ToString() = "System.String" AndAlso [String].IsNullOrEmpty(cachedValue) Then
                cachedValue = oDefault
            End If
            Return cachedValue
        Else
            ' On a miss the store's answer is returned and cached as it is. The empty-string
            ' fallback above is not applied on this path.
            Dim value = AddInShared.UserConfigSettings.Get(sSection, sName, oDefault)
            ' The value is cached even when it is the default, so later reads return it without
            ' touching the store.
            _Properties.Add(sKey, value)
            Return value
        End If

    End Function

    ''' <summary>
    ''' Changes only the cache, so the value reaches the store on SaveAll unless the calling setter
    ''' also writes it directly. An existing key is overwritten and a new key is added, so a key is
    ''' never held twice.
    ''' </summary>
    Private Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
        Dim sKey As String = sSection & "\" & sName
        If _Properties.ContainsKey(sKey) Then
            _Properties(sKey) = Value
        Else
            _Properties.Add(sKey, Value)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The Modal edit style makes the grid show a button for the property. EditValue opens the
    ''' licence dialog and returns the incoming value untouched, so any key change happens inside
    ''' the dialog and not through this editor's return value.
    ''' </summary>
    Public Class TryBuyActivateEditor
        Inherits UITypeEditor


        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

            ' GetService returns Nothing when no Windows Forms editor service is available. In
            ' that case no dialog is shown and the value passes through unchanged.
            Dim edSvc As IWindowsFormsEditorService = provider.GetService(GetType(IWindowsFormsEditorService))
            If Not edSvc Is Nothing Then
                ' The False argument is passed on as it is, and the dialog's outcome is not
                ' inspected.
                AddinDialogs.UnlicensedDebuggerDialog(False)
            End If
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Opens the application locations dialog from the grid. When the global sketch properties are
    ''' not loaded, it warns instead and does nothing else.
    ''' </summary>
    Public Class ConfigurePluginEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' Kept per editor instance, so the warning shows at most once for each instance that meets
        ''' the disabled case. Later attempts return silently.
        ''' </summary>
        Private AddInDisabledWarningIssued As Boolean = False

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object

            ' As in TryBuyActivateEditor, when there is no editor service nothing is checked and
            ' no dialog opens.
            Dim edSvc As IWindowsFormsEditorService = provider.GetService(GetType(IWindowsFormsEditorService))
            If Not edSvc Is Nothing Then
                Try
                    ' A missing GlobalProperties object is treated as the disabled state. The
                    ' Catch swallows any exception from this check and lets execution fall through
                    ' to opening the dialog.
                    If Nothing Is processing.app.SketchBase.GlobalProperties Then
                        If Not AddInDisabledWarningIssued Then
                            MsgBox("Visual Micro is currently disabled. Please go to 'Tools>Add-in Manager' and enable Visual Micro by clicking the three check boxes then try again", MsgBoxStyle.OkOnly, "Visual Micro")
                            AddInDisabledWarningIssued = True
                        End If
                        ' Leaves without opening the dialog and without setting
                        ' McuAppConfigChanged, whether or not the warning was shown this time.
                        Return value
                    End If
                Catch
                End Try
                ' Reached when the check passes or when the check itself threw.
                AddinDialogs.RunConfigurePluginDialog()
                ' Set after every dialog run, whatever the user did in it, so that code depending
                ' on the flag re-reads the application configuration.
                AddInApp.McuAppConfigChanged = True
            End If


            Return value
        End Function

    End Class


#Region "Debugger"

    <Category("Application Features"), DisplayName("License Status"), Description("This is the current state of the 'productivity pack with usb debugger' license")> _
    Public ReadOnly Property DebuggerLicenseStatus() As String
        Get
            ' Read straight from the product manager on each access, with no cache and no
            ' exception handling, so a failure there surfaces to the grid.
            Return Helper.AddInApp.ProductManager.ProductActivationStatus("10001")
        End Get
    End Property


    <Category("Application Features"), DisplayName("Rollout Mode"), Description("This mode automatically attempts to register unlicensed machines when the application starts. It is useful for mass rollout of enterprise/educational licences. " & vbCrLf & "When 'True' the license key and rollout mode are read from \\ProgramData\TorveZa\Settings.xml. See http://www.vendor.example for a complete list of settings or copy \\Users\user_name\AppData\Local\TorveZa\Settings.xml." & vbCrLf & "Tip: ProgramData\TorveZa\Settings.xml can also be used to install settings and the debugger for all user profiles.")> _
    Public ReadOnly Property AutoInstallAndRegister() As Boolean
        Get
            ' Not cached. Any exception from the product manager is swallowed and reported as
            ' False.
            Try
                Return Helper.AddInApp.ProductManager.AutoRollout
            Catch ex As Exception

            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Bypasses the settings cache entirely, because the key lives in the product manager. The same
    ''' product id string is used to read, activate, check and delete.
    ''' </summary>
    <Category("Application Features"), DisplayName("License Key"), Description("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again."), Editor(GetType(TryBuyActivateEditor), GetType(UITypeEditor))> _
    Public Property DebuggerLicenseKey() As String
        Get
            Try
                ' Under auto rollout the key is hidden by reporting an empty string. An exception
                ' anywhere in this block also gives an empty string.
                If Helper.AddInApp.ProductManager.AutoRollout Then
                    Return ""
                End If
                Return Helper.AddInApp.ProductManager.getLicenseKey("10001")
            Catch ex As Exception

            End Try
            Return ""
        End Get
        Set(ByVal value As String)
            Try
                ' And does not short-circuit, so AutoRollout is queried even for a non-empty
                ' value. If it throws, the Catch lets the normal path below run. Clearing the
                ' field while rollout is on is ignored.
                If value = "" And Helper.AddInApp.ProductManager.AutoRollout Then
                    Return
                End If
            Catch ex As Exception

            End Try

            If value <> "" Then
                Try
                    ' Shows whatever text ActivateProduct returns, then checks activation
                    ' separately. The debug tool is switched on only when the product manager
                    ' reports success. Exceptions are swallowed and leave DebugToolEnabled
                    ' unchanged.
                    MessageBox.Show(Helper.AddInApp.ProductManager.ActivateProduct("10001", value))
                    If Not Helper.AddInApp.ProductManager.ProductActivated("10001") Then
                        Return
                    Else
                        Helper.AddInApp.DebugToolEnabled = True
                    End If
                Catch ex As Exception
                End Try
            Else
                ' An empty value means removal, which needs the user's Yes. Answering No keeps
                ' both the registration and the tool state.
                If MessageBox.Show("Remove the license for this product?", "Visual Micro", MessageBoxButtons.YesNo) = DialogResult.No Then
                    Return
                End If
                ' This branch has no exception handling. If the deletion throws, DebugToolEnabled
                ' is not cleared and the exception propagates.
                Helper.AddInApp.ProductManager.DeleteProductRegistration("10001")
                Helper.AddInApp.DebugToolEnabled = False
            End If

        End Set
    End Property

    <Category("Micro Debug - Automated"), DisplayName("loop() - Auto Create Breakpoint")> _
    <Description("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")> _
    Public Property DebuggerAutoCreateTracePoint() As Boolean
        Get
            ' Defaults to True when the store has no entry.
            Return [Get]("Debug Auto Breakpoints", "loop(): TracePoint2", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): TracePoint2", value)
            ' Writing to the store as well as the cache makes the change persist at once, without
            ' waiting for SaveAll. Setters without this line persist only when SaveAll runs.
            AddInShared.UserConfigSettings.Set("Debug Auto Breakpoints", "loop(): TracePoint2", value)
        End Set
    End Property

    <Category("Micro Debug - Automated"), DisplayName("loop() - Message/Watch Enabled")> _
    <Description("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")> _
    Public Property DebuggerAutoCreateTracePointMessageEnabled() As Boolean
        Get
            ' Defaults to True. Unlike the trace point flag above, it persists only through
            ' SaveAll.
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Enabled", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Message Enabled", value)
        End Set
    End Property
    <DisplayName("loop() - Message/Watch")> _
    <Category("Micro Debug - Automated")> _
    <Description("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control.")> _
    Public Property DebuggerAutoCreateTracePointMessage() As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Text", "")
        End Get
        Set(ByVal value As String)
            ' An empty string is cached as Nothing, and Get turns that back into the "" default on
            ' the next read, so the property reads "" either way.
            If [String].IsNullOrEmpty(value) Then
                value = Nothing
            End If
            [Set]("Debug Auto Breakpoints", "loop(): Message Text", value)
        End Set
    End Property

    <Category("Micro Debug - Automated"), DisplayName("loop() - Condition Enabled")> _
    <Description("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s).")> _
    Public Property DebuggerAutoCreateTracePointConditionEnabled() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Condition", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Condition", value)
        End Set
    End Property

    <DisplayName("loop() - Conditional Expression")> _
    <Category("Micro Debug - Automated")> _
    <Description("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only")> _
    Public Property DebuggerAutoCreateTracePointConditionalExpression() As String
        Get
            ' Handles empty input the same way as the message text: the cached value may be
            ' Nothing, and reads return "" through Get's string fallback.
            Return [Get]("Debug Auto Breakpoints", "loop(): Conditional Expression", "")
        End Get
        Set(ByVal value As String)
            If [String].IsNullOrEmpty(value) Then
                value = Nothing
            End If
            [Set]("Debug Auto Breakpoints", "loop(): Conditional Expression", value)
        End Set
    End Property


    <DisplayName("loop() - Hit Counter")> _
    <Category("Micro Debug - Automated")> _
    <Description("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)")> _
    Public Property DebuggerAutoCreateHitCounterEnabled() As Boolean
        Get
            ' Defaults to True when unset and persists only through SaveAll.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", value)
        End Set
    End Property

    <Category("Micro Debug - Automated"), DisplayName("loop() - Hit Count Frequency (ms)")> _
    <Description("The number of milliseconds between execution of the automatic breakpoint")> _
    Public Property DebuggerAutoCreateHitCountFrequency() As Integer
        Get
            ' Defaults to 0 when unset. The value is passed on as it is, with no range check here.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", value)
        End Set
    End Property


    <DisplayName("Automatic Debugging"), Category("Micro Debug - Advanced"), Browsable(False)> _
    <Description("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific.")> _
    Public Property DebuggerAutoEnable() As Boolean
        Get
            ' Hidden from the grid by Browsable(False), but still read and written through the
            ' cache like the visible options.
            Return [Get]("Debug Settings", "Always Debug", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Always Debug", value)
            AddInShared.UserConfigSettings.Set("Debug Settings", "Always Debug", value)
        End Set
    End Property

    <Category("Micro Debug"), DisplayName("Hit Counters")> _
    <Description("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'")> _
    Public Property MicroDebugHitCounterType() As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType
        Get
            ' The stored value may come back as an enum, a number or a string, depending on what
            ' the store returned. A direct conversion is tried first. If it throws, the text is
            ' parsed as a member name, and if that fails too, Cycle is used. Example: stored text
            ' that names no member ends up as Cycle.
            Dim value = [Get]("Debug Settings", "Hit Counter", Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType.Cycle)
            Dim HitCounterType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType
            Try
                HitCounterType = value
            Catch ex As Exception
                Try
                    HitCounterType = [Enum].Parse(GetType(Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType), value.ToString)
                Catch ex2 As Exception
                    HitCounterType = Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType.Cycle
                End Try
            End Try
            Return HitCounterType
        End Get
        Set(ByVal value As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType)
            ' Cached as the enum value itself, so until the cache is reloaded the direct
            ' conversion in the getter succeeds.
            [Set]("Debug Settings", "Hit Counter", value)
        End Set
    End Property

    <DisplayName("Break/Pause"), Category("Micro Debug - Advanced"), Browsable(False)> _
    <Description("Allow code to stop at breakpoints. This is the default setting and can be overridden in 'properties window' of each project. F5 or Start Debug will then continue to the next breakpoint")> _
    Public Property MicroDebugDefaultBreakPause() As Boolean
        Get
            Return [Get]("Debug Settings", "Break/Pause", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Break/Pause", value)
            AddInShared.UserConfigSettings.Set("Debug Settings", "Break/Pause", value)
        End Set
    End Property

    <Category("Micro Debug - Advanced"), Description("A quick way to enable/disable features for novice users such as hints, tips and the automatic creation of a loop - breakpoint."), Browsable(True), DisplayName("Tutorial Mode")> _
    Public Property MicroTutorialMode() As Boolean
        Get
            ' Defaults to True, so a profile with no entry starts in tutorial mode.
            Return [Get]("General", "Tutorial Mode", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("General", "Tutorial Mode", value)
            AddInShared.UserConfigSettings.Set("General", "Tutorial Mode", value)
        End Set
    End Property

#End Region

    <Description("Configure the locations where ide apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions."), Editor(GetType(ConfigurePluginEditor), GetType(UITypeEditor)), Category("Applications && Locations"), [ReadOnly](True), DisplayName("Application Ide Locations")> _
    Public ReadOnly Property Applications() As String
        Get
            ' A fixed prompt text. The configuration itself happens in ConfigurePluginEditor, and
            ' nothing here reads or writes settings.
            Return "Click to configure Ide locations"
        End Get
    End Property

    <Category("Applications && Locations"), [ReadOnly](True), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), DisplayName("Arduino Application")> _
    <Description("The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging."), Browsable(False)> _
    Public Property ArduinoDirectory() As String
        Get
            Return [Get]("Locations", "Arduino Application", "")
        End Get
        Set(ByVal value As String)
            ' A non-empty path is accepted only if it has a "hardware" subfolder. Example:
            ' "D:\tools\ide" is checked as "D:\tools\ide\hardware", and if that folder is missing
            ' a message is shown and the previous value is kept. An empty value skips the check
            ' and clears the setting.
            If value <> "" Then
                Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(value & "\hardware")
                If Not di.Exists Then
                    MsgBox("Unable to find a valid folder at this location")
                    Return
                End If
            End If

            [Set]("Locations", "Arduino Application", value)
        End Set
    End Property

    <Category("Applications && Locations"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Description("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new ide apps and override hardware settings"), DisplayName("My Visual Micro Configs")> _
    Public Property MyVisualMicroConfigPath() As String
        Get
            Return [Get]("Locations", "My Visual Micro Config", "")
        End Get
        Set(ByVal value As String)
            ' A missing folder can be created on request. The value is cached below whether the
            ' user cancels or creation fails, so the setting may name a folder that does not
            ' exist.
            If Not String.IsNullOrEmpty(value) Then
                Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(value)
                If Not di.Exists Then
                    If MsgBox("The folder does not exist. Would you like to create " & value, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok Then
                        Try
                            di.Create()
                        Catch ex As Exception
                            MsgBox("Unable to create folder " & value & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "Visual Micro")
                        End Try
                    End If
                End If
            End If

            [Set]("Locations", "My Visual Micro Config", value)
        End Set
    End Property

    <Browsable(False), Description("This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Category("Applications && Locations"), DisplayName("Sketchbook Fallback")> _
    Public Property ArduinoDirectorySketchbook() As String
        Get
            Return [Get]("Locations", "Arduino Sketchbook", "")
        End Get
        Set(ByVal value As String)
            [Set]("Locations", "Arduino Sketchbook", value)
        End Set
    End Property

    <Category("Applications && Locations"), Description("The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), DisplayName("Cygwin")> _
    Public Property CygwinDirectory() As String
        Get
            ' An empty string means no folder is set. The path is stored without any check that
            ' the folder exists.
            Return [Get]("Locations", "Cygwin", "")
        End Get
        Set(ByVal value As String)
            [Set]("Locations", "Cygwin", value)
        End Set
    End Property

    <Category("Toolchain Locations"), Description("Leave this empty for standard Arduino and Arduino 1.5+. This is for Arduino 1.0.x custom tool chain. You must have also installed your own version of WinAVR from http://sourceforge.net/projects/winavr"), DisplayName("avr"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
    Public Property WinAVRDirectory() As String
        Get
            Return [Get]("Locations", "WinAVR Application", "")
        End Get
        Set(ByVal value As String)
            [Set]("Locations", "WinAVR Application", value)
        End Set
    End Property

    <Category("Mcu General"), DisplayName("Parent Libraries"), Description("Search for library files in the sketch parent folder")> _
    Public Property AllowParentLibraries() As Boolean
        Get
            ' Defaults to False, so the sketch parent folder is not searched unless the user
            ' switches this on.
            Return [Get]("Locations", "AllowParentLibraries", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Locations", "AllowParentLibraries", value)
        End Set
    End Property


    ''' <summary>
    ''' The key combines the board id and the menu id. Example: board id "b1" and menu "cpu" give
    ''' "custom_b1_cpu" in the "Board Custom Options" section. Each board keeps its own choice for
    ''' each menu, and the value goes to both the cache and the store at once.
    ''' </summary>
    Public Sub BoardCustomMenuOptionSaveValue(ByVal oBoard As processing.app.Board, ByVal menuId As String, ByVal optionaValue As String)
        Dim optionKey As String = "custom_" & oBoard.getId() & "_" & menuId
        Dim value As String = optionaValue
        [Set]("Board Custom Options", optionKey, value)
        AddInShared.UserConfigSettings.Set("Board Custom Options", optionKey, value)
    End Sub

    Public Function BoardCustomMenuOptionGetValue(ByVal oBoard As processing.app.Board, ByVal menuId As String, ByVal oDefault As String) As String
        Dim optionKey As String = "custom_" & oBoard.getId() & "_" & menuId
        ' The caller's default is not passed to Get, so a missing entry is cached as "", and
        ' SaveAll writes "" rather than oDefault. The substitution happens only in the returned
        ' value.
        Dim value = [Get]("Board Custom Options", optionKey, "")
        ' An empty or Nothing stored value also yields oDefault, so an empty choice reads the same
        ' as no choice.
        If String.IsNullOrEmpty(value) Then
            value = oDefault
        End If
        Return value
    End Function


    <Category("Mcu General"), [ReadOnly](True), Browsable(False), DisplayName("Last Board"), Description("Last Board")> _
    Public Property LastBoardName() As String
        Get
            Return [Get]("Arduino General", "Board Name", "")
        End Get
        Set(ByVal value As String)
            ' Comparing first keeps an unchanged board name from being written to the store again.
            ' The comparison itself also loads the entry into the cache.
            If [Get]("Arduino General", "Board Name", "") <> value Then
                [Set]("Arduino General", "Board Name", value)
                AddInShared.UserConfigSettings.Set("Arduino General", "Board Name", value)
            End If
        End Set
    End Property

    <Browsable(False), DisplayName("Last Ide Application"), [ReadOnly](True), Description("Last Application"), Category("Mcu General")> _
    Public Property LastApplicationName() As String
        Get
            Return [Get]("General", "Application Name", "")
        End Get
        Set(ByVal value As String)
            ' Follows the same compare-before-write rule as LastBoardName.
            If [Get]("General", "Application Name", "") <> value Then
                [Set]("General", "Application Name", value)
                AddInShared.UserConfigSettings.Set("General", "Application Name", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The four Projects flags here are hidden from the grid, default to True and persist only when
    ''' SaveAll runs.
    ''' </summary>
    <Browsable(False)> _
    Public Property AutoOpen() As Boolean
        Get
            Return [Get]("Projects", "Auto Open", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Auto Open", value)
        End Set
    End Property

    <Browsable(False)> _
    Public Property AutoCreate() As Boolean
        Get
            Return [Get]("Projects", "Auto Create", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Auto Create", value)
        End Set
    End Property

    <Browsable(False)> _
    Public Property AllowCompile() As Boolean
        Get
            Return [Get]("Projects", "Allow Compile", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Allow Compile", value)
        End Set
    End Property

    <Browsable(False)> _
    Public Property AllowUpload() As Boolean
        Get
            Return [Get]("Projects", "Allow Upload", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Allow Upload", value)
        End Set
    End Property

#Region "Advanced Build Settings"


    <Category("Compiler"), [ReadOnly](True), Description("Build in a temporary folder. If False then the projects output folder is used"), DisplayName("Use Temporary Folder")> _
    Public Property CompilerBuildInTemp() As Boolean
        Get
            ' Defaults to True when unset and is written to both the cache and the store.
            Return [Get]("Compile", "Use Temporary Folder", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Use Temporary Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Use Temporary Folder", value)
        End Set
    End Property

    <DisplayName("Temporary Build Folder"), Category("Compiler"), Description("Build in specific folder. The default is users/user_name/appdata/local"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
    Public Property CompilerBuildTempFolderName() As String
        Get
            ' An empty string means no folder has been chosen. The value is stored as it is, with
            ' no check that the folder exists.
            Return [Get]("Compile", "Temp Build Folder", "")
        End Get
        Set(ByVal value As String)
            [Set]("Compile", "Temp Build Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Temp Build Folder", value)
        End Set
    End Property

    <Category("Applications && Locations"), DisplayName("Contributions Folder"), Description("The locations where .json/packages and downloaded library and hardware staging files are stored. The default us user/appdata/roaming/arduiuno15"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
    Public Property ContributionsFolderName() As String
        Get
            Return [Get]("Contributions", "Contributions Path", "")
        End Get
        Set(ByVal value As String)
            [Set]("Contributions", "Contributions Path", value)
            AddInShared.UserConfigSettings.Set("Contributions", "Contributions Path", value)
            ' Marks the application configuration as changed so it is re-read. This is the same
            ' flag ConfigurePluginEditor sets after its dialog.
            AddInApp.McuAppConfigChanged = True
        End Set
    End Property

    <Category("Compiler"), DisplayName("Warnings"), Description("Show compiler warnings")> _
    Public Property CompilerVerboseWarnings() As Boolean
        Get
            Return [Get]("Compile", "Verbose Warnings", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose Warnings", value)
            AddInShared.UserConfigSettings.Set("Compile", "Verbose Warnings", value)
        End Set
    End Property

    <Category("Compiler"), Description("Show the build properties for the current hardware in the build output"), DisplayName("Show Build Properties")> _
    Public Property CompilerShowBuildProperties() As Boolean
        Get
            ' Persisted only by SaveAll, unlike the verbose flags around it, which also write to
            ' the store directly.
            Return [Get]("Compile", "Show Build Properties", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Show Build Properties", value)
        End Set
    End Property

    <Description("Show detailed compiler output"), Category("Compiler"), DisplayName("Verbose")> _
    Public Property CompilerVerbose() As Boolean
        Get
            Return [Get]("Compile", "Verbose", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose", value)
            AddInShared.UserConfigSettings.Set("Compile", "Verbose", value)
        End Set
    End Property

    <Category("Compiler"), Description("Show the build folder after compilation in the output window"), DisplayName("Show Build Folder")> _
    Public Property CompilerShowBuildFolder() As Boolean
        Get
            Return [Get]("Compile", "Show Build Folder", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Show Build Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Show Build Folder", value)
        End Set
    End Property

    <DisplayName("Release Configuration"), Description("Compile and upload for specific configuration name"), Category("Compiler")> _
    Public Property CompileNormalConfigurationName() As String
        Get
            ' Both configuration names default to "" and persist only through SaveAll.
            Return [Get]("Compile", "Normal Configuration", "")
        End Get
        Set(ByVal value As String)
            [Set]("Compile", "Normal Configuration", value)
        End Set
    End Property

    <DisplayName("Debug Configuration"), Description("Debug compile and upload for specific configuration name"), Category("Compiler")> _
    Public Property CompileDebugConfigurationName() As String
        Get
            Return [Get]("Compile", "Debug Configuration", "")
        End Get
        Set(ByVal value As String)
            [Set]("Compile", "Debug Configuration", value)
        End Set
    End Property

    <DisplayName("Stop On Error"), Description("Stop the compile immediately if core or libs return an error"), Category("Compiler")> _
    Public Property CompilerStopOnError() As Boolean
        Get
            Return [Get]("Compile", "Stop On Error", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Stop On Error", value)
        End Set
    End Property

#End Region

    <Category("Compiler Optimisation"), Description("Only compile the core that has changed since the last compile"), DisplayName("Core Modified")> _
    Public Property CompilerOptimiseCore() As Boolean
        Get
            ' Both optimisation flags default to True, so only changed cores and libraries are
            ' rebuilt unless the user switches this off.
            Return [Get]("Compile", "Core Modified", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Core Modified", value)
        End Set
    End Property

    <Description("Only compile libraries that have changed since the last compile"), DisplayName("Library Modified"), Category("Compiler Optimisation")> _
    Public Property CompilerOptimiseLibs() As Boolean
        Get
            Return [Get]("Compile", "Library Modified", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Library Modified", value)
        End Set
    End Property

    <Category("Intellisense"), DisplayName("Always Re-Add Header"), Description("In some versions of Visual Studio, intellisense will only refresh reliably when Visual Micro removes and re-adds the auto generated vsarduino.h header. Disable this feature to prevent this feature. If the intellisense becomes wrong then switching board or re-opening the project will fix the problem. It is recommended to leave this setting On (default)")> _
    Public Property AlwaysReAddHeader() As Boolean
        Get
            ' Defaults to False when unset and persists only through SaveAll.
            Return [Get]("Intellisense", "Always ReAdd Header", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Intellisense", "Always ReAdd Header", value)
        End Set
    End Property

    <Description("Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"), [ReadOnly](True), DisplayName("Delete Commands"), Category("On Shutdown")> _
    Public Property OnShutdownDeleteCommands() As Boolean
        Get
            ' Defaults to False when unset and persists only through SaveAll.
            Return [Get]("OnShutdown", "DeleteCommands", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("OnShutdown", "DeleteCommands", value)
        End Set
    End Property


    <Category("Micro Explorer"), Description("When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)"), DisplayName("View Project Properties")> _
    Public Property MicroExplorerOpensProjectProperties() As Boolean
        Get
            Return [Get]("Micro Explorer", "ViewProjectPropertiesWindow", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Micro Explorer", "ViewProjectPropertiesWindow", value)
        End Set
    End Property


    <DisplayName("Show on Main Menu"), [ReadOnly](True), Description("Show Visual Micro commands menu on the main menu bar"), Category("User Interface")> _
    Public Property ShowOnMainMenuBar() As Boolean
        Get
            Return [Get]("User Interface", "UseMainMenuBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "UseMainMenuBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "UseMainMenuBar", value)
        End Set
    End Property

    <Category("User Interface"), [ReadOnly](True), DisplayName("Show on Tools Menu"), Description("Show Visual Micro commands menu on the tools menu")> _
    Public Property ShowOnToolsMenuBar() As Boolean
        Get
            ' Defaults to True, unlike the main menu flag above.
            Return [Get]("User Interface", "UseToolsMenuBar", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "UseToolsMenuBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "UseToolsMenuBar", value)
        End Set
    End Property

    <Description("An internal version allowing the UI to be manipulated once for each version"), DisplayName("UIVersion"), Category("User Interface"), [ReadOnly](True)> _
    Public Property UIVer() As Integer
        Get
            ' An Integer counter that defaults to 0. Values are stored as given, with no range
            ' check here.
            Return [Get]("User Interface", "UIVer", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("User Interface", "UIVer", value)
        End Set
    End Property


    <Category("User Interface"), [ReadOnly](True), Description("Auto hide the boards tool bar unless working with an arduino project"), DisplayName("Auto Hide Boards Bar")> _
    Public Property AutoHideBoardsBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideBoardsBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideBoardsBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "AutoHideBoardsBar", value)
        End Set
    End Property

    <[ReadOnly](True), Category("User Interface"), DisplayName("Auto Hide Serial Bar"), Description("Auto hide the serial monitor tool bar unless working with an arduino project")> _
    Public Property AutoHideSerialBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideSerialBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideSerialBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "AutoHideSerialBar", value)
        End Set
    End Property

    <DisplayName("Installed"), [ReadOnly](True), Category("User Interface"), Description("If false, then visual micro will uninstall all customisations it has added to your visual studio application. If you subsequently switch the addin back on you might be missing a few menu items. In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]")> _
    Public Property AddInInstalled() As Boolean
        Get
            ' Defaults to True and persists only through SaveAll.
            Return [Get]("User Interface", "Installed", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Installed", value)
        End Set
    End Property


    <[ReadOnly](True), Category("System"), DisplayName("User Interface"), Description("Has run once so don't auto prompt ide locations etc.")> _
    Public Property HasRunOnce() As Boolean
        Get
            ' Defaults to False, so a fresh profile reads as never having run. The setter persists
            ' at once, so the flag survives even if SaveAll is skipped.
            Return [Get]("User Interface", "Has Run Once", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Has Run Once", value)
            AddInShared.UserConfigSettings.Set("User Interface", "Has Run Once", value)
        End Set
    End Property

    <Description("Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required."), DisplayName("Trace"), Category("User Interface")> _
    Public Property AddInTrace() As Boolean
        Get
            ' Defaults to False and persists only through SaveAll.
            Return [Get]("User Interface", "Trace", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Trace", value)
        End Set
    End Property

#Region "serial monitor"

    <[ReadOnly](True), Description("Line endings"), Category("Communications"), DisplayName("Line Endings")> _
    Public Property ComLineEndings() As Integer
        Get
            ' Defaults to 0 when unset. The setter writes any Integer to both the cache and the
            ' store.
            Return [Get]("Communications", "Line Endings", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Line Endings", value)
            AddInShared.UserConfigSettings.Set("Communications", "Line Endings", value)
        End Set
    End Property

    <[ReadOnly](True), DisplayName("Baud Rate"), Description("Baud rate"), Category("Communications")> _
    Public Property ComBaudRate() As Integer
        Get
            ' Defaults to 115200 when unset. Other numbers pass through unchecked.
            Return [Get]("Communications", "Baud Rate", 115200)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Baud Rate", value)
            AddInShared.UserConfigSettings.Set("Communications", "Baud Rate", value)
        End Set
    End Property


    <Description("Rx line prefix date format"), Category("Communications"), DisplayName("Rx date format")> _
    Public Property ComRxLinePrefixDateFormat() As String
        Get
            ' Defaults to an empty string when unset and persists at once.
            Return [Get]("Communications", "Rx Date Format", "")
        End Get
        Set(ByVal value As String)
            [Set]("Communications", "Rx Date Format", value)
            AddInShared.UserConfigSettings.Set("Communications", "Rx Date Format", value)
        End Set
    End Property


    <[ReadOnly](True), DisplayName("Last Port"), Description("Last Port"), Category("Communications")> _
    Public Property ComLastPort() As String
        Get
            Return [Get]("Communications", "Last Port", "")
        End Get
        Set(ByVal value As String)
            ' Follows the same compare-before-write rule as LastBoardName, so selecting the same
            ' port again does not touch the store.
            If [Get]("Communications", "Last Port", "") <> value Then
                [Set]("Communications", "Last Port", value)
                AddInShared.UserConfigSettings.Set("Communications", "Last Port", value)
            End If
        End Set
    End Property


    <Description("Serial viewer max size"), DisplayName("Screen Buffer Size"), Category("Communications")> _
    Public Property ComScreenBufferSize() As Integer
        Get
            ' Defaults to 100000. Any stored value below 1000 is replaced by 10000 on read.
            ' Example: 500 reads as 10000, while 1000 reads as 1000. The setter stores the raw
            ' number, so the correction is applied on every read.
            Dim r As Integer = [Get]("Communications", "Screen Buffer Size", 100000)
            If r < 1000 Then r = 10000
            Return r
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Screen Buffer Size", value)
        End Set
    End Property

    <DisplayName("Single Instance"), Category("Communications"), Description("Single instance")> _
    Public Property ComSingleInstance() As Boolean
        Get
            Return [Get]("Communications", "Single Instance", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Single Instance", value)
        End Set
    End Property

    <Description("Outbound Suggestions"), Category("Communications"), DisplayName("Outbound Suggestions")> _
    Public Property OutboundSuggestions() As Boolean
        Get
            ' While the debug tool is disabled this reads as False, whatever is stored. The stored
            ' value is kept and shows again once the tool is enabled, and the setter still records
            ' changes.
            If Not Helper.AddInApp.DebugToolEnabled Then
                Return False
            End If
            Return [Get]("Communications", "Outbound Suggestions", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Outbound Suggestions", value)
            AddInShared.UserConfigSettings.Set("Communications", "Outbound Suggestions", value)
        End Set
    End Property


    <DisplayName("Auto Clear"), Description("Auto Clear"), Category("Communications")> _
    Public Property ComAutoClear() As Boolean
        Get
            Return [Get]("Communications", "Auto Clear", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Clear", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto Clear", value)
        End Set
    End Property


    <Description("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found."), DisplayName("Network Discovery"), Category("Communications")> _
    Public Property AllowNetworkDiscovery() As Boolean
        Get
            ' Gated on DebugToolEnabled in the same way as OutboundSuggestions.
            If Not Helper.AddInApp.DebugToolEnabled Then
                Return False
            End If
            Return [Get]("Communications", "Network Discovery", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Network Discovery", value)
            AddInShared.UserConfigSettings.Set("Communications", "Network Discovery", value)
        End Set
    End Property

    <Category("Communications"), Description("Show additional information in serial port tool bar list and window titles.  This property is ignored if 'Network Discovery' is enabled."), DisplayName("Friendly Port Lists")> _
    Public Property ComFriendlyPortNames() As Boolean
        Get
            ' Gated on DebugToolEnabled in the same way as OutboundSuggestions.
            If Not Helper.AddInApp.DebugToolEnabled Then
                Return False
            End If
            Return [Get]("Communications", "Friendly Port Names", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Friendly Port Names", value)
            AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Names", value)
        End Set
    End Property


    <DisplayName("Friendly Port Menus"), Description("Show friendly names in serial port menus. This property is ignored if 'Network Discovery' is enabled."), Category("Communications")> _
    Public Property ComFriendlyPortNamesOnMenus() As Boolean
        Get
            ' Gated on DebugToolEnabled in the same way as OutboundSuggestions.
            If Not Helper.AddInApp.DebugToolEnabled Then
                Return False
            End If
            Return [Get]("Communications", "Friendly Port Name Menu", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Friendly Port Name Menu", value)
            AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Name Menu", value)
        End Set
    End Property

    <Description("The last error that was encountered during a port discovery event. If an error was encountered then friendly port names and network ip discovery are set to false. Re-enable as required."), Category("Communications"), DisplayName("Port Discovery Error")> _
    Public Property ComDiscoveryLastError() As String
        Get
            Return [Get]("Communications", "Last Discovery Error", "")
        End Get
        Set(ByVal value As String)
            ' Stored as given, both in the cache and immediately in the store.
            [Set]("Communications", "Last Discovery Error", value)
            AddInShared.UserConfigSettings.Set("Communications", "Last Discovery Error", value)
        End Set
    End Property


    <DisplayName("Auto Scroll"), Category("Communications"), Description("Auto Scroll")> _
    Public Property ComAutoScroll() As Boolean
        Get
            Return [Get]("Communications", "Auto Scroll", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Scroll", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto Scroll", value)
        End Set
    End Property

    <DisplayName("Auto Re-Connect"), Description("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. "), Category("Communications")> _
    Public Property ComReConnect() As Boolean
        Get
            ' Defaults to False, so reconnecting is off unless the user switches it on.
            Return [Get]("Communications", "Auto ReConnect", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto ReConnect", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto ReConnect", value)
        End Set
    End Property

    <DisplayName("Dtr")> _
    <Description("Dtr")> _
    <Category("Communications")> _
    Public Property ComDtr() As Boolean
        Get
            Return [Get]("Communications", "Dtr", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Dtr", value)
            AddInShared.UserConfigSettings.Set("Communications", "Dtr", value)
        End Set
    End Property

    <Category("Communications"), Description("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)"), DisplayName("Ssh Connection Timeout")> _
    Public Property SshConnectionTimeout() As Integer
        Get
            ' Defaults to 0 when unset. The value is stored without a range check.
            Return [Get]("Communications", "Ssh Connection Timeout", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Ssh Connection Timeout", value)
            AddInShared.UserConfigSettings.Set("Communications", "Ssh Connection Timeout", value)
        End Set
    End Property


#End Region

#Region "Programmers"

    <Category("Programmers"), [ReadOnly](True), DisplayName("Last Programmer"), Description("Last Programmer")> _
    Public Property ProgrammerLastProgrammer() As String
        Get
            ' Persisted at once through both the cache and the store.
            Return [Get]("Programmers", "Last Programmer", "")
        End Get
        Set(ByVal value As String)
            [Set]("Programmers", "Last Programmer", value)
            AddInShared.UserConfigSettings.Set("Programmers", "Last Programmer", value)
        End Set
    End Property

    <Description("Upload Using Programmer"), Category("Programmers"), DisplayName("Upload Using")> _
    Public Property ProgrammerUploadUsing() As Boolean
        Get
            Return [Get]("Programmers", "Upload Using Programmer", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Programmers", "Upload Using Programmer", value)
            AddInShared.UserConfigSettings.Set("Programmers", "Upload Using Programmer", value)
        End Set
    End Property

#End Region


#Region "Refresh"

    <[ReadOnly](True), DisplayName("Auto Detect"), Description("If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio. Intellisense updates will only happen when you switch board or compile."), Category("User Interface")> _
    Public Property AddInAutoDetect() As Boolean
        Get
            ' Defaults to True and persists only through SaveAll.
            Return [Get]("User Interface", "Auto Detect", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Auto Detect", value)
        End Set
    End Property
#End Region

    <Category("User Interface"), [ReadOnly](True), DisplayName("Platform Explorer Used")> _
    Public Property PlatformExplorerFirstLoaded() As Boolean
        Get
            ' Bypasses the cache, so each read goes to the store and each write persists at once.
            ' ReloadAll and SaveAll have no effect on this value.
            Return AddInShared.UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False)
        End Get
        Set(ByVal value As Boolean)
            AddInShared.UserConfigSettings.Set("User Experience", "Platform Explorer Loaded", value)
        End Set
    End Property

    <DisplayName("Version"), [ReadOnly](True), Category("Version")> _
    Public ReadOnly Property AppVersion() As String
        Get
            Return _appVersion
        End Get
    End Property

    <DisplayName("Version Minor"), [ReadOnly](True), Category("Version")> _
    Public ReadOnly Property AppMinorVersion() As String
        Get
            Return _appMinorVersion
        End Get
    End Property


    <Category("Version"), DefaultValue(""), [ReadOnly](True), DisplayName("Assembly Location")> _
    Public ReadOnly Property AssemblyLocation() As String
        Get
            ' Reports the file path of the assembly containing this class, read through reflection
            ' on each access.
            Return System.Reflection.Assembly.GetExecutingAssembly().Location
        End Get
    End Property

#Region "Upgrades"

    <Category("System"), DisplayName("Available Version"), [ReadOnly](True)> _
    Public Property AvailableAppVersion() As String
        Get
            Return [Get]("System", "Available Version", "")
        End Get
        Set(ByVal value As String)
            [Set]("System", "Available Version", value)
            AddInShared.UserConfigSettings.Set("System", "Available Version", value)
        End Set
    End Property

    <DisplayName("Hardware Id"), DefaultValue(""), Category("System")> _
    Public ReadOnly Property HardwareId() As String
        Get
            ' Reading this property has side effects. The first read with no stored id creates one
            ' and persists it, and later reads push the stored id into KeyHelper.StaticHardwareId.
            Dim ret As String = [Get]("System", "Hardware Id", "")
            If ret = "" Then
                Try
                    ' If computing the id throws, a random GUID is used instead. Once stored, that
                    ' value is returned unchanged on later reads.
                    ret = Global.Visual.Micro.Utils.Licensing.KeyHelper.GetCurrentHardwareId()
                Catch ex As Exception
                    ret = System.Guid.NewGuid.ToString
                End Try
                [Set]("System", "Hardware Id", ret)
                AddInShared.UserConfigSettings.Set("System", "Hardware Id", ret)
            Else
                ' Only the branch that finds a stored id sets StaticHardwareId. The first-time
                ' branch does not assign it here.
                Global.Visual.Micro.Utils.Licensing.KeyHelper.StaticHardwareId = ret
            End If
            Return ret
        End Get
    End Property

    <DisplayName("Serial No."), Category("System"), DefaultValue("")> _
    Public ReadOnly Property SerialNumber() As String
        Get
            ' A stored value that does not parse as a GUID is discarded, with the Guid constructor
            ' used only as a format check. Example: "abc" makes the constructor throw, ret becomes
            ' "", and a new GUID is generated and persisted.
            Dim ret As String = [Get]("System", "Serial Number", "")
            Try
                Dim g As New Guid(ret)
            Catch ex As Exception
                ret = ""
            End Try

            If ret = "" Then
                ret = Guid.NewGuid.ToString
                [Set]("System", "Serial Number", ret)
                AddInShared.UserConfigSettings.Set("System", "Serial Number", ret)
            End If
            Return ret
        End Get
    End Property

    <Category("System"), DisplayName("Stop trying to sell me stuff"), Description("Stop try to sell me upgrades, do not automatically open offer or reminder windows. Leave me alone :)"), DefaultValue(False)> _
    Public ReadOnly Property StopTryingToSellMeStuff() As Boolean
        Get
            ' Read-only here, with no setter. The value comes only from the store and defaults to
            ' False.
            Return [Get]("Auto Prompts", "Stop Trying To Sell Me Stuff", False)
        End Get
    End Property
    <Description("Automatic discovery of new updates and features."), Category("System"), DefaultValue(True), DisplayName("Check for updates")> _
    Public ReadOnly Property CheckForUpdates() As Boolean
        Get
            ' Read-only here and defaults to True when nothing is stored.
            Return [Get]("System", "Check for updates", True)
        End Get
    End Property


    Public Property LastUpdateCheckDateTime() As DateTime
        Get
            ' The timestamp is kept as text in XML round-trip form. An empty or unparsable value
            ' reads as the notset constant, so callers can compare against that value to mean
            ' never checked.
            Dim v As String = [Get]("System", "Last check for updates", "")
            Dim ret As DateTime
            Const notset As DateTime = #1/1/1900#
            If v <> "" Then
                Try
                    ret = System.Xml.XmlConvert.ToDateTime(v, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                    ret = notset
                End Try
            Else
                ret = notset
            End If
            Return ret
        End Get
        Set(ByVal value As DateTime)
            ' RoundtripKind keeps the DateTime Kind, so a UTC value stored here reads back as UTC,
            ' and the getter above parses the same form.
            Dim v As String = System.Xml.XmlConvert.ToString(value, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for updates", v)
            AddInShared.UserConfigSettings.Set("System", "Last check for updates", v)
        End Set
    End Property

    Public Property LastPowerToolsDebuggerCheckDateTime() As DateTime
        Get
            ' Uses the same text format and notset fallback as LastUpdateCheckDateTime, under its
            ' own key.
            Dim v As String = [Get]("System", "Last check for power tools license", "")
            Dim ret As DateTime
            Const notset As DateTime = #1/1/1900#
            If v <> "" Then
                Try
                    ret = System.Xml.XmlConvert.ToDateTime(v, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                    ret = notset
                End Try
            Else
                ret = notset
            End If
            Return ret
        End Get
        Set(ByVal value As DateTime)
            Dim v As String = System.Xml.XmlConvert.ToString(value, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for power tools license", v)
            AddInShared.UserConfigSettings.Set("System", "Last check for power tools license", v)
        End Set
    End Property

    <Category("System"), DisplayName("Url Override"), Description("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin."), DefaultValue("")> _
    Public ReadOnly Property AutoUpdateUrlOverride() As String
        Get
            ' Read-only here and defaults to an empty string when nothing is stored.
            Return [Get]("System", "Url Override", "")
        End Get
    End Property
#End Region

End Class
