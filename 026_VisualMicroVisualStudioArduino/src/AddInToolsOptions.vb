' Exposes the add-in's user settings as attributed properties that a Windows Forms property grid
' can display and edit, backed by a cache over AddInShared.UserConfigSettings. Each property reads
' through the private [Get], which loads a value from the store once and caches it under a
' "section\name" key, and writes through the private [Set], which changes only the cache. Setters
' that also call UserConfigSettings.Set persist at once; the rest reach the store only when
' SaveAll walks the cache, splits each key back into section and name, and then notifies
' Helper.AddInApp. ReloadAll throws the cache away, so unsaved edits are lost and the next reads
' come from the store again. Two nested UITypeEditors open modal dialogs from grid rows, and
' several getters also consult Helper.AddInApp state such as ProductManager and DebugToolEnabled.
Imports EnvDTE
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports Visual.Micro.Utils.Licensing
Imports System.Xml
Imports Visual.Micro.ProgramConfiguration.Constants

Public Class AddInToolsOptions
    ''' <summary>
    ''' Assigned only by the one-argument constructor; the parameterless constructor leaves it
    ''' Nothing.
    ''' </summary>
    Private _addInApp As AddInApp
    ''' <summary>
    ''' Fixed strings returned unchanged by AppVersion and AppMinorVersion; they are never read from
    ''' or written to the settings store.
    ''' </summary>
    Private _appVersion As String = "1.1507.26"
    Private _appMinorVersion As String = "0"

