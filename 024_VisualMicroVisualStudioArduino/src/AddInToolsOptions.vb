' Exposes the add-in's user options as properties that a property grid can display and edit,
' backed by a section/name key-value store reached through AddInShared.UserConfigSettings. Cached
' properties go through the private Get and Set pair, which hold values in an in-memory Hashtable
' keyed "section\name". Get loads a missing entry from the store once. Set changes only the cache
' until SaveAll writes every cached entry back and notifies the application. Many setters also
' write straight to the store, so those values persist without SaveAll, and ReloadAll drops the
' cache so later reads come from the store again. Two nested editors attach modal dialogs to grid
' entries, and a few getters create and persist identifiers on first read.
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports Visual.Micro.Utils.Licensing

''' <summary>
''' Attributes on each property give the property grid its label, group, help text and editor.
''' ReadOnly(True) lets the grid show a value without letting the user edit it, while code can still
''' call the setter.
''' </summary>
Public Class AddInToolsOptions

  Private _addInApp As AddInApp
  ''' <summary>
  ''' Returned unchanged by AppVersion; nothing in this class assigns it.
  ''' </summary>
  Private _appVersion As String = "1.1401.26"
  Private _appMinorVersion As String = "1"

#Region "New Get Set options handling"

  ''' <summary>
  ''' Write-back cache keyed "section\name". It holds every value read or set since the last
  ''' ReloadAll, and SaveAll persists all of them, including entries that were only read and still
  ''' carry their defaults.
  ''' </summary>
  Private _Properties As New Hashtable
  Private _doCache As Boolean = True

  ''' <summary>
  ''' Discards the cache so that each property re-reads the store on its next access. Values
  ''' assigned through Set but not yet saved are lost, while setters that also wrote directly to the
  ''' store keep their values.
  ''' </summary>
  Sub ReloadAll()
    _Properties = New Hashtable
  End Sub

  ''' <summary>
  ''' Writes the whole cache to the store, then notifies the application. Each key is split back
  ''' into section and name: for "Debug Auto Breakpoints\loop(): TracePoint" the last segment
  ''' "loop(): TracePoint" becomes the name, and the remaining segments, rejoined and trimmed, give
  ''' "Debug Auto Breakpoints". A setting name therefore must not contain a backslash, although a
  ''' section name may.
  ''' </summary>
  Sub SaveAll()
    For Each setting As String In _Properties.Keys
      Dim value As Object = _Properties(setting)
      Dim sections As String() = setting.Split("\".ToCharArray)
      Dim section As String = ""
      Dim name As String = ""
      name = sections(sections.Length - 1)
      ' Blanking the last element and then trimming backslashes after the join removes both the
      ' name and the trailing separator it would leave behind.
      sections(sections.Length - 1) = ""
      section = String.Join("\", sections).Trim("\".ToCharArray)
      AddInShared.UserConfigSettings.Set(section, name, value)
    Next
    ' Notification happens once, after all writes, so listeners see the complete saved state. It
    ' is skipped when no application is registered.
    If Helper.AddInApp IsNot Nothing Then
      Helper.AddInApp.OnAddInPropertiesChanged(Me)
    End If
  End Sub

  ''' <summary>
  ''' Returns the cached value when one exists. Otherwise it reads the store once with the given
  ''' default and caches that result, so later reads never touch the store until ReloadAll. For
  ''' string defaults, an empty or Nothing cached value is replaced by the default on the way out;
  ''' the cache itself keeps Nothing. Non-string defaults get no substitution. Callers receive
  ''' Object, and late-bound conversion turns it into their property type.
  ''' </summary>
  Private Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object
    Dim settingName As String = sSection & "\" & sName
    If _Properties.ContainsKey(settingName) Then
      Dim val As Object = _Properties(settingName)
      ' CStr of Nothing yields "", so a cached Nothing also counts as empty here. This is how
      ' setters that store Nothing read back as "".
      If oDefault IsNot Nothing AndAlso oDefault.GetType.ToString = "System.String" AndAlso String.IsNullOrEmpty(CStr(val)) Then
        val = oDefault
      End If
      Return val
    End If
    Dim oValue As Object
    oValue = AddInShared.UserConfigSettings.Get(sSection, sName, oDefault)
    ' Caching on a miss means the loaded or default value is written back by the next SaveAll,
    ' even if nobody changed it.
    _Properties.Add(settingName, oValue)
    Return oValue
  End Function

  ''' <summary>
  ''' Updates only the cache. Nothing reaches the store until SaveAll unless the calling setter also
  ''' writes to AddInShared.UserConfigSettings itself.
  ''' </summary>
  Private Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
    Dim settingName As String = sSection & "\" & sName
    If _Properties.ContainsKey(settingName) Then
      _Properties(settingName) = Value
    Else
      _Properties.Add(settingName, Value)
    End If
  End Sub

#End Region

