' Exposes the add-in's user settings as properties of one class, so a property grid can show and
' edit them; attributes give each one its category, label, help text, visibility and, for some, a
' custom editor. Each setting is addressed by a section and a name. The private Get_ reads through
' an in-memory Hashtable keyed "section\name" and fills it from AddInShared.UserConfigSettings on
' first access, while Set_ changes only that Hashtable. SaveAll later writes every cached entry
' back to the store and raises the app's properties-changed notification, and ReloadAll drops the
' cache so later reads go to the store again. Many setters also write straight to the store, so
' those values persist even if SaveAll is never called.
Imports System.ComponentModel
Imports Visual.Micro.Visual.Studio.Arduino.API
Imports Visual.Micro.AVR.Boards
Imports System.IO
Imports System.Xml
Imports System.Drawing.Design
Imports Microsoft.Win32
Imports Visual.Micro.Utils.Licensing
Imports Visual.Micro.Programmers
Imports Visual.Micro.ProgramConfiguration.Constants
Imports Visual.Micro.Communications.Serial
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

''' <summary>
''' Holds no setting values in fields of its own apart from the cache. Every stored property is a
''' thin wrapper that picks a section, a name and a default, then passes them to Get_ or Set_.
''' </summary>
Public Class AddInToolsOptions

  ''' <summary>
  ''' Assigned only by the constructor that takes an AddInApp; the properties below reach the app
  ''' through Helper.AddInApp.
  ''' </summary>
  Private _addInApp As AddInApp
  ''' <summary>
  ''' Returned as-is by the read-only AppVersion property; it is never read from or written to the
  ''' settings store.
  ''' </summary>
  Private _appVersion As String = "1.1508.30"
  ''' <summary>
  ''' Returned as-is by AppMinorVersion, in the same way as _appVersion.
  ''' </summary>
  Private _appMinorVersion As String = "1"
  ''' <summary>
  ''' Cache of setting values keyed "section\name", for example "Compile\Verbose". A value may be
  ''' Nothing, because the string setters turn empty input into Nothing.
  ''' </summary>
  Private _Properties As Hashtable = New Hashtable
  Private _doCache As Boolean = True 'false=improves performance at cost of some readability. True=firesprop changed event when settings change

  ''' <summary>
  ''' Replacing the whole table discards every cached value, including changes made through Set_ and
  ''' not yet saved. Setters that also called UserConfigSettings.Set keep their new value, because
  ''' the next Get_ reads it back from the store.
  ''' </summary>
  Public Sub ReloadAll()
    'this will just cause them to get read back next time
    _Properties = New Hashtable
  End Sub

  ''' <summary>
  ''' Save all settings
  ''' </summary>
  Public Sub SaveAll()
    ' Walks every cached key, so values that were only read are written back too, not just the
    ' ones that were changed.
    For Each f As String In _Properties.Keys
      Dim value As Object = _Properties(f)
      ' Rebuilds the section and the name from the cache key. For "Debug Auto Breakpoints\loop():
      ' TracePoint2", p becomes {"Debug Auto Breakpoints", "loop(): TracePoint2"}. The last part
      ' is taken as the name and blanked out, and the rest is joined and trimmed of backslashes to
      ' give the section.
      Dim p() As String = f.Split("\".ToCharArray)
      Dim dir As String = ""
      Dim sName As String = ""
      sName = p(p.Length - 1)
      p(p.Length - 1) = ""
      ' With the last element blanked, the join ends in a trailing backslash, for example
      ' "Compile\". Trimming it gives "Compile", which matches the section that Get_ and Set_
      ' used.
      dir = String.Join("\", p).Trim("\".ToCharArray)
      ' The store is written here but the Hashtable is only read, so the loop does not change the
      ' collection it is walking.
      AddInShared.UserConfigSettings.Set(dir, sName, value)
    Next
    ' Listeners are told once, after every key has been written. The call is skipped when no app
    ' instance is registered with Helper.
    If Not Helper.AddInApp Is Nothing Then
      Helper.AddInApp.OnAddInPropertiesChanged(Me)
    End If
  End Sub

  ''' <summary>
  ''' Returns the cached value when there is one; otherwise it loads the value from the store,
  ''' falling back to oDefault, and caches the result. Each setting therefore hits the store at most
  ''' once until ReloadAll clears the cache.
  ''' </summary>
  Private Function Get_(ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object
    Dim name As String = sSection & "\" & sName
    If _Properties.ContainsKey(name) Then
      Dim temp2 As Object = _Properties(name)
      ' When the default is a String and the cached value is Nothing or "", the default is
      ' returned instead. For example, after DebuggerAutoCreateTracePointMessage is set to "", the
      ' cache holds Nothing, and a read with default "" returns "". Defaults of other types are
      ' never substituted this way.
      If Not oDefault Is Nothing AndAlso oDefault.GetType().ToString() = "System.String" AndAlso String.IsNullOrEmpty(CStr(temp2)) Then
        temp2 = oDefault
      End If
      Return temp2
    Else
      ' The store is asked with oDefault, so a missing entry yields the default. That result is
      ' cached, and repeated reads return it without going back to the store.
      Dim temp As Object = AddInShared.UserConfigSettings.Get(sSection, sName, oDefault)
      ' Add cannot meet a duplicate key here, because this branch runs only when ContainsKey was
      ' False.
      _Properties.Add(name, temp)
      Return temp
    End If
  End Function
  ''' <summary>
  ''' Changes only the cache. The store sees the value when SaveAll runs, unless the calling setter
  ''' also writes to UserConfigSettings itself.
  ''' </summary>
  Private Sub Set_(ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
    Dim name As String = sSection & "\" & sName
    If _Properties.ContainsKey(name) Then
      _Properties(name) = Value
    Else
      _Properties.Add(name, Value)
    End If
  End Sub

  ''' <summary>
  ''' Asks ProductManager for the status text of product id "10001" on every read, with no caching.
  ''' There is no Try here, unlike the license properties below, so any exception from the lookup
  ''' reaches the caller.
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
  ''' Read-only view of ProductManager.AutoRollout. Nothing in this class writes it.
  ''' </summary>
  <Description("This mode automatically attempts to register unlicensed machines when the application starts. It is useful for mass rollout of enterprise/educational licences. " & vbCrLf & _
               "When 'True' the license key and rollout mode are read from \\ProgramData\TorveZa\Settings.xml. " & _
               "See http://vendor.example for a complete list of settings or copy \\Users\user_name\AppData\Local\TorveZa\Settings.xml." & vbCrLf & _
               "Tip: ProgramData\TorveZa\Settings.xml can also be used to install settings and the debugger for all user profiles.")> _
  <Category("Application Features")> _
  <DisplayName("Rollout Mode")> _
  Public ReadOnly Property AutoInstallAndRegister() As Boolean
    Get
      ' Any exception while reading the rollout flag, including one raised because no app instance
      ' exists yet, is swallowed, and the property reports False.
      Try
        Return Helper.AddInApp.ProductManager.AutoRollout
      Catch ex As Exception
      End Try
      Return False
    End Get
  End Property

  ''' <summary>
  ''' The getter hides the key while rollout mode is on. The setter either activates a non-empty key
  ''' or, after the user confirms, removes the registration when the value is empty. Both paths use
  ''' the same product id as DebuggerLicenseStatus.
  ''' </summary>
  <Description("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again.")> _
 <Editor(GetType(TryBuyActivateEditor), GetType(UITypeEditor)), _
 Category("Application Features")> _
 <DisplayName("License Key")> _
 Public Property DebuggerLicenseKey() As String
    Get
      Try
        ' In rollout mode the key is reported as empty, so the grid never shows the key that
        ' rollout supplies.
        If Helper.AddInApp.ProductManager.AutoRollout Then
          Return ""
        End If
        ' When rollout is off, the key comes from ProductManager; an exception anywhere in this
        ' Try makes the getter return "".
        Dim key As String = Helper.AddInApp.ProductManager.getLicenseKey("10001")
        Return key
      Catch ex As Exception
      End Try
      Return ""
    End Get
    Set(ByVal Value As String)
      Try
        ' Clearing the box while rollout mode is on is ignored, so a license installed by rollout
        ' cannot be removed from the grid.
        If Value = "" And Helper.AddInApp.ProductManager.AutoRollout Then Return
      Catch ex As Exception
      End Try


      ' A non-empty value means activate and an empty one means remove; whitespace counts as
      ' non-empty and is sent for activation.
      If Not String.IsNullOrEmpty(Value) Then
        Try
          ' Shows whatever ActivateProduct returns, converted to text, so the user sees the
          ' activation result even when activation fails.
          MessageBox.Show(CStr(Helper.AddInApp.ProductManager.ActivateProduct("10001", Value)))
          ' The debug tool is switched on only if ProductActivated confirms success. A failed
          ' activation leaves DebugToolEnabled as it was, and any exception in this block is
          ' swallowed after the message, if one was shown.
          If Helper.AddInApp.ProductManager.ProductActivated("10001") Then
            Helper.AddInApp.DebugToolEnabled = True
          End If
        Catch ex As Exception
        End Try
      Else
        ' remove it
        If MessageBox.Show("Remove the license for this product?", "Visual Micro", MessageBoxButtons.YesNo) = DialogResult.No Then Return
        ' Runs only after the user answered Yes. It is outside any Try, so a failure in this
        ' deletion reaches the property grid.
        Helper.AddInApp.ProductManager.DeleteProductRegistration("10001")
        ' Keeps DebugToolEnabled in step with the removed registration, which also makes the
        ' communications properties below that check it return False.
        Helper.AddInApp.DebugToolEnabled = False
      End If
    End Set
  End Property

  ''' <summary>
  ''' Defaults to True, so the loop() tracepoint is created unless the user switches it off.
  ''' </summary>
  <Category("Micro Debug - Automated")> _
 <DisplayName("loop() - Auto Create Breakpoint")> _
 <Description("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")> _
 Property DebuggerAutoCreateTracePoint() As Boolean
    Get
      ' The stored name is "loop(): TracePoint2". A value saved under any other name is not read
      ' by this property.
      Return CBool(Get_("Debug Auto Breakpoints", "loop(): TracePoint2", True))
    End Get
    Set(ByVal Value As Boolean)
      ' Written to both the cache and the store, so the choice persists at once without waiting
      ' for SaveAll.
      Set_("Debug Auto Breakpoints", "loop(): TracePoint2", Value)
      AddInShared.UserConfigSettings.Set("Debug Auto Breakpoints", "loop(): TracePoint2", Value)
    End Set
  End Property

  <Category("Micro Debug - Automated")> _
 <Description("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")> _
 <DisplayName("loop() - Message/Watch Enabled")> _
 Property DebuggerAutoCreateTracePointMessageEnabled() As Boolean
    Get
      ' Defaults to True. The setter writes only to the cache, so the change reaches the store
      ' only when SaveAll runs.
      Return CBool(Get_("Debug Auto Breakpoints", "loop(): Message Enabled", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Debug Auto Breakpoints", "loop(): Message Enabled", Value)
    End Set
  End Property

  <Category("Micro Debug - Automated")> _
 <DisplayName("loop() - Message/Watch")> _
 <Description("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control.")> _
 Property DebuggerAutoCreateTracePointMessage() As String
    Get
      ' Empty by default. Because of the String-default rule in Get_, a cached Nothing also comes
      ' back as "".
      Return CStr(Get_("Debug Auto Breakpoints", "loop(): Message Text", ""))
    End Get
    Set(ByVal Value As String)
      ' Empty input is stored as Nothing, and Get_ turns that back into "" when read, so callers
      ' never see Nothing from this property.
      If String.IsNullOrEmpty(Value) Then Value = Nothing
      Set_("Debug Auto Breakpoints", "loop(): Message Text", Value)
    End Set
  End Property

  <Category("Micro Debug - Automated")> _
 <Description("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s).")> _
 <DisplayName("loop() - Condition Enabled")> _
 Property DebuggerAutoCreateTracePointConditionEnabled() As Boolean
    Get
      ' Defaults to True; it only switches the condition on, and the expression itself comes from
      ' DebuggerAutoCreateTracePointConditionalExpression.
      Return CBool(Get_("Debug Auto Breakpoints", "loop(): Condition", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Debug Auto Breakpoints", "loop(): Condition", Value)
    End Set
  End Property

  <Category("Micro Debug - Automated")> _
 <DisplayName("loop() - Conditional Expression")> _
 <Description("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only")> _
 Property DebuggerAutoCreateTracePointConditionalExpression() As String
    Get
      ' Empty by default. The default expression given in the description is not supplied by this
      ' getter.
      Return CStr(Get_("Debug Auto Breakpoints", "loop(): Conditional Expression", ""))
    End Get
    Set(ByVal Value As String)
      ' As with the message text, "" and Nothing are both stored as Nothing and read back as "".
      If String.IsNullOrEmpty(Value) Then Value = Nothing
      Set_("Debug Auto Breakpoints", "loop(): Conditional Expression", Value)
    End Set
  End Property

  <Category("Micro Debug - Automated")> _
 <Description("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)")> _
   <DisplayName("loop() - Hit Counter")> _
 Property DebuggerAutoCreateHitCounterEnabled() As Boolean
    Get
      ' Defaults to True; the interval comes from DebuggerAutoCreateHitCountFrequency.
      Return CBool(Get_("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", Value)
    End Set
  End Property

  <Category("Micro Debug - Automated")> _
 <Description("The number of milliseconds between execution of the automatic breakpoint")> _
   <DisplayName("loop() - Hit Count Frequency (ms)")> _
 Property DebuggerAutoCreateHitCountFrequency() As Integer
    Get
      ' Defaults to 0 when nothing has been stored; CInt converts whatever the store returns.
      Return CInt(Get_("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0))
    End Get
    Set(ByVal Value As Integer)
      Set_("Debug Auto Breakpoints", "loop(): Hit Count Frequency", Value)
    End Set
  End Property

  ''' <summary>
  ''' Hidden from the grid by Browsable(False) but still readable and writable from code.
  ''' </summary>
  <Category("Micro Debug - Advanced")> _
 <Description("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific.")> _
 <DisplayName("Automatic Debugging")> _
 <Browsable(False)> _
 Property DebuggerAutoEnable() As Boolean
    Get
      ' Defaults to True; the setter writes to both the cache and the store.
      Return CBool(Get_("Debug Settings", "Always Debug", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Debug Settings", "Always Debug", Value)
      AddInShared.UserConfigSettings.Set("Debug Settings", "Always Debug", Value)
    End Set
  End Property

  <Category("Micro Debug")> _
 <DisplayName("Hit Counters")> _
 <Description("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'")> _
 Property MicroDebugHitCounterType() As DebugConstants.HitCounterType
    Get
      ' The stored value may arrive as a number or as an enum member name, so the getter tries
      ' both forms before falling back to Millis.
      Dim o As Object = Get_("Debug Settings", "Hit Counter", DebugConstants.HitCounterType.Millis)
      Dim r As DebugConstants.HitCounterType
      Try
        ' A numeric value, or an enum value held in the cache, converts directly; for example 0
        ' casts to whichever member has the value 0.
        r = CType(CInt(o), DebugConstants.HitCounterType)
      Catch ex As Exception
        Try
          ' Runs when CInt fails, for example on the text "Millis". Enum.Parse maps the name back
          ' to its member, and the member is then cast back to the enum type.
          r = CType(CInt(System.Enum.Parse(GetType(DebugConstants.HitCounterType), o.ToString)), DebugConstants.HitCounterType)
        Catch z As Exception
          ' Text that is neither a number nor a member name falls back to Millis, the same as the
          ' default.
          r = DebugConstants.HitCounterType.Millis
        End Try
      End Try
      Return r
    End Get
    Set(ByVal Value As DebugConstants.HitCounterType)
      ' Caches the enum value itself; the first conversion in the getter handles it when it is
      ' read back.
      Set_("Debug Settings", "Hit Counter", Value)
    End Set
  End Property

  <Category("Micro Debug - Advanced")> _
 <DisplayName("Break/Pause")> _
 <Description("Allow code to stop at breakpoints. This is the default setting and can be overridden in 'properties window' of each project. F5 or Start Debug will then continue to the next breakpoint")> _
 <Browsable(False)> _
 Property MicroDebugDefaultBreakPause() As Boolean
    Get
      ' Defaults to True and is hidden from the grid; the setter writes to both the cache and the
      ' store.
      Return CBool(Get_("Debug Settings", "Break/Pause", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Debug Settings", "Break/Pause", Value)
      AddInShared.UserConfigSettings.Set("Debug Settings", "Break/Pause", Value)
    End Set
  End Property

  <Description("A quick way to enable/disable features for novice users such as hints, tips and the automatic creation of a loop - breakpoint.")> _
 <Category("Micro Debug - Advanced")> _
 <Browsable(True)> _
 <DisplayName("Tutorial Mode")> _
 Property MicroTutorialMode() As Boolean
    Get
      ' Defaults to True, so a new user starts in tutorial mode; the setter writes to both the
      ' cache and the store.
      Return CBool(Get_("General", "Tutorial Mode", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("General", "Tutorial Mode", Value)
      AddInShared.UserConfigSettings.Set("General", "Tutorial Mode", Value)
    End Set
  End Property

  ''' <summary>
  ''' The string is only a label in the grid. Choosing the property opens ConfigurePluginEditor, and
  ''' the editor's dialog does the configuring.
  ''' </summary>
  <Editor(GetType(ConfigurePluginEditor), GetType(UITypeEditor)), _
 DisplayName("Application Ide Locations"), _
 Category("Applications && Locations"), _
 [ReadOnly](True), _
 Description("Configure the locations where ide apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions.")> _
  ReadOnly Property Applications() As String
    Get
      ' Constant text with no setting behind it; the editor returns it unchanged.
      Return "Click to configure Ide locations"
    End Get
  End Property

  <[ReadOnly](True), DisplayName("Arduino Application"), Category("Applications && Locations"), _
 Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), Browsable(False), _
 Description("The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging.")> _
  Property ArduinoDirectory() As String
    Get
      ' Hidden and read-only in the grid; the location is empty until something sets it.
      Return CStr(Get_("Locations", "Arduino Application", ""))
    End Get
    Set(ByVal value As String)
      ' A non-empty path is accepted only if it has a "hardware" subfolder; for example "C:\ide"
      ' must contain "C:\ide\hardware". An empty value skips the check and clears the setting.
      If value <> "" Then
        Dim di As New DirectoryInfo(value & "\hardware")
        If Not di.Exists Then
          MsgBox("Unable to find a valid folder at this location")
          ' Returning before Set_ leaves the previous location in place after the message.
          Return
        End If

      End If

      Set_("Locations", "Arduino Application", value)
    End Set
  End Property

  <Category("Applications && Locations"), _
 Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), _
 DisplayName("My Visual Micro Configs"), _
 Description("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new ide apps and override hardware settings")> _
 Property MyLanroRenConfigPath() As String
    Get
      Return CStr(Get_("Locations", "My Visual Micro Config", ""))
    End Get
    Set(ByVal value As String)
      ' A missing folder leads to an offer to create it. The path is stored afterwards whether the
      ' user cancels, the folder is created, or creation fails.
      If Not String.IsNullOrEmpty(value) Then
        Dim di As New DirectoryInfo(value)
        If Not di.Exists Then
          If MsgBox("The folder does not exist. Would you like to create " & value, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok Then
            Try
              ' Any failure to create the folder, such as a denied permission, is shown to the
              ' user with the exception message.
              di.Create()
            Catch ex As Exception
              MsgBox("Unable to create folder " & value & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "Visual Micro")
            End Try
          End If
        End If
      End If

      ' The value goes only to the cache, so it reaches the store only on SaveAll.
      Set_("Locations", "My Visual Micro Config", value)
    End Set
  End Property

  <Category("Applications && Locations"), _
   Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), _
 DisplayName("Sketchbook Fallback"), _
 Browsable(False), _
   Description("This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored.")> _
   Property ArduinoDirectorySketchbook() As String
    Get
      ' Hidden from the grid and empty by default; the setter changes only the cache.
      Return CStr(Get_("Locations", "Arduino Sketchbook", ""))
    End Get
    Set(ByVal value As String)
      Set_("Locations", "Arduino Sketchbook", value)
    End Set
  End Property

  <Category("Applications && Locations"), _
 Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), _
 Description("The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)"), _
 DisplayName("Cygwin")> _
 Property CygwinDirectory() As String
    Get
      ' Empty by default; no check is made that the folder exists.
      Return CStr(Get_("Locations", "Cygwin", ""))
    End Get
    Set(ByVal value As String)
      Set_("Locations", "Cygwin", value)
    End Set
  End Property

  <Description("Leave this empty for standard Arduino and Arduino 1.5+. This is for Arduino 1.0.x custom tool chain. You must have also installed your own version of WinAVR from http://sourceforge.net/projects/winavr"), _
 DisplayName("avr"), Category("Toolchain Locations"), _
 Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
 Property WinAVRDirectory() As String
    Get
      ' Empty by default, and the setter does not check the path.
      Return CStr(Get_("Locations", "WinAVR Application", ""))
    End Get
    Set(ByVal value As String)
      Set_("Locations", "WinAVR Application", value)
    End Set
  End Property

  <Description("Search for library files in the sketch parent folder"), _
  DisplayName("Parent Libraries"), _
   Category("Mcu General")> _
  Property AllowParentLibraries() As Boolean
    Get
      ' Defaults to False, so the sketch's parent folder is not searched unless the user enables
      ' it.
      Return CBool(Get_("Locations", "AllowParentLibraries", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Locations", "AllowParentLibraries", Value)
    End Set
  End Property

  ''' <summary>
  ''' Stores a board's custom menu choice under "custom_&lt;board id&gt;_&lt;menuId&gt;". Board id
  ''' "uno" and menu "cpu" give the key "custom_uno_cpu" in section "Board Custom Options".
  ''' </summary>
  Public Sub BoardCustomMenuOptionSaveValue(ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board, ByVal menuId As String, ByVal optionaValue As String)
    Dim sB As String = "custom_" & oBoard.getId() & "_" & menuId
    Dim val As String = optionaValue
    ' Written to both the cache and the store, so the choice survives a restart even without
    ' SaveAll.
    Set_("Board Custom Options", sB, val)
    AddInShared.UserConfigSettings.Set("Board Custom Options", sB, val)
  End Sub
  ''' <summary>
  ''' Reads the choice saved by BoardCustomMenuOptionSaveValue for the same board id and menu id,
  ''' building the key in the same way.
  ''' </summary>
  Public Function BoardCustomMenuOptionGetValue(ByVal oBoard As Global.Visual.Micro.TorneZaAPI.Board, ByVal menuId As String, ByVal oDefault As String) As String
    Dim sB As String = "custom_" & oBoard.getId() & "_" & menuId
    Dim val As Object = Get_("Board Custom Options", sB, "")
    ' A missing or empty stored choice yields the caller's default, so a menu with no saved choice
    ' gets oDefault rather than "".
    If String.IsNullOrEmpty(CStr(val)) Then
      val = oDefault
    End If
    Return CStr(val)
  End Function

  <Description("Last Board"), _
 DisplayName("Last Board"), _
   Category("Mcu General"), _
  Browsable(False), _
  [ReadOnly](True)> _
    Property LastBoardName() As String
    Get
      ' Hidden and read-only in the grid; code keeps it current as the board changes.
      Return CStr(Get_("Arduino General", "Board Name", ""))
    End Get
    Set(ByVal Value As String)
      ' Writes only when the name differs from the current value, so selecting the same board
      ' again does not write to the store.
      If Get_("Arduino General", "Board Name", "") <> Value Then
        Set_("Arduino General", "Board Name", Value)
        AddInShared.UserConfigSettings.Set("Arduino General", "Board Name", Value)
      End If
    End Set
  End Property

  <DisplayName("Last Ide Application"), _
 [ReadOnly](True), _
 Description("Last Application"), _
 Category("Mcu General"), _
 Browsable(False)> _
 Property LastApplicationName() As String
    Get
      Return CStr(Get_("General", "Application Name", ""))
    End Get
    Set(ByVal Value As String)
      ' The same change-only rule as LastBoardName, applied to the last application name.
      If Get_("General", "Application Name", "") <> Value Then
        Set_("General", "Application Name", Value)
        AddInShared.UserConfigSettings.Set("General", "Application Name", Value)
      End If
    End Set
  End Property

  <Browsable(False)> _
  Property AutoOpen() As Boolean
    Get
      ' Hidden from the grid; defaults to True and changes only the cache.
      Return CBool(Get_("Projects", "Auto Open", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Projects", "Auto Open", Value)
    End Set
  End Property

  ''' <summary>
  ''' This is not shown in the options box. It is set and remembered from last time the project was created.
  ''' </summary>
  <Browsable(False)> _
  Property AutoCreate() As Boolean
    Get
      ' Defaults to True; the setter changes only the cache, so the value persists on SaveAll.
      Return CBool(Get_("Projects", "Auto Create", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Projects", "Auto Create", Value)
    End Set
  End Property

  <Browsable(False)> _
  Property AllowCompile() As Boolean
    Get
      ' Hidden from the grid and True by default.
      Return CBool(Get_("Projects", "Allow Compile", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Projects", "Allow Compile", Value)
    End Set
  End Property

  <Browsable(False)> _
  Property AllowUpload() As Boolean
    Get
      ' Hidden from the grid and True by default.
      Return CBool(Get_("Projects", "Allow Upload", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Projects", "Allow Upload", Value)
    End Set
  End Property

  '  BUILDING

  <Category("Compiler"), _
    DisplayName("Use Temporary Folder"), _
    [ReadOnly](True), _
  Description("Build in a temporary folder. If False then the projects output folder is used")> _
  Property CompilerBuildInTemp() As Boolean
    Get
      ' Defaults to True; the setter writes to both the cache and the store.
      Return CBool(Get_("Compile", "Use Temporary Folder", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Use Temporary Folder", Value)
      AddInShared.UserConfigSettings.Set("Compile", "Use Temporary Folder", Value)
    End Set
  End Property

  <Category("Compiler"), DisplayName("Temporary Build Folder"), Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), _
 Description("Build in specific folder. The default is users/user_name/appdata/local")> _
 Property CompilerBuildTempFolderName() As String
    Get
      ' Empty by default. The default folder in the description is not supplied by this getter.
      Return CStr(Get_("Compile", "Temp Build Folder", ""))
    End Get
    Set(ByVal Value As String)
      Set_("Compile", "Temp Build Folder", Value)
      AddInShared.UserConfigSettings.Set("Compile", "Temp Build Folder", Value)
    End Set
  End Property

  <Category("Applications && Locations"), _
  Editor(GetType(FolderNameEditor), GetType(UITypeEditor)), _
  DisplayName("Contributions Folder"), _
  Description("The locations where .json/packages and downloaded library and hardware staging files are stored. The default us user/appdata/roaming/arduiuno15")> _
  Property ContributionsFolderName() As String
    Get
      ' Empty by default; an empty or Nothing value comes back as "".
      Dim o As String = CStr(Get_("Contributions", "Contributions Path", ""))
      Return o
    End Get
    Set(ByVal Value As String)
      Set_("Contributions", "Contributions Path", Value)
      AddInShared.UserConfigSettings.Set("Contributions", "Contributions Path", Value)
      ' Sets AddInApp.McuAppConfigChanged after storing the path, so other code that checks that
      ' flag sees the new folder.
      AddInApp.McuAppConfigChanged = True
    End Set
  End Property

  <Category("Compiler"), _
 Description("Show compiler warnings"), _
  DisplayName("Warnings")> _
  Property CompilerVerboseWarnings() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("Compile", "Verbose Warnings", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Verbose Warnings", Value)
      AddInShared.UserConfigSettings.Set("Compile", "Verbose Warnings", Value)
    End Set
  End Property

  <Category("Compiler"), _
 Description("Show the build properties for the current hardware in the build output"), _
    DisplayName("Show Build Properties")> _
    Property CompilerShowBuildProperties() As Boolean
    Get
      ' Defaults to False; the setter changes only the cache.
      Return CBool(Get_("Compile", "Show Build Properties", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Show Build Properties", Value)
    End Set
  End Property

  <Category("Compiler"), _
 Description("Show detailed compiler output"), _
 DisplayName("Verbose")> _
 Property CompilerVerbose() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("Compile", "Verbose", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Verbose", Value)
      AddInShared.UserConfigSettings.Set("Compile", "Verbose", Value)
    End Set
  End Property

  <DisplayName("Show Build Folder"), Category("Compiler"), _
  Description("Show the build folder after compilation in the output window")> _
  Property CompilerShowBuildFolder() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("Compile", "Show Build Folder", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Show Build Folder", Value)
      AddInShared.UserConfigSettings.Set("Compile", "Show Build Folder", Value)
    End Set
  End Property

  <DisplayName("Release Configuration"), _
 Description("Compile and upload for specific configuration name"), _
 Category("Compiler")> _
 Property CompileNormalConfigurationName() As String
    Get
      ' Empty by default; the setter changes only the cache.
      Return CStr(Get_("Compile", "Normal Configuration", ""))
    End Get
    Set(ByVal Value As String)
      Set_("Compile", "Normal Configuration", Value)
    End Set
  End Property

  <DisplayName("Debug Configuration"), _
 Description("Debug compile and upload for specific configuration name"), _
 Category("Compiler")> _
 Property CompileDebugConfigurationName() As String
    Get
      ' Empty by default; the setter changes only the cache.
      Return CStr(Get_("Compile", "Debug Configuration", ""))
    End Get
    Set(ByVal Value As String)
      Set_("Compile", "Debug Configuration", Value)
    End Set
  End Property

  <DisplayName("Stop On Error"), Category("Compiler"), _
 Description("Stop the compile immediately if core or libs return an error")> _
 Property CompilerStopOnError() As Boolean
    Get
      ' Defaults to False; the setter changes only the cache.
      Return CBool(Get_("Compile", "Stop On Error", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Stop On Error", Value)
    End Set
  End Property

  <Category("Compiler Optimisation"), _
 DisplayName("Core Modified"), _
 Description("Only compile the core that has changed since the last compile")> _
 Property CompilerOptimiseCore() As Boolean
    Get
      ' Defaults to True; the setter changes only the cache.
      Return CBool(Get_("Compile", "Core Modified", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Core Modified", Value)
    End Set
  End Property

  <Category("Compiler Optimisation"), _
 DisplayName("Library Modified"), _
   Description("Only compile libraries that have changed since the last compile")> _
   Property CompilerOptimiseLibs() As Boolean
    Get
      ' Defaults to True; the setter changes only the cache.
      Return CBool(Get_("Compile", "Library Modified", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Compile", "Library Modified", Value)
    End Set
  End Property

  ''' <summary>
  ''' A constant with no stored setting behind it; it always returns True.
  ''' </summary>
  <Browsable(False)> _
  Public ReadOnly Property AlwaysReAddHeader() As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' should the include fiules be forced to be added into the sketch cpp file as part of the compile
  ''' </summary>
  <Browsable(False)> _
  Public ReadOnly Property ForceIncludeMcuHeaders() As Boolean
    Get
      ' Always False, with no stored setting behind it.
      Return False
    End Get
  End Property

  <DisplayName("Delete Commands"), Category("On Shutdown"), _
 Description("Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"), _
 [ReadOnly](True)> _
 Public Property OnShutdownDeleteCommands() As Boolean
    Get
      ' Defaults to False and is read-only in the grid; the setter changes only the cache.
      Return CBool(Get_("OnShutdown", "DeleteCommands", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("OnShutdown", "DeleteCommands", Value)
    End Set
  End Property

  <Category("Micro Explorer"), _
  DisplayName("View Project Properties"), _
  Description("When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)")> _
 Property MicroExplorerOpensProjectProperties() As Boolean
    Get
      ' Defaults to True; the setter changes only the cache.
      Return CBool(Get_("Micro Explorer", "ViewProjectPropertiesWindow", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Micro Explorer", "ViewProjectPropertiesWindow", Value)
    End Set
  End Property

  <DisplayName("Show on Main Menu"), _
 Category("User Interface"), _
 [ReadOnly](True), _
 Description("Show Visual Micro commands menu on the main menu bar")> _
 Property ShowOnMainMenuBar() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("User Interface", "UseMainMenuBar", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "UseMainMenuBar", Value)
      AddInShared.UserConfigSettings.Set("User Interface", "UseMainMenuBar", Value)
    End Set
  End Property

  <[ReadOnly](True), DisplayName("Show on Tools Menu"), _
 Category("User Interface"), _
 Description("Show Visual Micro commands menu on the tools menu")> _
 Property ShowOnToolsMenuBar() As Boolean
    Get
      ' Defaults to True; the setter writes to both the cache and the store.
      Return CBool(Get_("User Interface", "UseToolsMenuBar", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "UseToolsMenuBar", Value)
      AddInShared.UserConfigSettings.Set("User Interface", "UseToolsMenuBar", Value)
    End Set
  End Property

  <DisplayName("UIVersion"), Category("User Interface"), [ReadOnly](True), _
 Description("An internal version allowing the UI to be manipulated once for each version")> _
 Property UIVer() As Integer
    Get
      ' Defaults to 0 and changes only in the cache. Code that compares it with a version number
      ' must call SaveAll for the new value to persist.
      Return CInt(Get_("User Interface", "UIVer", 0))
    End Get
    Set(ByVal Value As Integer)
      Set_("User Interface", "UIVer", Value)
    End Set
  End Property

  <Category("User Interface"), [ReadOnly](True), _
    DisplayName("Auto Hide Boards Bar"), _
      Description("Auto hide the boards tool bar unless working with an arduino project")> _
  Property AutoHideBoardsBar() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("User Interface", "AutoHideBoardsBar", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "AutoHideBoardsBar", Value)
      AddInShared.UserConfigSettings.Set("User Interface", "AutoHideBoardsBar", Value)
    End Set
  End Property

  <Category("User Interface"), [ReadOnly](True), DisplayName("Auto Hide Serial Bar"), _
 Description("Auto hide the serial monitor tool bar unless working with an arduino project")> _
 Property AutoHideSerialBar() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("User Interface", "AutoHideSerialBar", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "AutoHideSerialBar", Value)
      AddInShared.UserConfigSettings.Set("User Interface", "AutoHideSerialBar", Value)
    End Set
  End Property

  <Category("User Interface"), [ReadOnly](True), _
 Description("If false, then visual micro will uninstall all customisations it has added to your visual studio application. " & _
             "If you subsequently switch the addin back on you might be missing a few menu items. " & _
             "In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"), _
   DisplayName("Installed")> _
 Property AddInInstalled() As Boolean
    Get
      ' Defaults to True; the setter changes only the cache.
      Return CBool(Get_("User Interface", "Installed", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "Installed", Value)
    End Set
  End Property

  <Category("System"), _
 [ReadOnly](True), _
    DisplayName("User Interface"), _
   Description("Has run once so don't auto prompt ide locations etc.")> _
  Property HasRunOnce() As Boolean
    Get
      ' The stored name is "Has Run Once 2", so a value saved under any other name still reads as
      ' False here.
      Return CBool(Get_("User Interface", "Has Run Once 2", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "Has Run Once 2", Value)
      AddInShared.UserConfigSettings.Set("User Interface", "Has Run Once 2", Value)
    End Set
  End Property

  <Description("Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required."), _
  DisplayName("Trace"), _
  Category("User Interface")> _
 Property AddInTrace() As Boolean
    Get
      ' Defaults to False; the setter changes only the cache.
      Return CBool(Get_("User Interface", "Trace", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "Trace", Value)
    End Set
  End Property

  <[ReadOnly](True), DisplayName("Line Endings"), _
 Description("Line endings"), _
 Category("Communications")> _
 Property ComLineEndings() As Integer
    Get
      ' Defaults to 0 when nothing is stored; the setter writes to both the cache and the store.
      Return CInt(Get_("Communications", "Line Endings", 0))
    End Get
    Set(ByVal Value As Integer)
      Set_("Communications", "Line Endings", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Line Endings", Value)
    End Set
  End Property

  <DisplayName("Baud Rate"), Category("Communications"), [ReadOnly](True), _
   Description("Baud rate")> _
 Property ComBaudRate() As Integer
    Get
      ' Defaults to 115200 when nothing is stored; the setter writes to both the cache and the
      ' store.
      Return CInt(Get_("Communications", "Baud Rate", 115200))
    End Get
    Set(ByVal Value As Integer)
      Set_("Communications", "Baud Rate", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Baud Rate", Value)
    End Set
  End Property

  <Category("Communications"), _
 Description("Rx line prefix date format"), _
    DisplayName("Rx date format")> _
    Property ComRxLinePrefixDateFormat() As String
    Get
      ' Empty by default; the setter writes to both the cache and the store.
      Return CStr(Get_("Communications", "Rx Date Format", ""))
    End Get
    Set(ByVal Value As String)
      Set_("Communications", "Rx Date Format", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Rx Date Format", Value)
    End Set
  End Property

  <Category("Communications"), _
  DisplayName("Last Port"), _
  [ReadOnly](True), _
   Description("Last Port")> _
  Property ComLastPort() As String
    Get
      Return CStr(Get_("Communications", "Last Port", ""))
    End Get
    Set(ByVal Value As String)
      ' Writes only when the port differs from the current value, which saves a store write each
      ' time the same port is chosen again.
      If Get_("Communications", "Last Port", "") <> Value Then
        Set_("Communications", "Last Port", Value)
        AddInShared.UserConfigSettings.Set("Communications", "Last Port", Value)
      End If
    End Set
  End Property

  <Category("Communications"), _
   Description("Serial viewer max size"), _
    DisplayName("Screen Buffer Size")> _
    Property ComScreenBufferSize() As Integer
    Get
      ' Defaults to 100000 when nothing is stored.
      Dim size As Integer = CInt(Get_("Communications", "Screen Buffer Size", 100000))
      ' Values under 1000 are replaced by 10000 when read. A stored 500 returns 10000, a stored
      ' 1000 is returned as-is, and the stored value itself is left unchanged.
      If size < 1000 Then size = 10000
      Return size
    End Get
    Set(ByVal Value As Integer)
      Set_("Communications", "Screen Buffer Size", Value)
    End Set
  End Property

  <Description("Single instance"), DisplayName("Single Instance"), _
 Category("Communications")> _
 Property ComSingleInstance() As Boolean
    Get
      ' Defaults to False; the setter changes only the cache.
      Return CBool(Get_("Communications", "Single Instance", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Single Instance", Value)
    End Set
  End Property

  <Description("Outbound Suggestions"), Category("Communications"), DisplayName("Outbound Suggestions")> _
  Property OutboundSuggestions() As Boolean
    Get
      ' While the debug tool is disabled this reads as False whatever is stored. The setter still
      ' stores the value, so it takes effect once the tool is enabled.
      If Not Helper.AddInApp.DebugToolEnabled Then Return False
      Return CBool(Get_("Communications", "Outbound Suggestions", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Outbound Suggestions", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Outbound Suggestions", Value)
    End Set
  End Property

  <Category("Communications"), _
  DisplayName("Auto Clear"), _
 Description("Auto Clear")> _
 Property ComAutoClear() As Boolean
    Get
      Return CBool(Get_("Communications", "Auto Clear", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Auto Clear", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Auto Clear", Value)
    End Set
  End Property

  <DisplayName("Network Discovery"), Category("Communications"), Description("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found.")> _
 Property AllowNetworkDiscovery() As Boolean
    Get
      ' The same gate as OutboundSuggestions: False while the debug tool is off, otherwise the
      ' stored value, which defaults to True.
      If Not Helper.AddInApp.DebugToolEnabled Then Return False
      Return CBool(Get_("Communications", "Network Discovery", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Network Discovery", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Network Discovery", Value)
    End Set
  End Property

  <Category("Communications"), _
    DisplayName("Friendly Port Lists"), _
      Description("Show additional information in serial port tool bar list and window titles.  This property is ignored if 'Network Discovery' is enabled.")> _
    Property ComFriendlyPortNames() As Boolean
    Get
      ' False while the debug tool is disabled; otherwise the stored value, which defaults to
      ' True.
      If Not Helper.AddInApp.DebugToolEnabled Then Return False
      Return CBool(Get_("Communications", "Friendly Port Names", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Friendly Port Names", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Names", Value)
    End Set
  End Property

  <Category("Communications"), _
  Description("Show friendly names in serial port menus. This property is ignored if 'Network Discovery' is enabled."), _
    DisplayName("Friendly Port Menus")> _
    Property ComFriendlyPortNamesOnMenus() As Boolean
    Get
      ' False while the debug tool is disabled; otherwise the stored value, which defaults to
      ' True.
      If Not Helper.AddInApp.DebugToolEnabled Then Return False
      Return CBool(Get_("Communications", "Friendly Port Name Menu", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Friendly Port Name Menu", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Name Menu", Value)
    End Set
  End Property
  <Category("Communications"), _
        Description("The last error that was encountered during a port discovery event. If an error was encountered then friendly port names and network ip discovery are set to false. Re-enable as required."), _
          DisplayName("Port Discovery Error")> _
          Property ComDiscoveryLastError() As String
    Get
      ' Empty when no error has been recorded; the setter writes to both the cache and the store.
      Return CStr(Get_("Communications", "Last Discovery Error", ""))
    End Get
    Set(ByVal Value As String)
      Set_("Communications", "Last Discovery Error", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Last Discovery Error", Value)
    End Set
  End Property


  <Category("Communications"), _
 Description("Auto Scroll"), _
   DisplayName("Auto Scroll")> _
   Property ComAutoScroll() As Boolean
    Get
      ' Defaults to True; the setter writes to both the cache and the store.
      Return CBool(Get_("Communications", "Auto Scroll", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Auto Scroll", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Auto Scroll", Value)
    End Set
  End Property

  <Category("Communications"), _
 Description("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. "), _
    DisplayName("Auto Re-Connect")> _
    Property ComReConnect() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("Communications", "Auto ReConnect", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Auto ReConnect", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Auto ReConnect", Value)
    End Set
  End Property

  <Category("Communications"), _
 Description("Dtr"), _
 DisplayName("Dtr")> _
  Property ComDtr() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("Communications", "Dtr", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Communications", "Dtr", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Dtr", Value)
    End Set
  End Property

  <Category("Communications"), _
 Description("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)"), _
  DisplayName("Ssh Connection Timeout")> _
  Property SshConnectionTimeout() As Integer
    Get
      ' Defaults to 0. The fallback timeout for 0 is not applied here, so code that uses this
      ' value has to handle 0.
      Return CInt(Get_("Communications", "Ssh Connection Timeout", 0))
    End Get
    Set(ByVal Value As Integer)
      Set_("Communications", "Ssh Connection Timeout", Value)
      AddInShared.UserConfigSettings.Set("Communications", "Ssh Connection Timeout", Value)
    End Set
  End Property

  <Category("Programmers"), _
 [ReadOnly](True), _
   DisplayName("Last Programmer"), _
 Description("Last Programmer")> _
  Property ProgrammerLastProgrammer() As String
    Get
      ' Empty by default; the setter writes to both the cache and the store.
      Return CStr(Get_("Programmers", "Last Programmer", ""))
    End Get
    Set(ByVal Value As String)
      Set_("Programmers", "Last Programmer", Value)
      AddInShared.UserConfigSettings.Set("Programmers", "Last Programmer", Value)
    End Set
  End Property

  <Description("Upload Using Programmer"), Category("Programmers"), DisplayName("Upload Using")> _
  Property ProgrammerUploadUsing() As Boolean
    Get
      ' Defaults to False; the setter writes to both the cache and the store.
      Return CBool(Get_("Programmers", "Upload Using Programmer", False))
    End Get
    Set(ByVal Value As Boolean)
      Set_("Programmers", "Upload Using Programmer", Value)
      AddInShared.UserConfigSettings.Set("Programmers", "Upload Using Programmer", Value)
    End Set
  End Property


  <Category("User Interface"), [ReadOnly](True), _
    DisplayName("Auto Detect"), _
      Description("If auto detect is switched off, then configuration changes and new serial devices will only " & _
                  "be descovered when you restart visual studio. Intellisense updates will only happen when you switch board or compile.")> _
  Property AddInAutoDetect() As Boolean
    Get
      ' Defaults to True; the setter changes only the cache.
      Return CBool(Get_("User Interface", "Auto Detect", True))
    End Get
    Set(ByVal Value As Boolean)
      Set_("User Interface", "Auto Detect", Value)
    End Set
  End Property


  <Category("User Interface"), [ReadOnly](True), _
 DisplayName("Platform Explorer Used")> _
 Property PlatformExplorerFirstLoaded() As Boolean
    Get
      ' Bypasses the cache and reads the store directly on every access, so SaveAll and ReloadAll
      ' do not affect this value.
      Return CBool(AddInShared.UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False))
    End Get
    Set(ByVal value As Boolean)
      ' Written straight to the store, so the change is visible to the next read at once.
      AddInShared.UserConfigSettings.Set("User Experience", "Platform Explorer Loaded", value)
    End Set
  End Property

  <Category("Version"), DisplayName("Version"), [ReadOnly](True)> _
  Public ReadOnly Property AppVersion() As String
    Get
      Return _appVersion
    End Get
  End Property
  <Category("Version"), DisplayName("Version Minor"), [ReadOnly](True)> _
  Public ReadOnly Property AppMinorVersion() As String
    Get
      Return _appMinorVersion
    End Get
  End Property

  <Category("Version"), DisplayName("Assembly Location"), [ReadOnly](True), DefaultValue("")> _
  Public ReadOnly Property AssemblyLocation() As String
    Get
      ' The full path of the assembly that contains this class, worked out at each read.
      Return System.Reflection.Assembly.GetExecutingAssembly.Location
    End Get
  End Property

  <Category("System"), DisplayName("Available Version"), [ReadOnly](True)> _
  Public Property AvailableAppVersion() As String
    Get
      ' Empty until something stores a version; the setter writes to both the cache and the store.
      Return CStr(Get_("System", "Available Version", ""))
    End Get
    Set(ByVal Value As String)
      Set_("System", "Available Version", Value)
      AddInShared.UserConfigSettings.Set("System", "Available Version", Value)
    End Set
  End Property

  <DisplayName("Hardware Id"), DefaultValue(""), Category("System")> _
  Public ReadOnly Property HardwareId() As String
    Get
      ' Empty only until the first read. After that it always returns the same remembered id.
      Dim Value As String = CStr(Get_("System", "Hardware Id", ""))
      If Value = "" Then
        Try
          ' The id is worked out from the machine through KeyHelper. If that throws, a random GUID
          ' is used instead, so the property still returns a non-empty id.
          Value = KeyHelper.GetCurrentHardwareId
        Catch ex As Exception
          Value = Guid.NewGuid.ToString
        End Try
        ' Saving the new id to both the cache and the store makes later reads, including those in
        ' later sessions, return the same id.
        Set_("System", "Hardware Id", Value) 'remember it so you will always find it
        AddInShared.UserConfigSettings.Set("System", "Hardware Id", Value)
      Else
        ' A remembered id is passed to KeyHelper.StaticHardwareId, so KeyHelper uses it from then
        ' on. This happens only when the id was already stored, not on the read that first creates
        ' it.
        KeyHelper.StaticHardwareId = Value
      End If
      Return Value
    End Get
  End Property

  <Category("System"), DisplayName("Serial No."), DefaultValue("")> _
  Public ReadOnly Property SerialNumber() As String
    Get
      ' Any stored text that is not a valid GUID, including "", is replaced by a new GUID, which
      ' is then persisted. For example, a stored "abc" fails the check below and is replaced.
      Dim Value As String = CStr(Get_("System", "Serial Number", ""))
      Try
        ' The Guid is built only to check the format; the constructor throws on text that is not a
        ' GUID, which sends control to the Catch.
        Dim x As New Guid(Value)
      Catch ex As Exception
        Value = ""
      End Try
      If Value = "" Then
        Value = Guid.NewGuid.ToString
        Set_("System", "Serial Number", Value) 'remember it so you will always find it
        AddInShared.UserConfigSettings.Set("System", "Serial Number", Value)
      End If
      Return Value
    End Get
  End Property

  <Category("System"), DisplayName("Stop trying to sell me stuff"), DefaultValue(False), _
   Description("Stop try to sell me upgrades, do not automatically open offer or reminder windows. Leave me alone :)")> _
  Public ReadOnly Property StopTryingToSellMeStuff() As Boolean
    Get
      ' Read-only with no setter, so it only changes when the value is written to the store
      ' elsewhere. Defaults to False.
      Return CBool(Get_("Auto Prompts", "Stop Trying To Sell Me Stuff", False))
    End Get
  End Property
  <Category("System"), DisplayName("Check for updates"), DefaultValue(True), _
   Description("Automatic discovery of new updates and features.")> _
  Public ReadOnly Property CheckForUpdates() As Boolean
    Get
      ' Read-only and True by default; only a value written to the store elsewhere can turn it
      ' off.
      Return CBool(Get_("System", "Check for updates", True))
    End Get
  End Property

  Property LastUpdateCheckDateTime() As DateTime
    Get
      ' Stored as text rather than as a DateTime, so it is written and read in the XML round-trip
      ' format.
      Dim lastDateString As String = CStr(Get_("System", "Last check for updates", ""))
      If lastDateString <> "" Then
        Try
          Return XmlConvert.ToDateTime(lastDateString, XmlDateTimeSerializationMode.RoundtripKind)
        Catch ex As Exception
          ' Text that cannot be parsed gives the same fixed date in 1900 as a missing value, so
          ' callers see one far-past date in both cases.
          Return New DateTime(1900, 1, 1)
        End Try
      Else
        Return New DateTime(1900, 1, 1)
      End If
    End Get
    Set(ByVal Value As DateTime)
      ' RoundtripKind keeps the DateTimeKind in the text, so a UTC value is read back as UTC and a
      ' local value as local.
      Dim val As String = XmlConvert.ToString(Value, XmlDateTimeSerializationMode.RoundtripKind)
      Set_("System", "Last check for updates", val)
      AddInShared.UserConfigSettings.Set("System", "Last check for updates", val)
    End Set
  End Property

  Property LastPowerToolsDebuggerCheckDateTime() As DateTime
    Get
      ' Uses the same encoding and the same 1900 fallback as LastUpdateCheckDateTime, under its
      ' own stored name.
      Dim lastDateString As String = CStr(Get_("System", "Last check for power tools license", ""))
      If lastDateString <> "" Then
        Try
          Return XmlConvert.ToDateTime(lastDateString, XmlDateTimeSerializationMode.RoundtripKind)
        Catch ex As Exception
          Return New DateTime(1900, 1, 1)
        End Try
      Else
        Return New DateTime(1900, 1, 1)
      End If
    End Get
    Set(ByVal Value As DateTime)
      ' Written to both the cache and the store in round-trip form, matching the getter's parsing.
      Dim val As String = XmlConvert.ToString(Value, XmlDateTimeSerializationMode.RoundtripKind)
      Set_("System", "Last check for power tools license", val)
      AddInShared.UserConfigSettings.Set("System", "Last check for power tools license", val)
    End Set
  End Property

  <Category("System"), DisplayName("Url Override"), DefaultValue(""), _
       Description("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin.")> _
  Public ReadOnly Property AutoUpdateUrlOverride() As String
    Get
      ' Read-only and empty by default; only a value written to the store elsewhere fills it.
      Return CStr(Get_("System", "Url Override", ""))
    End Get
  End Property

  ''' <summary>
  ''' Keeps the app instance passed in. The cache starts empty, so the first read of each setting
  ''' goes to the store.
  ''' </summary>
  Public Sub New(ByVal addInApp As AddInApp)
    MyBase.New()
    _addInApp = addInApp
  End Sub

  ''' <summary>
  ''' Leaves _addInApp as Nothing; the properties reach the app through Helper.AddInApp either way.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Grid editor for DebuggerLicenseKey. It shows a "..." button and opens the license dialog
  ''' instead of accepting a typed key.
  ''' </summary>
  Public Class TryBuyActivateEditor
    Inherits UITypeEditor
    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
      ' Modal makes the grid show a button that calls EditValue, not a drop-down.
      Return UITypeEditorEditStyle.Modal
    End Function

    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
      Dim edSvc As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
      ' Without the Windows Forms editor service the editor is not running inside a grid, so no
      ' dialog is opened.
      If edSvc Is Nothing Then
        Return value
      Else
        ' In both branches the incoming value is returned unchanged, so the grid itself assigns no
        ' new key through this editor.
        AddinDialogs.UnlicensedDebuggerDialog(False)
        Return value
      End If
    End Function
  End Class

  ''' <summary>
  ''' Grid editor behind the Applications property. It opens the IDE location dialog and then flags
  ''' that the app configuration has changed.
  ''' </summary>
  Public Class ConfigurePluginEditor
    Inherits UITypeEditor
    ''' <summary>
    ''' Belongs to each editor instance, so the disabled warning appears at most once for each
    ''' instance, not once per process.
    ''' </summary>
    Private AddInDisabledWarningIssued As Boolean = False
    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
      ' Modal gives the grid a "..." button that calls EditValue.
      Return UITypeEditorEditStyle.Modal
    End Function

    Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
      Dim edSvc As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
      If Not edSvc Is Nothing Then
        Try
          ' When GlobalProperties is Nothing, the dialog is not opened and the user gets a warning
          ' instead. The check only reads a property, and an exception from it is swallowed so
          ' that control falls through to the dialog.
          If Global.Visual.Micro.TorneZaAPI.SketchBase.GlobalProperties Is Nothing Then
            If Not AddInDisabledWarningIssued Then
              ' the debug core has probably not been loaded
              MsgBox("Visual Micro is currently disabled. Please go to 'Tools>Add-in Manager' and enable Visual Micro by clicking the three check boxes then try again", MsgBoxStyle.OkOnly, "Visual Micro")
              ' Set after the first message, so repeated clicks on the same editor instance return
              ' quietly.
              AddInDisabledWarningIssued = True
            End If
            Return value
          End If
        Catch ex As Exception
        End Try

        AddinDialogs.RunConfigurePluginDialog()
        ' The flag is set every time the dialog closes, whether or not anything was changed in it.
        AddInApp.McuAppConfigChanged = True
      End If
      Return value
    End Function
  End Class
End Class
