' Exposes the add-in's user settings as attributed properties for a property grid, with a display
' name, category, description and, for some, a modal editor. Reads pass through the private Get,
' which serves values from a Hashtable cache keyed "section\name" and loads a key from
' UserConfigSettings on its first miss. Writes through the private Set only change that cache, so
' many setters also call UserConfigSettings.Set to persist at once, while the rest persist only
' when SaveAll copies every cached key back to the store. ReloadAll drops the cache, so cache-only
' changes are lost unless SaveAll runs first. Licence properties go through
' Helper.AddInApp.ProductManager, and the two nested editors open modal dialogs from the grid.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports Visual.Micro.Utils.Licensing
Imports System.Windows.Forms.Design
Imports Visual.Micro.Utils.Licensing.KeyHelper
Imports System.Xml
Imports Visual.Micro.Utils
Imports System.IO
Imports Visual.Micro.ProgramConfiguration.Constants

Public Class AddInToolsOptions

    Private _addInApp As AddInApp
    Private _appVersion As String = "1.1507.26"
    Private _appMinorVersion As String = "0"
    ''' <summary>
    ''' Cache of every setting read or written, keyed "section\name", holding whatever the store
    ''' returned or the setter supplied (Nothing included); SaveAll writes all of it back, including
    ''' keys that were only read.
    ''' </summary>
    Private _Properties As New Hashtable

    ''' <summary>
    ''' Drops the whole cache rather than refreshing it, so the next Get of each key goes to
    ''' UserConfigSettings again; values changed only through [Set] and not yet saved are discarded.
    ''' </summary>
    Public Sub ReloadAll()
        _Properties = New Hashtable
    End Sub

    ''' <summary>
    ''' Writes each cached entry back by turning its cache key into a folder path and a property
    ''' name, then tells the running add-in that properties changed; with no add-in instance, the
    ''' values are stored but no notification is sent.
    ''' </summary>
    Public Sub SaveAll()
        For Each sKey As String In _Properties.Keys
            Dim oValue As Object = _Properties(sKey)

            ' The last backslash-separated segment is the property name and everything before it
            ' is the folder path, e.g. "Debug Auto Breakpoints\loop(): TracePoint2" splits into
            ' the two parts ["Debug Auto Breakpoints", "loop(): TracePoint2"].
            Dim aKeys As String() = sKey.Split("\".ToCharArray)
            Dim sProp As String = ""
            Dim sFolders As String = ""
            sProp = aKeys(aKeys.Length - 1)
            ' Blanking the last element and joining leaves a trailing separator ("Debug Auto
            ' Breakpoints\"), which the Trim removes; a multi-level section such as "A\B\name"
            ' gives folders "A\B" and property "name".
            aKeys(aKeys.Length - 1) = ""
            sFolders = String.Join("\", aKeys).Trim("\".ToCharArray)

            UserConfigSettings.Set(sFolders, sProp, oValue)
        Next sKey

        If (Helper.AddInApp IsNot Nothing) Then
            ' not all set methods call saveall, so ensure that mcu configs get reloaded
            ' especially if you have enabled visual studio break on error then it is quite
            ' likely that we will reload our config threads before the set methods have had
            ' a chance to run
            Helper.AddInApp.OnAddInPropertiesChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Cache-first lookup: a hit returns the cached value, and a miss loads from UserConfigSettings
    ''' with the default and caches that result, so each key reaches the store at most once between
    ''' ReloadAll calls.
    ''' </summary>
    Private Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object
        Dim sKey As String = sSection & "\" & sName
        If (_Properties.ContainsKey(sKey)) Then
            Dim oResult As Object = _Properties(sKey)
            ' The substitution applies only when the default is a String: a cached Nothing or ""
            ' then comes back as the default, e.g. a Message Text cached as Nothing reads as "". A
            ' cached Nothing under a Boolean or Integer default is returned unchanged, and the
            ' calling property then converts it to False or 0.
            If oDefault IsNot Nothing Then
                If (oDefault.GetType.ToString = "System.String") Then
                    If (String.IsNullOrEmpty(oResult)) Then
                        oResult = oDefault
                    End If
                End If
            End If

            ' The substituted default is only returned, not written back, so the cache still holds
            ' the empty value and SaveAll persists it as such.
            Return oResult
        End If

        ' Whatever the store returns, the passed default included, is cached, so later reads of
        ' this key return that value without consulting the store even if the store changes
        ' meanwhile.
        Dim oReallyResult As Object = UserConfigSettings.Get(sSection, sName, oDefault)
        _Properties.Add(sKey, oReallyResult)
        Return oReallyResult
    End Function

    ''' <summary>
    ''' Only updates the cache; the value reaches UserConfigSettings when SaveAll runs, unless the
    ''' calling setter also writes it through itself. Assigning by key both adds and replaces, so
    ''' the ContainsKey branch only chooses between the two explicit forms.
    ''' </summary>
    Private Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
        Dim sKey As String = sSection & "\" & sName
        If (_Properties.ContainsKey(sKey)) Then
            _Properties(sKey) = Value
        Else
            _Properties.Add(sKey, Value)
        End If
    End Sub

    <DisplayName("License Status"), Description("This is the current state of the 'productivity pack with usb debugger' license"), Category("Application Features")> _
    Public ReadOnly Property DebuggerLicenseStatus() As String
        Get
            ' Asks the product manager for the activation status text of the licensed product;
            ' there is no exception guard, so a missing add-in or product manager surfaces as an
            ' exception from the getter.
            Return Helper.AddInApp.ProductManager.ProductActivationStatus("10001")
        End Get
    End Property

    <Category("Application Features"), Description("This mode automatically attempts to register unlicensed machines when the application starts. It is useful for mass rollout of enterprise/educational licences. " & vbCrLf & "When 'True' the license key and rollout mode are read from \\ProgramData\VMicro\Settings.xml. See http://visualmicro.com for a complete list of settings or copy \\Users\user_name\AppData\Local\VMicro\Settings.xml." & vbCrLf & "Tip: ProgramData\VMicro\Settings.xml can also be used to install settings and the debugger for all user profiles."), DisplayName("Rollout Mode")> _
    Public ReadOnly Property AutoInstallAndRegister() As Boolean
        Get
            ' Any exception while reading the rollout flag, such as the add-in or product manager
            ' not being available yet, is swallowed and the property reports False.
            Try
                Return Helper.AddInApp.ProductManager.AutoRollout
            Catch e As Exception
            End Try
            Return False
        End Get
    End Property

    <Editor(GetType(TryBuyActivateEditor), GetType(UITypeEditor)), DisplayName("License Key"), Description("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again."), Category("Application Features")> _
    Public Property DebuggerLicenseKey() As String
        Get
            ' In rollout mode the key is hidden by returning "", so the grid never shows the key
            ' used for automatic registration; any exception also yields "".
            Try
                If (Helper.AddInApp.ProductManager.AutoRollout) Then
                    Return ""
                End If

                Return Helper.AddInApp.ProductManager.getLicenseKey("10001")
            Catch e As Exception
            End Try
            Return ""
        End Get
        Set(ByVal value As String)
            ' In rollout mode an empty value, which the grid sends when the user clears the key,
            ' is ignored so the automatic registration is not removed; if reading the rollout flag
            ' throws, the setter carries on as though rollout were off.
            Try
                If (value = "" And Helper.AddInApp.ProductManager.AutoRollout) Then
                    'ignore remove key
                    Return
                End If
            Catch e As Exception
            End Try

            ' A non-empty value is an activation attempt: the product manager's result message is
            ' always shown, and the debug tool is enabled only if the product then reports as
            ' activated. Exceptions in this branch are swallowed, leaving DebugToolEnabled
            ' unchanged.
            If (value <> "") Then
                Try
                    MessageBox.Show(Helper.AddInApp.ProductManager.ActivateProduct("10001", value))
                    If (Helper.AddInApp.ProductManager.ProductActivated("10001") = False) Then
                        Return
                    End If

                    Helper.AddInApp.DebugToolEnabled = True
                Catch e As Exception
                End Try
            Else
                ' An empty value means removal, which needs confirmation; answering No leaves the
                ' registration intact. This branch has no exception guard, so a failure while
                ' deleting propagates to the grid.
                If (MessageBox.Show("Remove the license for this product?", "Visual Micro", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.No) Then
                    Return
                End If

                Helper.AddInApp.ProductManager.DeleteProductRegistration("10001")
                Helper.AddInApp.DebugToolEnabled = False
            End If
        End Set
    End Property

    <DisplayName("loop() - Auto Create Breakpoint"), Description("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints"), Category("Micro Debug - Automated")> _
    Public Property DebuggerAutoCreateTracePoint() As Boolean
        Get
            ' Defaults to True until a value is stored; the key name is used exactly as written in
            ' both the getter and the setter, so renaming one without the other would split the
            ' setting.
            Return [Get]("Debug Auto Breakpoints", "loop(): TracePoint2", True)
        End Get
        Set(ByVal value As Boolean)
            ' Written to both the cache and the store, so the change persists at once rather than
            ' waiting for SaveAll.
            [Set]("Debug Auto Breakpoints", "loop(): TracePoint2", value)
            UserConfigSettings.Set("Debug Auto Breakpoints", "loop(): TracePoint2", value)
        End Set
    End Property

    <DisplayName("loop() - Message/Watch Enabled"), Description("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints"), Category("Micro Debug - Automated")> _
    Public Property DebuggerAutoCreateTracePointMessageEnabled() As Boolean
        Get
            ' Cache-only like most automated-breakpoint flags: a change here is persisted only by
            ' a later SaveAll and is lost if ReloadAll runs first.
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Enabled", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Message Enabled", value)
        End Set
    End Property

    <Description("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control."), Category("Micro Debug - Automated"), DisplayName("loop() - Message/Watch")> _
    Public Property DebuggerAutoCreateTracePointMessage() As String
        Get
            ' An empty default means a stored Nothing reads back as "", because Get substitutes
            ' string defaults for empty cached values.
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Text", "")
        End Get
        Set(ByVal value As String)
            ' Empty text is normalised to Nothing before caching, so SaveAll hands Nothing to
            ' UserConfigSettings for a cleared message; reads still return "" through Get's
            ' string-default rule.
            If (String.IsNullOrEmpty(value)) Then
                value = Nothing
            End If
            [Set]("Debug Auto Breakpoints", "loop(): Message Text", value)
        End Set
    End Property

    <Description("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s)."), Category("Micro Debug - Automated"), DisplayName("loop() - Condition Enabled")> _
    Public Property DebuggerAutoCreateTracePointConditionEnabled() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Condition", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Condition", value)
        End Set
    End Property

    <DisplayName("loop() - Conditional Expression"), Description("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only"), Category("Micro Debug - Automated")> _
    Public Property DebuggerAutoCreateTracePointConditionalExpression() As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Conditional Expression", "")
        End Get
        Set(ByVal value As String)
            ' Same normalisation as the message text: a cleared expression is cached as Nothing
            ' and reads back as "".
            If (String.IsNullOrEmpty(value)) Then
                value = Nothing
            End If
            [Set]("Debug Auto Breakpoints", "loop(): Conditional Expression", value)
        End Set
    End Property

    <Category("Micro Debug - Automated"), DisplayName("loop() - Hit Counter"), Description("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)")> _
    Public Property DebuggerAutoCreateHitCounterEnabled() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", value)
        End Set
    End Property

    <DisplayName("loop() - Hit Count Frequency (ms)"), Description("The number of milliseconds between execution of the automatic breakpoint"), Category("Micro Debug - Automated")> _
    Public Property DebuggerAutoCreateHitCountFrequency() As Integer
        Get
            ' Defaults to 0 when nothing is stored; no range check is applied here, so any Integer
            ' the grid accepts is cached.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", value)
        End Set
    End Property

    <DisplayName("Automatic Debugging"), Category("Micro Debug - Advanced"), Browsable(False), Description("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific.")> _
    Public Property DebuggerAutoEnable() As Boolean
        Get
            ' Defaults to True; the setter below persists immediately as well as caching.
            Return [Get]("Debug Settings", "Always Debug", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Always Debug", value)
            UserConfigSettings.Set("Debug Settings", "Always Debug", value)
        End Set
    End Property

    <DisplayName("Hit Counters"), Description("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'"), Category("Micro Debug")> _
    Public Property MicroDebugHitCounterType() As DebugConstants.HitCounterType
        Get
            ' The stored value may come back as the enum itself, a number, or its name as
            ' text, depending on how the settings store round-tripped it. A direct conversion
            ' is tried first, then parsing by name, and Milliseconds is used if both fail.
            Dim oReallyResult As Object = [Get]("Debug Settings", "Hit Counter", DebugConstants.HitCounterType.Milliseconds)
            ' Holds the converted result; each fallback in the nested Try blocks assigns it before
            ' the single Return.
            Dim oResult As DebugConstants.HitCounterType

            Try
                oResult = oReallyResult
            Catch e As Exception
                Try
                    oResult = [Enum].Parse(GetType(DebugConstants.HitCounterType), oReallyResult.ToString)
                Catch ee As Exception
                    oResult = DebugConstants.HitCounterType.Milliseconds
                End Try
            End Try

            Return oResult
        End Get
        Set(ByVal value As DebugConstants.HitCounterType)
            [Set]("Debug Settings", "Hit Counter", value)
        End Set
    End Property


    <Browsable(False), Category("Micro Debug - Advanced"), Description("Allow code to stop at breakpoints. This is the default setting and can be overridden in 'properties window' of each project. F5 or Start Debug will then continue to the next breakpoint"), DisplayName("Break/Pause")> _
    Public Property MicroDebugDefaultBreakPause() As Boolean
        Get
            ' Defaults to True and is written through to the store by the setter.
            Return [Get]("Debug Settings", "Break/Pause", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Break/Pause", value)
            UserConfigSettings.Set("Debug Settings", "Break/Pause", value)
        End Set
    End Property

    <Description("A quick way to enable/disable features for novice users such as hints, tips and the automatic creation of a loop - breakpoint."), DisplayName("Tutorial Mode"), Category("Micro Debug - Advanced"), Browsable(True)> _
    Public Property MicroTutorialMode() As Boolean
        Get
            ' Defaults to True; persisted immediately on set.
            Return [Get]("General", "Tutorial Mode", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("General", "Tutorial Mode", value)
            UserConfigSettings.Set("General", "Tutorial Mode", value)
        End Set
    End Property

    <[ReadOnly](True), Category("Applications && Locations"), DisplayName("Application Ide Locations"), Editor(GetType(ConfigurePluginEditor), GetType(UITypeEditor)), Description("Configure the locations where ide apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions.")> _
    Public ReadOnly Property Applications() As [String]
        Get
            ' A fixed label rather than a stored setting; the actual configuration happens in
            ' ConfigurePluginEditor's dialog, whose EditValue returns this value unchanged.
            Return "Click to configure Ide locations"
        End Get
    End Property

    <DisplayName("Arduino Application"), [ReadOnly](True), Description("The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging."), Category("Applications && Locations"), Browsable(False), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
    Public Property ArduinoDirectory() As String
        Get
            ' Stores the folder path; the setter only accepts a folder that has a "hardware"
            ' subfolder.
            Return [Get]("Locations", "Arduino Application", "")
        End Get
        Set(ByVal value As String)
            ' A non-empty path must contain a "hardware" subfolder, i.e. value & "\hardware" must
            ' exist; otherwise a message is shown and nothing is cached. An empty value skips the
            ' check and clears the setting.
            If value <> "" Then
                Dim root As New DirectoryInfo(value & "\hardware")
                If Not root.Exists Then
                    MsgBox("Unable to find a valid folder at this location")
                    Return
                End If
            End If
            [Set]("Locations", "Arduino Application", value)
        End Set
    End Property

    <Category("Applications && Locations"), DisplayName("My Visual Micro Configs"), Description("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new ide apps and override hardware settings"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
    Public Property MyVisualMicroConfigPath() As String
        Get
            Return [Get]("Locations", "My Visual Micro Config", "")
        End Get
        Set(ByVal value As String)
            ' A missing folder can be created on request, but the value is cached whatever
            ' happens: cancelling the prompt or a failed Create still stores the path. An empty
            ' value skips all checks.
            If Not String.IsNullOrEmpty(value) Then
                Dim root As New DirectoryInfo(value)
                If Not root.Exists Then
                    If (MsgBox("The folder does not exist. Would you like to create " & value, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok) Then
                        Try
                            root.Create()
                        Catch e As Exception
                            MsgBox("Unable to create folder " & value & vbCrLf & vbCrLf & e.Message, MsgBoxStyle.OkOnly, "Visual Micro")
                        End Try
                    End If
                End If

            End If
            [Set]("Locations", "My Visual Micro Config", value)
        End Set
    End Property

    <Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Browsable(False), Description("This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored."), DisplayName("Sketchbook Fallback"), Category("Applications && Locations")> _
    Public Property ArduinoDirectorySketchbook() As String
        Get
            ' Cache-only; persisted by SaveAll.
            Return [Get]("Locations", "Arduino Sketchbook", "")
        End Get
        Set(ByVal value As String)
            [Set]("Locations", "Arduino Sketchbook", value)
        End Set
    End Property

    <Category("Applications && Locations"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), DisplayName("Cygwin"), Description("The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)")> _
    Public Property CygwinDirectory() As String
        Get
            Return [Get]("Locations", "Cygwin", "")
        End Get
        Set(ByVal value As String)
            [Set]("Locations", "Cygwin", value)
        End Set
    End Property

    <Category("Toolchain Locations"), DisplayName("avr"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Description("Leave this empty for standard Arduino and Arduino 1.5+. This is for Arduino 1.0.x custom tool chain. You must have also installed your own version of WinAVR from http://sourceforge.net/projects/winavr")> _
    Public Property WinAVRDirectory() As String
        Get
            Return [Get]("Locations", "WinAVR Application", "")
        End Get
        Set(ByVal value As String)
            [Set]("Locations", "WinAVR Application", value)
        End Set
    End Property

    <DisplayName("Parent Libraries"), Category("Mcu General"), Description("Search for library files in the sketch parent folder")> _
    Public Property AllowParentLibraries() As Boolean
        Get
            ' Defaults to False; cache-only, persisted by SaveAll.
            Return [Get]("Locations", "AllowParentLibraries", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Locations", "AllowParentLibraries", value)
        End Set
    End Property

    ''' <summary>
    ''' Per-board custom menu choices are stored under one section with a composed name, e.g. board
    ''' id "b1" and menu "cpu" give "custom_b1_cpu"; the value is cached and persisted immediately.
    ''' </summary>
    Public Sub BoardCustomMenuOptionSaveValue(ByVal oBoard As processing.app.Board, ByVal menuId As String, ByVal optionaValue As String)
        Dim sPropName As String = "custom_" & oBoard.getId & "_" & menuId
        Dim oCurrentValue As String = optionaValue
        [Set]("Board Custom Options", sPropName, oCurrentValue)
        UserConfigSettings.Set("Board Custom Options", sPropName, oCurrentValue)
    End Sub

    ''' <summary>
    ''' Reads with an empty default so that an empty or missing stored value falls back to the
    ''' caller's oDefault; a stored "" therefore cannot be told apart from no value at all.
    ''' </summary>
    Public Function BoardCustomMenuOptionGetValue(ByVal oBoard As processing.app.Board, ByVal menuId As String, ByVal oDefault As String) As String
        Dim sPropName As String = "custom_" & oBoard.getId & "_" & menuId
        Dim oCurrentValue As Object = [Get]("Board Custom Options", sPropName, "")
        If String.IsNullOrEmpty(oCurrentValue) Then
            oCurrentValue = oDefault
        End If
        Return oCurrentValue
    End Function

    <DisplayName("Last Board"), Category("Mcu General"), Description("Last Board"), [ReadOnly](True), Browsable(False)> _
    Public Property LastBoardName() As String
        Get
            Return [Get]("Arduino General", "Board Name", "")
        End Get
        Set(ByVal value As String)
            ' Writes only when the value differs, so repeated selection of the same board does not
            ' touch the store; the comparison Get may itself load and cache the key first.
            If ([Get]("Arduino General", "Board Name", "") <> value) Then
                [Set]("Arduino General", "Board Name", value)
                UserConfigSettings.Set("Arduino General", "Board Name", value)
            End If
        End Set
    End Property

    <[ReadOnly](True), DisplayName("Last Ide Application"), Description("Last Application"), Category("Mcu General"), Browsable(False)> _
    Public Property LastApplicationName() As String
        Get
            Return [Get]("General", "Application Name", "")
        End Get
        Set(ByVal value As String)
            ' Same change-only write-through as the last board name, keeping unchanged selections
            ' out of the store.
            If ([Get]("General", "Application Name", "") <> value) Then
                [Set]("General", "Application Name", value)
                UserConfigSettings.Set("General", "Application Name", value)
            End If
        End Set
    End Property

    <Browsable(False)>
    Public Property AutoOpen() As Boolean
        Get
            ' These project flags default to True and are cache-only, so their changes persist
            ' only through SaveAll.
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

    <Description("Build in a temporary folder. If False then the projects output folder is used"), [ReadOnly](True), Category("Compiler"), DisplayName("Use Temporary Folder")> _
    Public Property CompilerBuildInTemp() As Boolean
        Get
            ' Defaults to True and is written through immediately.
            Return [Get]("Compile", "Use Temporary Folder", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Use Temporary Folder", value)
            UserConfigSettings.Set("Compile", "Use Temporary Folder", value)
        End Set
    End Property

    <DisplayName("Temporary Build Folder"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Category("Compiler"), Description("Build in specific folder. The default is users/user_name/appdata/local")> _
    Public Property CompilerBuildTempFolderName() As String
        Get
            ' Empty by default; the setter persists at once.
            Return [Get]("Compile", "Temp Build Folder", "")
        End Get
        Set(ByVal value As String)
            [Set]("Compile", "Temp Build Folder", value)
            UserConfigSettings.Set("Compile", "Temp Build Folder", value)
        End Set
    End Property

    <Category("Applications && Locations"), DisplayName("Contributions Folder"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Description("The locations where .json/packages and downloaded library and hardware staging files are stored. The default us user/appdata/roaming/arduiuno15")> _
    Public Property ContributionsFolderName() As String
        Get
            Return [Get]("Contributions", "Contributions Path", "")
        End Get
        Set(ByVal value As String)
            ' Besides persisting the path, raises AddInApp.McuAppConfigChanged, the same flag
            ' ConfigurePluginEditor raises after its dialog, so later code can see that
            ' configuration inputs changed.
            [Set]("Contributions", "Contributions Path", value)
            UserConfigSettings.Set("Contributions", "Contributions Path", value)
            AddInApp.McuAppConfigChanged = True
        End Set
    End Property

    <Description("Show compiler warnings"), Category("Compiler"), DisplayName("Warnings")> _
    Public Property CompilerVerboseWarnings() As Boolean
        Get
            ' Defaults to False; persisted immediately on set.
            Return [Get]("Compile", "Verbose Warnings", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose Warnings", value)
            UserConfigSettings.Set("Compile", "Verbose Warnings", value)
        End Set
    End Property

    <DisplayName("Show Build Properties"), Description("Show the build properties for the current hardware in the build output"), Category("Compiler")> _
    Public Property CompilerShowBuildProperties() As Boolean
        Get
            ' Cache-only; persisted by SaveAll.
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
            UserConfigSettings.Set("Compile", "Verbose", value)
        End Set
    End Property

    <DisplayName("Show Build Folder"), Description("Show the build folder after compilation in the output window"), Category("Compiler")> _
    Public Property CompilerShowBuildFolder() As Boolean
        Get
            Return [Get]("Compile", "Show Build Folder", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Show Build Folder", value)
            UserConfigSettings.Set("Compile", "Show Build Folder", value)
        End Set
    End Property

    <Description("Compile and upload for specific configuration name"), DisplayName("Release Configuration"), Category("Compiler")> _
    Public Property CompileNormalConfigurationName() As String
        Get
            ' Empty by default and cache-only, like the debug configuration name below.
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

    <DisplayName("Stop On Error"), Category("Compiler"), Description("Stop the compile immediately if core or libs return an error")> _
    Public Property CompilerStopOnError() As Boolean
        Get
            ' Defaults to False; cache-only.
            Return [Get]("Compile", "Stop On Error", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Stop On Error", value)
        End Set
    End Property

    <DisplayName("Core Modified"), Description("Only compile the core that has changed since the last compile"), Category("Compiler Optimisation")> _
    Public Property CompilerOptimiseCore() As Boolean
        Get
            ' Both optimisation flags default to True and are cache-only.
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

    <Browsable(False)> _
    Public ReadOnly Property AlwaysReAddHeader() As Boolean
        Get
            ' Fixed value with no backing setting; nothing in this class can change it.
            Return True
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ForceIncludeMcuHeaders() As Boolean
        Get
            ' Fixed value with no backing setting.
            Return False
        End Get
    End Property

    <DisplayName("Delete Commands"), Description("Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"), Category("On Shutdown"), [ReadOnly](True)> _
    Public Property OnShutdownDeleteCommands() As Boolean
        Get
            ' Cache-only; persisted by SaveAll.
            Return [Get]("OnShutdown", "DeleteCommands", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("OnShutdown", "DeleteCommands", value)
        End Set
    End Property

    <Description("When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)"), DisplayName("View Project Properties"), Category("Micro Explorer")> _
    Public Property MicroExplorerOpensProjectProperties() As Boolean
        Get
            Return [Get]("Micro Explorer", "ViewProjectPropertiesWindow", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Micro Explorer", "ViewProjectPropertiesWindow", value)
        End Set
    End Property

    <Description("Show Visual Micro commands menu on the main menu bar"), Category("User Interface"), DisplayName("Show on Main Menu"), [ReadOnly](True)> _
    Public Property ShowOnMainMenuBar() As Boolean
        Get
            ' Defaults to False while the tools-menu flag below defaults to True; both write
            ' through immediately.
            Return [Get]("User Interface", "UseMainMenuBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "UseMainMenuBar", value)
            UserConfigSettings.Set("User Interface", "UseMainMenuBar", value)
        End Set
    End Property

    <Description("Show Visual Micro commands menu on the tools menu"), Category("User Interface"), [ReadOnly](True), DisplayName("Show on Tools Menu")> _
    Public Property ShowOnToolsMenuBar() As Boolean
        Get
            Return [Get]("User Interface", "UseToolsMenuBar", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "UseToolsMenuBar", value)
            UserConfigSettings.Set("User Interface", "UseToolsMenuBar", value)
        End Set
    End Property

    <DisplayName("UIVersion"), Description("An internal version allowing the UI to be manipulated once for each version"), Category("User Interface"), [ReadOnly](True)> _
    Public Property UIVer() As Integer
        Get
            ' Defaults to 0 when nothing is stored; cache-only.
            Return [Get]("User Interface", "UIVer", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("User Interface", "UIVer", value)
        End Set
    End Property

    <[ReadOnly](True), DisplayName("Auto Hide Boards Bar"), Description("Auto hide the boards tool bar unless working with an arduino project"), Category("User Interface")> _
    Public Property AutoHideBoardsBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideBoardsBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideBoardsBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideBoardsBar", value)
        End Set
    End Property

    <Description("Auto hide the serial monitor tool bar unless working with an arduino project"), Category("User Interface"), [ReadOnly](True), DisplayName("Auto Hide Serial Bar")> _
    Public Property AutoHideSerialBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideSerialBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideSerialBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideSerialBar", value)
        End Set
    End Property

    <DisplayName("Installed"), Description("If false, then visual micro will uninstall all customisations it has added to your visual studio application. If you subsequently switch the addin back on you might be missing a few menu items. In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"), [ReadOnly](True), Category("User Interface")> _
    Public Property AddInInstalled() As Boolean
        Get
            ' Defaults to True; cache-only, so a change is persisted only by SaveAll.
            Return [Get]("User Interface", "Installed", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Installed", value)
        End Set
    End Property

    <Description("Has run once so don't auto prompt ide locations etc."), [ReadOnly](True), Category("System"), DisplayName("User Interface")> _
    Public Property HasRunOnce() As Boolean
        Get
            ' Defaults to False until set; the setter persists at once so the flag survives even
            ' without a later SaveAll.
            Return [Get]("User Interface", "Has Run Once", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Has Run Once", value)
            UserConfigSettings.Set("User Interface", "Has Run Once", value)
        End Set
    End Property

    <DisplayName("Trace"), Description("Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required."), Category("User Interface")> _
    Public Property AddInTrace() As Boolean
        Get
            Return [Get]("User Interface", "Trace", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Trace", value)
        End Set
    End Property

    <Description("Line endings"), [ReadOnly](True), Category("Communications"), DisplayName("Line Endings")> _
    Public Property ComLineEndings() As Integer
        Get
            ' Defaults to 0; written through on set.
            Return [Get]("Communications", "Line Endings", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Line Endings", value)
            UserConfigSettings.Set("Communications", "Line Endings", value)
        End Set
    End Property

    <Description("Baud rate"), [ReadOnly](True), Category("Communications"), DisplayName("Baud Rate")> _
    Public Property ComBaudRate() As Integer
        Get
            ' Defaults to 115200 when no rate is stored; written through on set.
            Return [Get]("Communications", "Baud Rate", 115200)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Baud Rate", value)
            UserConfigSettings.Set("Communications", "Baud Rate", value)
        End Set
    End Property

    <DisplayName("Rx date format"), Description("Rx line prefix date format"), Category("Communications")> _
    Public Property ComRxLinePrefixDateFormat() As String
        Get
            ' Empty by default; persisted immediately.
            Return [Get]("Communications", "Rx Date Format", "")
        End Get
        Set(ByVal value As String)
            [Set]("Communications", "Rx Date Format", value)
            UserConfigSettings.Set("Communications", "Rx Date Format", value)
        End Set
    End Property

    <Category("Communications"), [ReadOnly](True), Description("Last Port"), DisplayName("Last Port")> _
    Public Property ComLastPort() As String
        Get
            Return [Get]("Communications", "Last Port", "")
        End Get
        Set(ByVal value As String)
            ' Change-only write, so reselecting the same port causes no store write.
            If ([Get]("Communications", "Last Port", "") <> value) Then
                [Set]("Communications", "Last Port", value)
                UserConfigSettings.Set("Communications", "Last Port", value)
            End If
        End Set
    End Property

    <DisplayName("Screen Buffer Size"), Category("Communications"), Description("Serial viewer max size")> _
    Public Property ComScreenBufferSize() As Integer
        Get
            ' Stored values below 1000 read back as 10000 while the default is 100000, e.g. a
            ' stored 500 returns 10000 and a stored 1000 returns 1000; a cached Nothing converts
            ' to 0 and so also returns 10000. The setter stores the raw value unchanged.
            Dim i As Integer = [Get]("Communications", "Screen Buffer Size", 100000)
            If (i < 1000) Then
                i = 10000
            End If
            Return i
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Screen Buffer Size", value)
        End Set
    End Property

    <Description("Single instance"), DisplayName("Single Instance"), Category("Communications")> _
    Public Property ComSingleInstance() As Boolean
        Get
            ' Defaults to False; cache-only.
            Return [Get]("Communications", "Single Instance", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Single Instance", value)
        End Set
    End Property

    <Category("Communications"), DisplayName("Outbound Suggestions"), Description("Outbound Suggestions")> _
    Public Property OutboundSuggestions() As Boolean
        Get
            ' While the debug tool is disabled this reads as False whatever is stored; the setter
            ' still stores the chosen value, which takes effect once the tool is enabled. The
            ' check has no guard, so a missing add-in throws.
            If (Helper.AddInApp.DebugToolEnabled = False) Then Return False
            Return [Get]("Communications", "Outbound Suggestions", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Outbound Suggestions", value)
            UserConfigSettings.Set("Communications", "Outbound Suggestions", value)
        End Set
    End Property

    <DisplayName("Auto Clear"), Description("Auto Clear"), Category("Communications")> _
    Public Property ComAutoClear() As Boolean
        Get
            ' Defaults to False; persisted immediately.
            Return [Get]("Communications", "Auto Clear", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Clear", value)
            UserConfigSettings.Set("Communications", "Auto Clear", value)
        End Set
    End Property

    <DisplayName("Network Discovery"), Category("Communications"), Description("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found.")> _
    Public Property AllowNetworkDiscovery() As Boolean
        Get
            ' Same gating as Outbound Suggestions: reads False while the debug tool is disabled,
            ' otherwise the stored value with a default of True.
            If (Helper.AddInApp.DebugToolEnabled = False) Then Return False
            Return [Get]("Communications", "Network Discovery", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Network Discovery", value)
            UserConfigSettings.Set("Communications", "Network Discovery", value)
        End Set
    End Property

    <Category("Communications"), DisplayName("Friendly Port Lists"), Description("Show additional information in serial port tool bar list and window titles.  This property is ignored if 'Network Discovery' is enabled.")> _
    Public Property ComFriendlyPortNames() As Boolean
        Get
            ' Gated on the debug tool like the properties above; defaults to True when enabled and
            ' nothing is stored.
            If (Helper.AddInApp.DebugToolEnabled = False) Then Return False
            Return [Get]("Communications", "Friendly Port Names", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Friendly Port Names", value)
            UserConfigSettings.Set("Communications", "Friendly Port Names", value)
        End Set
    End Property

    <Category("Communications"), Description("Show friendly names in serial port menus. This property is ignored if 'Network Discovery' is enabled."), DisplayName("Friendly Port Menus")> _
    Public Property ComFriendlyPortNamesOnMenus() As Boolean
        Get
            ' Gated on the debug tool; uses its own key, separate from the port-list setting.
            If (Helper.AddInApp.DebugToolEnabled = False) Then Return False
            Return [Get]("Communications", "Friendly Port Name Menu", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Friendly Port Name Menu", value)
            UserConfigSettings.Set("Communications", "Friendly Port Name Menu", value)
        End Set
    End Property

    <Category("Communications"), DisplayName("Port Discovery Error"), Description("The last error that was encountered during a port discovery event. If an error was encountered then friendly port names and network ip discovery are set to false. Re-enable as required.")> _
    Public Property ComDiscoveryLastError() As String
        Get
            ' Empty when no error was recorded; written through on set.
            Return [Get]("Communications", "Last Discovery Error", "")
        End Get
        Set(ByVal value As String)
            [Set]("Communications", "Last Discovery Error", value)
            UserConfigSettings.Set("Communications", "Last Discovery Error", value)
        End Set
    End Property

    <Category("Communications"), Description("Auto Scroll"), DisplayName("Auto Scroll")> _
    Public Property ComAutoScroll() As Boolean
        Get
            ' Defaults to True; persisted immediately.
            Return [Get]("Communications", "Auto Scroll", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Scroll", value)
            UserConfigSettings.Set("Communications", "Auto Scroll", value)
        End Set
    End Property

    <Description("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. "), Category("Communications"), DisplayName("Auto Re-Connect")> _
    Public Property ComReConnect() As Boolean
        Get
            ' Defaults to False; persisted immediately.
            Return [Get]("Communications", "Auto ReConnect", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto ReConnect", value)
            UserConfigSettings.Set("Communications", "Auto ReConnect", value)
        End Set
    End Property

    <DisplayName("Dtr"), Description("Dtr"), Category("Communications")> _
    Public Property ComDtr() As Boolean
        Get
            ' Defaults to False; persisted immediately.
            Return [Get]("Communications", "Dtr", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Dtr", value)
            UserConfigSettings.Set("Communications", "Dtr", value)
        End Set
    End Property

    <DisplayName("Ssh Connection Timeout"), Category("Communications"), Description("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)")> _
    Public Property SshConnectionTimeout() As Integer
        Get
            ' Defaults to 0, which the description treats as "use the default timeout"; written
            ' through on set.
            Return [Get]("Communications", "Ssh Connection Timeout", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Ssh Connection Timeout", value)
            UserConfigSettings.Set("Communications", "Ssh Connection Timeout", value)
        End Set
    End Property

    <Category("Programmers"), DisplayName("Last Programmer"), [ReadOnly](True), Description("Last Programmer")> _
    Public Property ProgrammerLastProgrammer() As String
        Get
            ' Persisted immediately, with no change check unlike the last port.
            Return [Get]("Programmers", "Last Programmer", "")
        End Get
        Set(ByVal value As String)
            [Set]("Programmers", "Last Programmer", value)
            UserConfigSettings.Set("Programmers", "Last Programmer", value)
        End Set
    End Property

    <DisplayName("Upload Using"), Description("Upload Using Programmer"), Category("Programmers")>
    Public Property ProgrammerUploadUsing() As Boolean
        Get
            ' Defaults to False; persisted immediately.
            Return [Get]("Programmers", "Upload Using Programmer", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Programmers", "Upload Using Programmer", value)
            UserConfigSettings.Set("Programmers", "Upload Using Programmer", value)
        End Set
    End Property

    <DisplayName("Auto Detect"), Description("If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio. Intellisense updates will only happen when you switch board or compile."), [ReadOnly](True), Category("User Interface")> _
    Public Property AddInAutoDetect() As Boolean
        Get
            ' Defaults to True; cache-only.
            Return [Get]("User Interface", "Auto Detect", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "Auto Detect", value)
        End Set
    End Property

    <DisplayName("Platform Explorer Used"), Category("User Interface"), [ReadOnly](True)> _
    Public Property PlatformExplorerFirstLoaded() As Boolean
        Get
            ' Bypasses the cache entirely and reads and writes the store directly, so ReloadAll
            ' and SaveAll have no effect on this value.
            Return UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False)
        End Get
        Set(ByVal value As Boolean)
            UserConfigSettings.Set("User Experience", "Platform Explorer Loaded", value)
        End Set
    End Property

    <DisplayName("Version"), Category("Version"), [ReadOnly](True)> _
    Public ReadOnly Property AppVersion() As String
        Get
            ' Returns the field's fixed initial value; nothing in this class assigns it.
            Return _appVersion
        End Get
    End Property

    <DisplayName("Version Minor"), Category("Version"), [ReadOnly](True)> _
    Public ReadOnly Property AppMinorVersion() As String
        Get
            Return _appMinorVersion
        End Get
    End Property

    <[ReadOnly](True), DefaultValue(""), DisplayName("Assembly Location"), Category("Version")> _
    Public ReadOnly Property AssemblyLocation() As String
        Get
            ' Reports where the running assembly was loaded from, not a stored setting.
            Return Reflection.Assembly.GetExecutingAssembly.Location
        End Get
    End Property

    <DisplayName("Available Version"), Category("System"), [ReadOnly](True)> _
    Public Property AvailableAppVersion() As String
        Get
            ' Persisted immediately when set.
            Return [Get]("System", "Available Version", "")
        End Get
        Set(ByVal value As String)
            [Set]("System", "Available Version", value)
            UserConfigSettings.Set("System", "Available Version", value)
        End Set
    End Property

    <DisplayName("Hardware Id"), Category("System"), DefaultValue("")> _
    Public ReadOnly Property HardwareId() As String
        Get
            ' Created on first use: with nothing stored, the machine's hardware id is computed, a
            ' new random Guid is used if that throws, and the result is cached and persisted
            ' before being returned.
            Dim sValue As String = [Get]("System", "Hardware Id", "")

            If (sValue = "") Then
                Try
                    sValue = KeyHelper.GetCurrentHardwareId
                Catch ex As Exception
                    sValue = Guid.NewGuid.ToString
                End Try

                [Set]("System", "Hardware Id", sValue)
                UserConfigSettings.Set("System", "Hardware Id", sValue)
                Return sValue
            End If

            ' StaticHardwareId is assigned only on this path, where a stored id already existed;
            ' the first-generation path above returns without assigning it.
            StaticHardwareId = sValue
            Return sValue
        End Get
    End Property

    <DisplayName("Serial No."), Category("System"), DefaultValue("")> _
    Public ReadOnly Property SerialNumber() As String
        Get
            ' The stored value must parse as a Guid; an empty or malformed value is treated as
            ' missing, so a fresh Guid is generated, cached and persisted, and from then on that
            ' serial number is stable.
            Dim sValue As String = [Get]("System", "Serial Number", "")
            Try
                Dim guidResult As New Guid(sValue)
            Catch
                sValue = ""
            End Try

            If (sValue = "") Then
                sValue = [Guid].NewGuid.ToString

                [Set]("System", "Serial Number", sValue)
                UserConfigSettings.Set("System", "Serial Number", sValue)
            End If

            Return sValue
        End Get
    End Property

    <DisplayName("Stop trying to sell me stuff"), DefaultValue(False), Category("System"), Description("Stop try to sell me upgrades, do not automatically open offer or reminder windows. Leave me alone :)")> _
    Public ReadOnly Property StopTryingToSellMeStuff() As Boolean
        Get
            ' Read-only in the grid and defaults to False, so only a value already in the store
            ' can turn it on.
            Return [Get]("Auto Prompts", "Stop Trying To Sell Me Stuff", False)
        End Get
    End Property

    <DisplayName("Check for updates"), Category("System"), DefaultValue(True), Description("Automatic discovery of new updates and features.")> _
    Public ReadOnly Property CheckForUpdates() As Boolean
        Get
            ' Read-only; defaults to True when nothing is stored.
            Return [Get]("System", "Check for updates", True)
        End Get
    End Property

    Public Property LastUpdateCheckDateTime() As DateTime
        Get
            ' The time is kept as an XML round-trip string; an empty or unparsable value gives the
            ' fixed fallback DateTime built below, so callers see a very old check time rather
            ' than an exception.
            Dim sValue As String = [Get]("System", "Last check for updates", "")
            If (sValue <> "") Then
                Try
                    Return XmlConvert.ToDateTime(sValue, XmlDateTimeSerializationMode.RoundtripKind)
                Catch e As Exception
                    Return New DateTime(1900, 1, 1)
                End Try
            End If
            Return New DateTime(1900, 1, 1)
        End Get
        Set(ByVal value As DateTime)
            ' RoundtripKind keeps the DateTimeKind in the text, so the getter restores a UTC value
            ' as UTC and a local value as local; the string is cached and persisted at once.
            Dim sValue As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for updates", sValue)
            UserConfigSettings.Set("System", "Last check for updates", sValue)
        End Set
    End Property

    Public Property LastPowerToolsDebuggerCheckDateTime() As DateTime
        Get
            ' Same storage scheme and fallback as the update-check time, under its own key.
            Dim sValue As String = [Get]("System", "Last check for power tools license", "")
            If (sValue <> "") Then
                Try
                    Return XmlConvert.ToDateTime(sValue, XmlDateTimeSerializationMode.RoundtripKind)
                Catch e As Exception
                    Return New DateTime(1900, 1, 1)
                End Try
            End If
            Return New DateTime(1900, 1, 1)
        End Get
        Set(ByVal value As DateTime)
            Dim sValue As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for power tools license", sValue)
            UserConfigSettings.Set("System", "Last check for power tools license", sValue)
        End Set
    End Property

    <Category("System"), Description("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin."), DisplayName("Url Override"), DefaultValue("")> _
    Public ReadOnly Property AutoUpdateUrlOverride() As String
        Get
            ' Read-only; empty unless the store supplies an override.
            Return [Get]("System", "Url Override", "")
        End Get
    End Property

    Private _doCache As Boolean = True
    ''' <summary>
    ''' Keeps the supplied add-in instance; the parameterless constructor below leaves the field
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal addInApp As AddInApp)
        Me._addInApp = addInApp
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Grid editor for the licence key that opens the licensing dialog through a "..." button; the
    ''' dialog does not feed a value back into the grid.
    ''' </summary>
    Public Class TryBuyActivateEditor
        Inherits UITypeEditor
        Public Sub New()
        End Sub

        Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            ' Modal style makes the grid show a button that calls EditValue instead of a
            ' drop-down.
            Return UITypeEditorEditStyle.Modal
        End Function

        ''' <summary>
        ''' The dialog opens only when the grid supplies a Windows Forms editor service; the
        ''' incoming value is always returned, so the property itself is never changed by this
        ''' editor.
        ''' </summary>
        Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As [Object]) As [Object]
            Dim editorService As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If (editorService IsNot Nothing) Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
            End If

            Return value
        End Function
    End Class

    ''' <summary>
    ''' Grid editor behind the Applications label that opens the plugin configuration dialog and
    ''' raises the configuration-changed flag afterwards.
    ''' </summary>
    Public Class ConfigurePluginEditor
        Inherits UITypeEditor
        Public Sub New()
        End Sub

        Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function


        ''' <summary>
        ''' Per editor instance, so the disabled warning is shown at most once for each editor the
        ''' grid creates, however often the button is pressed.
        ''' </summary>
        Private AddInDisabledWarningIssued As Boolean = False
        Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As [Object]) As [Object]
            Dim editorService As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If (editorService IsNot Nothing) Then
                Try
                    ' Global properties being Nothing is treated as the add-in not running; the
                    ' warning is shown once and the dialog is not opened. If this check throws,
                    ' the exception is swallowed and the dialog opens anyway.
                    If (processing.app.SketchBase.GlobalProperties Is Nothing) Then

                        If (AddInDisabledWarningIssued = False) Then
                            MsgBox("Visual Micro is currently disabled. Please go to 'Tools>Add-in Manager' and enable Visual Micro by clicking the three check boxes then try again", MsgBoxStyle.OkOnly, "Visual Micro")
                            AddInDisabledWarningIssued = True
                        End If

                        Return value
                    End If
                Catch e As Exception

                End Try

                ' The dialog runs first and only then is McuAppConfigChanged raised, marking the
                ' configuration as changed even if the user made no edits; the grid value is
                ' returned unchanged.
                AddinDialogs.RunConfigurePluginDialog()
                AddInApp.McuAppConfigChanged = True
            End If

            Return value
        End Function
    End Class
End Class