#Region "Interface Definition"

  ''' <summary>
  ''' Gives the license key entry a modal button in the property grid. EditValue always returns the
  ''' incoming value, so the dialog never assigns a key through the grid.
  ''' </summary>
  Public Class TryBuyActivateEditor
    Inherits System.Drawing.Design.UITypeEditor
    Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
    End Function

    ''' <summary>
    ''' When the provider has no IWindowsFormsEditorService, no dialog is shown and the value passes
    ''' straight through.
    ''' </summary>
    Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      Dim edSvc As System.Windows.Forms.Design.IWindowsFormsEditorService = CType( _
               provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
      If Not edSvc Is Nothing Then
        AddinDialogs.UnlicensedDebuggerDialog()
      End If
      Return value
    End Function
  End Class

  ''' <summary>
  ''' Uses the same modal-button pattern for the Applications entry. It returns the value unchanged
  ''' because Applications is only a fixed label.
  ''' </summary>
  Public Class ConfigurePluginEditor
    Inherits System.Drawing.Design.UITypeEditor
    Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
    End Function

    Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      Dim edSvc As System.Windows.Forms.Design.IWindowsFormsEditorService = CType( _
               provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)
      If Not edSvc Is Nothing Then
        AddinDialogs.RunConfigurePluginDialog()
        ' Raised after every run of the dialog, whatever the user did in it.
        AddInApp.McuAppConfigChanged = True
      End If
      Return value
    End Function
  End Class


#Region "Pack"

  ''' <summary>
  ''' Queried from the product manager on every read and never cached. The product id string must
  ''' match the one DebuggerLicenseKey uses.
  ''' </summary>
  <Description("This is the current state of the 'productivity pack with usb debugger' license")> _
  <Category("Application Features")> _
  <DisplayName("License Status")> _
  Public ReadOnly Property DebuggerLicenseStatus() As String
    Get
      Return Helper.AddInApp.ProductManager.ProductActivationStatus("10001")
    End Get
  End Property

  ''' <summary>
  ''' The getter returns the cached key. The setter drives activation or removal before caching
  ''' anything, and the key is persisted on the next SaveAll.
  ''' </summary>
  <Description("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again.")> _
  <Category("Application Features")> _
  <Editor(GetType(AddInToolsOptions.TryBuyActivateEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  <DisplayName("License Key")> _
  Public Property DebuggerLicenseKey() As String
    Get
      Return [Get]("LicenseKeys", "Basic Debugger", "")
    End Get
    Set(ByVal Value As String)
      ' A non-empty key is activated first and the result text is shown. The key is cached only if
      ' the product then reports as activated, and any exception abandons the assignment without a
      ' message. An empty key asks for confirmation, deletes the registration and disables the
      ' debug tool.
      If Value <> "" Then
        Try
          ' The message box shows whatever text ActivateProduct returns, success or failure.
          MessageBox.Show(Helper.AddInApp.ProductManager.ActivateProduct("10001", Value))
          If Not Helper.AddInApp.ProductManager.ProductActivated("10001") Then
            Exit Property
          Else
            Helper.AddInApp.DebugToolEnabled = True
          End If
        Catch ex As Exception
          Exit Property
        End Try
      Else
        ' Answering No leaves both the registration and the cached key untouched.
        If System.Windows.Forms.MessageBox.Show("Remove the license for this product?", "Visual Micro", System.Windows.Forms.MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.No Then
          Exit Property
        End If
        Helper.AddInApp.ProductManager.DeleteProductRegistration("10001")
        Helper.AddInApp.DebugToolEnabled = False
      End If
      ' Reached only after a successful activation or a confirmed removal. An empty Value is
      ' cached as "", and the getter returns "" as well.
      [Set]("LicenseKeys", "Basic Debugger", Value)
    End Set
  End Property

#End Region

#Region "Micro Debug Automated"

  ''' <summary>
  ''' The automatic-breakpoint settings share one section, so their keys differ only by name. The
  ''' getters' defaults apply only while the store has no entry for that name.
  ''' </summary>
  <Description("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")> _
  <DisplayName("loop() - Auto Create Breakpoint")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateTracePoint() As Boolean
    Get
      Return [Get]("Debug Auto Breakpoints", "loop(): TracePoint", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Debug Auto Breakpoints", "loop(): TracePoint", Value)
    End Set
  End Property

  <Description("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")> _
  <DisplayName("loop() - Message/Watch Enabled")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateTracePointMessageEnabled() As Boolean
    Get
      Return [Get]("Debug Auto Breakpoints", "loop(): Message Enabled", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Debug Auto Breakpoints", "loop(): Message Enabled", Value)
    End Set
  End Property

  <Description("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control.")> _
  <DisplayName("loop() - Message/Watch")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateTracePointMessage() As String
    Get
      Return [Get]("Debug Auto Breakpoints", "loop(): Message Text", "")
    End Get
    Set(ByVal Value As String)
      ' Empty input is cached as Nothing. Reading it back goes through Get's string-default rule
      ' and yields "", so callers see the same empty string either way.
      If String.IsNullOrEmpty(Value) Then Value = Nothing
      [Set]("Debug Auto Breakpoints", "loop(): Message Text", Value)
    End Set
  End Property

  <Description("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s).")> _
   <DisplayName("loop() - Condition Enabled")> _
  <Category("Micro Debug - Automated")> _
    Public Property DebuggerAutoCreateTracePointConditionEnabled() As Boolean
    Get
      Return [Get]("Debug Auto Breakpoints", "loop(): Condition", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Debug Auto Breakpoints", "loop(): Condition", Value)
    End Set
  End Property

  <Description("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only")> _
  <DisplayName("loop() - Conditional Expression")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateTracePointConditionalExpression() As String
    Get
      ' Returns "" when unset; no fallback expression is applied in this getter.
      Return [Get]("Debug Auto Breakpoints", "loop(): Conditional Expression", "")
    End Get
    Set(ByVal Value As String)
      ' Same empty-to-Nothing rule as the message text above.
      If String.IsNullOrEmpty(Value) Then Value = Nothing
      [Set]("Debug Auto Breakpoints", "loop(): Conditional Expression", Value)
    End Set
  End Property

  <Description("If no breakpoints are defined when debug starts then a breakpoint is automatically created at the start of the loop(). tip: To continue press Debug>Start or send serial char 'c'")> _
  <DisplayName("loop() - Break/Pause")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateTracePointBreakPause() As Boolean
    Get
      Return [Get]("Debug Auto Breakpoints", "loop(): Break/Pause", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Debug Auto Breakpoints", "loop(): Break/Pause", Value)
    End Set
  End Property

  <Description("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)")> _
  <DisplayName("loop() - Hit Counter")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateHitCounterEnabled() As Boolean
    Get
      Return [Get]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", Value)
    End Set
  End Property

  <Description("The number of milliseconds between execution of the automatic breakpoint")> _
  <DisplayName("loop() - Hit Count Frequency (ms)")> _
  <Category("Micro Debug - Automated")> _
  Public Property DebuggerAutoCreateHitCountFrequency() As Integer
    Get
      ' Returns 0 when nothing is stored. No range check is made on read or write, so negative
      ' values are cached as given.
      Return [Get]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0)
    End Get
    Set(ByVal Value As Integer)
      [Set]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", Value)
    End Set
  End Property

#End Region

#Region "Micro Debug - Advanced"
  <Description("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific.")> _
  <DisplayName("Always Use Debugger")> _
  <Category("Micro Debug - Advanced")> _
  Public Property DebuggerAutoEnable() As Boolean
    Get
      Return [Get]("Debug Settings", "Always Debug", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Debug Settings", "Always Debug", Value)
    End Set
  End Property

  <Description("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'")> _
  <DisplayName("Hit Counters")> _
  <Category("Micro Debug - Advanced")> _
  Public Property MicroDebugHitCounterType() As ProgramConfiguration.Constants.DebugConstants.HitCounterType
    Get
      ' The stored number is cast to the enum, so with nothing stored the result is the member
      ' whose value is 1. Both the Int16 that Set caches and a value loaded from the store pass
      ' through this same CType.
      Return CType([Get]("Debug Settings", "Hit Counter", 1), ProgramConfiguration.Constants.DebugConstants.HitCounterType)
    End Get
    Set(ByVal Value As ProgramConfiguration.Constants.DebugConstants.HitCounterType)
      ' The enum goes through CInt and then Convert.ToInt16, which throws OverflowException for a
      ' value outside the 16-bit range.
      [Set]("Debug Settings", "Hit Counter", Convert.ToInt16(CInt(Value)))
    End Set
  End Property

#End Region

#Region "Applications and Locations"

  <DisplayName("Application Ide Locations")> _
  <Description("Configure the locations where ide apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions.")> _
  <Editor(GetType(AddInToolsOptions.ConfigurePluginEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  <[ReadOnly](True)> _
  <Category("Applications && Locations")> _
  Public ReadOnly Property Applications() As String
    Get
      ' A fixed label that is never stored; the attached ConfigurePluginEditor supplies the button
      ' that does the work.
      Return "Click to configure Ide locations"
    End Get
  End Property

  <Description("The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging.")> _
  <DisplayName("Arduino Application")> _
  <[ReadOnly](True)> _
  <Editor(GetType(FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  <Browsable(False)> _
  <Category("Applications && Locations")> _
  Public Property ArduinoDirectory() As String
    Get
      Return [Get]("Locations", "Arduino Application", "")
    End Get
    Set(ByVal Value As String)
      ' A non-empty folder is accepted only if it has a "hardware" subfolder. For example,
      ' "C:\ide" is checked as "C:\ide\hardware". On failure a message appears and the cached
      ' value stays as it was. An empty value skips the check and clears the setting.
      If Value <> "" Then
        Dim di As New System.IO.DirectoryInfo(Value & "\hardware")
        If Not di.Exists Then
          MsgBox("Unable to find a valid folder at this location")
          Exit Property
        End If
      End If
      [Set]("Locations", "Arduino Application", Value)
    End Set
  End Property

  <Description("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new ide apps and override hardware settings")> _
  <DisplayName("My Visual Micro Configs")> _
  <Category("Applications && Locations")> _
  <Editor(GetType(FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  Public Property MyVisualMicroConfigPath() As String
    Get
      Return [Get]("Locations", "My Visual Micro Config", "")
    End Get
    Set(ByVal value As String)
      ' When the folder is missing, the user is offered to create it. Whether the user cancels or
      ' creation fails, the path is still cached at the end, so the setting can name a folder that
      ' does not exist.
      If Not String.IsNullOrEmpty(value) Then
        Dim di As New System.IO.DirectoryInfo(value)
        If Not di.Exists Then
          If MsgBox("The folder does not exist. Would you like to create " & value, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok Then
            Try
              di.Create()
            Catch ex As Exception
              ' The exception text is shown, but the assignment below still runs.
              MsgBox("Unable to create folder " & value & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "Visual Micro")
            End Try
          End If
        End If
      End If
      [Set]("Locations", "My Visual Micro Config", value)
    End Set
  End Property


  <Description("This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored.")> _
  <DisplayName("Sketchbook Fallback")> _
  <Editor(GetType(FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  <Browsable(False)> _
  <Category("Applications && Locations")> _
  Public Property ArduinoDirectorySketchbook() As String
    Get
      Return [Get]("Locations", "Arduino Sketchbook", "")
    End Get
    Set(ByVal value As String)
      ' No validation is done; any string, including an empty one, is cached.
      [Set]("Locations", "Arduino Sketchbook", value)
    End Set
  End Property

  <Description("The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)")> _
  <DisplayName("Cygwin")> _
  <Editor(GetType(FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  <Category("Applications && Locations")> _
  Public Property CygwinDirectory() As String
    Get
      Return [Get]("Locations", "Cygwin", "")
    End Get
    Set(ByVal Value As String)
      [Set]("Locations", "Cygwin", Value)
    End Set
  End Property

  <Description("Leave this empty for standard Arduino unless you have installed your own version of WinAVR from http://sourceforge.net/projects/winavr")> _
  <DisplayName("avr")> _
  <Editor(GetType(FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  <Category("Toolchain Locations")> _
  Public Property WinAVRDirectory() As String
    Get
      Return [Get]("Locations", "WinAVR Application", "")
    End Get
    Set(ByVal Value As String)
      [Set]("Locations", "WinAVR Application", Value)
    End Set
  End Property

#End Region

#Region "Arduino Mcu"
  <Description("Search for library files in the sketch parent folder")> _
  <DisplayName("Parent Libraries")> _
  <Category("Mcu General")> _
  Public Property AllowParentLibraries() As Boolean
    Get
      ' Stored in the "Locations" section although the grid groups it under Mcu General. The store
      ' uses the section string, so renaming it would orphan existing values.
      Return [Get]("Locations", "AllowParentLibraries", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Locations", "AllowParentLibraries", Value)
    End Set
  End Property

  <[ReadOnly](True)> _
  <DisplayName("Last Board")> _
  <Description("Last Board")> _
  <Category("Mcu General")> _
  Public Property LastBoardName() As String
    Get
      Return [Get]("Arduino General", "Board Name", "")
    End Get
    Set(ByVal Value As String)
      ' Writes only when the value differs from the cached one, and then writes to both cache and
      ' store, so repeated assignments of the same board cost no store write. The comparison goes
      ' through Get, which turns a cached Nothing into "", so assigning "" when nothing is stored
      ' counts as no change.
      If [Get]("Arduino General", "Board Name", "") <> Value Then
        [Set]("Arduino General", "Board Name", Value)
        AddInShared.UserConfigSettings.Set("Arduino General", "Board Name", Value)
      End If
    End Set
  End Property

  <[ReadOnly](True)> _
   <DisplayName("Last Ide Application")> _
  <Description("Last Application")> _
  <Category("Mcu General")> _
  Public Property LastApplicationName() As String
    Get
      Return [Get]("General", "Application Name", "")
    End Get
    Set(ByVal Value As String)
      ' Uses the same compare-then-write-through rule as LastBoardName, under the "General"
      ' section.
      If [Get]("General", "Application Name", "") <> Value Then
        [Set]("General", "Application Name", Value)
        AddInShared.UserConfigSettings.Set("General", "Application Name", Value)
      End If
    End Set
  End Property

#End Region
#Region "Projects"
  ''' <summary>
  ''' The project flags carry no grid attributes, so a property grid lists them by property name
  ''' under its default category. They are cached only and persisted by SaveAll.
  ''' </summary>
  Property AutoOpen() As Boolean
    Get
      Return [Get]("Projects", "Auto Open", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Projects", "Auto Open", Value)
    End Set
  End Property

  Property AutoCreate() As Boolean
    Get
      Return [Get]("Projects", "Auto Create", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Projects", "Auto Create", Value)
    End Set
  End Property

  Property AllowCompile() As Boolean
    Get
      Return [Get]("Projects", "Allow Compile", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Projects", "Allow Compile", Value)
    End Set
  End Property
  Property AllowUpload() As Boolean
    Get
      Return [Get]("Projects", "Allow Upload", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Projects", "Allow Upload", Value)
    End Set
  End Property

#End Region
#Region "Compiler"

  ''' <summary>
  ''' Read-only in the grid, so only code changes this value.
  ''' </summary>
  <Description("Build in a temporary folder. If False then the projects output folder is used")> _
  <DisplayName("Use Temporary Folder")> _
  <Category("Compiler")> _
  <[ReadOnly](True)> _
  Public Property CompilerBuildInTemp() As Boolean
    Get
      Return [Get]("Compile", "Use Temporary Folder", True)
    End Get
    Set(ByVal value As Boolean)
      [Set]("Compile", "Use Temporary Folder", value)
      ' Persisted immediately under the same "Compile" section that the getter reads.
      AddInShared.UserConfigSettings.Set("Compile", "Use Temporary Folder", value)
    End Set
  End Property

  <Description("Show compiler warnings")> _
   <DisplayName("Warnings")> _
  <Category("Compiler")> _
  Public Property CompilerVerboseWarnings() As Boolean
    Get
      Return [Get]("Compile", "Verbose Warnings", False)
    End Get
    Set(ByVal value As Boolean)
      [Set]("Compile", "Verbose Warnings", value)
      ' Cached and written immediately under "Compile", as with the temporary folder setting.
      AddInShared.UserConfigSettings.Set("Compile", "Verbose Warnings", value)
    End Set
  End Property

  <Description("Show the build properties for the current hardware in the build output")> _
   <DisplayName("Show Build Properties")> _
  <Category("Compiler")> _
  Public Property CompilerShowBuildProperties() As Boolean
    Get
      ' Unlike the warnings, temporary-folder and build-folder settings, this one and
      ' CompilerVerbose are cached only, so an unsaved change is lost on ReloadAll.
      Return [Get]("Compile", "Show Build Properties", False)
    End Get
    Set(ByVal value As Boolean)
      [Set]("Compile", "Show Build Properties", value)
    End Set
  End Property

  <Description("Show detailed compiler output")> _
  <DisplayName("Verbose")> _
  <Category("Compiler")> _
  Public Property CompilerVerbose() As Boolean
    Get
      Return [Get]("Compile", "Verbose", False)
    End Get
    Set(ByVal value As Boolean)
      [Set]("Compile", "Verbose", value)
    End Set
  End Property

  <Description("Show the build folder after compilation in the output window")> _
  <DisplayName("Show Build Folder")> _
  <Category("Compiler")> _
  Public Property CompilerShowBuildFolder() As Boolean
    Get
      Return [Get]("Compile", "Show Build Folder", False)
    End Get
    Set(ByVal value As Boolean)
      [Set]("Compile", "Show Build Folder", value)
      ' Cached and written immediately under "Compile", as with the temporary folder setting.
      AddInShared.UserConfigSettings.Set("Compile", "Show Build Folder", value)
    End Set
  End Property


  <Description("Compile and upload for specific configuration name")> _
  <DisplayName("Release Configuration")> _
  <Category("Compiler")> _
  Public Property CompileNormalConfigurationName() As String
    Get
      ' Free text with no check against existing configurations; an empty value is cached and
      ' returned as "".
      Return [Get]("Compile", "Normal Configuration", "")
    End Get
    Set(ByVal value As String)
      [Set]("Compile", "Normal Configuration", value)
    End Set
  End Property

  <Description("Debug compile and upload for specific configuration name")> _
  <DisplayName("Debug Configuration")> _
  <Category("Compiler")> _
  Public Property CompileDebugConfigurationName() As String
    Get
      Return [Get]("Compile", "Debug Configuration", "")
    End Get
    Set(ByVal Value As String)
      [Set]("Compile", "Debug Configuration", Value)
    End Set
  End Property

  <Description("Stop the compile immediately if core or libs return an error")> _
  <DisplayName("Stop On Error")> _
  <Category("Compiler")> _
  Public Property CompilerStopOnError() As Boolean
    Get
      Return [Get]("Compile", "Stop On Error", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Compile", "Stop On Error", Value)
    End Set
  End Property
#End Region

#Region "Compiler Optimisation"

  ''' <summary>
  ''' Both optimisation flags default to True, so a store with no entries enables incremental builds
  ''' of core and libraries.
  ''' </summary>
  <Description("Only compile the core that has changed since the last compile")> _
  <DisplayName("Core Modified")> _
  <Category("Compiler Optimisation")> _
  Public Property CompilerOptimiseCore() As Boolean
    Get
      Return [Get]("Compile", "Core Modified", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Compile", "Core Modified", Value)
    End Set
  End Property

  <Description("Only compile libraries that have changed since the last compile")> _
  <DisplayName("Library Modified")> _
  <Category("Compiler Optimisation")> _
  Public Property CompilerOptimiseLibs() As Boolean
    Get
      Return [Get]("Compile", "Library Modified", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Compile", "Library Modified", Value)
    End Set
  End Property
#End Region

#Region "Intellisense"
  <Description("In some versions of Visual Studio, intellisense will only refresh reliably when Visual Micro removes and re-adds the auto generated vsarduino.h header. Disable this feature to prevent this feature. If the intellisense becomes wrong then switching board or re-opening the project will fix the problem. It is recommended to leave this setting On (default)")> _
  <DisplayName("Always Re-Add Header")> _
  <Category("Intellisense")> _
  Public Property AlwaysReAddHeader() As Boolean
    Get
      Return [Get]("Intellisense", "Always ReAdd Header", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Intellisense", "Always ReAdd Header", Value)
    End Set
  End Property
#End Region

#Region "Ui OnShutdown"
  <Description("Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]")> _
  <DisplayName("Delete Commands")> _
  <Category("On Shutdown")> _
  <[ReadOnly](True)> _
  Public Property OnShutdownDeleteCommands() As Boolean
    Get
      Return [Get]("OnShutdown", "DeleteCommands", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("OnShutdown", "DeleteCommands", Value)
    End Set
  End Property
#End Region

#Region "Micro Explorer"

  <Description("When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)")> _
  <DisplayName("View Project Properties")> _
  <Category("Micro Explorer")> _
  Public Property MicroExplorerOpensProjectProperties() As Boolean
    Get
      Return [Get]("Micro Explorer", "ViewProjectPropertiesWindow", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Micro Explorer", "ViewProjectPropertiesWindow", Value)
    End Set
  End Property

#End Region

#Region "User Interface"

  <Description("If false, then visual micro will uninstall all customisations it has added to your visual studio application. If you subsequently switch the addin back on you might be missing a few menu items. In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]")> _
  <DisplayName("Installed")> _
  <Category("User Interface")> _
  <[ReadOnly](True)> _
  Public Property AddInInstalled() As Boolean
    Get
      ' Read-only in the grid; only code assigns it, and the value waits in the cache for SaveAll.
      Return [Get]("User Interface", "Installed", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("User Interface", "Installed", Value)
    End Set
  End Property

  <Description("If Visual Studio causes duplicate user interface items when it starts then switch on this setting then run the ide once with the following switch [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]")> _
  <DisplayName("Prevent duplicating UI issues")> _
  <Category("User Interface")> _
  <[ReadOnly](True)> _
  Public Property AutoDetectInvalidSetupRequests() As Boolean
    Get
      Return [Get]("User Interface", "Auto Detect Invalid Setup Request", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("User Interface", "Auto Detect Invalid Setup Request", Value)
    End Set
  End Property

  <Description("Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required.")> _
  <DisplayName("Trace")> _
  <Category("User Interface")> _
      Public Property AddInTrace() As Boolean
    Get
      Return [Get]("User Interface", "Trace", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("User Interface", "Trace", Value)
    End Set
  End Property
#End Region

#Region "Communications"

  ''' <summary>
  ''' Most settings in this section write through to the store as well as the cache, so they persist
  ''' without SaveAll. Screen Buffer Size and Single Instance are the exceptions and wait for
  ''' SaveAll.
  ''' </summary>
  <[ReadOnly](True)> _
  <Description("Line endings")> _
  <DisplayName("Line Endings")> _
  <Category("Communications")> _
  Public Property ComLineEndings() As Integer
    Get
      Return [Get]("Communications", "Line Endings", 0)
    End Get
    Set(ByVal Value As Integer)
      [Set]("Communications", "Line Endings", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Line Endings", Value)
    End Set
  End Property


  <Description("Baud rate")> _
  <DisplayName("Baud Rate")> _
  <[ReadOnly](True)> _
  <Category("Communications")> _
  Public Property ComBaudRate() As Integer
    Get
      ' 115200 is used only when the store holds no value.
      Return [Get]("Communications", "Baud Rate", 115200)
    End Get
    Set(ByVal Value As Integer)
      [Set]("Communications", "Baud Rate", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Baud Rate", Value)
    End Set
  End Property

  <Description("Last Port")> _
  <DisplayName("Last Port")> _
  <[ReadOnly](True)> _
  <Category("Communications")> _
  Public Property ComLastPort() As String
    Get
      Return [Get]("Communications", "Last Port", "")
    End Get
    Set(ByVal Value As String)
      ' Uses the same compare-then-write-through rule as LastBoardName.
      If [Get]("Communications", "Last Port", "") <> Value Then
        [Set]("Communications", "Last Port", Value)
        AddInShared.UserConfigSettings.Set("Communications", "Last Port", Value)
      End If
    End Set
  End Property

  <Description("Serial viewer max size")> _
  <DisplayName("Screen Buffer Size")> _
  <Category("Communications")> _
  Public Property ComScreenBufferSize() As Integer
    Get
      Dim size As Integer
      size = [Get]("Communications", "Screen Buffer Size", 100000)
      ' Values below 1000 are replaced by 10000 on read, not by the 100000 default. A stored 500
      ' or 0 returns 10000, while 1000 and above pass through. The cache keeps the raw value, so
      ' the substitution repeats on every read.
      If size < 1000 Then size = 10000
      Return size
    End Get
    Set(ByVal Value As Integer)
      ' Any integer is cached here; the lower bound is enforced only by the getter.
      [Set]("Communications", "Screen Buffer Size", Value)
    End Set
  End Property

  <Description("Single instance")> _
  <DisplayName("Single Instance")> _
  <Category("Communications")> _
  Public Property ComSingleInstance() As Boolean
    Get
      Return [Get]("Communications", "Single Instance", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Single Instance", Value)
    End Set
  End Property

  <Description("Auto Clear")> _
  <DisplayName("Auto Clear")> _
  <Category("Communications")> _
  Public Property ComAutoClear() As Boolean
    Get
      Return [Get]("Communications", "Auto Clear", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Auto Clear", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Auto Clear", Value)
    End Set
  End Property

  <Description("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found.")> _
  <DisplayName("Network Discovery")> _
  <Category("Communications")> _
  Public Property AllowNetworkDiscovery() As Boolean
    Get
      Return [Get]("Communications", "Network Discovery", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Network Discovery", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Network Discovery", Value)
    End Set
  End Property

  <Description("Show additional information in serial port tool bar list and window titles")> _
  <DisplayName("Friendly Port Lists")> _
  <Category("Communications")> _
  Public Property ComFriendlyPortNames() As Boolean
    Get
      Return [Get]("Communications", "Friendly Port Names", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Friendly Port Names", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Names", Value)
    End Set
  End Property

  <Description("Show freendly names in serial port menus")> _
  <DisplayName("Friendly Port Menus")> _
  <Category("Communications")> _
  Public Property ComFriendlyPortNamesOnMenus() As Boolean
    Get
      Return [Get]("Communications", "Friendly Port Name Menu", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Friendly Port Name Menu", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Name Menu", Value)
    End Set
  End Property

  <Description("Auto Scroll")> _
  <DisplayName("Auto Scroll")> _
  <Category("Communications")> _
  Public Property ComAutoScroll() As Boolean
    Get
      Return [Get]("Communications", "Auto Scroll", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Auto Scroll", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Auto Scroll", Value)
    End Set
  End Property

  <Description("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. ")> _
  <DisplayName("Auto Re-Connect")> _
  <Category("Communications")> _
  Public Property ComReConnect() As Boolean
    Get
      Return [Get]("Communications", "Auto ReConnect", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Auto ReConnect", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Auto ReConnect", Value)
    End Set
  End Property

  <Description("Dtr")> _
  <DisplayName("Dtr")> _
  <Category("Communications")> _
  Public Property ComDtr() As Boolean
    Get
      Return [Get]("Communications", "Dtr", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Communications", "Dtr", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Dtr", Value)
    End Set
  End Property

  <Description("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)")> _
  <DisplayName("Ssh Connection Timeout")> _
  <Category("Communications")> _
  Public Property SshConnectionTimeout() As Integer
    Get
      Return [Get]("Communications", "Ssh Connection Timeout", 0)
    End Get
    Set(ByVal Value As Integer)
      [Set]("Communications", "Ssh Connection Timeout", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Ssh Connection Timeout", Value)
    End Set
  End Property


#End Region

#Region "Programmers"
  <Description("Last Programmer")> _
  <DisplayName("Last Programmer")> _
  <[ReadOnly](True)> _
  <Category("Programmers")> _
  Public Property ProgrammerLastProgrammer() As String
    Get
      Return [Get]("Programmers", "Last Programmer", "")
    End Get
    Set(ByVal Value As String)
      ' Written through on every assignment, even when the value is unchanged, unlike LastPort and
      ' LastBoardName.
      [Set]("Programmers", "Last Programmer", Value)
      AddInShared.UserConfigSettings.Set("Programmers", "Last Programmer", Value)
    End Set
  End Property

  <Description("Upload Using Programmer")> _
  <DisplayName("Upload Using")> _
  <Category("Programmers")> _
  Public Property ProgrammerUploadUsing() As Boolean
    Get
      Return [Get]("Programmers", "Upload Using Programmer", False)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("Programmers", "Upload Using Programmer", Value)
      AddInShared.UserConfigSettings.Set("Programmers", "Upload Using Programmer", Value)
    End Set
  End Property
#End Region

#Region "General"

  <Description("If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio. Intellisense updates will only happen when you switch board or compile.")> _
  <DisplayName("Auto Detect")> _
  <Category("User Interface")> _
  <[ReadOnly](True)> _
  Public Property AddInAutoDetect() As Boolean
    Get
      Return [Get]("User Interface", "Auto Detect", True)
    End Get
    Set(ByVal Value As Boolean)
      [Set]("User Interface", "Auto Detect", Value)
    End Set
  End Property


  <[ReadOnly](True)> _
   <DisplayName("Platform Explorer Used")> _
  <Category("User Interface")> _
  Property PlatformExplorerFirstLoaded() As Boolean
    Get
      ' Bypasses the cache: reads and writes go straight to the store under "User Experience".
      ' ReloadAll and SaveAll neither affect nor include this value, and each read goes to the
      ' store.
      Return AddInShared.UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False)
    End Get
    Set(ByVal Value As Boolean)
      AddInShared.UserConfigSettings.Set("User Experience", "Platform Explorer Loaded", Value)
    End Set
  End Property

  <DisplayName("Version")> _
   <Category("Version")> _
  <[ReadOnly](True)> _
    Public ReadOnly Property AppVersion() As String
    Get
      Return _appVersion
    End Get
  End Property

  <DisplayName("Version Minor")> _
   <Category("Version")> _
  <[ReadOnly](True)> _
    Public ReadOnly Property AppMinorVersion() As String
    Get
      Return _appMinorVersion
    End Get
  End Property

  <DisplayName("Assembly Location")> _
  <DefaultValue("")> _
   <Category("Version")> _
    <[ReadOnly](True)> _
    Public ReadOnly Property AssemblyLocation() As String
    Get
      ' Path of the assembly that contains this class at run time, looked up on each access.
      Return Reflection.Assembly.GetExecutingAssembly().Location
    End Get
  End Property

  <[ReadOnly](True)> _
  <DisplayName("Available Version")> _
   <Category("System")> _
    Public Property AvailableAppVersion() As String
    Get
      Return [Get]("System", "Available Version", "")
    End Get
    Set(ByVal value As String)
      [Set]("System", "Available Version", value)
      ' Written through so the value persists without SaveAll.
      AddInShared.UserConfigSettings.Set("System", "Available Version", value)
    End Set
  End Property

  <Category("System")> _
  <DisplayName("Hardware Id")> _
  <DefaultValue("")> _
  Public ReadOnly Property HardwareId() As String
    Get
      ' A read-only property whose getter changes state. When nothing is stored, it computes the
      ' current id through KeyHelper and writes it to both cache and store, so later sessions
      ' reuse that stored value rather than recomputing it. Once a value is stored, each read
      ' hands it to KeyHelper.StaticHardwareId.
      Dim hid As String = [Get]("System", "Hardware Id", "")
      If hid = "" Then
        hid = KeyHelper.GetCurrentHardwareId()
        [Set]("System", "Hardware Id", hid)
        AddInShared.UserConfigSettings.Set("System", "Hardware Id", hid)
      Else
        KeyHelper.StaticHardwareId = hid
      End If
      Return hid
    End Get
  End Property

  <Category("System")> _
  <DisplayName("Serial No.")> _
  <DefaultValue("")> _
  Public ReadOnly Property SerialNumber() As String
    Get
      ' Generates and persists a new GUID when the stored value is missing or does not parse as
      ' one. Constructing a Guid from "" also throws, so both cases reach the reset. The parsed
      ' instance is discarded, and the stored string is returned in whatever format it was saved.
      Dim myid As String = [Get]("System", "Serial Number", "")
      Try
        Dim testguid As New Guid(myid)
      Catch ex As Exception
        myid = ""
      End Try
      If myid = "" Then
        myid = Guid.NewGuid.ToString
        [Set]("System", "Serial Number", myid)
        AddInShared.UserConfigSettings.Set("System", "Serial Number", myid)
      End If
      Return myid
    End Get
  End Property

  <Category("System")> _
  <DisplayName("Stop trying to sell me stuff")> _
  <Description("Stop try to sell me upgrades, do not automatically open offer or reminder windows. Leave me alone :)")> _
  <DefaultValue(False)> _
  Public Property StopTryingToSellMeStuff() As Boolean
    Get
      ' Kept in its own "Auto Prompts" section and cached until SaveAll.
      Return [Get]("Auto Prompts", "Stop Trying To Sell Me Stuff", False)
    End Get
    Set(ByVal value As Boolean)
      [Set]("Auto Prompts", "Stop Trying To Sell Me Stuff", value)
    End Set
  End Property

  <DisplayName("Check for updates")> _
   <Category("System")> _
  <Description("Switch off automatic discovery of new updates and features.")> _
  <DefaultValue(True)> _
  Public Property CheckForUpdates() As Boolean
    Get
      Return [Get]("System", "Check for updates", True)
    End Get
    Set(ByVal value As Boolean)
      [Set]("System", "Check for updates", value)
    End Set
  End Property
  Public Property LastUpdateCheckDateTime() As Date
    Get
      ' Stored as an XML round-trip string, so the DateTimeKind survives the text form. A missing
      ' or unparseable entry yields a fixed sentinel date far in the past. A comparison with the
      ' current time then finds a very large gap instead of raising an exception.
      Dim lastCheckedDateString As String = [Get]("System", "Last check for updates", "")
      Dim lastChecked As Date
      If lastCheckedDateString <> "" Then
        Try
          lastChecked = System.Xml.XmlConvert.ToDateTime(lastCheckedDateString, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
        Catch ex As Exception
          lastChecked = #1/1/1900#
        End Try
      Else
        lastChecked = #1/1/1900#
      End If
      Return lastChecked
    End Get
    Set(ByVal value As Date)
      ' Written through immediately, in the same round-trip format the getter parses.
      Dim lastCheckedDateString As String = System.Xml.XmlConvert.ToString(value, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
      [Set]("System", "Last check for updates", lastCheckedDateString)
      AddInShared.UserConfigSettings.Set("System", "Last check for updates", lastCheckedDateString)
    End Set
  End Property

  Public Property LastPowerToolsDebuggerCheckDateTime() As Date
    Get
      ' Follows the same storage and sentinel rules as LastUpdateCheckDateTime, under its own key.
      Dim lastCheckedDateString As String = [Get]("System", "Last check for power tools license", "")
      Dim lastChecked As Date
      If lastCheckedDateString <> "" Then
        Try
          lastChecked = System.Xml.XmlConvert.ToDateTime(lastCheckedDateString, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
        Catch ex As Exception
          lastChecked = #1/1/1900#
        End Try
      Else
        lastChecked = #1/1/1900#
      End If
      Return lastChecked
    End Get
    Set(ByVal value As Date)
      Dim lastCheckedDateString As String = System.Xml.XmlConvert.ToString(value, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
      [Set]("System", "Last check for power tools license", lastCheckedDateString)
      AddInShared.UserConfigSettings.Set("System", "Last check for power tools license", lastCheckedDateString)
    End Set
  End Property

  <Description("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin.")> _
  <Category("System")> _
  <DefaultValue("")> _
  <DisplayName("Url Override")> _
  Public Property AutoUpdateUrlOverride() As String
    Get
      Return [Get]("System", "Url Override", "")
    End Get
    Set(ByVal value As String)
      ' Cached only; no format check is applied to the text.
      [Set]("System", "Url Override", value)
    End Set
  End Property


#End Region

#End Region

  ''' <summary>
  ''' Leaves the application reference unset. The members shown reach the application through
  ''' Helper.AddInApp, not through this field.
  ''' </summary>
  Sub New()
  End Sub

  ''' <summary>
  ''' Keeps the given application reference. No settings are loaded here; each one is read from the
  ''' store on its first access.
  ''' </summary>
  Public Sub New(ByVal addInApp As AddInApp)
    _addInApp = addInApp
  End Sub

End Class