#Region "Options"
    ''' <summary>
    ''' Grid editor attached to DebuggerLicenseKey: instead of letting the user type inline, the row
    ''' gets a button whose click runs EditValue and shows the licensing dialog.
    ''' </summary>
    Class TryBuyActivateEditor
        Inherits UITypeEditor
        ''' <summary>
        ''' Modal style is what makes the property grid offer a button that calls EditValue, rather
        ''' than a drop-down or no editor at all.
        ''' </summary>
        Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        ''' <summary>
        ''' Gets the grid's editor service from the provider only to confirm that a grid is hosting
        ''' the edit; the service itself is not used to show anything.
        ''' </summary>
        Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Dim editorService As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            ' Without an editor service no dialog is shown and the call just returns the incoming
            ' value.
            If Not editorService Is Nothing Then
                AddinDialogs.UnlicensedDebuggerDialog(False)
            End If
            ' The value is returned unchanged, so the property value is never altered through this
            ' editor; any effect of the dialog comes from the dialog's own code.
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Grid editor for the Applications row: it opens the configure-plugin dialog and then raises
    ''' AddInApp.McuAppConfigChanged so the application configuration is treated as changed.
    ''' </summary>
    Class ConfigurePluginEditor
        Inherits UITypeEditor
        ''' <summary>
        ''' Kept per editor instance, so the disabled warning is shown at most once for this editor
        ''' object; later clicks while disabled return silently.
        ''' </summary>
        Private AddInDisabledWarningIssued As Boolean = False

        Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Dim editorService As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If Not editorService Is Nothing Then
                Try
                    ' A Nothing GlobalProperties is taken as the disabled state: the dialog is
                    ' skipped and the value returned unchanged. If evaluating this check throws,
                    ' the exception is swallowed and execution falls through to open the dialog
                    ' anyway.
                    If processing.app.SketchBase.GlobalProperties Is Nothing Then
                        If Not AddInDisabledWarningIssued Then
                            MsgBox("Visual Micro is currently disabled. Please go to 'Tools>Add-in Manager' and enable Visual Micro by clicking the three check boxes then try again", MsgBoxStyle.OkOnly, "Visual Micro")
                            AddInDisabledWarningIssued = True
                        End If
                        Return value
                    End If
                Catch ex As Exception
                End Try
                ' The dialog result is not inspected, so the change flag below is set after every
                ' dialog run, even when the user changed nothing.
                AddinDialogs.RunConfigurePluginDialog()
                AddInApp.McuAppConfigChanged = True
            End If
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Replacing the table drops every pending value set through [Set] but not yet saved; each
    ''' property's next read goes back to UserConfigSettings and re-populates the cache.
    ''' </summary>
    Public Sub ReloadAll()
        _Properties = New Hashtable()
    End Sub

    'the settings have been changed in the user interface form so save it
    Public Sub SaveAll()
        ' Each cached entry is written back, including entries that were only read and never
        ' changed, because [Get] caches whatever it loads.
        For Each sKey As String In _Properties.Keys
            Dim Value As Object = _Properties(sKey)
            ' The key is split on backslashes; the last segment is the property name and the rest,
            ' rejoined and trimmed of backslashes, is the section. Example: "Debug Settings\Always
            ' Debug" gives name "Always Debug"; blanking the last slot joins to "Debug Settings\"
            ' and the trim leaves "Debug Settings".
            Dim parts As String() = sKey.Split(New [Char]() {"\"c})
            Dim sPropertyName As String = ""
            Dim sSectionName As String = ""
            ' A section that itself contains backslashes survives the round trip: key "A\B\C"
            ' gives section "A\B" and name "C", because only the final segment is removed.
            sPropertyName = parts(parts.Length - 1)
            parts(parts.Length - 1) = ""
            sSectionName = String.Join("\", parts).Trim(New [Char]() {"\"c})
            AddInShared.UserConfigSettings.Set(sSectionName, sPropertyName, Value)
        Next
        ' Listeners are notified only after all values have been handed to the store, and the call
        ' is skipped when Helper.AddInApp is Nothing.
        If Helper.AddInApp IsNot Nothing Then
            Helper.AddInApp.OnAddInPropertiesChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Cache keyed by "section\name" holding boxed values of any type, whether loaded from the
    ''' store by [Get] or assigned by [Set]; SaveAll persists its whole contents.
    ''' </summary>
    Private _Properties As New Hashtable
    Private _doCache As Boolean = True

    ''' <summary>
    ''' Returns the cached value when the key is present; otherwise loads from UserConfigSettings
    ''' with the given default, caches the result and returns it, so the store is consulted once per
    ''' key until ReloadAll.
    ''' </summary>
    Private Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object
        Dim sKey As String = sSection & "\" & sName
        Dim rtnValue As Object
        If _Properties.ContainsKey(sKey) Then
            rtnValue = _Properties(sKey)
            ' For string defaults only, a cached Nothing or empty string reads back as the
            ' default; Boolean and Integer defaults are never substituted. This substitution
            ' happens only in the cached branch; the first read returns the store's result as it
            ' is.
            If Not oDefault Is Nothing AndAlso oDefault.GetType().ToString() = "System.String" AndAlso String.IsNullOrEmpty(CStr(rtnValue)) Then
                rtnValue = oDefault
            End If
            Return rtnValue
        End If

        ' Callers return this Object from typed properties, so it is converted implicitly to
        ' Boolean, Integer or String there; a stored value that cannot convert raises the
        ' conversion error in the calling property.
        rtnValue = AddInShared.UserConfigSettings.Get(sSection, sName, oDefault)
        _Properties.Add(sKey, rtnValue)
        Return rtnValue
    End Function

    ''' <summary>
    ''' Changes only the in-memory cache, storing the value as given, including Nothing; nothing
    ''' reaches the store until SaveAll runs or the caller also calls UserConfigSettings.Set.
    ''' </summary>
    Private Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
        Dim sKey As String = sSection & "\" & sName

        If _Properties.ContainsKey(sKey) Then
            _Properties(sKey) = Value
        Else
            _Properties.Add(sKey, Value)
        End If
    End Sub

#Region "Debugging"

    <DisplayName("License Status"),
      Category("Application Features"),
      Description("This is the current state of the 'productivity pack with usb debugger' license")>
    Public ReadOnly Property DebuggerLicenseStatus As String
        Get
            ' Queried from ProductManager on each read for product id "10001", the same id used by
            ' the license key property below; the value is not cached.
            Return Helper.AddInApp.ProductManager.ProductActivationStatus("10001")
        End Get
    End Property

    <DisplayName("Rollout Mode"),
      Category("Application Features"),
      Description("This mode automatically attempts to register unlicensed machines when the application starts. It is useful for mass rollout of enterprise/educational licences. " & vbCrLf & _
                  "When 'True' the license key and rollout mode are read from \\ProgramData\TorveZa\Settings.xml. See http://visualmicro.com for a complete list of settings or copy \\Users\user_name\AppData\Local\TorveZa\Settings.xml." & vbCrLf & _
                  "Tip: ProgramData\TorveZa\Settings.xml can also be used to install settings and the debugger for all user profiles.")>
    Public ReadOnly Property AutoInstallAndRegister As Boolean
        Get
            Try
                ' Any exception while reaching ProductManager is swallowed and the property
                ' reports False.
                Return Helper.AddInApp.ProductManager.AutoRollout
            Catch ex As Exception
            End Try
            Return False
        End Get
    End Property

    <DisplayName("License Key"),
    Editor(GetType(TryBuyActivateEditor), GetType(UITypeEditor)),
    Category("Application Features"),
     Description("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again.")>
    Public Property DebuggerLicenseKey As String
        Get
            Try
                ' While rollout mode is on the key is reported as empty rather than shown; an
                ' exception from either call also yields an empty string.
                If Helper.AddInApp.ProductManager.AutoRollout Then Return ""
                Return Helper.AddInApp.ProductManager.getLicenseKey("10001")

            Catch ex As Exception
            End Try
            Return ""
        End Get
        Set(value As String)
            Try
                ' With rollout on, clearing the field is ignored and the setter returns early; an
                ' exception while checking is swallowed and processing continues to the branches
                ' below.
                If value = "" And Helper.AddInApp.ProductManager.AutoRollout = True Then Return
            Catch ex As Exception
            End Try

            ' A non-empty entry is passed to ActivateProduct and its returned text is shown to the
            ' user; the debug tool is enabled only if the product then reports activated.
            ' Exceptions are swallowed, leaving the earlier state.
            If Not value = "" Then
                Try
                    MessageBox.Show(Helper.AddInApp.ProductManager.ActivateProduct("10001", value))
                    If Helper.AddInApp.ProductManager.ProductActivated("10001") Then
                        Helper.AddInApp.DebugToolEnabled = True
                    End If

                Catch ex As Exception
                End Try
            Else
                ' An empty entry asks for confirmation first; No leaves the registration in place,
                ' Yes deletes it and turns the debug tool off.
                If MessageBox.Show("Remove the license for this product?", "Visual Micro", MessageBoxButtons.YesNo) = DialogResult.No Then Return
                Helper.AddInApp.ProductManager.DeleteProductRegistration("10001")
                Helper.AddInApp.DebugToolEnabled = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' The loop() auto-breakpoint settings that follow all share the section "Debug Auto
    ''' Breakpoints" and, unless noted, change only the cache until SaveAll.
    ''' </summary>
    <DisplayName("loop() - Auto Create Breakpoint"),
         Category("Micro Debug - Automated"),
         Description("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")>
    Public Property DebuggerAutoCreateTracePoint As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): TracePoint2", True)
        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): TracePoint2", value)
            ' Unlike its neighbours, this setting is also written straight to the store, so it
            ' survives even without a later SaveAll.
            AddInShared.UserConfigSettings.Set("Debug Auto Breakpoints", "loop(): TracePoint2", value)
        End Set
    End Property

    <DisplayName("loop() - Message/Watch Enabled"),
         Category("Micro Debug - Automated"),
         Description("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints")>
    Public Property DebuggerAutoCreateTracePointMessageEnabled As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Enabled", True)
        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Message Enabled", value)
        End Set
    End Property

    <DisplayName("loop() - Message/Watch"),
         Category("Micro Debug - Automated"),
         Description("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control.")>
    Public Property DebuggerAutoCreateTracePointMessage As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Text", "")
        End Get
        Set(value As String)
            ' Empty input is cached as Nothing; reads still return "" because [Get] substitutes
            ' the string default for a cached empty value.
            If String.IsNullOrEmpty(value) Then value = Nothing
            [Set]("Debug Auto Breakpoints", "loop(): Message Text", value)
        End Set
    End Property

    <DisplayName("loop() - Condition Enabled"),
         Category("Micro Debug - Automated"),
         Description("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s).")>
    Public Property DebuggerAutoCreateTracePointConditionEnabled As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Condition", True)
        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Condition", value)
        End Set
    End Property

    <DisplayName("loop() - Conditional Expression"),
         Category("Micro Debug - Automated"),
         Description("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only")>
    Public Property DebuggerAutoCreateTracePointConditionalExpression As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Conditional Expression", "")
        End Get
        Set(value As String)
            ' Same empty-to-Nothing handling as the message text, so an empty expression and a
            ' cleared one read back identically as "".
            If String.IsNullOrEmpty(value) Then value = Nothing
            [Set]("Debug Auto Breakpoints", "loop(): Conditional Expression", value)
        End Set
    End Property

    <DisplayName("loop() - Hit Counter"),
         Category("Micro Debug - Automated"),
         Description("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)")>
    Public Property DebuggerAutoCreateHitCounterEnabled As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True)
        End Get
        Set(value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", value)
        End Set
    End Property

    <DisplayName("loop() - Hit Count Frequency (ms)"),
         Category("Micro Debug - Automated"),
         Description("The number of milliseconds between execution of the automatic breakpoint")>
    Public Property DebuggerAutoCreateHitCountFrequency As Integer
        Get
            ' Defaults to 0 when nothing is stored; the setter enforces no range, so zero or
            ' negative intervals are kept as entered.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0)
        End Get
        Set(value As Integer)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", value)
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid by Browsable(False) but still readable and writable from code; the
    ''' setter persists at once as well as caching.
    ''' </summary>
    <DisplayName("Automatic Debugging"),
        Browsable(False),
        Description("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific."),
        Category("Micro Debug - Advanced")>
    Public Property DebuggerAutoEnable As Boolean
        Get
            Return [Get]("Debug Settings", "Always Debug", True)
        End Get
        Set(value As Boolean)
            [Set]("Debug Settings", "Always Debug", value)
            AddInShared.UserConfigSettings.Set("Debug Settings", "Always Debug", value)
        End Set
    End Property

    <DisplayName("Hit Counters"),
        Category("Micro Debug"),
        Description("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'")>
    Public Property MicroDebugHitCounterType As DebugConstants.HitCounterType
        Get
            ' The stored value may be a number or an enum member name, since the store can hand
            ' back either form.
            Dim type As DebugConstants.HitCounterType
            Dim oValue As Object = [Get]("Debug Settings", "Hit Counter", DebugConstants.HitCounterType.hit_counts)
            Try
                ' CInt handles a boxed enum, an integer or a numeric string; a member name such as
                ' "hit_counts" makes CInt throw and moves on to the Enum.Parse attempt below.
                type = CInt(oValue)
            Catch ex1 As Exception
                Try
                    type = CInt([Enum].Parse(GetType(DebugConstants.HitCounterType), oValue.ToString()))
                Catch ex2 As Exception
                    ' Anything that is neither numeric nor a valid member name falls back to
                    ' hit_counts, the same value used as the default.
                    type = DebugConstants.HitCounterType.hit_counts
                End Try
            End Try
            Return type
        End Get
        Set(value As DebugConstants.HitCounterType)
            ' Cached as the boxed enum and only persisted by SaveAll; the getter's CInt path reads
            ' it back directly.
            [Set]("Debug Settings", "Hit Counter", value)
        End Set
    End Property

    <DisplayName("Break/Pause"),
        Category("Micro Debug - Advanced"),
        Browsable(False),
        Description("Allow code to stop at breakpoints. This is the default setting and can be overridden in 'properties window' of each project. F5 or Start Debug will then continue to the next breakpoint")>
    Public Property MicroDebugDefaultBreakPause As Boolean
        Get
            Return [Get]("Debug Settings", "Break/Pause", True)
        End Get
        Set(value As Boolean)
            [Set]("Debug Settings", "Break/Pause", value)
            AddInShared.UserConfigSettings.Set("Debug Settings", "Break/Pause", value)
        End Set
    End Property

    ''' <summary>
    ''' Browsable(True) is stated explicitly, so this row shows in the grid although it sits in a
    ''' category with hidden rows.
    ''' </summary>
    <DisplayName("Tutorial Mode"),
        Category("Micro Debug - Advanced"),
        Browsable(True),
        Description("A quick way to enable/disable features for novice users such as hints, tips and the automatic creation of a loop - breakpoint.")>
    Public Property MicroTutorialMode As Boolean
        Get
            Return [Get]("General", "Tutorial Mode", True)
        End Get
        Set(value As Boolean)
            [Set]("General", "Tutorial Mode", value)
            AddInShared.UserConfigSettings.Set("General", "Tutorial Mode", value)
        End Set
    End Property

#End Region

#Region "Locations"

    <DisplayName("Application Ide Locations"),
   Category("Applications && Locations"),
   Editor(GetType(ConfigurePluginEditor), GetType(UITypeEditor)),
   Description("Configure the locations where ide apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions."),
   [ReadOnly](True)>
    Public ReadOnly Property Applications As String
        Get
            ' Fixed prompt text only; nothing is stored for this row, and the real work happens in
            ' ConfigurePluginEditor when its button is used.
            Return "Click to configure Ide locations"
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the grid, so this location is assigned from code rather than through the folder
    ''' editor.
    ''' </summary>
    <Category("Applications && Locations"),
     Browsable(False),
     Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor)),
     DisplayName("Arduino Application"), [ReadOnly](True),
     Description(
         "The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging.")>
    Public Property ArduinoDirectory As String
        Get
            Return [Get]("Locations", "Arduino Application", "")
        End Get
        Set(value As String)
            ' A non-empty path must contain a "hardware" subfolder. Example: "C:\tools\ide" is
            ' accepted only if "C:\tools\ide\hardware" exists; otherwise a message is shown and
            ' the setter returns without touching the cache.
            If Not value = "" Then
                Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(value & "\hardware")
                If Not di.Exists Then
                    MsgBox("Unable to find a valid folder at this location")
                    Return
                End If
            End If
            ' Reached for a valid folder or for an empty value, which skips the check so the
            ' location can be cleared.
            [Set]("Locations", "Arduino Application", value)
        End Set
    End Property

    <DisplayName("My Visual Micro Configs"),
        Category("Applications && Locations"),
     Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor)),
     Description("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new ide apps and override hardware settings")>
    Public Property MyVisualMicroConfigPath As String
        Get
            Return [Get]("Locations", "My Visual Micro Config", "")
        End Get
        Set(value As String)
            ' An empty or Nothing value skips the folder check entirely and is cached as given.
            If Not String.IsNullOrEmpty(value) Then
                Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(value)
                If Not di.Exists Then
                    ' For a missing folder the user is offered to create it; declining, or a
                    ' failed creation after its error message, still falls through and the path is
                    ' cached regardless.
                    If MsgBox("The folder does not exist. Would you like to create " & value, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok Then
                        Try
                            di.Create()
                        Catch ex2 As Exception
                            MsgBox("Unable to create folder " & value & vbCrLf & vbCrLf & ex2.Message, MsgBoxStyle.OkOnly, "Visual Micro")
                        End Try
                    End If
                End If
            End If
            [Set]("Locations", "My Visual Micro Config", value)
        End Set
    End Property

    <DisplayName("Sketchbook Fallback"),
     Browsable(False),
     Category("Applications && Locations"),
        Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor)),
     Description(
         "This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored.")>
    Public Property ArduinoDirectorySketchbook As String
        Get
            Return [Get]("Locations", "Arduino Sketchbook", "")
        End Get
        Set(value As String)

            ' Cached with no validation of the folder, unlike the application location above.
            [Set]("Locations", "Arduino Sketchbook", value)
        End Set
    End Property

    <DisplayName("Cygwin"),
        Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor)),
        Category("Applications && Locations"),
        Description(
            "The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)")>
    Public Property CygwinDirectory As String
        Get
            Return [Get]("Locations", "Cygwin", "")
        End Get
        Set(value As String)
            [Set]("Locations", "Cygwin", value)
        End Set
    End Property

    <DisplayName("avr"),
        Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor)),
        Category("Toolchain Locations"),
        Description(
            "Leave this empty for standard Arduino and Arduino 1.5+. This is for Arduino 1.0.x custom tool chain. You must have also installed your own version of WinAVR from http://sourceforge.net/projects/winavr")>
    Public Property WinAVRDirectory As String
        Get
            Return [Get]("Locations", "WinAVR Application", "")
        End Get
        Set(value As String)
            [Set]("Locations", "WinAVR Application", value)
        End Set
    End Property

    <DisplayName("Parent Libraries"),
         Description("Search for library files in the sketch parent folder"),
         Category("Mcu General")>
    Public Property AllowParentLibraries As Boolean
        Get
            ' Defaults to False, unlike most Boolean settings here, and is cache-only until
            ' SaveAll.
            Return [Get]("Locations", "AllowParentLibraries", False)
        End Get
        Set(value As Boolean)
            [Set]("Locations", "AllowParentLibraries", value)
        End Set
    End Property

#End Region

#Region "Applications"
    Public Sub BoardCustomMenuOptionSaveValue(oBoard As processing.app.Board, menuId As String, optionaValue As String)
        ' The name combines board id and menu id, e.g. board id "b1" with menu "cpu" gives
        ' "custom_b1_cpu", so each board keeps its own choice per menu.
        Dim name As String = "custom_" & oBoard.getId() & "_" & menuId
        Dim value As String = optionaValue

        [Set]("Board Custom Options", name, value)
        ' Written to the store at once as well as cached, so a board option survives without
        ' SaveAll.
        AddInShared.UserConfigSettings.Set("Board Custom Options", name, value)

    End Sub
    Public Function BoardCustomMenuOptionGetValue(oBoard As processing.app.Board, menuId As String, oDefault As String) As String
        Dim name As String = "custom_" & oBoard.getId() & "_" & menuId
        ' Reads with an empty-string default so that the caller's own default can be applied below
        ' instead of the store's.
        Dim value As Object = [Get]("Board Custom Options", name, "")
        ' A missing, empty or Nothing stored value yields oDefault. Example: no stored
        ' "custom_b1_cpu" returns whatever default the caller passed.
        If String.IsNullOrEmpty(value) Then value = oDefault
        Return value
    End Function

    <DisplayName("Last Board"), Description("Last Board"), [ReadOnly](True), Category("Mcu General"), Browsable(False)>
    Public Property LastBoardName As String
        Get
            Return [Get]("Arduino General", "Board Name", "")
        End Get
        Set(value As String)
            ' Compares with the current value first and writes to cache and store only when it
            ' differs, so repeated assignments of the same board cost no store write.
            If Not [Get]("Arduino General", "Board Name", "") = value Then
                [Set]("Arduino General", "Board Name", value)
                AddInShared.UserConfigSettings.Set("Arduino General", "Board Name", value)
            End If
        End Set
    End Property

    <DisplayName("Last Ide Application"), Description("Last Application"), [ReadOnly](True), Category("Mcu General"), Browsable(False)>
    Public Property LastApplicationName As String
        Get
            Return [Get]("General", "Application Name", "")
        End Get
        Set(value As String)
            ' Same change-only write as the last board name, under section "General".
            If Not [Get]("General", "Application Name", "") = value Then
                [Set]("General", "Application Name", value)
                AddInShared.UserConfigSettings.Set("General", "Application Name", value)
            End If
        End Set
    End Property

#End Region

#Region "Auto Prompts"

    ''' <summary>
    ''' These project prompt flags are hidden from the grid, default True, and change only the cache
    ''' until SaveAll.
    ''' </summary>
    <Browsable(False)>
    Public Property AutoOpen As Boolean
        Get
            Return [Get]("Projects", "Auto Open", True)
        End Get
        Set(value As Boolean)
            [Set]("Projects", "Auto Open", value)
        End Set
    End Property

    <Browsable(False)>
    Public Property AutoCreate As Boolean
        Get
            Return [Get]("Projects", "Auto Create", True)
        End Get
        Set(value As Boolean)
            [Set]("Projects", "Auto Create", value)
        End Set
    End Property

    <Browsable(False)>
    Public Property AllowCompile As Boolean
        Get
            Return [Get]("Projects", "Allow Compile", True)
        End Get
        Set(value As Boolean)
            [Set]("Projects", "Allow Compile", value)
        End Set
    End Property

    <Browsable(False)>
    Public Property AllowUpload As Boolean
        Get
            Return [Get]("Projects", "Allow Upload", True)
        End Get
        Set(value As Boolean)
            [Set]("Projects", "Allow Upload", value)
        End Set
    End Property

#End Region

#Region "Compile"

    ''' <summary>
    ''' ReadOnly(True) only greys the row in the grid; code can still assign it, and the setter
    ''' persists at once.
    ''' </summary>
    <DisplayName("Use Temporary Folder"),
         Description("Build in a temporary folder. If False then the projects output folder is used"),
         Category("Compiler"),
         [ReadOnly](True)>
    Public Property CompilerBuildInTemp As Boolean
        Get
            Return [Get]("Compile", "Use Temporary Folder", True)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Use Temporary Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Use Temporary Folder", value)
        End Set
    End Property

    <Category("Compiler"),
         Description("Build in specific folder. The default is users/user_name/appdata/local"),
         DisplayName("Temporary Build Folder"),
         Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property CompilerBuildTempFolderName As String
        Get
            ' An empty string is the default when no folder has been chosen.
            Return [Get]("Compile", "Temp Build Folder", "")
        End Get
        Set(value As String)
            [Set]("Compile", "Temp Build Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Temp Build Folder", value)
        End Set
    End Property

    <DisplayName("Contributions Folder"),
        Description("The locations where .json/packages and downloaded library and hardware staging files are stored. The default us user/appdata/roaming/arduiuno15"),
        Category("Applications && Locations"),
     Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(Drawing.Design.UITypeEditor))
    >
    Public Property ContributionsFolderName As String
        Get
            Return [Get]("Contributions", "Contributions Path", "")
        End Get
        Set(value As String)
            [Set]("Contributions", "Contributions Path", value)
            AddInShared.UserConfigSettings.Set("Contributions", "Contributions Path", value)
            ' Changing the contributions folder also raises AddInApp.McuAppConfigChanged, the same
            ' flag the configure-plugin editor sets after its dialog.
            AddInApp.McuAppConfigChanged = True
        End Set
    End Property

    <DisplayName("Warnings"),
         Description("Show compiler warnings"),
         Category("Compiler")>
    Public Property CompilerVerboseWarnings As Boolean
        Get
            Return [Get]("Compile", "Verbose Warnings", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Verbose Warnings", value)
            AddInShared.UserConfigSettings.Set("Compile", "Verbose Warnings", value)
        End Set
    End Property

    <DisplayName("Show Build Properties"),
         Description("Show the build properties for the current hardware in the build output"),
         Category("Compiler")>
    Public Property CompilerShowBuildProperties As Boolean
        Get
            Return [Get]("Compile", "Show Build Properties", False)
        End Get
        Set(value As Boolean)
            ' Unlike the Verbose and Warnings flags, this one is cache-only and reaches the store
            ' only through SaveAll.
            [Set]("Compile", "Show Build Properties", value)
        End Set
    End Property

    <DisplayName("Verbose"),
               Description("Show detailed compiler output"),
               Category("Compiler")>
    Public Property CompilerVerbose As Boolean
        Get
            Return [Get]("Compile", "Verbose", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Verbose", value)
            AddInShared.UserConfigSettings.Set("Compile", "Verbose", value)
        End Set
    End Property

    <DisplayName("Show Build Folder"),
    Description("Show the build folder after compilation in the output window"),
    Category("Compiler")>
    Public Property CompilerShowBuildFolder As Boolean
        Get
            Return [Get]("Compile", "Show Build Folder", False)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Show Build Folder", value)
            AddInShared.UserConfigSettings.Set("Compile", "Show Build Folder", value)
        End Set
    End Property

    <DisplayName("Release Configuration"),
       Description("Compile and upload for specific configuration name"),
       Category("Compiler")>
    Public Property CompileNormalConfigurationName As String
        Get
            Return [Get]("Compile", "Normal Configuration", "")
        End Get
        Set(value As String)
            ' Cache-only like the debug configuration name below; an empty string is returned when
            ' no name has been stored.
            [Set]("Compile", "Normal Configuration", value)
        End Set
    End Property

    <DisplayName("Debug Configuration"),
               Description("Debug compile and upload for specific configuration name"),
               Category("Compiler")>
    Public Property CompileDebugConfigurationName As String
        Get
            Return [Get]("Compile", "Debug Configuration", "")
        End Get
        Set(value As String)
            [Set]("Compile", "Debug Configuration", value)
        End Set
    End Property

    <DisplayName("Stop On Error"),
    Description("Stop the compile immediately if core or libs return an error"),
    Category("Compiler")>
    Public Property CompilerStopOnError As Boolean
        Get
            Return [Get]("Compile", "Stop On Error", False)
        End Get
        Set(value As Boolean)
            ' Defaults to False and is cache-only until SaveAll.
            [Set]("Compile", "Stop On Error", value)
        End Set
    End Property

    <DisplayName("Core Modified"),
     Description("Only compile the core that has changed since the last compile"),
     Category("Compiler Optimisation")>
    Public Property CompilerOptimiseCore As Boolean
        Get
            ' Defaults to True when no value is stored; cache-only.
            Return [Get]("Compile", "Core Modified", True)
        End Get
        Set(value As Boolean)
            [Set]("Compile", "Core Modified", value)
        End Set
    End Property

    <DisplayName("Library Modified"),
        Description("Only compile libraries that have changed since the last compile"),
        Category("Compiler Optimisation")>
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

    <DisplayName("Always Re-Add Header"),
         Description(
             "In some versions of Visual Studio, intellisense will only refresh reliably when Visual Micro removes and re-adds the auto generated vsarduino.h header. Disable this feature to prevent this feature. If the intellisense becomes wrong then switching board or re-opening the project will fix the problem. It is recommended to leave this setting On (default)"),
         Category("Intellisense")>
    Public Property AlwaysReAddHeader As Boolean
        Get
            ' Stored default is False when nothing has been saved; cache-only.
            Return [Get]("Intellisense", "Always ReAdd Header", False)
        End Get
        Set(value As Boolean)
            [Set]("Intellisense", "Always ReAdd Header", value)
        End Set
    End Property

#End Region

#Region "Micro Explorer"
    <DisplayName("Delete Commands"),
     Description(
         "Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"),
     [ReadOnly](True),
     Category("On Shutdown")>
    Public Property OnShutdownDeleteCommands As Boolean
        Get
            ' Shown read-only in the grid, default False, and cache-only until SaveAll.
            Return [Get]("OnShutdown", "DeleteCommands", False)
        End Get
        Set(value As Boolean)
            [Set]("OnShutdown", "DeleteCommands", value)
        End Set
    End Property

    <DisplayName("View Project Properties"),
         Description(
             "When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)"),
         Category("Micro Explorer")>
    Public Property MicroExplorerOpensProjectProperties As Boolean
        Get
            ' Defaults to True; cache-only.
            Return [Get]("Micro Explorer", "ViewProjectPropertiesWindow", True)
        End Get
        Set(value As Boolean)
            [Set]("Micro Explorer", "ViewProjectPropertiesWindow", value)
        End Set
    End Property

    <DisplayName("Show on Main Menu"),
         Description("Show Visual Micro commands menu on the main menu bar"),
         Category("User Interface"),
         [ReadOnly](True)>
    Public Property ShowOnMainMenuBar As Boolean
        Get
            ' The main-menu and tools-menu flags have opposite defaults, False here and True
            ' below, and both persist immediately.
            Return [Get]("User Interface", "UseMainMenuBar", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "UseMainMenuBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "UseMainMenuBar", value)
        End Set
    End Property

    <DisplayName("Show on Tools Menu"),
         Description("Show Visual Micro commands menu on the tools menu"),
         Category("User Interface"),
         [ReadOnly](True)>
    Public Property ShowOnToolsMenuBar As Boolean
        Get
            Return [Get]("User Interface", "UseToolsMenuBar", True)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "UseToolsMenuBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "UseToolsMenuBar", value)
        End Set
    End Property

    <DisplayName("UIVersion"),
         Description("An internal version allowing the UI to be manipulated once for each version"),
         Category("User Interface"),
         [ReadOnly](True)>
    Public Property UIVer As Integer
        Get
            ' Integer counter defaulting to 0; cache-only, so a new value is persisted by SaveAll.
            Return [Get]("User Interface", "UIVer", 0)
        End Get
        Set(value As Integer)
            [Set]("User Interface", "UIVer", value)
        End Set
    End Property

    <DisplayName("Auto Hide Boards Bar"),
         Description("Auto hide the boards tool bar unless working with an arduino project"),
         Category("User Interface"),
         [ReadOnly](True)>
    Public Property AutoHideBoardsBar As Boolean
        Get
            ' Defaults to False and persists immediately, like the serial bar flag below.
            Return [Get]("User Interface", "AutoHideBoardsBar", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "AutoHideBoardsBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "AutoHideBoardsBar", value)
        End Set
    End Property

    <DisplayName("Auto Hide Serial Bar"),
    Description("Auto hide the serial monitor tool bar unless working with an arduino project"),
    Category("User Interface"),
    [ReadOnly](True)>
    Public Property AutoHideSerialBar As Boolean
        Get
            Return [Get]("User Interface", "AutoHideSerialBar", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "AutoHideSerialBar", value)
            AddInShared.UserConfigSettings.Set("User Interface", "AutoHideSerialBar", value)
        End Set
    End Property

    <DisplayName("Installed"),
    Description("If false, then visual micro will uninstall all customisations it has added to your visual studio application. If you subsequently switch the addin back on you might be missing a few menu items. In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"),
         Category("User Interface"),
         [ReadOnly](True)>
    Public Property AddInInstalled As Boolean
        Get
            ' Defaults to True; read-only in the grid, cache-only.
            Return [Get]("User Interface", "Installed", True)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Installed", value)
        End Set
    End Property

    <DisplayName("User Interface"),
         Description("Has run once so don't auto prompt ide locations etc."),
         Category("System"),
         [ReadOnly](True)>
    Public Property HasRunOnce As Boolean
        Get
            ' Defaults to False until first set; written to the store at once so the flag survives
            ' without SaveAll.
            Return [Get]("User Interface", "Has Run Once", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Has Run Once", value)
            AddInShared.UserConfigSettings.Set("User Interface", "Has Run Once", value)
        End Set
    End Property

    <DisplayName("Trace"),
     Description(
         "Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required."),
         Category("User Interface")>
    Public Property AddInTrace As Boolean
        Get
            ' Defaults to False; cache-only until SaveAll.
            Return [Get]("User Interface", "Trace", False)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Trace", value)
        End Set
    End Property

#End Region

#Region "Serial Monitor"
    <DisplayName("Line Endings"),
        Description("Line endings"),
        Category("Communications"),
        [ReadOnly](True)>
    Public Property ComLineEndings As Integer
        Get
            ' Integer with default 0, cached and written through; no meaning is given to
            ' particular values here.
            Return [Get]("Communications", "Line Endings", 0)
        End Get
        Set(value As Integer)
            [Set]("Communications", "Line Endings", value)
            AddInShared.UserConfigSettings.Set("Communications", "Line Endings", value)
        End Set
    End Property

    <DisplayName("Baud Rate"),
       Description("Baud rate"),
       Category("Communications"),
       [ReadOnly](True)>
    Public Property ComBaudRate As Integer
        Get
            ' Falls back to 115200 when no rate is stored; written through on set.
            Return [Get]("Communications", "Baud Rate", 115200)
        End Get
        Set(value As Integer)
            [Set]("Communications", "Baud Rate", value)
            AddInShared.UserConfigSettings.Set("Communications", "Baud Rate", value)
        End Set
    End Property

    <DisplayName("Rx date format"),
        Description("Rx line prefix date format"),
        Category("Communications")>
    Public Property ComRxLinePrefixDateFormat As String
        Get
            ' Empty by default; the string is stored as entered with no format validation.
            Return [Get]("Communications", "Rx Date Format", "")
        End Get
        Set(value As String)
            [Set]("Communications", "Rx Date Format", value)
            AddInShared.UserConfigSettings.Set("Communications", "Rx Date Format", value)
        End Set
    End Property

    <DisplayName("Last Port"),
        Description("Last Port"),
        Category("Communications"),
        [ReadOnly](True)>
    Public Property ComLastPort As String
        Get
            Return [Get]("Communications", "Last Port", "")
        End Get
        Set(value As String)
            ' Same change-only write as the last board name: cache and store are touched only when
            ' the port differs from the current one.
            If Not [Get]("Communications", "Last Port", "") = value Then
                [Set]("Communications", "Last Port", value)
                AddInShared.UserConfigSettings.Set("Communications", "Last Port", value)
            End If
        End Set
    End Property

    <DisplayName("Screen Buffer Size"),
        Description("Serial viewer max size"),
        Category("Communications")>
    Public Property ComScreenBufferSize As Integer
        Get
            ' Defaults to 100000 when nothing is stored.
            Dim iSz As Integer = [Get]("Communications", "Screen Buffer Size", 100000)
            ' Values under 1000 read back as 10000, not as the 100000 default. Example: stored 500
            ' returns 10000; stored 1000 or 250000 returns as is. The stored value itself is left
            ' unchanged.
            If iSz < 1000 Then
                iSz = 10000
            End If
            Return iSz
        End Get
        Set(value As Integer)
            ' Cached without a range check; the floor is applied only when reading.
            [Set]("Communications", "Screen Buffer Size", value)
        End Set
    End Property

    <DisplayName("Single Instance"),
        Description("Single instance"),
        Category("Communications")>
    Public Property ComSingleInstance As Boolean
        Get
            Return [Get]("Communications", "Single Instance", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Single Instance", value)
        End Set
    End Property

    <DisplayName("Outbound Suggestions"),
        Description("Outbound Suggestions"),
        Category("Communications")>
    Public Property OutboundSuggestions As Boolean
        Get
            ' Forced to False while Helper.AddInApp.DebugToolEnabled is off, whatever is stored;
            ' the setter still records the user's choice, which reappears once the tool is
            ' enabled.
            If Not Helper.AddInApp.DebugToolEnabled Then Return False
            Return [Get]("Communications", "Outbound Suggestions", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Outbound Suggestions", value)
            AddInShared.UserConfigSettings.Set("Communications", "Outbound Suggestions", value)
        End Set
    End Property

    <DisplayName("Auto Clear"),
        Description("Auto Clear"),
        Category("Communications")>
    Public Property ComAutoClear As Boolean
        Get
            Return [Get]("Communications", "Auto Clear", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Auto Clear", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto Clear", value)
        End Set
    End Property

    <DisplayName("Network Discovery"),
        Description("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found."),
        Category("Communications")>
    Public Property AllowNetworkDiscovery As Boolean
        Get
            ' Same DebugToolEnabled gate as outbound suggestions; with the tool on, the stored
            ' value defaults to True.
            If Not Helper.AddInApp.DebugToolEnabled Then Return False
            Return [Get]("Communications", "Network Discovery", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Network Discovery", value)
            AddInShared.UserConfigSettings.Set("Communications", "Network Discovery", value)
        End Set
    End Property

    <DisplayName("Friendly Port Lists"),
        Description("Show additional information in serial port tool bar list and window titles.  This property is ignored if 'Network Discovery' is enabled."),
        Category("Communications")>
    Public Property ComFriendlyPortNames As Boolean
        Get
            ' Also gated by DebugToolEnabled; the gate affects only reads, not what the setter
            ' stores.
            If Not Helper.AddInApp.DebugToolEnabled Then Return False
            Return [Get]("Communications", "Friendly Port Names", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Friendly Port Names", value)
            AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Names", value)
        End Set
    End Property

    <DisplayName("Friendly Port Menus"),
        Description("Show friendly names in serial port menus. This property is ignored if 'Network Discovery' is enabled."),
        Category("Communications")>
    Public Property ComFriendlyPortNamesOnMenus As Boolean
        Get
            ' Gated like the other port-name flags, with its own key so lists and menus can
            ' differ.
            If Not Helper.AddInApp.DebugToolEnabled Then Return False
            Return [Get]("Communications", "Friendly Port Name Menu", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Friendly Port Name Menu", value)
            AddInShared.UserConfigSettings.Set("Communications", "Friendly Port Name Menu", value)
        End Set
    End Property

    <DisplayName("Port Discovery Error"),
        Description("The last error that was encountered during a port discovery event. If an error was encountered then friendly port names and network ip discovery are set to false. Re-enable as required."),
        Category("Communications")>
    Public Property ComDiscoveryLastError As String
        Get
            ' Free text, empty by default; cached and written through on set.
            Return [Get]("Communications", "Last Discovery Error", "")
        End Get
        Set(value As String)
            [Set]("Communications", "Last Discovery Error", value)
            AddInShared.UserConfigSettings.Set("Communications", "Last Discovery Error", value)
        End Set
    End Property

    <DisplayName("Auto Scroll"),
        Description("Auto Scroll"),
        Category("Communications")>
    Public Property ComAutoScroll As Boolean
        Get
            ' Defaults to True, unlike auto clear and reconnect, which default to False.
            Return [Get]("Communications", "Auto Scroll", True)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Auto Scroll", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto Scroll", value)
        End Set
    End Property

    <DisplayName("Auto Re-Connect"),
        Description("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. "),
        Category("Communications")>
    Public Property ComReConnect As Boolean
        Get
            Return [Get]("Communications", "Auto ReConnect", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Auto ReConnect", value)
            AddInShared.UserConfigSettings.Set("Communications", "Auto ReConnect", value)
        End Set
    End Property

    <DisplayName("Dtr"), Description("Dtr"),
     Category("Communications")>
    Public Property ComDtr As Boolean
        Get
            Return [Get]("Communications", "Dtr", False)
        End Get
        Set(value As Boolean)
            [Set]("Communications", "Dtr", value)
            AddInShared.UserConfigSettings.Set("Communications", "Dtr", value)
        End Set
    End Property

    <DisplayName("Ssh Connection Timeout"),
        Description("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)"),
        Category("Communications")>
    Public Property SshConnectionTimeout As Integer
        Get
            ' 0 is the stored default and is returned as is; no other timeout is substituted here.
            Return [Get]("Communications", "Ssh Connection Timeout", 0)
        End Get
        Set(value As Integer)
            [Set]("Communications", "Ssh Connection Timeout", value)
            AddInShared.UserConfigSettings.Set("Communications", "Ssh Connection Timeout", value)
        End Set
    End Property

#End Region

#Region "Programmers"

    <DisplayName("Last Programmer"),
        Description("Last Programmer"),
        Category("Programmers"),
        [ReadOnly](True)>
    Public Property ProgrammerLastProgrammer As String
        Get
            ' Read-only in the grid but assigned from code; written through on set.
            Return [Get]("Programmers", "Last Programmer", "")
        End Get
        Set(value As String)
            [Set]("Programmers", "Last Programmer", value)
            AddInShared.UserConfigSettings.Set("Programmers", "Last Programmer", value)
        End Set
    End Property

    <DisplayName("Upload Using"),
        Description("Upload Using Programmer"),
        Category("Programmers")>
    Public Property ProgrammerUploadUsing As Boolean
        Get
            ' Defaults to False; cached and written through.
            Return [Get]("Programmers", "Upload Using Programmer", False)
        End Get
        Set(value As Boolean)
            [Set]("Programmers", "Upload Using Programmer", value)
            AddInShared.UserConfigSettings.Set("Programmers", "Upload Using Programmer", value)
        End Set
    End Property

#End Region

    <DisplayName("Auto Detect"),
        Category("User Interface"),
        [ReadOnly](True),
        Description(
            "If auto detect is switched off, then configuration changes and new serial devices will only be descovered when you restart visual studio. Intellisense updates will only happen when you switch board or compile.")>
    Public Property AddInAutoDetect As Boolean
        Get
            ' Read-only in the grid, default True, and cache-only until SaveAll.
            Return [Get]("User Interface", "Auto Detect", True)
        End Get
        Set(value As Boolean)
            [Set]("User Interface", "Auto Detect", value)
        End Set
    End Property

    <DisplayName("Platform Explorer Used"), Category("User Interface"), [ReadOnly](True)>
    Public Property PlatformExplorerFirstLoaded() As Boolean
        Get
            ' Bypasses the cache: reads and writes go straight to UserConfigSettings under "User
            ' Experience", so SaveAll and ReloadAll do not affect it.
            Return CBool(AddInShared.UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False))
        End Get
        Set(ByVal value As Boolean)
            AddInShared.UserConfigSettings.Set("User Experience", "Platform Explorer Loaded", value)
        End Set
    End Property

    <DisplayName("Version"),
        Category("Version"),
        [ReadOnly](True)>
    Public ReadOnly Property AppVersion As String
        Get
            ' Returns the fixed field value; nothing is read from settings.
            Return _appVersion
        End Get
    End Property

    <DisplayName("Version Minor"),
        Category("Version"),
        [ReadOnly](True)>
    Public ReadOnly Property AppMinorVersion As String
        Get
            Return _appMinorVersion
        End Get
    End Property

    <DisplayName("Assembly Location"),
        DefaultValue(""),
        Category("Version"),
        [ReadOnly](True)>
    Public ReadOnly Property AssemblyLocation As String
        Get
            ' Reports the file location of the assembly containing this code, taken through
            ' reflection on each read.
            Return System.Reflection.Assembly.GetExecutingAssembly().Location
        End Get
    End Property

    <DisplayName("Available Version"),
    Category("System"),
    [ReadOnly](True)>
    Public Property AvailableAppVersion As String
        Get
            ' Empty until set; read-only in the grid, cached and written through by the setter.
            Return [Get]("System", "Available Version", "")
        End Get
        Set(value As String)
            [Set]("System", "Available Version", value)
            AddInShared.UserConfigSettings.Set("System", "Available Version", value)
        End Set
    End Property

    <DisplayName("Hardware Id"),
     DefaultValue(""),
     Category("System")>
    Public ReadOnly Property HardwareId As String
        Get
            ' A stored id, once present, is returned on every later read so the value stays
            ' stable.
            Dim sKey As String = [Get]("System", "Hardware Id", "")
            If sKey = "" Then
                Try
                    ' With no stored id, one is taken from KeyHelper; if that throws, a new random
                    ' GUID is used instead.
                    sKey = KeyHelper.GetCurrentHardwareId()
                Catch ex As Exception
                    sKey = Guid.NewGuid().ToString
                End Try

                ' The new id is cached and written to the store at once, so later reads take the
                ' stored branch.
                [Set]("System", "Hardware Id", sKey)
                AddInShared.UserConfigSettings.Set("System", "Hardware Id", sKey)

            Else
                ' Only the stored-value branch pushes the id into KeyHelper.StaticHardwareId
                ' before returning.
                KeyHelper.StaticHardwareId = sKey
            End If
            Return sKey
        End Get
    End Property

    <DisplayName("Serial No."),
        Category("System"),
        DefaultValue("")>
    Public ReadOnly Property SerialNumber As String
        Get
            Dim sValue As String = [Get]("System", "Serial Number", "")
            Try
                ' Used only as a format check: constructing a Guid throws on empty, Nothing or
                ' malformed text, and the catch then clears the value.
                Dim g As New Guid(sValue)
            Catch ex As Exception
                sValue = ""
            End Try

            ' A missing or invalid serial is replaced by a new GUID and persisted at once, so
            ' later reads return the same serial.
            If sValue = "" Then
                sValue = Guid.NewGuid().ToString()
                [Set]("System", "Serial Number", sValue)
                AddInShared.UserConfigSettings.Set("System", "Serial Number", sValue)
            End If

            Return sValue
        End Get
    End Property

    <DisplayName("Stop trying to sell me stuff"),
        Category("System"),
        DefaultValue(False),
        Description("Stop try to sell me upgrades, do not automatically open offer or reminder windows. Leave me alone :)")>
    Public ReadOnly Property StopTryingToSellMeStuff As Boolean
        Get
            ' No setter here; the value comes only from the store, defaulting to False, under
            ' section "Auto Prompts".
            Return [Get]("Auto Prompts", "Stop Trying To Sell Me Stuff", False)
        End Get
    End Property

    <DisplayName("Check for updates"),
     Category("System"),
     Description("Automatic discovery of new updates and features."),
     DefaultValue(True)>
    Public ReadOnly Property CheckForUpdates As Boolean
        Get
            ' No setter here; defaults to True when the store holds nothing.
            Return [Get]("System", "Check for updates", True)
        End Get
    End Property

    Public Property LastUpdateCheckDateTime As DateTime
        Get
            ' Stored as a string rather than a DateTime so the store holds an XML round-trip form.
            Dim uc As String = [Get]("System", "Last check for updates", "")
            If Not uc = "" Then
                Try
                    ' Round-trip mode keeps the DateTimeKind, so a UTC value saved by the setter
                    ' reads back as UTC. Parse failures are swallowed and fall to the fallback
                    ' below.
                    Return XmlConvert.ToDateTime(uc, XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                End Try
            End If

            ' An empty or unparsable stored string yields this fixed early DateTime instead of an
            ' exception.
            Return New DateTime(1900, 1, 1)
        End Get
        Set(value As DateTime)
            ' Written in the same round-trip form the getter parses, then cached and persisted at
            ' once.
            Dim sTime As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for updates", sTime)
            AddInShared.UserConfigSettings.Set("System", "Last check for updates", sTime)
        End Set
    End Property

    ''' <summary>
    ''' Same string storage, parsing and fallback as the update-check time, under its own key.
    ''' </summary>
    Public Property LastPowerToolsDebuggerCheckDateTime As DateTime
        Get
            Dim uc As String = [Get]("System", "Last check for power tools license", "")
            If Not uc = "" Then
                Try
                    Return XmlConvert.ToDateTime(uc, XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                End Try
            End If

            Return New DateTime(1900, 1, 1)
        End Get
        Set(value As DateTime)
            Dim sTime As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for power tools license", sTime)
            AddInShared.UserConfigSettings.Set("System", "Last check for power tools license", sTime)
        End Set
    End Property

    <Category("System"),
        DefaultValue(""),
        DisplayName("Url Override"),
        Description("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin.")>
    Public ReadOnly Property AutoUpdateUrlOverride As String
        Get
            ' No setter here; empty by default and read only from the store.
            Return [Get]("System", "Url Override", "")
        End Get
    End Property

    ''' <summary>
    ''' Stores the AddInApp reference; no settings are loaded here, because each value is fetched
    ''' lazily by [Get] on first read.
    ''' </summary>
    Public Sub New(ByVal addInApp As AddInApp)
        _addInApp = addInApp
    End Sub

    ''' <summary>
    ''' Creates an instance without an AddInApp; settings access still works because it goes through
    ''' Helper.AddInApp and AddInShared rather than the field.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region
End Class
