Imports System
Imports Microsoft
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.Shell
Imports EnvDTE
Imports Visual.Micro.RSAKey.Helper
Imports Microsoft.VisualStudio
Imports Visual.Micro.Utils.Licensing
Imports Visual.Micro.ProgramConfiguration.Constants.DebugConstants
Imports Visual.Micro.TorneZaAPI
Imports System.Xml
Imports System.Drawing.Design
Imports UserConfigSettings = Visual.Micro.Visual.Studio.Arduino.AddInShared.UserConfigSettings


''' <summary>
''' Options page whose public properties appear in the property grid. Every value passes through a
''' cache keyed "section\name". Some setters also write the user configuration at once; the others
''' rely on SaveAll when the page is applied. The class is exposed to COM with a fixed Guid, which
''' must stay the same for existing COM references to keep resolving.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid("79C5F3EF-EE0A-4EB9-ADFC-792484CA31B5")> _
Public Class AddInToolsOptions
    Inherits DialogPage

    Private _addInApp As AddInApp
    ''' <summary>
    ''' Cache of every setting touched through Get or [Set], keyed "section\name" and holding the
    ''' raw Object value, which may be Nothing. Hashtable keys compare case-sensitively, so
    ''' "Compile\Verbose" and "compile\verbose" would be separate entries, each later written on its
    ''' own.
    ''' </summary>
    Private _Properties As New Hashtable
    Private _doCache As Boolean = True

    ''' <summary>
    ''' Apply is the only path that flushes cache-only settings. Edits made without applying stay in
    ''' the cache, and Get keeps returning them until ReloadAll discards them.
    ''' </summary>
    Protected Overrides Sub OnApply(ByVal e As PageApplyEventArgs)
        ' The base OnApply is not called, so applying the page consists only of SaveAll and the
        ' change notification that SaveAll raises at its end.
        Me.SaveAll()
    End Sub

    ''' <summary>
    ''' Left empty so the base DialogPage does not load the public properties from its own settings
    ''' store. Values come only from UserConfigSettings through Get.
    ''' </summary>
    Public Overrides Sub LoadSettingsFromStorage()
    End Sub

    ''' <summary>
    ''' Left empty so the base DialogPage does not persist the properties itself. Persistence
    ''' happens in SaveAll and in setters that call UserConfigSettings.Set directly.
    ''' </summary>
    Public Overrides Sub SaveSettingsToStorage()
    End Sub

    ''' <summary>
    ''' Overridden without calling the base implementation, so closing the page runs no base
    ''' handling.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Overridden without calling the base implementation, so switching away from the page is never
    ''' cancelled here.
    ''' </summary>
    Protected Overrides Sub OnDeactivate(ByVal e As System.ComponentModel.CancelEventArgs)
    End Sub

    ''' <summary>
    ''' Discards the whole cache, including edits that were never applied. The next Get of each key
    ''' reads the user configuration again.
    ''' </summary>
    Public Sub ReloadAll()
        ' A new table replaces the old one. Settings whose setters also called
        ' UserConfigSettings.Set read back unchanged on the next Get. Cache-only edits that were
        ' never applied revert to whatever the configuration still holds.
        _Properties = New Hashtable
    End Sub

    ''' <summary>
    ''' Writes every cached entry to the user configuration, including entries that were only read.
    ''' Values that Get loaded are therefore written back unchanged. Setters that call only [Set]
    ''' reach storage solely through this method.
    ''' </summary>
    Public Sub SaveAll()

        ' The loop only reads _Properties. Nothing inside it may call [Set] or Get for a key,
        ' because changing a Hashtable while its Keys are being enumerated makes the next step
        ' throw.
        For Each key As String In _Properties.Keys
            ' val can be Nothing, because the message and condition setters store Nothing for
            ' empty text. It is handed to the configuration as it is.
            Dim val As Object = _Properties(key)
            ' Keys have the form "section\name", as built by Get and Set. The last segment becomes
            ' the member and everything before it the section. For example, "Debug Auto
            ' Breakpoints\loop(): TracePoint2" gives section "Debug Auto Breakpoints" and member
            ' "loop(): TracePoint2". A name that itself contains "\" would be split at its last
            ' backslash, so member names must not contain one.
            Dim parts() As String = key.Split("\".ToCharArray)
            ' Get and [Set] always put one backslash between section and name. Every key therefore
            ' splits into at least two parts, and the member never consumes the whole key.
            Dim member As String = ""
            member = parts(parts.Length - 1)
            ' Blanking the last segment and then joining and trimming rebuilds the section without
            ' the member. {"Compile","Verbose"} becomes {"Compile",""}, joins to "Compile\" and
            ' trims to "Compile". Multi-level sections keep their inner backslashes.
            parts(parts.Length - 1) = ""

            ' Trim removes backslashes at both ends. A section that itself began or ended with "\"
            ' would therefore be saved under a different section than the one Get read it from.
            UserConfigSettings.Set(String.Join("\", parts).Trim("\".ToCharArray), member, val)
        Next

        ' Listeners are notified once, after every entry has been written, so they see the
        ' complete saved state. The notification is skipped when Helper has no add-in app.
        If Not Helper.AddInApp Is Nothing Then Helper.AddInApp.OnAddInPropertiesChanged(Me)
    End Sub

    ''' <summary>
    ''' Read-through cache. The first read of a key loads it from the user configuration and caches
    ''' it, and later reads return the cached value. The result is Object and each property converts
    ''' it implicitly to its own type. A stored value that can't convert throws at the calling
    ''' property, not here.
    ''' </summary>
    Private Function [Get](ByVal sSection As String, ByVal sName As String, ByVal oDefault As Object) As Object
        ' Built exactly as in [Set]. The two concatenations must stay identical, or reads and
        ' writes of the same setting would land in different cache entries.
        Dim key As String = sSection + "\" + sName
        ' A key whose cached value is Nothing still counts as present. It is served from the cache
        ' and is not read from the configuration again.
        If (_Properties.ContainsKey(key)) Then
            Dim o As Object = _Properties(key)
            ' This applies only when the default is a string. An empty or Nothing cached string
            ' then yields the default, which lets setters store "" or Nothing to mean "use the
            ' default". Boolean, Integer and enum defaults are never substituted here, so a cached
            ' False or 0 is returned as is.
            If (Not oDefault Is Nothing AndAlso oDefault.GetType.ToString = "System.String" AndAlso String.IsNullOrEmpty(CStr(o))) Then
                ' Only the returned value changes. The cache keeps the empty entry, so SaveAll
                ' writes "" or Nothing back rather than the default, and the stored value keeps
                ' meaning "use the default".
                o = oDefault
            End If
            Return o
        Else
            ' On a miss, no empty-string substitution happens here. The first read of a stored ""
            ' returns whatever the configuration gives for it, and only from the second read does
            ' the cached branch above apply the default.
            Dim v As Object = UserConfigSettings.Get(sSection, sName, oDefault)
            ' The value is cached exactly as the configuration returned it, so the next SaveAll
            ' writes it back even if it was never edited.
            _Properties.Add(key, v)
            Return v
        End If
    End Function

    ''' <summary>
    ''' Updates only the cache. Nothing reaches the configuration until SaveAll runs or the caller
    ''' also calls UserConfigSettings.Set.
    ''' </summary>
    Private Sub [Set](ByVal sSection As String, ByVal sName As String, ByVal Value As Object)
        Dim key As String = sSection + "\" + sName
        ' The Hashtable indexer would also add a missing key. The branch only keeps Add from
        ' throwing on a key that already exists. The value is replaced even when it is unchanged.
        If (_Properties.ContainsKey(key)) Then
            _Properties(key) = Value
        Else
            _Properties.Add(key, Value)
        End If
    End Sub

#Region "Short Cuts"
    ''' <summary>
    ''' Writes both the cache and the configuration, so the choice survives even if the page is
    ''' never applied. The key combines board id and menu id; board "uno" with menu "cpu" gives
    ''' "custom_uno_cpu".
    ''' </summary>
    Public Sub BoardCustomMenuOptionSaveValue(ByVal oBoard As Board, ByVal menuId As String, ByVal optionaValue As String)
        ' oBoard.getId is read directly, so a Nothing board throws before anything is stored.
        ' menuId is joined without escaping, and an id containing "\" would be split at that
        ' backslash when SaveAll writes the cache.
        Dim key As String = "custom_" + oBoard.getId + "_" + menuId
        Dim value As String = optionaValue
        ' The cache is updated first, so a later BoardCustomMenuOptionGetValue on this page
        ' returns the new choice without going to the configuration.
        [Set]("Board Custom Options", key, value)
        UserConfigSettings.Set("Board Custom Options", key, value)
    End Sub

    ''' <summary>
    ''' Rebuilds the key in the same way as BoardCustomMenuOptionSaveValue. A saved choice is found
    ''' only when both the board id and the menu id match the ones used when saving.
    ''' </summary>
    Public Function BoardCustomMenuOptionGetValue(ByVal oBoard As Board, ByVal menuId As String, ByVal oDefault As String) As String
        Dim key As String = "custom_" + oBoard.getId + "_" + menuId
        ' Reads with an empty default, so a missing or empty stored value returns the caller's
        ' oDefault.
        Dim just As String = CStr([Get]("Board Custom Options", key, ""))

        ' An empty stored choice is treated like an absent one. Saving "" through the save method
        ' therefore makes later reads return whatever default the caller passes.
        If (String.IsNullOrEmpty(just)) Then

            Return oDefault
        Else
            Return just
        End If
    End Function

    ''' <summary>
    ''' Same as the non-debug pair, but in its own section with the "customdebug_" prefix, so normal
    ''' and debug choices for the same menu id never overwrite each other.
    ''' </summary>
    Public Sub BoardCustomDebugMenuOptionSaveValue(ByVal oBoard As Board, ByVal menuId As String, ByVal optionaValue As String)
        ' Board "uno" with menu "cpu" gives "customdebug_uno_cpu" in section "Board Custom Debug
        ' Options". The same ids in the normal pair give "custom_uno_cpu" in another section.
        Dim key As String = "customdebug_" + oBoard.getId + "_" + menuId
        Dim value As String = optionaValue
        ' Cache first, then configuration, the same order as the non-debug save method. The choice
        ' is stored even if the page is never applied.
        [Set]("Board Custom Debug Options", key, value)
        UserConfigSettings.Set("Board Custom Debug Options", key, value)
    End Sub

    ''' <summary>
    ''' Reads only what BoardCustomDebugMenuOptionSaveValue wrote. A choice saved through the
    ''' non-debug method is never returned here, because both the prefix and the section differ.
    ''' </summary>
    Public Function BoardCustomDebugMenuOptionGetValue(ByVal oBoard As Board, ByVal menuId As String, ByVal oDefault As String) As String
        Dim key As String = "customdebug_" + oBoard.getId + "_" + menuId
        ' Empty default, so an unset or empty entry yields the caller's oDefault.
        Dim just As String = CStr([Get]("Board Custom Debug Options", key, ""))

        ' As in the non-debug getter, "" and Nothing both mean that no choice was made, and the
        ' caller's oDefault is returned.
        If (String.IsNullOrEmpty(just)) Then

            Return oDefault
        Else
            Return just
        End If
    End Function

#End Region


    ''' <summary>
    ''' Not cached. Each time the grid reads the row, the product manager is asked again, so the
    ''' shown status follows activation changes without ReloadAll. SaveAll never writes it.
    ''' </summary>
    <CategoryAttribute("Application Authentication"), _
      DescriptionAttribute("This is the current state of the 'productivity pack with usb debugger' license"), _
      DisplayNameAttribute("License Status")> _
    Public ReadOnly Property DebuggerLicenseStatus() As String
        Get
            ' Any failure reaching the product manager, including Helper.AddInApp not being set
            ' yet, shows "NOT_YET_LOADED" instead of raising an error in the grid.
            Try
                ' The product id constant comes from AddInApp. Whatever text the product manager
                ' returns goes to the grid unchanged.
                Return Helper.AddInApp.ProductManager.ProductActivationStatus(AddInApp.PRODUCTID_BASIC_DEBUGGER)
            Catch ex As Exception
                Return "NOT_YET_LOADED"
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Read-only and not cached. The grid shows the product manager's current rollout flag on every
    ''' refresh, and nothing on this page stores the flag.
    ''' </summary>
    <CategoryAttribute("Application Authentication"), _
    DescriptionAttribute("This mode automatically attempts to register unlicensed machines when the application starts. It is useful for mass rollout of enterprise/educational licences. " & vbCrLf & _
    "When 'True' the license key and rollout mode are read from \\ProgramData\VMicro\Settings.xml. See https://www.vendor.example for a complete list of settings or copy \\Users\user_name\AppData\Local\VMicro\Settings.xml." & vbCrLf & _
     "Tip: ProgramData\VMicro\Settings.xml can also be used to install settings and the debugger for all user profiles." _
    ), _
    DisplayNameAttribute("Rollout Mode")> _
    Public ReadOnly Property AutoInstallAndRegister() As Boolean
        Get
            ' Any error while querying rollout mode reports False.
            Try
                Return Helper.AddInApp.ProductManager.AutoRollout()
            Catch
            End Try
            Return False
        End Get
    End Property


    ''' <summary>
    ''' The grid category is "Mcu General" but the value lives in section "Application Features".
    ''' Categories only group rows in the grid, so moving this row to another category moves no
    ''' stored data.
    ''' </summary>
    <CategoryAttribute("Mcu General"), _
    DescriptionAttribute("Allow duplicate boards in different versions of the same platform"), _
    DisplayNameAttribute("Allow Duplicate Boards") _
  > _
    Public Property AllowDuplicateBoards() As Boolean
        Get
            Return [Get]("Application Features", "Allow Duplicate Boards", False)
        End Get
        Set(ByVal value As Boolean)
            ' Order is cache, then the SketchBase flag, then the configuration. The shared flag
            ' changes before storage is written, and the write happens whether or not the page is
            ' applied.
            [Set]("Application Features", "Allow Duplicate Boards", value)
            ' The shared SketchBase flag is updated only by this setter; reading the property does
            ' not sync it.
            Global.Visual.Micro.TorneZaAPI.SketchBase.AllowDuplicateBoards = value
            UserConfigSettings.Set("Application Features", "Allow Duplicate Boards", value)
        End Set
    End Property

    ''' <summary>
    ''' The grid shows "Enable Exceptions Trace" but the stored key is "Application Exceptions\Trace
    ''' Enabled". Anyone inspecting the configuration needs the stored name.
    ''' </summary>
    <CategoryAttribute("System"), _
  DescriptionAttribute("Trace internal exceptions that have been ignored."), _
  DisplayNameAttribute("Enable Exceptions Trace") _
> _
  Public Property ExceptionsTraceEnabled() As Boolean
        Get
            Return [Get]("Application Exceptions", "Trace Enabled", False)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; written to the configuration when the page is applied.
            [Set]("Application Exceptions", "Trace Enabled", value)
        End Set
    End Property

    ''' <summary>
    ''' Editor that replaces text entry with a modal dialog opened from the "..." button. EditValue
    ''' returns the incoming value unchanged, so the grid never receives a new key from this editor.
    ''' </summary>
    Public Class TryBuyActivateEditor
        Inherits System.Drawing.Design.UITypeEditor
        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' The argument is passed as given and the dialog's outcome is not inspected here.
            AddinDialogs.UnlicensedDebuggerDialog(False)
            Return value
        End Function
    End Class
    ''' <summary>
    ''' Neither accessor touches _Properties. The key is fetched from the product manager on every
    ''' read, so SaveAll and ReloadAll have no effect on what this row shows.
    ''' </summary>
    <CategoryAttribute("Application Authentication"), _
    Editor(GetType(TryBuyActivateEditor), GetType(UITypeEditor)), _
    DescriptionAttribute("Enter or remove a purchased license key to activate/de-activate the productivity pack and arduino usb debugger. If you de-activate during a trial period you will not be able to re-activate it again."), _
    DisplayNameAttribute("License Key")> _
  Public Property DebuggerLicenseKey() As String
        Get
            ' If Helper.AddInApp or its ProductManager is Nothing, the access throws inside this
            ' Try and ends at the empty result below.
            Try
                ' In rollout mode the key is not shown and the grid displays an empty value.
                If Helper.AddInApp.ProductManager.AutoRollout Then Return ""
                ' The product id for the key lookup depends on whether VSVersionAsInt(VS_VER)
                ' returns 18.
                If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then Return Helper.AddInApp.ProductManager.getLicenseKey("10003")

                ' Used whenever the version check above does not return 18.
                Return Helper.AddInApp.ProductManager.getLicenseKey("10002")
            Catch
            End Try
            ' Reached only when the lookup throws, so the grid shows an empty key instead of an
            ' error.
            Return ""
        End Get

        Set(ByVal Value As String)
            Try
                If Value = "" And Helper.AddInApp.ProductManager.AutoRollout Then Exit Property
                Exit Property
            Catch
            End Try
            If Value <> "" Then
                Try
                    ' ActivateProduct's returned text is shown as it is. The debug tool is
                    ' switched on only if ProductActivated confirms the activation afterwards, and
                    ' any exception in this block is discarded.
                    System.Windows.Forms.MessageBox.Show(Helper.AddInApp.ProductManager.ActivateProduct(AddInApp.PRODUCTID_BASIC_DEBUGGER, Value))
                    If Helper.AddInApp.ProductManager.ProductActivated(AddInApp.PRODUCTID_BASIC_DEBUGGER) Then
                        Helper.AddInApp.DebugToolEnabled = True
                    End If
                Catch ex As Exception
                End Try

            Else
                ' The registration is deleted unless the user answers No. This branch has no Try,
                ' so an exception from the product manager propagates to whoever assigned the
                ' property.
                If System.Windows.Forms.DialogResult.No <> System.Windows.Forms.MessageBox.Show("Remove the license for this product?", "Visual Micro", System.Windows.Forms.MessageBoxButtons.YesNo) Then
                    Helper.AddInApp.ProductManager.DeleteProductRegistration(AddInApp.PRODUCTID_BASIC_DEBUGGER)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored key ends in "2". Get, [Set] and the direct write below all use that exact text,
    ''' and a different spelling would no longer find values already stored under it.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("If no breakpoints are defined when debug starts then a tracepoint is automatically created at the start of the loop(). Set 'Auto Create Break/Pause=True' to have the breakpoint pause automatically. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints"), _
      DisplayNameAttribute("loop() - Auto Create Breakpoint") _
    > _
    Public Property DebuggerAutoCreateTracePoint() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): TracePoint2", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): TracePoint2", value)
            ' Writes the configuration immediately, unlike the message and condition settings
            ' beside it.
            UserConfigSettings.Set("Debug Auto Breakpoints", "loop(): TracePoint2", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored under "Debug General\Gdb Enabled2". The default is True, so a machine with nothing
    ''' stored starts with this on. The setter writes the configuration immediately.
    ''' </summary>
    <CategoryAttribute("Gdb and On Chip Debugging"), _
    DescriptionAttribute("Requires Visual Studio 2017, 2019+. Switching off this property will cause the Serial debugger to always be used, regardless of hardware debug settings."), _
    DisplayNameAttribute("Gdb Enable") _
  > _
    Public Property DebuggerGdbEnabled() As Boolean
        Get
            Return [Get]("Debug General", "Gdb Enabled2", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug General", "Gdb Enabled2", value)
            UserConfigSettings.Set("Debug General", "Gdb Enabled2", value)
        End Set
    End Property


    ''' <summary>
    ''' Fixed True with nothing stored behind it. The property never goes through Get, so the cache
    ''' and SaveAll never see it.
    ''' </summary>
    <CategoryAttribute("System"), _
        DescriptionAttribute("This property is for internal user only."), _
        DisplayNameAttribute("Managed Gdb") _
      > _
     Public ReadOnly Property DebuggerManagedGdb() As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' ReadOnlyAttribute only stops grid edits. Code assigns this Long, and the setter writes cache
    ''' and configuration together. The value is not interpreted anywhere on this page.
    ''' </summary>
    <CategoryAttribute("System"), _
         DescriptionAttribute(""), _
         DisplayNameAttribute("Last Licence Prompt"), _
         ReadOnlyAttribute(True) _
       > _
     Public Property LastLicensePrompt() As Long
        Get
            ' The default 0 is an Integer and is widened to Long on return.
            Return [Get]("System", "LastLicensePrompt", 0)
        End Get
        Set(ByVal value As Long)
            [Set]("System", "LastLicensePrompt", value)
            UserConfigSettings.Set("System", "LastLicensePrompt", value)
        End Set
    End Property
#Region "Breakpoint Default"
    ''' <summary>
    ''' Absent a stored value the flag reads True. It is independent of
    ''' DebuggerAutoCreateTracePoint, so turning the tracepoint off leaves this flag stored as it
    ''' was.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("Show a message or watch expressions when the breakpoint is hit. Must be based on global variables. tip: right click red spots (breakpoints) to change properties, left click the left code margin to create breakpoints"), _
      DisplayNameAttribute("loop() - Message/Watch Enabled") _
    > _
    Public Property DebuggerAutoCreateTracePointMessageEnabled() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Enabled", True)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only, like the other loop() breakpoint flags except TracePoint2; persisted on
            ' apply.
            [Set]("Debug Auto Breakpoints", "loop(): Message Enabled", value)
        End Set
    End Property

    ''' <summary>
    ''' Holds only the text. The enabled flag has its own key, so clearing the text does not turn
    ''' the message off, and turning the message off keeps the text.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("Enter a message or list of {watch expressions} for the tracepoint that is automatically created. Expressions must be global values and valid for EVERY project. Please see the project properties for more granular control."), _
      DisplayNameAttribute("loop() - Message/Watch") _
    > _
    Public Property DebuggerAutoCreateTracePointMessage() As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Message Text", "")
        End Get
        Set(ByVal value As String)
            ' An empty message is stored as Nothing. Get then returns the "" default for it, and
            ' SaveAll writes Nothing for the key.
            If String.IsNullOrEmpty(value) Then value = Nothing
            [Set]("Debug Auto Breakpoints", "loop(): Message Text", value)
        End Set
    End Property

    ''' <summary>
    ''' The condition flag and the expression text are separate keys. Switching the flag off keeps
    ''' any stored expression for later.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("Switch on the addition of a conditional expression to breakpoints that are created automatically at the start of the loop(). Auto creation of breakpoints will not happen if you have manually created breakpoint(s)."), _
      DisplayNameAttribute("loop() - Condition Enabled") _
    > _
    Public Property DebuggerAutoCreateTracePointConditionEnabled() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Condition", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Condition", value)
        End Set
    End Property


    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("Enter an optional default breakpoint conditional expression for the tracepoint that is automatically created. WARNING: Expressions must be global values and valid for EVERY project otherwise Debug>Start will fail to compile. Please see the project properties for more granular control. The default, if empty, is ( {millis()>0}||{millis()>1} ) for new user educational purposes only"), _
      DisplayNameAttribute("loop() - Conditional Expression") _
    > _
    Public Property DebuggerAutoCreateTracePointConditionalExpression() As String
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Conditional Expression", "")
        End Get
        Set(ByVal value As String)
            ' An empty expression is stored as Nothing, which reads back as "". The description
            ' says how an empty expression is treated.
            If String.IsNullOrEmpty(value) Then value = Nothing
            [Set]("Debug Auto Breakpoints", "loop(): Conditional Expression", value)
        End Set
    End Property

    ''' <summary>
    ''' Cache only. The frequency is a separate key, so turning the hit counter off keeps the stored
    ''' frequency.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("If True then the micro-controller will run at full speed periodically reporting breakpoints (default=250)"), _
      DisplayNameAttribute("loop() - Hit Counter") _
    > _
    Public Property DebuggerAutoCreateHitCounterEnabled() As Boolean
        Get
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Auto Breakpoints", "loop(): Hit Counter Enabled", value)
        End Set
    End Property

    <CategoryAttribute("Micro Debug - Automated"), _
      DescriptionAttribute("The number of milliseconds between execution of the automatic breakpoint"), _
      DisplayNameAttribute("loop() - Hit Count Frequency (ms)") _
    > _
    Public Property DebuggerAutoCreateHitCountFrequency() As Integer
        Get
            ' A stored 0 is returned as is; no minimum frequency is applied here.
            Return [Get]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", 0)
        End Get
        Set(ByVal value As Integer)
            ' No range is applied by the setter. Negative values are cached as given and reach the
            ' configuration on Apply.
            [Set]("Debug Auto Breakpoints", "loop(): Hit Count Frequency", value)
        End Set
    End Property
#End Region
    <CategoryAttribute("Micro Debug - Advanced"), _
    DescriptionAttribute("Novice Users: Always enable the usb debugger when the 'Debug>Start' or 'Deploy' commands are used (unless the configuration name contains the word 'release'). Experienced users should switch this off and use the (Micro Debug) project properties which are configuration specific."), _
      DisplayNameAttribute("Automatic Debugging"), _
      Browsable(False) _
    > _
    Public Property DebuggerAutoEnable() As Boolean
        Get
            ' Hidden from the grid by Browsable(False) but still read and written normally. The
            ' same applies to the other hidden debug defaults.
            Return [Get]("Debug Settings", "Always Debug", True)
        End Get
        Set(ByVal value As Boolean)
            ' Written to the configuration at once as well as to the cache. The hidden Projects
            ' flags further down, by contrast, wait for Apply.
            [Set]("Debug Settings", "Always Debug", value)
            UserConfigSettings.Set("Debug Settings", "Always Debug", value)
        End Set
    End Property


    ''' <summary>
    ''' Enum-typed row, so the grid offers the HitCounterType names. The getter's fallbacks keep an
    ''' unreadable stored value from reaching the grid as an error.
    ''' </summary>
    <CategoryAttribute("Micro Debug"), _
      DescriptionAttribute("Hit counters can be more useful if they represent a unit of time such as milliseconds. Milliseconds is the default when not specified in project settings. Use this property to switch the default to 'Counter'"), _
      DisplayNameAttribute("Hit Counters") _
    > _
     Public Property MicroDebugHitCounterType() As HitCounterType
        Get
            ' The stored value may be a number or an enum name, depending on how it was written.
            ' CInt handles numbers and numeric strings such as "1". A name such as "Counter" makes
            ' CInt throw and is then parsed by Enum.Parse. Anything else, including Nothing, falls
            ' back to Milliseconds.
            Dim value As Object = [Get]("Debug Settings", "Hit Counter", HitCounterType.Milliseconds)
            Try
                ' CInt gives an Integer that the return converts to HitCounterType without a range
                ' check. A stored number that matches no member is returned as that number.
                Return CInt(value)
            Catch ex As Exception
            End Try
            Try
                ' This Enum.Parse overload is case-sensitive, so "counter" fails and falls through
                ' to Milliseconds. A Nothing value throws on ToString and is caught the same way.
                Return [Enum].Parse(GetType(HitCounterType), value.ToString)
            Catch ex As Exception
            End Try
            Return HitCounterType.Milliseconds
        End Get
        Set(ByVal value As HitCounterType)
            ' Caches the enum value itself rather than CInt(value). The getter's conversions
            ' accept it back either as a number or as a name.
            [Set]("Debug Settings", "Hit Counter", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False, so library debugging is off until someone enables it. The key ends in
    ''' "2" and must be spelled identically in Get, [Set] and the direct write.
    ''' </summary>
    <CategoryAttribute("Micro Debug"), _
      DescriptionAttribute("Applies only to Serial debugging, do not use with Hardware debuggers. Allow library debugging. When ebaled library code is compiled from a copy that is automatically created in the temp build folder. This allows the debugger to add debug commands without altering the original code."), _
      DisplayNameAttribute("Library Debugging") _
    > _
    Public Property MicroDebugDefaultAllowLibraryDebugging() As Boolean
        Get
            Return [Get]("Debug Settings", "Library Debugging2", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Library Debugging2", value)
            UserConfigSettings.Set("Debug Settings", "Library Debugging2", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is True. Like the other visible Debug Settings flags, the setter writes the
    ''' cache and the configuration together, so a change holds even if the page is cancelled.
    ''' </summary>
    <CategoryAttribute("Micro Debug"), _
      DescriptionAttribute("Feed back during serial debugging relating to a better experience. Additional messages will show in the debug trace such as:- The serial debugger timed out waiting for"), _
      DisplayNameAttribute("User Experience Messages") _
    > _
    Public Property MicroDebugDefaultSystemFeedbackMessages() As Boolean
        Get
            Return [Get]("Debug Settings", "System Feedback Messages", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "System Feedback Messages", value)
            UserConfigSettings.Set("Debug Settings", "System Feedback Messages", value)
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid. The value changes only through code, and the setter still writes it
    ''' straight to the configuration. The default is False.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Advanced"), _
    DescriptionAttribute("Full speed debug (no throttle) requires that trace points be limited to approx 15hz max (depends on pc). If too many trace points are hit within a short period of time the active debugger display might fall behind real-time."), _
    DisplayNameAttribute("Full Speed (no throttle)"), _
      Browsable(False) _
    > _
     Public Property MicroDebugDefaultFullSpeedNoThrottle() As Boolean
        Get
            Return [Get]("Debug Settings", "No Throttle", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "No Throttle", value)
            UserConfigSettings.Set("Debug Settings", "No Throttle", value)
        End Set
    End Property


    ''' <summary>
    ''' Hidden and default True. It is stored apart from MicroDebugDefaultInBreakLiveView, and
    ''' neither setter changes the other flag.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Advanced"), _
    DescriptionAttribute("In-break notify causes the mcu to regularly send debug messages while paused at a breakpoint. This allows the pc to more easily know when a long running microntroller is paused and also provies a feed for the in-break live views."), _
        DisplayNameAttribute("In-Break Notify"), _
      Browsable(False) _
    > _
    Public Property MicroDebugDefaultInBreakLiveViewInjectCode() As Boolean
        Get
            Return [Get]("Debug Settings", "In-Break Notify", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "In-Break Notify", value)
            UserConfigSettings.Set("Debug Settings", "In-Break Notify", value)
        End Set
    End Property

    ''' <summary>
    ''' Hidden, default True. It is independent of In-Break Notify on this page, even though both
    ''' concern the paused state.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Advanced"), _
    DescriptionAttribute("In-break live view will continue to show updated watch expressions and charts when paused at a breakpoint."), _
    DisplayNameAttribute("In-Break Live View"), _
      Browsable(False) _
  > _
        Public Property MicroDebugDefaultInBreakLiveView() As Boolean
        Get
            Return [Get]("Debug Settings", "In-Break Live View", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "In-Break Live View", value)
            UserConfigSettings.Set("Debug Settings", "In-Break Live View", value)
        End Set
    End Property

    ''' <summary>
    ''' The key is spelled "Perfs Stats". Get, [Set] and the direct write all use that exact text.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Advanced"), _
  DescriptionAttribute("Show performance stats such as time between breakpoints and remote up time."), _
    DisplayNameAttribute("Performance Stats"), _
     Browsable(False) _
    > _
        Public Property MicroDebugDefaultPerfStats() As Boolean
        Get
            Return [Get]("Debug Settings", "Perfs Stats", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Perfs Stats", value)
            UserConfigSettings.Set("Debug Settings", "Perfs Stats", value)
        End Set
    End Property
    ''' <summary>
    ''' Hidden, default True, written at once by the setter. No other property on this page reads
    ''' it.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Advanced"), _
      DescriptionAttribute("Where applicable, use DTR or a delay to force a reset or pause when debug starts. This allows the debugger to debug breakpoints in the Setup() or early in the code."), _
        DisplayNameAttribute("Startup Reset or Delay Hardware"), _
      Browsable(False) _
    > _
    Public Property MicroDebugDefaultDebugDelayOrDTR() As Boolean
        Get
            Return [Get]("Debug Settings", "Delay Or DTR", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Delay Or DTR", value)
            UserConfigSettings.Set("Debug Settings", "Delay Or DTR", value)
        End Set
    End Property

    ''' <summary>
    ''' Hidden global default, True when nothing is stored. The setter keeps cache and configuration
    ''' in step.
    ''' </summary>
    <CategoryAttribute("Micro Debug - Advanced"), _
      DescriptionAttribute("Allow code to stop at breakpoints. This is the default setting and can be overridden in 'properties window' of each project. F5 or Start Debug will then continue to the next breakpoint"), _
      DisplayNameAttribute("Break/Pause"), _
      Browsable(False) _
    > _
    Public Property MicroDebugDefaultBreakPause() As Boolean
        Get
            Return [Get]("Debug Settings", "Break/Pause", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Debug Settings", "Break/Pause", value)
            UserConfigSettings.Set("Debug Settings", "Break/Pause", value)
        End Set
    End Property

    ''' <summary>
    ''' Tutorial Mode and Debugger Tutorial Mode are separate keys in section "General". Setting one
    ''' does not change the other.
    ''' </summary>
    <CategoryAttribute("Tutorials"), _
     DescriptionAttribute("A quick way to enable/disable features for novice users such as hints, tips and the automatic creation of a loop - breakpoint."), _
     DisplayNameAttribute("Tutorial Mode"), _
     Browsable(True) _
    > _
    Public Property MicroTutorialMode() As Boolean
        Get
            Return [Get]("General", "Tutorial Mode", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("General", "Tutorial Mode", value)
            UserConfigSettings.Set("General", "Tutorial Mode", value)
        End Set
    End Property

    ''' <summary>
    ''' Default True. Like Tutorial Mode, it is written to the configuration immediately by its
    ''' setter.
    ''' </summary>
    <CategoryAttribute("Tutorials"), _
     DescriptionAttribute("Display information, tips and help messages relating to debugging."), _
     DisplayNameAttribute("Debugger Tutorial Mode"), _
     Browsable(True) _
   > _
   Public Property MicroDebugTutorialMode() As Boolean
        Get
            Return [Get]("General", "Debugger Tutorial Mode", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("General", "Debugger Tutorial Mode", value)
            UserConfigSettings.Set("General", "Debugger Tutorial Mode", value)
        End Set
    End Property


    ''' <summary>
    ''' Editor for the Applications row. Modal style gives the row a "..." button, and EditValue
    ''' either warns that the add-in is disabled or runs the configuration dialog. In both cases it
    ''' hands the row's text back untouched.
    ''' </summary>
    Public Class ConfigurePluginEditor
        Inherits System.Drawing.Design.UITypeEditor
        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function
        ''' <summary>
        ''' Private and only ever assigned True. After the first warning, this editor object stays
        ''' silent for the rest of its life.
        ''' </summary>
        Private AddInDisabledWarningIssued As Boolean = False
        ''' <summary>
        ''' The disabled warning is shown once per editor instance. While GlobalProperties is
        ''' Nothing, later clicks on the same instance just return the value.
        ''' </summary>
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Try
                ' The check sits inside Try. If reading GlobalProperties throws, the Catch lets
                ' control fall through to the dialog instead of returning.
                If Global.Visual.Micro.TorneZaAPI.SketchBase.GlobalProperties Is Nothing Then
                    If Not AddInDisabledWarningIssued Then
                        MsgBox("Visual Micro is currently disabled. Please go to 'Tools>Add-in Manager' and enable Visual Micro by clicking the three check boxes then try again", , "Visual Micro")
                        AddInDisabledWarningIssued = True
                    End If
                    Return value
                End If
            Catch ex As Exception
            End Try
            ' Reached when GlobalProperties is set or when its check threw. The dialog runs
            ' modally and its outcome is not inspected.
            AddinDialogs.RunConfigurePluginDialog()
            ' Flags the app configuration as changed after the dialog closes, whatever the user
            ' did in it.
            AddInApp.McuAppConfigChanged = True
            ' Applications is read-only with fixed text, so the value is returned unchanged.
            Return value
        End Function
    End Class

    ''' <summary>
    ''' The row's value is fixed text. The Editor attribute opens ConfigurePluginEditor when the row
    ''' is clicked, so the row acts as a button, and nothing is stored for it.
    ''' </summary>
    <CategoryAttribute("Applications && Locations"),
    Editor(GetType(ConfigurePluginEditor), GetType(UITypeEditor)),
     DescriptionAttribute("Configure the locations where IDE apps (such as Arduino) are installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging. The application locations window also allows an optional sketchbook folder for each ide application. This is useful, for example, if there are different custom hardware and libraries for different Arduino versions."),
      ReadOnlyAttribute(True),
    DisplayNameAttribute("Application IDE Locations")>
    Public ReadOnly Property Applications() As String
        Get
            Return "Click to configure IDE locations"
        End Get
    End Property

    ''' <summary>
    ''' Hidden and read-only in the grid, so only code assigns it. Its setter is cache only, which
    ''' means the value reaches storage only through SaveAll.
    ''' </summary>
    <CategoryAttribute("Applications && Locations"),
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)),
     DescriptionAttribute("The location of the folder where the 'arduino.exe' application is installed. You must set at least one application location. The 0023 earlier Arduino version is also supported but does not provide debugging."),
      ReadOnlyAttribute(True),
        Browsable(False),
    DisplayNameAttribute("Arduino Application")>
    Public Property ArduinoDirectory() As String
        Get
            Return [Get]("Locations", "Arduino Application", "")
        End Get
        Set(ByVal sValue As String)

            ' An empty value skips validation and clears the location. A non-empty folder is
            ' accepted only if it has a "hardware" subfolder. Otherwise the message is shown and
            ' the previous value stays.
            If (sValue <> "") Then

                ' The check looks for a "hardware" folder directly below the given one. "C:\ide"
                ' is tested as "C:\ide\hardware", and an existing folder without that child is
                ' rejected.
                Dim dirInfo As New System.IO.DirectoryInfo(sValue + "\hardware")
                If (Not dirInfo.Exists) Then
                    MsgBox("Unable to find a valid folder at this location")

                    Return
                End If
            End If


            ' Cache only; written to the configuration when the page is applied.
            [Set]("Locations", "Arduino Application", sValue)
        End Set
    End Property

    ''' <summary>
    ''' Cache only. A path typed here reaches the configuration on Apply, but a folder created by
    ''' the prompt below exists on disk at once, even if the page is later cancelled.
    ''' </summary>
    <CategoryAttribute("Applications && Locations"),
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)),
     DescriptionAttribute("Optionally enter the location where Visual Micro custom applications config is (or will be) stored. If unspecified then 'MyDocuments\Visual Micro' is used. Additional features pack license holders have the facility to create/register new IDE apps and override hardware settings"),
    DisplayNameAttribute("My Visual Micro Configs")>
    Public Property MyVisualMicroConfigPath() As String
        Get
            Return [Get]("Locations", "My Visual Micro Config", "")
        End Get
        Set(ByVal sValue As String)

            ' Offers to create a missing folder. The path is stored whether the user cancels or
            ' the creation fails.
            If Not String.IsNullOrEmpty(sValue) Then
                Dim dirInfo As New System.IO.DirectoryInfo(sValue)
                If (Not dirInfo.Exists) Then
                    If MsgBox("The folder does not exist. Would you like to create " + sValue, MsgBoxStyle.OkCancel, "Visual Micro") = MsgBoxResult.Ok Then
                        Try
                            ' DirectoryInfo.Create also creates any missing parent folders. An
                            ' existing folder is not recreated, because the prompt appears only
                            ' when Exists is False.
                            dirInfo.Create()
                        Catch ex As Exception
                            MsgBox("Unable to create folder " + sValue + vbCrLf + vbCrLf + ex.Message, , "Visual Micro")
                        End Try
                    End If
                End If
            End If

            ' Cache only; persisted on apply.
            [Set]("Locations", "My Visual Micro Config", sValue)
        End Set
    End Property

    ''' <summary>
    ''' Hidden and cache only. The setter does no validation, so any text, including a folder that
    ''' does not exist, is accepted.
    ''' </summary>
    <CategoryAttribute("Applications && Locations"),
      Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)),
     DescriptionAttribute("This property is an optional fallback location and should only be used if 'cross-ide' custom hardware and libraries are available. The sketchbook location specifies the location where sketches are often saved and where custom hardware and librraies are stored."),
        Browsable(False),
    DisplayNameAttribute("Sketchbook Fallback")>
    Public Property ArduinoDirectorySketchbook() As String
        Get
            Return [Get]("Locations", "Arduino Sketchbook", "")
        End Get
        Set(ByVal sValue As String)
            [Set]("Locations", "Arduino Sketchbook", sValue)
        End Set
    End Property

    ''' <summary>
    ''' Fixed "" with nothing stored. SaveAll never sees it, because it never goes through Get.
    ''' </summary>
    <CategoryAttribute("System"), _
      Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
     DescriptionAttribute("The location of the 'cygwin\bin' folder where 'cygwin' is the root of the cygwin installation. This property is optional)"), _
    DisplayNameAttribute("Cygwin") _
    > _
    Public ReadOnly Property CygwinDirectory() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Also fixed "" with nothing stored, like CygwinDirectory.
    ''' </summary>
    <CategoryAttribute("System"), _
     DescriptionAttribute("Obsolete property"), _
   Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DisplayNameAttribute("avr") _
    > _
    Public ReadOnly Property WinAVRDirectory() As String
        Get
            Return ""
        End Get
    End Property

    <CategoryAttribute("Mcu General"), _
    DescriptionAttribute("Last Board"), _
    ReadOnlyAttribute(True), _
    DisplayNameAttribute("Last Board") _
   > _
    Public Property LastBoardName() As String
        Get
            ' Read-only in the grid but set from code. The setter skips the write when the name is
            ' unchanged.
            Return [Get]("Arduino General", "Board Name", "")
        End Get
        Set(ByVal Value As String)

            ' Compared with the cached value first, so assigning the same board name writes
            ' nothing.
            If [Get]("Arduino General", "Board Name", "") <> Value Then
                [Set]("Arduino General", "Board Name", Value)

                UserConfigSettings.Set("Arduino General", "Board Name", Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Moves the board to the front without duplicating it, so "A;B;C" with board B becomes
    ''' "B;A;C". The list is not cut to RecentBoardNamesShowMax here; the stored string keeps every
    ''' board ever added.
    ''' </summary>
    Friend Sub AddRecentlyUsedBoard(ByVal b As Board)
        ' Reads through the property. The first call loads the list from the configuration, and
        ' later calls use the cached text.
        Dim s As String = RecentBoardNamesString
        ' An empty setting splits into a single empty entry. After the insert it sits last, and
        ' Trim(";") removes the trailing separator it leaves. For example, "" with board "Uno"
        ' gives "Uno;", which trims to "Uno".
        Dim l As New List(Of String)(s.Split(";"))
        ' Remove drops only the first matching entry.
        If l.Contains(b.BoardDesc) Then l.Remove(b.BoardDesc)
        ' List.Contains and Remove compare exactly, so "Uno" and "uno" count as different boards
        ' and both stay in the list.
        l.Insert(0, b.BoardDesc)
        ' The property setter compares with the cached list and writes changes to both cache and
        ' configuration, so the new order is stored without Apply. A description that contains ";"
        ' would later split into two entries.
        RecentBoardNamesString = String.Join(";", l.ToArray).Trim(";")
    End Sub

    ''' <summary>
    ''' Returns every stored name, most recent first, in the order AddRecentlyUsedBoard builds.
    ''' RecentBoardNamesShowMax is not applied here.
    ''' </summary>
    Friend Function GetRecentlyUsedBoardNamesAsList() As List(Of String)
        Dim s As String = RecentBoardNamesString
        Dim l As New List(Of String)(s.Split(";"))
        ' An empty setting splits into one empty entry. Removing it makes an empty setting give an
        ' empty list. Only the first empty entry is removed.
        If l.Contains("") Then l.Remove("")
        Return l
    End Function

    ''' <summary>
    ''' Same list as GetRecentlyUsedBoardNamesAsList, with prefix prepended to each name. For
    ''' example, prefix "x:" and "A;B" give "x:A" and "x:B".
    ''' </summary>
    Friend Function GetRecentlyUsedBoardNamesAsListWithPrefix(ByVal prefix As String) As List(Of String)
        ' Builds the same list as GetRecentlyUsedBoardNamesAsList by repeating its steps. A change
        ' to the splitting or empty-entry rule must be made in both methods.
        Dim s As String = RecentBoardNamesString
        Dim l As New List(Of String)(s.Split(";"))
        If l.Contains("") Then l.Remove("")
        Dim result As New List(Of String)
        ' A Nothing prefix concatenates as "" in Visual Basic, which gives the bare names.
        For Each o As String In l
            result.Add(prefix + o)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Visible and editable in the grid. Editing the whole text here skips the de-duplication that
    ''' AddRecentlyUsedBoard applies, so duplicates can be typed in.
    ''' </summary>
    <CategoryAttribute("Mcu General"), _
    DescriptionAttribute("Recently Used Boards"), _
    DisplayNameAttribute("Recently Used Boards") _
   > _
    Public Property RecentBoardNamesString() As String
        Get
            Return [Get]("Arduino General", "Recent Board Names", "")
        End Get
        Set(ByVal Value As String)

            ' Compared with the cached value first, so an unchanged list doesn't rewrite the
            ' configuration.
            If [Get]("Arduino General", "Recent Board Names", "") <> Value Then
                [Set]("Arduino General", "Recent Board Names", Value)

                UserConfigSettings.Set("Arduino General", "Recent Board Names", Value)
            End If
        End Set
    End Property

    <CategoryAttribute("Mcu General"), _
        DescriptionAttribute("Recently Show"), _
        DisplayNameAttribute("Max number of recently used boards to show at the top of the boards list.") _
       > _
        Public Property RecentBoardNamesShowMax() As Integer
        Get
            ' The value passes through a Short before being widened to Integer. Anything the
            ' setter stores is at most 99, so it fits.
            Dim value As Short = [Get]("Arduino General", "Recent Board Names Show Max", 20)
            Return value
        End Get
        Set(ByVal Value As Integer)
            ' Capped at 99 only from above. Zero and negative values are stored as given. The
            ' comparison with the cached value skips writes when nothing changed.
            If Value > 99 Then Value = 99
            ' Compares against what Get returns, default included. If the configuration hands back
            ' 20 for an absent key, assigning 20 writes nothing.
            If [Get]("Arduino General", "Recent Board Names Show Max", 20) <> Value Then
                [Set]("Arduino General", "Recent Board Names Show Max", Value)

                UserConfigSettings.Set("Arduino General", "Recent Board Names Show Max", Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored in section "Contributions" next to the include flag below. Both setters write the
    ''' configuration at once. Reading the flag triggers nothing on this page.
    ''' </summary>
    <CategoryAttribute("Contributions"), _
    DescriptionAttribute("Automatically check for updates to libraries and hardware (BSP's) when the board or library manager tools are used (default). This causes the index.json files to be re-downloaded from the web"), _
    DisplayNameAttribute("Update Indexes") _
   > _
    Public Property AutoUpdateManagerContributionIndexes() As Boolean
        Get
            Return [Get]("Contributions", "Update Indexes", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Contributions", "Update Indexes", value)
            UserConfigSettings.Set("Contributions", "Update Indexes", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is True, so library includes are added unless someone turns this off. The value
    ''' is written immediately.
    ''' </summary>
    <CategoryAttribute("Contributions"), _
   DescriptionAttribute("Add #incudes to current project when installing libraries"), _
   DisplayNameAttribute("Add Lib #Includes On Install") _
  > _
    Public Property AddIncludesWhenInstallingLibs() As Boolean
        Get
            Return [Get]("Contributions", "Add Library Includes When Installing", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Contributions", "Add Library Includes When Installing", value)
            UserConfigSettings.Set("Contributions", "Add Library Includes When Installing", value)
        End Set
    End Property

    <CategoryAttribute("Mcu General"), _
        DescriptionAttribute("Last Application"), _
        DisplayNameAttribute("Last IDE Application"), _
      ReadOnlyAttribute(True) _
       > _
    Public Property LastApplicationName() As String
        Get
            Return [Get]("General", "Application Name", "")
        End Get
        Set(ByVal Value As String)

            ' Writes only when the name differs from the cached value.
            If [Get]("General", "Application Name", "") <> Value Then
                [Set]("General", "Application Name", Value)
                UserConfigSettings.Set("General", "Application Name", Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' AutoOpen, AutoCreate, AllowCompile and AllowUpload all default to True and have cache-only
    ''' setters. A value assigned from code is lost if ReloadAll runs before the next Apply.
    ''' </summary>
    <BrowsableAttribute(False)> _
    Public Property AutoOpen() As Boolean
        Get
            ' Cache only, as are the other hidden Projects flags; persisted on apply.
            ' Browsable(False) hides it from the grid only.
            Return [Get]("Projects", "Auto Open", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Auto Open", value)
        End Set
    End Property

    <BrowsableAttribute(False)> _
    Public Property AutoCreate() As Boolean
        Get
            Return [Get]("Projects", "Auto Create", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Auto Create", value)
        End Set
    End Property

    <BrowsableAttribute(False)> _
    Public Property AllowCompile() As Boolean
        Get
            Return [Get]("Projects", "Allow Compile", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Allow Compile", value)
        End Set
    End Property

    ''' <summary>
    ''' Shown under "Compiler" but stored in section "Projects", next to the hidden Projects flags.
    ''' Like them, it is cache only.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
    DescriptionAttribute("Not Arduino Compatible!! When opening existing Arduino sketch project for the first time, add all sources even if they are outside of valid Arduino locations. Valid locations are \project folder, \src folder and any level of folder below the \src."), _
    DisplayNameAttribute("Allow Code in Any Subfolder") _
   > _
    Public Property AllowCompileAllSubfolders() As Boolean
        Get
            Return [Get]("Projects", "Allow Compile All Subfolders", False)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply.
            [Set]("Projects", "Allow Compile All Subfolders", value)
        End Set
    End Property

    <BrowsableAttribute(False)> _
    Public Property AllowUpload() As Boolean
        Get
            Return [Get]("Projects", "Allow Upload", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Allow Upload", value)
        End Set
    End Property

    ''' <summary>
    ''' This flag and CompilerBuildInProjectBuildFolder are separate keys. The page does not keep
    ''' the two consistent with each other.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
   DescriptionAttribute("Build in a temp folder and then copy the resulting program outputs to the folder specified in the current project property. For Visual Studio this is the Intermediate Directory and for Atmel Studio it is the project build folder."), _
   DisplayNameAttribute("Copy Output To Project Intermediate") _
  > _
    Public Property CompilerCopyOutputToProject() As Boolean
        Get
            Return [Get]("Compile", "CompilerCopyOutputToProject", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "CompilerCopyOutputToProject", value)
            UserConfigSettings.Set("Compile", "CompilerCopyOutputToProject", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Do not use an external build folder. Build directly into the Intermediate Folder specified in the project properties. The actual folder will be suffixed with the board id. NOTE: Allowing a folder below the current project folder to contain temp build sources will cause confusion when using the Arduino IDE to build."), _
     DisplayNameAttribute("Build In Project Intermediate") _
    > _
    Public Property CompilerBuildInProjectBuildFolder() As Boolean
        Get
            Return [Get]("Compile", "Build In Project Build Folder", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Build In Project Build Folder", value)
            UserConfigSettings.Set("Compile", "Build In Project Build Folder", value)
        End Set
    End Property

    ''' <summary>
    ''' Deep search, together with the two string settings below, forms the global search defaults.
    ''' Each is its own key in section "Compile" and is written at once.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Deep search uses gcc-e to scan code and libraries to discover 'other' library includes. This option can be switched off if all libraries have an #include in the project_name.ino. This setting can be overriden per project using the 'vMicro>Compiler' menu."), _
     DisplayNameAttribute("Deep Library Search") _
    > _
    Public Property CompilerDeepSearchIncludesGlobalDefault() As Boolean
        Get
            Return [Get]("Compile", "Deep Library Search", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Deep Library Search", value)
            UserConfigSettings.Set("Compile", "Deep Library Search", value)
        End Set
    End Property
    ''' <summary>
    ''' Free text defaulting to "All". The setter accepts any string, including "", and cached reads
    ''' then turn "" back into "All".
    ''' </summary>
    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Deep search will search for Libraries within Libraries, Default=All same as the Arduino IDE Functionality. This setting can be overriden per project using the 'vMicro>Compiler' menu."), _
     DisplayNameAttribute("Search Libs In Libs") _
    > _
    Public Property CompilerDeepSearchLibsInLibsGlobalDefault() As String
        Get
            Return [Get]("Compile", "Search Libs In Libs", "All")
        End Get
        Set(ByVal value As String)
            [Set]("Compile", "Search Libs In Libs", value)
            UserConfigSettings.Set("Compile", "Search Libs In Libs", value)
        End Set
    End Property
    ''' <summary>
    ''' Handled like Search Libs In Libs: "" in the cache reads back as "All". Any other text is
    ''' returned unchecked.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Deep search will search for Libraries within Sketches, Default=All same as the Arduino IDE Functionality. This setting can be overriden per project using the 'vMicro>Compiler' menu."), _
     DisplayNameAttribute("Search Libs In Sketch") _
    > _
    Public Property CompilerDeepSearchLibsInSketchGlobalDefault() As String
        Get
            Return [Get]("Compile", "Search Libs In Sketch", "All")
        End Get
        Set(ByVal value As String)
            [Set]("Compile", "Search Libs In Sketch", value)
            UserConfigSettings.Set("Compile", "Search Libs In Sketch", value)
        End Set
    End Property


    ''' <summary>
    ''' Shallow and deep search are separate flags, both True by default. Neither setter changes the
    ''' other.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Shallow search only files in the project folder and the src folder, uses gcc-e to scan code and libraries to discover 'other' library includes. This option can be switched off if all libraries have an #include in the project_name.ino. This setting can be overriden per project using the 'vMicro>Compiler' menu."), _
     DisplayNameAttribute("Shallow Library Search") _
    > _
    Public Property CompilerShallowSearchIncludesGlobalDefault() As Boolean
        Get
            Return [Get]("Compile", "Shallow Library Search", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Shallow Library Search", value)
            UserConfigSettings.Set("Compile", "Shallow Library Search", value)
        End Set
    End Property

    ''' <summary>
    ''' Only the on/off flag lives here. Clearing the search cache is not done by this page.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Allow caching of the results of gcc-e deep search for libraries. The cache is cleared when libraries or hardware are installed or uninstalled and each time the IDE starts."), _
     DisplayNameAttribute("Deep Library Search Cache") _
    > _
    Public Property CompilerCacheDeepSearchResults() As Boolean
        Get
            Return [Get]("Compile", "Cache Library Search", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Cache Library Search", value)
            UserConfigSettings.Set("Compile", "Cache Library Search", value)
        End Set
    End Property

    ''' <summary>
    ''' The core and library override flags are independent keys. Both default to False and are
    ''' written immediately.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
    DescriptionAttribute("Do not build core source code if a file of the same name exists in the project sources."), _
    DisplayNameAttribute("Allow Core Source Override") _
   > _
    Public Property AllowCoreSourceOverride() As Boolean
        Get
            Return [Get]("Compile", "Allow Core Source Override", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Allow Core Source Override", value)
            UserConfigSettings.Set("Compile", "Allow Core Source Override", value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the core override: its own key in section "Compile", written by the setter
    ''' without waiting for Apply.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
DescriptionAttribute("Do not build library source code if a file of the same name exists in the project sources."), _
DisplayNameAttribute("Allow Library Source Override") _
   > _
    Public Property AllowLibrarySourceOverride() As Boolean
        Get
            Return [Get]("Compile", "Allow Library Source Override", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Allow Library Source Override", value)
            UserConfigSettings.Set("Compile", "Allow Library Source Override", value)
        End Set
    End Property

    ''' <summary>
    ''' The stored key is "Disassemmbled Activate", and every reader must use that text exactly as
    ''' written.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
   DescriptionAttribute("Show the disassembled view automatically after each build. Only applies when Disassembly is enabled in a projects properties. (Pro feature)"), _
   DisplayNameAttribute("Disassemmbled View Auto Activate") _
  > _
    Public Property DisassembledViewAutoActivate() As Boolean
        Get
            Return [Get]("Compile", "Disassemmbled Activate", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Disassemmbled Activate", value)
            UserConfigSettings.Set("Compile", "Disassemmbled Activate", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
   DescriptionAttribute("Build all files in each group (folder) at the same time"), _
   DisplayNameAttribute("Parallel Build") _
  > _
    Public Property CompilerParallelBuild() As Boolean
        Get
            ' Without SupportFastBuild this reports False whatever the user chose. The stored
            ' choice is kept and applies again once the support flag is set.
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportFastBuild Then Return False
            Return [Get]("Compile", "Parallel Build", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Parallel Build", value)
            UserConfigSettings.Set("Compile", "Parallel Build", value)
        End Set
    End Property


    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Build in a temporary folder. If False then the projects output folder is used"), _
     DisplayNameAttribute("Build Folder Enabled"), _
   ReadOnlyAttribute(True) _
  > _
    Public Property CompilerBuildInTemp() As Boolean
        Get
            ' ReadOnlyAttribute only blocks editing in the grid. Code can still assign this
            ' property, and the setter writes the configuration immediately.
            Return [Get]("Compile", "Use Temporary Folder", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Use Temporary Folder", value)
            UserConfigSettings.Set("Compile", "Use Temporary Folder", value)
        End Set
    End Property


    ''' <summary>
    ''' The grid calls this "Build Uses Configuration", while the key is "Compile\Temp Build Use
    ''' Configuration". The default is True.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
     DescriptionAttribute("Append the active configuration name to the temporary build folder"), _
     DisplayNameAttribute("Build Uses Configuration") _
    > _
    Public Property BuildFolderBasedOnConfigurationName() As Boolean
        Get
            Return [Get]("Compile", "Temp Build Use Configuration", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Temp Build Use Configuration", value)
            UserConfigSettings.Set("Compile", "Temp Build Use Configuration", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DescriptionAttribute("An IDE restart is required after changing this property. Temporary build in a specific folder. The default is [user temp]\DalleVios. "), _
    DisplayNameAttribute("Build Folder") _
    > _
    Public Property CompilerBuildTempFolderName() As String
        Get
            Return [Get]("Compile", "Temp Build Folder", "")
        End Get
        Set(ByVal value As String)

            ' The previous value is read so that assigning the same path again skips the prompts.
            Dim s As String = [Get]("Compile", "Temp Build Folder", "")

            ' Validation runs only for a new non-empty path. Assigning "" or the current value
            ' skips every check, and "" clears the setting.
            If Not String.IsNullOrEmpty(value) AndAlso s <> value Then
                ' Relative paths are rejected because the folder must resolve the same way
                ' regardless of the current directory.
                If Not IO.Path.IsPathRooted(value) Then
                    ' Checked before anything on disk is touched, so a relative path is rejected
                    ' without looking at the file system.
                    MsgBox("Relative paths are not allowed. Path must have a root.", , "Temporary folder must be valid")
                    Exit Property
                End If

                ' An existing folder must contain no files and no subfolders. A folder that
                ' doesn't exist yet is accepted.
                If IO.Directory.Exists(value) AndAlso (IO.Directory.GetFiles(value).Length > 0 Or IO.Directory.GetDirectories(value).Length > 0) Then
                    ' Or does not short-circuit, so both GetFiles and GetDirectories run for an
                    ' existing folder. Either can throw on a folder that cannot be listed, and
                    ' nothing here catches that.
                    MsgBox("The specified path must be empty or not exist." + vbCrLf + vbCrLf + "NOTE: This entry must be a temporary path unique to visual micro. It will be deleted automatically at various times.", , "The new path must be empty")
                    Exit Property
                End If

                ' A rejection or a cancelled confirmation leaves the property before the cache or
                ' configuration is touched, so the previous folder stays in effect.
                If MsgBox("WARNING: Confirm that you understand this folder and all of it's contents might be DELETED prior to building projects and when exiting the application." + vbCrLf + "This path must be unique to Visual Micro and must never contain data that needs to be preserved." + vbCrLf + vbCrLf + "Folder=" + value, MsgBoxStyle.OkCancel, "Confirm this folder will be a temporary folder?") <> MsgBoxResult.Ok Then Exit Property
            End If

            ' Cache and configuration are written together, so they agree as soon as a folder is
            ' accepted or cleared.
            [Set]("Compile", "Temp Build Folder", value)
            UserConfigSettings.Set("Compile", "Temp Build Folder", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DescriptionAttribute("Temporary cached cores in a specific folder. The default is [user temp folder]\VMBCore"), _
    DisplayNameAttribute("Build Cores Folder") _
    > _
    Public Property CompilerBuildCoresTempFolderName() As String
        Get
            Return [Get]("Compile", "Temp Build Cores Folder", "")
        End Get
        Set(ByVal value As String)

            Dim s As String = [Get]("Compile", "Temp Build Cores Folder", "")

            ' Same checks as the build folder: only for a new non-empty path, which must be rooted
            ' and must be empty or not yet exist, followed by a confirmation.
            If Not String.IsNullOrEmpty(value) AndAlso s <> value Then
                If Not IO.Path.IsPathRooted(value) Then
                    MsgBox("Relative paths are not allowed. Path must have a root.", , "Core temporary folder must be valid")
                    Exit Property
                End If

                If IO.Directory.Exists(value) AndAlso (IO.Directory.GetFiles(value).Length > 0 Or IO.Directory.GetDirectories(value).Length > 0) Then
                    MsgBox("The specified path must be empty or not exist." + vbCrLf + vbCrLf + "NOTE: This entry must be a temporary path unique to visual micro. It will be deleted automatically at various times.", , "The new path must be empty or not exist")
                    Exit Property
                End If

                If MsgBox("WARNING: Confirm that you understand this folder and all of it's contents might be DELETED prior to building projects and when exiting the application." + vbCrLf + "This path must be unique to Visual Micro and must never contain data that needs to be preserved." + vbCrLf + vbCrLf + "Folder=" + value, MsgBoxStyle.OkCancel, "Confirm this folder will be a temporary folder?") <> MsgBoxResult.Ok Then Exit Property

            End If

            ' Pushed to SketchBase before caching, including when cleared, so the shared cores
            ' path follows every accepted assignment.
            Global.Visual.Micro.TorneZaAPI.SketchBase.BuildPathCores = value

            [Set]("Compile", "Temp Build Cores Folder", value)
            UserConfigSettings.Set("Compile", "Temp Build Cores Folder", value)
        End Set
    End Property

    <CategoryAttribute("Applications && Locations"), _
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DescriptionAttribute("The locations where .json/packages and downloaded library and hardware staging files are stored. The default us user/appdata/roaming/arduiuno15"), _
    DisplayNameAttribute("Contributions Folder") _
    > _
    Public Property ContributionsFolderName() As String
        Get
            Return [Get]("Contributions", "Contributions Path", "")
        End Get
        Set(ByVal value As String)
            ' Stored without any check, unlike the build folders. No folder is created or tested
            ' here.
            [Set]("Contributions", "Contributions Path", value)
            UserConfigSettings.Set("Contributions", "Contributions Path", value)
            ' Also marks the app configuration as changed after saving the path.
            AddInApp.McuAppConfigChanged = True
        End Set
    End Property

    <CategoryAttribute("Applications && Locations"), _
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DescriptionAttribute("The locations where readonly shared platform projects (vcxitems) will be created"), _
    DisplayNameAttribute("Readonly Platform Projects Folder") _
    > _
    Public Property ReadonlyPlatformProjectsFolderName() As String
        Get
            ' The default is built from the current user's Documents folder each time it is read.
            Return [Get]("Platform Projects", "Readonly Projects Folder", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\Visual Micro\Shared\Platform")
        End Get
        Set(ByVal value As String)
            ' Entering exactly the default path stores "". Get turns "" back into the default, so
            ' the setting keeps following the Documents folder if that moves.
            If value = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\Visual Micro\Shared\Platform" Then value = ""
            ' The comparison is exact. A path that matches the default only after normalising,
            ' such as one with a trailing "\", is stored as typed and does not follow the
            ' Documents folder.
            [Set]("Platform Projects", "Readonly Projects Folder", value)
            UserConfigSettings.Set("Platform Projects", "Readonly Projects Folder", value)
        End Set
    End Property

    ''' <summary>
    ''' Three separate warning flags exist: general, core and library. Each defaults to False, is
    ''' written at once and does not change the others.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
  DescriptionAttribute("Show compiler warnings"), _
  DisplayNameAttribute("Warnings") _
 > _
    Public Property CompilerVerboseWarnings() As Boolean
        Get
            Return [Get]("Compile", "Verbose Warnings", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose Warnings", value)
            UserConfigSettings.Set("Compile", "Verbose Warnings", value)
        End Set
    End Property

    ''' <summary>
    ''' This flag and Clear On Solution Clean both start with "Centralize Core" in section
    ''' "Compile". They are independent and both default to True.
    ''' </summary>
    <CategoryAttribute("Shared Core Platform Cache"), _
   DescriptionAttribute("Centralize caching when compiling platform/hardware core and variants"), _
   DisplayNameAttribute("Enabled") _
  > _
    Public Property CompilerSharedCoresCache() As Boolean
        Get
            Return [Get]("Compile", "Centralize Core Cache", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Centralize Core Cache", value)
            UserConfigSettings.Set("Compile", "Centralize Core Cache", value)
        End Set
    End Property

    <CategoryAttribute("Shared Core Platform Cache"), _
     DescriptionAttribute("Clear the centralize the caching when cleaning a solution"), _
     DisplayNameAttribute("Clear On Solution Clean") _
    > _
    Public Property CompilerSharedCoresCacheClearOnSolutionClean() As Boolean
        Get
            Return [Get]("Compile", "Centralize Core Clear On Clean", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Centralize Core Clear On Clean", value)
            UserConfigSettings.Set("Compile", "Centralize Core Clear On Clean", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
 DescriptionAttribute("Show core hardware compiler warnings"), _
 DisplayNameAttribute("Warnings for Core") _
> _
    Public Property CompilerVerboseWarningsCore() As Boolean
        Get
            Return [Get]("Compile", "Verbose Warnings Core", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose Warnings Core", value)
            UserConfigSettings.Set("Compile", "Verbose Warnings Core", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
 DescriptionAttribute("Show library compiler warnings"), _
 DisplayNameAttribute("Warnings for Libraries") _
    > _
    Public Property CompilerVerboseWarningsLibrary() As Boolean
        Get
            Return [Get]("Compile", "Verbose Warnings Library", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose Warnings Library", value)
            UserConfigSettings.Set("Compile", "Verbose Warnings Library", value)
        End Set
    End Property


    ''' <summary>
    ''' The default is True. Setting this does not change the shared-project or library-location
    ''' include flags.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
  DescriptionAttribute("Always as a -I include for the project folder. (note: Cpp only projects will automatically enable this setting during build)"), _
  DisplayNameAttribute("Project Folder -I") _
 > _
    Public Property CompilerIncludeProjectFolder() As Boolean
        Get
            Return [Get]("Compile", "Add Project Include", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Add Project Include", value)
            UserConfigSettings.Set("Compile", "Add Project Include", value)
        End Set
    End Property

    ''' <summary>
    ''' Shared-project includes have their own key, default True and written immediately.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
DescriptionAttribute("Always as a -I include for each shared project folder."), _
DisplayNameAttribute("Shared Projects Folder -I") _
> _
    Public Property CompilerIncludeSharedProjectFolders() As Boolean
        Get
            Return [Get]("Compile", "Add Shared Project Include", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Add Shared Project Include", value)
            UserConfigSettings.Set("Compile", "Add Shared Project Include", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
  DescriptionAttribute("Always as a -I includes for root libraries folder. (ie: ide\libraries, sketchbook\libraries, platform\libraries). Not arduino compatible."), _
  DisplayNameAttribute("Libraries Folders  -I") _
 > _
    Public Property CompilerIncludeLibraryLocations() As Boolean
        Get
            ' Unlike the two include flags above, this one defaults to False, and it is also
            ' pushed to SketchBase, which the others are not.
            Return [Get]("Compile", "Add Library Locations Folder Includes", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Add Library Locations Folder Includes", value)
            UserConfigSettings.Set("Compile", "Add Library Locations Folder Includes", value)
            ' Also pushed to SketchBase after storing, so the shared value matches the saved one.
            Global.Visual.Micro.TorneZaAPI.SketchBase.CompilerIncludeLibraryLocations = value
        End Set
    End Property

    ''' <summary>
    ''' Also set by CompilerShowBuildProperties, so switching that flag overwrites the value chosen
    ''' here.
    ''' </summary>
    <CategoryAttribute("Uploader"), _
   DescriptionAttribute("Show verbose upload messages"), _
   DisplayNameAttribute("Upload Verbose") _
  > _
    Public Property UploadVerbose() As Boolean
        Get
            Return [Get]("Upload", "Verbose", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Upload", "Verbose", value)
            UserConfigSettings.Set("Upload", "Verbose", value)
        End Set
    End Property


    ''' <summary>
    ''' The default is False. Nothing on this page checks the edition or hardware support named in
    ''' the description.
    ''' </summary>
    <CategoryAttribute("Uploader"), _
   DescriptionAttribute("Verify after upload  (Only available in the full/pro version and only when supported by the hardware)"), _
   DisplayNameAttribute("Upload Verify") _
  > _
    Public Property UploadVerify() As Boolean
        Get
            Return [Get]("Upload", "Verify", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Upload", "Verify", value)
            UserConfigSettings.Set("Upload", "Verify", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False. The flag is written at once, and nothing on this page opens the
    ''' monitor itself.
    ''' </summary>
    <CategoryAttribute("Uploader"), _
   DescriptionAttribute("Automatically open the serial monitor after each upload."), _
   DisplayNameAttribute("Auto Open Serial") _
  > _
    Public Property UploadAutoOpenSerialMonitor() As Boolean
        Get
            Return [Get]("Upload", "Upload Auto Open Serial", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Upload", "Upload Auto Open Serial", value)
            UserConfigSettings.Set("Upload", "Upload Auto Open Serial", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
DescriptionAttribute("Show the build properties for the current hardware in the build output. Also alters the state of Compiler Verbose."), _
DisplayNameAttribute("Show Build Properties") _
> _
    Public Property CompilerShowBuildProperties() As Boolean
        Get
            ' Reads only its own key. CompilerVerbose and UploadVerbose can later be changed on
            ' their own without changing this flag.
            Return [Get]("Compile", "Show Build Properties", False)
        End Get
        Set(ByVal value As Boolean)
            ' Turning this on or off also sets CompilerVerbose and UploadVerbose to the same
            ' value. Each of those writes the configuration immediately, so switching this off
            ' also silences both verbose outputs.
            Me.CompilerVerbose = value
            Me.UploadVerbose = value
            [Set]("Compile", "Show Build Properties", value)
            UserConfigSettings.Set("Compile", "Show Build Properties", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False. It is written to the configuration immediately and has no dependent
    ''' settings here.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
 DescriptionAttribute("Create the files that allow the web debugger to run externally outside of Visual Micro. This currently applies to the serial/usb software debugging only."), _
 DisplayNameAttribute("Create Web Debugger") _
> _
    Public Property CompilerExportWebDebugger() As Boolean
        Get
            Return [Get]("Compile", "Always Create Web Debugger", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Always Create Web Debugger", value)
            UserConfigSettings.Set("Compile", "Always Create Web Debugger", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False, and the export runs only where its reader checks this flag.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
DescriptionAttribute("Certain boards provide facility to export a binary (merged hex) to the build folder. Enabling this setting will run the export at the end of every build. Builds will be slower with this option enabled."), _
DisplayNameAttribute("Always Export Binary") _
> _
    Public Property CompilerExportBinaryAuto() As Boolean
        Get
            Return [Get]("Compile", "Always Export Binary", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Always Export Binary", value)
            UserConfigSettings.Set("Compile", "Always Export Binary", value)
        End Set
    End Property

    ''' <summary>
    ''' Separate from Always Export Binary. Both default to False and each is written at once.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
DescriptionAttribute("Create a zip of the combined project sources after each build."), _
DisplayNameAttribute("Always Export Zip") _
> _
    Public Property CompilerExportCombinedProjectZipAuto() As Boolean
        Get
            Return [Get]("Compile", "Always Export Zip", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Always Export Zip", value)
            UserConfigSettings.Set("Compile", "Always Export Zip", value)
        End Set
    End Property


    ''' <summary>
    ''' Also written by CompilerShowBuildProperties. Switching that flag overrides whatever was
    ''' chosen here directly.
    ''' </summary>
    <CategoryAttribute("Compiler"), _
 DescriptionAttribute("Show detailed compiler output"), _
 DisplayNameAttribute("Verbose") _
> _
    Public Property CompilerVerbose() As Boolean
        Get
            Return [Get]("Compile", "Verbose", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Verbose", value)
            UserConfigSettings.Set("Compile", "Verbose", value)
        End Set
    End Property

    <CategoryAttribute("Compiler"), _
   DescriptionAttribute("Show the build folder after compilation in the output window"), _
   DisplayNameAttribute("Show Build Folder") _
  > _
    Public Property CompilerShowBuildFolder() As Boolean
        Get
            Return [Get]("Compile", "Show Build Folder", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Show Build Folder", value)
            UserConfigSettings.Set("Compile", "Show Build Folder", value)
        End Set
    End Property

    ''' <summary>
    ''' Fixed "" with nothing stored, like the Debug Configuration row below. Both rows are for
    ''' display only.
    ''' </summary>
    <CategoryAttribute("System"), _
    DescriptionAttribute("Compile and upload for specific configuration name"), _
    DisplayNameAttribute("Release Configuration") _
  > _
    Public ReadOnly Property CompileNormalConfigurationName() As String
        Get
            Return ""
        End Get
    End Property

    <CategoryAttribute("System"), _
    DescriptionAttribute("Debug compile and upload for specific configuration name"), _
    DisplayNameAttribute("Debug Configuration") _
  > _
    Public ReadOnly Property CompileDebugConfigurationName() As String
        Get
            Return ""
        End Get
    End Property


    <CategoryAttribute("Compiler"), _
   DescriptionAttribute("Stop the compile immediately if core or libs return an error"), _
   DisplayNameAttribute("Stop On Error") _
  > _
    Public Property CompilerStopOnError() As Boolean
        Get
            Return [Get]("Compile", "Stop On Error", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Stop On Error", value)
            UserConfigSettings.Set("Compile", "Stop On Error", value)
        End Set
    End Property

    ''' <summary>
    ''' Both optimisation flags default to True and are cache only, so they reach the configuration
    ''' only when the page is applied.
    ''' </summary>
    <CategoryAttribute("Compiler Optimisation"), _
   DescriptionAttribute("Only compile the core that has changed since the last compile"), _
   DisplayNameAttribute("Core Modified") _
  > _
      Public Property CompilerOptimiseCore() As Boolean
        Get
            Return [Get]("Compile", "Core Modified", True)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply.
            [Set]("Compile", "Core Modified", value)
        End Set
    End Property

    ''' <summary>
    ''' Cache only, like Core Modified. It is lost on ReloadAll if it was never applied.
    ''' </summary>
    <CategoryAttribute("Compiler Optimisation"), _
   DescriptionAttribute("Only compile libraries that have changed since the last compile"), _
   DisplayNameAttribute("Library Modified") _
  > _
       Public Property CompilerOptimiseLibs() As Boolean
        Get
            Return [Get]("Compile", "Library Modified", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compile", "Library Modified", value)
        End Set
    End Property

    <CategoryAttribute("Intellisense"), _
    DescriptionAttribute("Allow string defines from the compiler core to be used for intellisense. Switching off this option will show a dummy [string] value instead of the real value. (Does not affect compliation)"), _
    DisplayNameAttribute("AllowCompilerStringDefines") _
   > _
    Public Property IntellisenseAllowCompilerStringDefines() As Boolean
        Get
            Return [Get]("Intellisense", "AllowCompilerStringDefines", True)
        End Get
        Set(ByVal value As Boolean)
            ' The Intellisense settings are cache only and written when the page is applied.
            [Set]("Intellisense", "AllowCompilerStringDefines", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False when nothing is stored. The setter is cache only, like the other
    ''' Intellisense settings.
    ''' </summary>
    <CategoryAttribute("Intellisense"), _
    DescriptionAttribute("In some versions of Visual Studio, intellisense will only refresh reliably when Visual Micro removes and re-adds the auto generated vsarduino.h header. Disable this feature to prevent this feature. If the intellisense becomes wrong then switching board or re-opening the project will fix the problem. It is recommended to leave this setting On (default)"), _
    DisplayNameAttribute("Always Re-Add Header") _
   > _
    Public Property AlwaysReAddHeader() As Boolean
        Get
            Return [Get]("Intellisense", "Always ReAdd Header", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Intellisense", "Always ReAdd Header", value)
        End Set
    End Property

    ''' <summary>
    ''' C++17 and C11 are separate keys, both True by default, and neither setter changes the other.
    ''' </summary>
    <CategoryAttribute("Intellisense"), _
    DescriptionAttribute("Force intellisense to use C++17 (Default is C++14, Does not affect compilation.). This is a recommended setting, on by default."), _
    DisplayNameAttribute("LangCpp17") _
   > _
    Public Property IntellisenseStandardLangCpp17() As Boolean
        Get
            Return [Get]("Intellisense", "LangCpp17", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Intellisense", "LangCpp17", value)
        End Set
    End Property

    <CategoryAttribute("Intellisense"), _
    DescriptionAttribute("Force intellisense to use C11. This is a recommended setting, on by default."), _
    DisplayNameAttribute("LangC11") _
   > _
    Public Property IntellisenseStandardLangC11() As Boolean
        Get
            Return [Get]("Intellisense", "LangC11", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Intellisense", "LangC11", value)
        End Set
    End Property


    ''' <summary>
    ''' ReadOnlyAttribute blocks grid edits. The setter is cache only, so a value set from code
    ''' reaches storage only when the page is applied.
    ''' </summary>
    <CategoryAttribute("On Shutdown"),
   DescriptionAttribute("Delete macros and commands from vsiual studio on exit. Startup time will be a bit slower. If you find some menu items are missing then switch this options off and run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"),
   ReadOnlyAttribute(True),
   DisplayNameAttribute("Delete Commands")>
    Public Property OnShutdownDeleteCommands() As Boolean
        Get
            Return [Get]("OnShutdown", "DeleteCommands", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("OnShutdown", "DeleteCommands", value)
        End Set
    End Property

    <CategoryAttribute("Micro Explorer"), _
  DescriptionAttribute("When the Micro Explorer help system is opened the current projects' properties window can also be displayed (default=True)"), _
  DisplayNameAttribute("View Project Properties") _
 > _
    Public Property MicroExplorerOpensProjectProperties() As Boolean
        Get
            Return [Get]("Micro Explorer", "ViewProjectPropertiesWindow", True)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply.
            [Set]("Micro Explorer", "ViewProjectPropertiesWindow", value)
        End Set
    End Property


    <CategoryAttribute("Compatibility"), _
  DescriptionAttribute("Use the Visual Studio project to determine which sources to compile. Normally for Arduino the physical folder is scanned to determine which sources to compile. Switching this option to true will allow compilation  files are in sub folders your project will not compile in the Arduino IDE. You will always need to use IDE's such as Visual Studuio, Atmel Studio or Eclipse to build the project. (Default=False)"), _
    DisplayNameAttribute("Compile Files In Project") _
 > _
    Public Property CompileFilesInProject() As Boolean
        Get
            ' Apart from direct edits, AllowLocalLibraies sets this to True when local libraries
            ' are enabled.
            Return [Get]("Compatibility", "CompileFilesInProject", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compatibility", "CompileFilesInProject", value)
            UserConfigSettings.Set("Compatibility", "CompileFilesInProject", value)
        End Set
    End Property

    <CategoryAttribute("Compatibility"), _
 DescriptionAttribute("Re-validate new, moved or missing sources when opening a project via 'File>Open Arduino Project' menu item."), _
 DisplayNameAttribute("Always Validate Sources") _
> _
    Public Property AlwaysValidateSketchStructureWhenOpeningArduinoProject() As Boolean
        Get
            ' The default is True. The flag is written immediately and is independent of the other
            ' Compatibility settings.
            Return [Get]("Compatibility", "Always Validate Sources", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compatibility", "Always Validate Sources", value)
            UserConfigSettings.Set("Compatibility", "Always Validate Sources", value)
        End Set
    End Property

    <CategoryAttribute("Compatibility"), _
      DescriptionAttribute("The 'Show/Hide Hidden Files' command will include short cuts to '.c' files. This will cause more than normal false intellisense errors but makes code navigation easier"), _
    DisplayNameAttribute("Show/Hide Hidden (.c)") _
   > _
    Public Property ToggleHidden_Files_C() As Boolean
        Get
            ' The key is written exactly "ToggleHidden_Files_C". The default is True and the
            ' setter writes at once.
            Return [Get]("Compatibility", "ToggleHidden_Files_C", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compatibility", "ToggleHidden_Files_C", value)
            UserConfigSettings.Set("Compatibility", "ToggleHidden_Files_C", value)
        End Set
    End Property


    <CategoryAttribute("Compatibility"), _
DescriptionAttribute("Always include ALL sources that exist directly in the project folder or \src and any folder below \src ignoring the fact they might or might not be included in the Vs project. This means that even if files directly in the project folder are excluded from a project they will still be compiled (This is the same way the Arduino IDE works). Projects will be re-scanned each time they are opened, any missing files from the project root will be re-added (.ino,.cpp etc.). (Default=False)"), _
DisplayNameAttribute("Compile ALL Project Folder Sources") _
> _
    Public Property AlwaysIncludeProjectFolderSources() As Boolean
        Get
            ' The key carries a "2" suffix. Values stored under any other spelling are not read.
            Return [Get]("Compatibility", "AlwaysIncludeProjectFolderSources2", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compatibility", "AlwaysIncludeProjectFolderSources2", value)
            UserConfigSettings.Set("Compatibility", "AlwaysIncludeProjectFolderSources2", value)
        End Set
    End Property


    <CategoryAttribute("Compatibility"), _
DescriptionAttribute("Allow local project board.txt. This feature is only used in the Pro version of Visual Micro. (Default=False). This feature will override the build and upload properties with an Arduino compatible boards.txt if it can be found in the current project folder."), _
DisplayNameAttribute("Allow Local Board.txt") _
> _
    Public Property AllowLocalBoardsTXT() As Boolean
        Get
            ' The default is True. Nothing on this page links it to AllowLocalLibraies.
            Return [Get]("Compatibility", "AllowLocalBoardsTXT", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compatibility", "AllowLocalBoardsTXT", value)
            UserConfigSettings.Set("Compatibility", "AllowLocalBoardsTXT", value)
        End Set
    End Property

    <CategoryAttribute("Compatibility"), _
DescriptionAttribute("Allow local libraries. This feature is only used in the Pro version of Visual Micro. (Default=True). Using this feature will automatically enable 'Compile files in project'"), _
DisplayNameAttribute("Allow Local Libraries") _
> _
    Public Property AllowLocalLibraies() As Boolean
        Get
            ' The property name is spelled "AllowLocalLibraies", while the stored key is
            ' "AllowLocalLibraries". Code refers to the property and the configuration to the key.
            Return [Get]("Compatibility", "AllowLocalLibraries", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Compatibility", "AllowLocalLibraries", value)
            UserConfigSettings.Set("Compatibility", "AllowLocalLibraries", value)
            ' Enabling local libraries forces CompileFilesInProject on. Disabling them leaves
            ' CompileFilesInProject as it is.
            If (value And Not CompileFilesInProject) Then CompileFilesInProject = True
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Automatically switch to VC++ intellisense fallback location"), _
  DisplayNameAttribute("Use Intellisense Fallback Location") _
 > _
    Public Property AlwaysUseCppIntellisenseFallBackLocation() As Boolean
        Get
            Return [Get]("User Interface", "AlwaysUseCppIntellisenseFallBackLocation", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AlwaysUseCppIntellisenseFallBackLocation", value)
            UserConfigSettings.Set("User Interface", "AlwaysUseCppIntellisenseFallBackLocation", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
     ReadOnlyAttribute(True), _
     DescriptionAttribute("An internal version allowing the UI to be manipulated once for each version"), _
     DisplayNameAttribute("UIVersion") _
    > _
    Public Property UIVer() As Integer
        Get
            Return [Get]("User Interface", "UIVer", 0)
        End Get
        Set(ByVal value As Integer)
            ' Cache only; persisted on apply. The default 0 means no version-specific UI change
            ' has been applied yet.
            [Set]("User Interface", "UIVer", value)
        End Set
    End Property

    ''' <summary>
    ''' Each toolbar has its own auto-hide key. The boards and serial bars default to True, and the
    ''' vMicro, board options, board debug options and programmers bars default to False.
    ''' </summary>
    <CategoryAttribute("User Interface"), _
    DescriptionAttribute("Auto hide the vMicro tool bar unless working with an arduino project"), _
    DisplayNameAttribute("Auto Hide vMicro Bar") _
   > _
    Public Property AutoHidevMicroBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHidevMicroBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHidevMicroBar", value)
            UserConfigSettings.Set("User Interface", "AutoHidevMicroBar", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Auto hide the boards tool bar unless working with an arduino project"), _
  DisplayNameAttribute("Auto Hide Boards Bar") _
 > _
    Public Property AutoHideBoardsBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideBoardsBar", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideBoardsBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideBoardsBar", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Auto hide the board options tool bar unless working with an arduino project"), _
  DisplayNameAttribute("Auto Hide Boards Options Bar") _
 > _
    Public Property AutoHideBoardOptionsBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideBoardOptionsBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideBoardOptionsBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideBoardOptionsBar", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
    DescriptionAttribute("Auto hide the board debug options tool bar unless working with an arduino project"), _
    DisplayNameAttribute("Auto Hide Board Debug Options Bar") _
      > _
    Public Property AutoHideBoardDebugOptionsBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideBoardDebugOptionsBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideBoardDebugOptionsBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideBoardDebugOptionsBar", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Auto hide the programmers tool bar"), _
  DisplayNameAttribute("Auto Hide Programmers Bar") _
 > _
    Public Property AutoHideProgrammersBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideProgrammersBar", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideProgrammersBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideProgrammersBar", value)
        End Set
    End Property

    ''' <summary>
    ''' This flag and Auto Switch Board/Port are separate keys, both default False, and neither
    ''' setter changes the other.
    ''' </summary>
    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Auto use board and port when a serial device connects. The change of board and/or port will be applied to the project associated to the active code editor. Setting a specific board/port for any project will make it the default for the project. Projects that have never had a board/port set will always inherit the last selected board/port. Clearing the board/port in the project properties resets the project back to using the last selected board."), _
  DisplayNameAttribute("Save Board/Port Per Config") _
 > _
    Public Property ToolsSaveBoardPortPerConfig() As Boolean
        Get
            Return [Get]("User Interface", "ToolsSaveBoardPortPerConfig", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "ToolsSaveBoardPortPerConfig", value)
            UserConfigSettings.Set("User Interface", "ToolsSaveBoardPortPerConfig", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Auto select board and port when a serial device connects. The change of board and/or port will be applied to the project associated to the active code editor. Setting a specific board/port for any project will make it the default for the project. Projects that have never had a board/port set will always inherit the last selected board/port. Clearing the board/port in the project properties resets the project back to using the last selected board."), _
  DisplayNameAttribute("Auto Switch Board/Port") _
 > _
    Public Property AutoSwitchBoardPort() As Boolean
        Get
            Return [Get]("User Interface", "AutoSwitchBoardPort", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoSwitchBoardPort", value)
            UserConfigSettings.Set("User Interface", "AutoSwitchBoardPort", value)
        End Set
    End Property


    ''' <summary>
    ''' The default is False, so a new project's solution goes to a separate folder unless this is
    ''' turned on.
    ''' </summary>
    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Keep the solution and project in the same folder when creating a new project using File>New Arduino Project."), _
  DisplayNameAttribute("Keep Project and Solution Together") _
 > _
    Public Property CreateProjectAndSolutionInSameFolder() As Boolean
        Get
            Return [Get]("User Interface", "CreateProjectAndSolutionInSameFolder", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "CreateProjectAndSolutionInSameFolder", value)
            UserConfigSettings.Set("User Interface", "CreateProjectAndSolutionInSameFolder", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is True. The flag is written at once.
    ''' </summary>
    <CategoryAttribute("User Interface"), _
DescriptionAttribute("Set the new project to Startup project when using File>New Arduino Project. Default: True"), _
DisplayNameAttribute("Set New Project As Startup Project") _
> _
    Public Property SetNewProjectAsStartupProject() As Boolean
        Get
            Return [Get]("User Interface", "SetNewProjectAsStartupProject", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "SetNewProjectAsStartupProject", value)
            UserConfigSettings.Set("User Interface", "SetNewProjectAsStartupProject", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Auto hide the serial monitor tool bar unless working with an arduino project"), _
  DisplayNameAttribute("Auto Hide Serial Bar") _
 > _
    Public Property AutoHideSerialBar() As Boolean
        Get
            Return [Get]("User Interface", "AutoHideSerialBar", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("User Interface", "AutoHideSerialBar", value)
            UserConfigSettings.Set("User Interface", "AutoHideSerialBar", value)
        End Set
    End Property

    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("If false, then visual micro will uninstall all customisations it has added to your visual studio application. If you subsequently switch the addin back on you might be missing a few menu items. In which case you must run visual studio once with the following /switch. [devenv.exe /resetaddin Visual.Micro.Visual.Studio.Arduino.Helper]"), _
  DisplayNameAttribute("Installed"), _
  ReadOnlyAttribute(True) _
 > _
    Public Property AddInInstalled() As Boolean
        Get
            Return [Get]("User Interface", "Installed", True)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply. It is read-only in the grid.
            [Set]("User Interface", "Installed", value)
        End Set
    End Property

    <CategoryAttribute("System"), _
     DescriptionAttribute("Allows the IDE to start fully before Visual Micro is loaded in background. The default is True."), _
     DisplayNameAttribute("IDE Fast Start") _
    > _
    Public Property IDEFastStart() As Boolean
        Get
            ' Always reports False, and assignments are discarded.
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    <CategoryAttribute("System"), _
    DescriptionAttribute("Has run once so don't auto prompt IDE locations etc."), _
      DisplayNameAttribute("User Interface"), _
      ReadOnlyAttribute(True) _
    > _
    Public Property HasRunOnce() As Boolean
        Get
            ' A separate flag is kept when VSVersionAsInt(VS_VER) is 18, so that environment and
            ' the others do not share the value.
            If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then
                Return [Get]("User Interface", "Has Run Once 4", False)
            Else
                Return [Get]("User Interface", "Has Run Once 3", False)
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Writes the same per-version key that the getter reads.
            If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then
                [Set]("User Interface", "Has Run Once 4", value)
                UserConfigSettings.Set("User Interface", "Has Run Once 4", value)
            Else
                [Set]("User Interface", "Has Run Once 3", value)
                UserConfigSettings.Set("User Interface", "Has Run Once 3", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not cached and never written. Each read looks at the registry again, so the row follows a
    ''' change without a restart.
    ''' </summary>
    <CategoryAttribute("System"), _
     DescriptionAttribute("Shows whether Long Paths are enabled within Windows. See our documentation at https://www.vendor.example/page/Enabling-Long-Paths.aspx."), _
     DisplayNameAttribute("Windows Long Paths Enabled"), _
     ReadOnlyAttribute(True) _
    > _
    Public ReadOnly Property LongPathsEnabled() As Boolean
        Get
            Try
                ' OpenSubKey opens the key read-only. If the key is missing, k is Nothing and
                ' GetValue throws, which the Catch turns into False.
                Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\FileSystem")
                    ' A missing value reads as 0. Any other number counts as enabled.
                    Return k.GetValue("LongPathsEnabled", 0) <> 0
                End Using
            Catch
            End Try
            Return False
        End Get
    End Property


    <CategoryAttribute("User Interface"), _
  DescriptionAttribute("Write a diagnostics trace to a sub folder below the location of the visual micro addin dll. Administrator permissions might be required."), _
  DisplayNameAttribute("Trace") _
 > _
    Public Property AddInTrace() As Boolean
        Get
            Return [Get]("User Interface", "Trace", False)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply.
            [Set]("User Interface", "Trace", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, without checking that the font exists. The default is "".
    ''' </summary>
    <CategoryAttribute("Communications"), _
  DescriptionAttribute("Terminal Font"), _
  DisplayNameAttribute("Terminal Font") _
 > _
    Public Property TerminalFont() As String
        Get
            Return [Get]("Communications", "Terminal Font", "")
        End Get
        Set(ByVal value As String)
            [Set]("Communications", "Terminal Font", value)
            UserConfigSettings.Set("Communications", "Terminal Font", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
  DescriptionAttribute("Line endings"), _
  DisplayNameAttribute("Line Endings"), _
   ReadOnlyAttribute(True) _
 > _
    Public Property ComLineEndings() As Integer
        Get
            ' Read-only in the grid. Code assignments are cached and written to the configuration
            ' at once.
            Return [Get]("Communications", "Line Endings", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Line Endings", value)
            UserConfigSettings.Set("Communications", "Line Endings", value)
        End Set
    End Property


    <CategoryAttribute("Communications"), _
  DescriptionAttribute("Baud rate"), _
  DisplayNameAttribute("Baud Rate"), _
   ReadOnlyAttribute(True) _
 > _
    Public Property ComBaudRate() As Integer
        Get
            ' 115200 is used when nothing is stored. The grid cannot edit the row, but code
            ' assignments are written at once.
            Return [Get]("Communications", "Baud Rate", 115200)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Baud Rate", value)
            UserConfigSettings.Set("Communications", "Baud Rate", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
   DescriptionAttribute("CStr Output"), _
   DisplayNameAttribute("CStr Output"), _
    ReadOnlyAttribute(True) _
  > _
     Public Property ComUseCStrOutput() As Boolean
        Get
            Return [Get]("Communications", "CStr Output", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "CStr Output", value)
            UserConfigSettings.Set("Communications", "CStr Output", value)
        End Set
    End Property

    ''' <summary>
    ''' The format text is not validated. A malformed format is stored and returned unchanged.
    ''' </summary>
    <CategoryAttribute("Communications"), _
    DescriptionAttribute("Rx line prefix date format"), _
    DisplayNameAttribute("Rx date format") _
   > _
     Public Property ComRxLinePrefixDateFormat() As String
        Get
            Return [Get]("Communications", "Rx Date Format", "")
        End Get
        Set(ByVal value As String)
            [Set]("Communications", "Rx Date Format", value)
            UserConfigSettings.Set("Communications", "Rx Date Format", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
DescriptionAttribute("Last Port"), _
DisplayNameAttribute("Last Port"), _
 ReadOnlyAttribute(True) _
> _
    Public Property ComLastPort() As String
        Get
            Return [Get]("Communications", "Last Port", "")
        End Get
        Set(ByVal Value As String)
            ' Writes only when the port differs from the cached value.
            If [Get]("Communications", "Last Port", "") <> Value Then
                [Set]("Communications", "Last Port", Value)
                UserConfigSettings.Set("Communications", "Last Port", Value)
            End If
        End Set
    End Property

    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Serial viewer max size. Default 10000, max size is 250000"), _
   DisplayNameAttribute("Screen Buffer Size") _
  > _
    Public Property ComScreenBufferSize() As Integer
        Get
            ' The stored value is clamped on read to 4000..250000, while the setter stores
            ' whatever is assigned. For example, 500 reads as 4000, 300000 reads as 250000 and
            ' 10000 is unchanged.
            Dim siRes As Integer = [Get]("Communications", "Screen Buffer Size2", 10000)
            If siRes < 4000 Then
                siRes = 4000
            End If
            If siRes > 250000 Then
                siRes = 250000
            End If
            Return siRes
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Screen Buffer Size2", value)
            UserConfigSettings.Set("Communications", "Screen Buffer Size2", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Serial viewer read timeout (millis). default is 100ms, <=0 will use the default."), _
   DisplayNameAttribute("Serial Read Timeout") _
  > _
    Public Property ComReadTimeout() As Integer
        Get
            Dim siTimeout As Integer = [Get]("Communications", "Serial Read Timeout", 0)
            ' Zero and negative values mean the 100 ms default, so a missing setting, which reads
            ' as 0, also gives 100.
            If siTimeout <= 0 Then siTimeout = 100
            Return siTimeout
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Serial Read Timeout", value)
            UserConfigSettings.Set("Communications", "Serial Read Timeout", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
    DescriptionAttribute("Serial viewer read frequency (millis). default is 20ms, <10 will use the default. If this value is too low the UI will become less responsive."), _
    DisplayNameAttribute("Serial Read Frequency") _
   > _
    Public Property ComReadFrequencyMs() As Integer
        Get
            Dim readFreq As Integer = [Get]("Communications", "Serial Read Frequency", 20)
            ' Values below 10 fall back to 20, not to 10. So 5 reads as 20 and 10 stays 10.
            If readFreq < 10 Then readFreq = 20
            Return readFreq
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Serial Read Frequency", value)
            UserConfigSettings.Set("Communications", "Serial Read Frequency", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
    DescriptionAttribute("Single instance"), _
    DisplayNameAttribute("Single Instance") _
   > _
    Public Property ComSingleInstance() As Boolean
        Get
            Return [Get]("Communications", "Single Instance", False)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply.
            [Set]("Communications", "Single Instance", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is True. The flag is written at once, with no link to the other Communications
    ''' settings.
    ''' </summary>
    <CategoryAttribute("Communications"), _
        DescriptionAttribute("Outbound Suggestions"),
        DisplayNameAttribute("Outbound Suggestions") _
   > _
    Public Property OutboundSuggestions() As Boolean
        Get
            Return [Get]("Communications", "Outbound Suggestions", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Outbound Suggestions", value)
            UserConfigSettings.Set("Communications", "Outbound Suggestions", value)
        End Set
    End Property


    ''' <summary>
    ''' Clear on Open and Clear on Send are independent flags, both False by default.
    ''' </summary>
    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Clear the terminal window each time the port or connection opens"), _
   DisplayNameAttribute("Clear on Open") _
  > _
    Public Property ComAutoClear() As Boolean
        Get
            Return [Get]("Communications", "Auto Clear", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Clear", value)
            UserConfigSettings.Set("Communications", "Auto Clear", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
 DescriptionAttribute("Clear the terminal window after each send"), _
 DisplayNameAttribute("Clear on Send") _
> _
    Public Property ComAutoClearOnSend() As Boolean
        Get
            Return [Get]("Communications", "Auto Clear On Send", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Clear On Send", value)
            UserConfigSettings.Set("Communications", "Auto Clear On Send", value)
        End Set
    End Property


    ''' <summary>
    ''' Off by default. The setter writes cache and configuration together.
    ''' </summary>
    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Show timestamp for each inbound line of serial data."), _
   DisplayNameAttribute("Show Timestamp") _
  > _
    Public Property ComShowTimestamp() As Boolean
        Get
            Return [Get]("Communications", "Show Timestamp", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Show Timestamp", value)
            UserConfigSettings.Set("Communications", "Show Timestamp", value)
        End Set
    End Property


    <CategoryAttribute("Communications"), _
     DescriptionAttribute("Wrap Text"), _
     DisplayNameAttribute("Wrap Text") _
    > _
    Public Property ComWrapText() As Boolean
        Get
            Return [Get]("Communications", "Wrap Text", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Wrap Text", value)
            UserConfigSettings.Set("Communications", "Wrap Text", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is True. Nothing on this page changes the friendly-name flags when this one
    ''' changes.
    ''' </summary>
    <CategoryAttribute("Communications"), _
     DescriptionAttribute("Allow DNS network discovery for hosts such as the Arduino Yun. >> Requires 'Apple Bonjour for Windows' to be installed otherwise network devices will not be found."), _
     DisplayNameAttribute("Network Discovery") _
    > _
    Public Property AllowNetworkDiscovery() As Boolean
        Get
            Return [Get]("Communications", "Network Discovery", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Network Discovery", value)
            UserConfigSettings.Set("Communications", "Network Discovery", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
     DescriptionAttribute("Show additional information in serial port tool bar list and window titles.  This property is ignored if 'Network Discovery' is enabled."), _
     DisplayNameAttribute("Friendly Port Lists") _
    > _
    Public Property ComFriendlyPortNames() As Boolean
        Get
            ' No interaction with AllowNetworkDiscovery is applied in this getter. It returns the
            ' stored flag as it is.
            Return [Get]("Communications", "Friendly Port Names", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Friendly Port Names", value)
            UserConfigSettings.Set("Communications", "Friendly Port Names", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
        DescriptionAttribute("Show friendly names in serial port menus. This property is ignored if 'Network Discovery' is enabled."), _
        DisplayNameAttribute("Friendly Port Menus") _
       > _
        Public Property ComFriendlyPortNamesOnMenus() As Boolean
        Get
            ' Separate from Friendly Port Lists. Like it, it is returned without regard to
            ' AllowNetworkDiscovery.
            Return [Get]("Communications", "Friendly Port Name Menu", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Friendly Port Name Menu", value)
            UserConfigSettings.Set("Communications", "Friendly Port Name Menu", value)
        End Set
    End Property

    ''' <summary>
    ''' Plain text, default "". Setting it does not change the friendly-name or discovery flags on
    ''' this page.
    ''' </summary>
    <CategoryAttribute("Communications"), _
    DescriptionAttribute("The last error that was encountered during a port discovery event. If an error was encountered then friendly port names and network ip discovery are set to false. Re-enable as required."), _
    DisplayNameAttribute("Port Discovery Error") _
   > _
    Public Property ComDiscoveryLastError() As String
        Get
            Return [Get]("Communications", "Last Discovery Error", "")
        End Get
        Set(ByVal value As String)
            [Set]("Communications", "Last Discovery Error", value)
            UserConfigSettings.Set("Communications", "Last Discovery Error", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Auto Scroll"), _
   DisplayNameAttribute("Auto Scroll") _
  > _
    Public Property ComAutoScroll() As Boolean
        Get
            Return [Get]("Communications", "Auto Scroll", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto Scroll", value)
            UserConfigSettings.Set("Communications", "Auto Scroll", value)
        End Set
    End Property

    ''' <summary>
    ''' Off by default. The flag is written immediately.
    ''' </summary>
    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Automatically detect disconnect, make repeated attempts to re-connect. Tip: Alternatively, you can untick the 'Connect' button on the Serial Monitor to prevent auto-reconnect, then tick it again when the device has become available again. "), _
   DisplayNameAttribute("Auto Re-Connect") _
  > _
    Public Property ComReConnect() As Boolean
        Get
            Return [Get]("Communications", "Auto ReConnect", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Auto ReConnect", value)
            UserConfigSettings.Set("Communications", "Auto ReConnect", value)
        End Set
    End Property

    <CategoryAttribute("Communications"), _
DescriptionAttribute("The default setting for the Logging button when a Serial Monitor opens for the first time in a session. (Only available in the full/pro version)"), _
DisplayNameAttribute("Logging") _
> _
    Public Property ComLogging() As Boolean
        Get
            Return [Get]("Communications", "Logging", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Logging", value)
            UserConfigSettings.Set("Communications", "Logging", value)
        End Set
    End Property

    ''' <summary>
    ''' The path is stored without validation, unlike the build folders, and no folder is created.
    ''' </summary>
    <CategoryAttribute("Communications"), _
    Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DescriptionAttribute("Serial Monitpor Logs Folder Location  (Only available in the full/pro version)"), _
    DisplayNameAttribute("Logs Locations") _
   > _
    Public Property ComLogsLocation() As String
        Get
            Return [Get]("Communications", "Logs Location", "")
        End Get
        Set(ByVal Value As String)
            [Set]("Communications", "Logs Location", Value)
            UserConfigSettings.Set("Communications", "Logs Location", Value)
        End Set
    End Property

    ''' <summary>
    ''' No grid attributes, so the row appears in the grid's default category. DTR and RTS both
    ''' default to True and are written at once.
    ''' </summary>
    Public Property ComDtr() As Boolean
        Get
            Return [Get]("Communications", "Dtr", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Dtr", value)
            UserConfigSettings.Set("Communications", "Dtr", value)
        End Set
    End Property

    Public Property ComRts() As Boolean
        Get
            Return [Get]("Communications", "Rts", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Communications", "Rts", value)
            UserConfigSettings.Set("Communications", "Rts", value)
        End Set
    End Property


    Public Property ComParity() As System.IO.Ports.Parity
        Get
            ' The setter stores the value as an Integer, and the Object from Get converts back to
            ' Parity implicitly. The default is Parity.None.
            Return [Get]("Communications", "Parity", System.IO.Ports.Parity.None)
        End Get
        Set(ByVal value As System.IO.Ports.Parity)
            ' Stored as an Integer so that the configuration holds a number rather than the enum
            ' name.
            [Set]("Communications", "Parity", CInt(value))
            UserConfigSettings.Set("Communications", "Parity", CInt(value))
        End Set
    End Property


    Public Property ComStopBits() As System.IO.Ports.StopBits
        Get
            Dim value As Integer = [Get]("Communications", "StopBits", System.IO.Ports.StopBits.One)
            ' SerialPort rejects StopBits.None, so a stored 0 is read as One.
            If value = 0 Then Return System.IO.Ports.StopBits.One
            ' Any other number is converted and returned as it is, including one that names no
            ' StopBits member.
            Return value
        End Get
        Set(ByVal value As System.IO.Ports.StopBits)
            ' None is never stored; assigning it keeps the previous stop bits.
            If value <> System.IO.Ports.StopBits.None Then
                [Set]("Communications", "StopBits", CInt(value))
                UserConfigSettings.Set("Communications", "StopBits", CInt(value))
            End If
        End Set
    End Property

    <CategoryAttribute("Communications"), _
   DescriptionAttribute("Timeout (milliseconds) when connecting to remote network devices such as the Arduino Yun. Set to 0 for the default (which is currently 50ms because we are using telnet on localhost)"), _
   DisplayNameAttribute("Ssh Connection Timeout") _
  > _
    Public Property SshConnectionTimeout() As Integer
        Get
            ' Zero is the stored default and is returned unchanged. No substitution happens in
            ' this getter.
            Return [Get]("Communications", "Ssh Connection Timeout", 0)
        End Get
        Set(ByVal value As Integer)
            [Set]("Communications", "Ssh Connection Timeout", value)
            UserConfigSettings.Set("Communications", "Ssh Connection Timeout", value)
        End Set
    End Property

    <CategoryAttribute("Programmers"), _
    DescriptionAttribute("Last Programmer"), _
    DisplayNameAttribute("Last Programmer"), _
   ReadOnlyAttribute(True) _
> _
    Public Property ProgrammerLastProgrammer() As String
        Get
            ' Read-only in the grid. Code assignments are written to cache and configuration every
            ' time, without comparing against the old value.
            Return [Get]("Programmers", "Last Programmer", "")
        End Get
        Set(ByVal value As String)
            [Set]("Programmers", "Last Programmer", value)
            UserConfigSettings.Set("Programmers", "Last Programmer", value)
        End Set
    End Property


    <CategoryAttribute("Programmers"), _
   DescriptionAttribute("Upload Using Programmer"), _
   DisplayNameAttribute("Upload Using") _
  > _
      Public Property ProgrammerUploadUsing() As Boolean
        Get
            Return [Get]("Programmers", "Upload Using Programmer", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Programmers", "Upload Using Programmer", value)
            UserConfigSettings.Set("Programmers", "Upload Using Programmer", value)
        End Set
    End Property


    <CategoryAttribute("User Interface"), _
   DisplayNameAttribute("Platform Explorer Used"), _
    ReadOnlyAttribute(True) _
  > _
    Public Property PlatformExplorerFirstLoaded() As Boolean
        Get
            ' Bypasses the cache and reads and writes the configuration directly on every access,
            ' so ReloadAll and SaveAll do not affect this value.
            Return UserConfigSettings.Get("User Experience", "Platform Explorer Loaded", False)
        End Get
        Set(ByVal value As Boolean)
            UserConfigSettings.[Set]("User Experience", "Platform Explorer Loaded", value)
        End Set
    End Property

    <CategoryAttribute("Version"), _
DescriptionAttribute("Uses of the trial version of this release must upgrade by?. This date shows when this software will start showing annoying prompts. The build output will show a prompt for the 14 days leading up to this date."), _
DisplayNameAttribute("Must Update By"), _
ReadOnlyAttribute(True) _
> _
    Public ReadOnly Property FreeUpdateDateAsString() As String
        Get

            ' When no update is required, the text replaces the date entirely.
            If Global.Visual.Micro.TorneZaAPI.SketchBase.SupportNoRequiredUpdate Then Return "Not Required"

            ' Formatted with the current culture's short date pattern.
            Return Global.Visual.Micro.TorneZaAPI.SketchBase.MustUpgradeBy.ToShortDateString
        End Get

    End Property

    <CategoryAttribute("Version"), _
  DisplayNameAttribute("Version"), _
  DescriptionAttribute("This version can be ignored. Use Tools>Extensions and Updates to view the version"), _
        ReadOnlyAttribute(True) _
> _
    Public ReadOnly Property AppVersion() As String
        Get
            Return "2.2026.0422"
        End Get
    End Property

    ''' <summary>
    ''' VM_VER_MINOR comes from SketchBase and is turned into text on each read. Nothing is stored.
    ''' </summary>
    <CategoryAttribute("Version"), _
  DisplayNameAttribute("Version Minor"), _
  DescriptionAttribute("This version can be ignored. Use Tools>Extensions and Updates to view the version"), _
        ReadOnlyAttribute(True) _
> _
    Public ReadOnly Property AppMinorVersion() As String
        Get


            Return Global.Visual.Micro.TorneZaAPI.SketchBase.VM_VER_MINOR.ToString
        End Get
    End Property

    <CategoryAttribute("Version"), _
   DisplayNameAttribute("Assembly Location"), _
   ReadOnlyAttribute(True) _
> _
    Public ReadOnly Property AssemblyLocation() As String
        Get
            ' Location of the assembly that contains this page.
            Return System.Reflection.Assembly.GetExecutingAssembly.Location
        End Get
    End Property

    <CategoryAttribute("System"), _
         DisplayNameAttribute("Available Version"), _
        ReadOnlyAttribute(True) _
    > _
    Public Property AvailableAppVersion() As String
        Get
            ' Per-version key, chosen the same way as in HasRunOnce.
            If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then
                Return [Get]("System", "Available Version 26", "")
            Else
                Return [Get]("System", "Available Version 22", "")
            End If
        End Get
        Set(ByVal Value As String)
            If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then
                [Set]("System", "Available Version 26", Value)
                UserConfigSettings.Set("System", "Available Version 26", Value)
            Else
                [Set]("System", "Available Version 22", Value)
                UserConfigSettings.Set("System", "Available Version 22", Value)
            End If
        End Set
    End Property

    <CategoryAttribute("System"), _
    DisplayNameAttribute("Hardware Id")> _
    Public ReadOnly Property HardwareId() As String
        Get
            ' KeyHelper is asked on every read. Nothing is cached or stored by this page.
            Return KeyHelper.GetCurrentHardwareId
        End Get
    End Property

    <CategoryAttribute("System"), _
     DefaultValue(""), _
    DisplayNameAttribute("Serial No.")> _
    Public ReadOnly Property SerialNumber() As String
        Get
            ' A stored value that doesn't parse as a Guid, including an empty one, is treated as
            ' missing. This read-only property can therefore create a new Guid and persist it
            ' immediately on first read, so the value stays stable from then on.
            Dim g As String = [Get]("System", "Serial Number", "")
            Try
                ' Constructed only to validate the format; a malformed string throws and is
                ' cleared below.
                Dim gg As New Guid(g)
            Catch ex As Exception
                g = ""
            End Try
            If g = "" Then
                ' NewGuid.ToString gives the hyphenated 8-4-4-4-12 hex form, which the Guid
                ' constructor above accepts on later reads.
                g = System.Guid.NewGuid.ToString()
                [Set]("System", "Serial Number", g)
                UserConfigSettings.Set("System", "Serial Number", g)
            End If
            Return g
        End Get
    End Property


    <CategoryAttribute("Application Features"), _
    DescriptionAttribute("Visual Micro > Build/Upload/Debug commands relate to the project that is currently being edited, regardless of the Visual Studio 'Startup project' selection. Applies to Visual Micro toolbar and menu upload/debug commands. Does not apply to 'Solution>Start' events or F5 which always assume the 'Startup' project"), _
     DefaultValue(True), _
    DisplayNameAttribute("Build/Debug Active Code (vMicro)") _
    > _
    Public Property AlwaysBuildCodeEditorProject() As Boolean
        Get
            Return [Get]("Projects", "Build Code Active Editor Project", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Build Code Active Editor Project", value)
            UserConfigSettings.Set("Projects", "Build Code Active Editor Project", value)
            ' The debug option requires the build option, so clearing this one also clears
            ' AlwaysDebugStartCodeEditorProject. That setter calls back here only when its value
            ' is True, so the pair cannot recurse.
            If Not value Then AlwaysDebugStartCodeEditorProject = False
        End Set
    End Property


    <CategoryAttribute("Application Features"), _
 DescriptionAttribute("Visual Studio > Debug > Start commands use the project that is currently being edited, regardless of the 'Startup project' selection. Applies to Visual Micro toolbar and menu upload/debug commands. Applies to Visual Micro Build and upload commands. Does not apply to 'Solution>Start' events or F5 which always assume the 'Startup' project"), _
  DefaultValue(False), _
 DisplayNameAttribute("Build/Debug Active Code (VS)") _
 > _
    Public Property AlwaysDebugStartCodeEditorProject() As Boolean
        Get
            Return [Get]("Projects", "Debug Start Code Active Editor Project", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Debug Start Code Active Editor Project", value)
            UserConfigSettings.Set("Projects", "Debug Start Code Active Editor Project", value)
            ' Enabling this also enables AlwaysBuildCodeEditorProject. That setter calls back here
            ' only when its value is False, so the pair settles after one step.
            If value Then AlwaysBuildCodeEditorProject = True
        End Set
    End Property

    <CategoryAttribute("Application Features"), _
  DescriptionAttribute("This property does not affect complitation: Max folder levels when adding shortcuts to underlying Arduino core. Cores such as mbed can include many files and folders making it slow to include into or remove from a project."), _
  DisplayNameAttribute("Show/Hide Core - Max Levels") _
  > _
     Public Property IDEMaxCoreShortCutLevels() As Integer
        Get
            ' Four is used when nothing is stored. The setter does no range check, so 0 or
            ' negative values are stored as given.
            Return [Get]("IDE", "Max Core Short Cut Levels", 4)
        End Get
        Set(ByVal value As Integer)
            [Set]("IDE", "Max Core Short Cut Levels", value)
            UserConfigSettings.Set("IDE", "Max Core Short Cut Levels", value)
        End Set
    End Property


    <CategoryAttribute("Application Features"), _
         DescriptionAttribute("Create a shared library project when selecting libraries from the library list."), _
           DefaultValue(False), _
         DisplayNameAttribute("Create Shared Project When Including Libraries (Advanced Use Only. Uses specific lib versions)") _
       > _
    Public Property CreateLibrarySharedProjectWhenSelected() As Boolean
        Get
            ' All shared-library settings report False or an empty string when
            ' SupportSharedLibProjects is false. Their stored values are kept.
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSharedLibProjects Then Return False
            ' When either clone mode is on, this reports True regardless of its own stored value.
            ' The stored value is left untouched and returns once both clone modes are off.
            If CloneSolutionLibrarySharedProjectWhenSelected Or CloneProjectLibrarySharedProjectWhenSelected Then Return True
            Return [Get]("Projects", "Create Library Shared Project", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Create Library Shared Project", value)
            UserConfigSettings.Set("Projects", "Create Library Shared Project", value)
        End Set
    End Property

    <CategoryAttribute("Application Features"), _
         DescriptionAttribute("The name of the sub folder that is used when libraries are cloned to solution or project. This value must be a sub folder path, it is combined with the solution or project path when a new cloned library location is created."), _
         DisplayNameAttribute("Clone Libraries Sub Folder") _
       > _
    Public Property ClonedLibrariesSubFolder() As String
        Get
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSharedLibProjects Then Return ""
            Return [Get]("Projects", "Cloned Libraries Sub Folder", "Libraries")
        End Get
        Set(ByVal value As String)
            ' "Libraries" is the default and is stored as "". Get turns "" back into "Libraries",
            ' or returns "" when shared library projects aren't supported.
            If value = "Libraries" Then value = ""
            [Set]("Projects", "Cloned Libraries Sub Folder", value)
            UserConfigSettings.Set("Projects", "Cloned Libraries Sub Folder", value)
        End Set
    End Property


    <CategoryAttribute("Application Features"), _
         DescriptionAttribute("Apply version numbering to cloned libraries."), _
         DisplayNameAttribute("Clone Library Versions") _
       > _
    Public Property CloneVersionNumberWithLibraries() As Boolean
        Get
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSharedLibProjects Then Return False
            ' Its setter does not touch the clone-mode flags. Reads give False whenever
            ' SupportSharedLibProjects is off, whatever is stored.
            Return [Get]("Projects", "Clone Library Versions 2", True)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Clone Library Versions 2", value)
            UserConfigSettings.Set("Projects", "Clone Library Versions 2", value)
        End Set
    End Property

    <CategoryAttribute("Application Features"), _
         DescriptionAttribute("Create a shared solution library and a copy of the library source codes when including libraries from the library list/menu."), _
           DefaultValue(False), _
         DisplayNameAttribute("Clone For Solution When Including Libraries") _
       > _
    Public Property CloneSolutionLibrarySharedProjectWhenSelected() As Boolean
        Get
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSharedLibProjects Then Return False
            Return [Get]("Projects", "Clone Solution Library Shared Project 2", False)
        End Get
        Set(ByVal value As Boolean)
            ' Solution cloning and project cloning are mutually exclusive, so enabling one clears
            ' the other. The call back passes False, which changes nothing further.
            If value Then CloneProjectLibrarySharedProjectWhenSelected = False
            [Set]("Projects", "Clone Solution Library Shared Project 2", value)
            UserConfigSettings.Set("Projects", "Clone Solution Library Shared Project 2", value)
        End Set
    End Property

    <CategoryAttribute("Application Features"), _
         DescriptionAttribute("Create a shared project library and a copy of the library source codes when including libraries from the library list/menu."), _
           DefaultValue(False), _
         DisplayNameAttribute("Clone For Project When Including Libraries") _
       > _
    Public Property CloneProjectLibrarySharedProjectWhenSelected() As Boolean
        Get
            If Not Global.Visual.Micro.TorneZaAPI.SketchBase.SupportSharedLibProjects Then Return False
            Return [Get]("Projects", "Clone Project Library Shared Project 2", False)
        End Get
        Set(ByVal value As Boolean)
            ' Mirror of the solution clone setter. Enabling project cloning clears solution
            ' cloning first, then stores this value.
            If value Then CloneSolutionLibrarySharedProjectWhenSelected = False
            [Set]("Projects", "Clone Project Library Shared Project 2", value)
            UserConfigSettings.Set("Projects", "Clone Project Library Shared Project 2", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is False. The flag is independent of the folder and suffix names below.
    ''' </summary>
    <CategoryAttribute("Show Hidden Platform Sources"), _
   DescriptionAttribute("When using show/hide hidden files, Keep the automatically generated projects in each solution. This will cause versioned projects, such as dynamic.core and dynamic.variant, to be visible even when not in use."), _
   DefaultValue(False), _
   DisplayNameAttribute("Keep Temporary Projects") _
  > _
    Public Property DynamicallyCreatedPlatformProjectsKeepInSolutions() As Boolean
        Get
            Return [Get]("Projects", "Dynamic Platform Keep Solution Projects", False)
        End Get
        Set(ByVal value As Boolean)
            [Set]("Projects", "Dynamic Platform Keep Solution Projects", value)
            UserConfigSettings.Set("Projects", "Dynamic Platform Keep Solution Projects", value)
        End Set
    End Property

    <CategoryAttribute("Show Hidden Platform Sources"), _
         DescriptionAttribute("The name of the virtual 'Solution Folder' where automatically created dynamic projects will be stored"), _
           DefaultValue(False), _
         DisplayNameAttribute("Temporary Platforms Solution Folder") _
       > _
    Public Property DynamicallyCreatedPlatformProjectsSolutionFolderName() As String
        Get
            Return [Get]("Projects", "Dynamic Platforms Solution Folder", "v-micro\readonly-platforms")
        End Get
        Set(ByVal value As String)
            ' The default name is stored as "", so Get keeps returning the default; the same
            ' pattern applies to the other folder names and suffixes below.
            If value = "v-micro\readonly-platforms" Then value = ""
            [Set]("Projects", "Dynamic Platforms Solution Folder", value)
            UserConfigSettings.Set("Projects", "Dynamic Platforms Solution Folder", value)
        End Set
    End Property

    <CategoryAttribute("Show Hidden Library Sources"), _
        DescriptionAttribute("The name of the virtual 'Solution Folder' where automatically created dynamic library projects will be stored"), _
          DefaultValue(False), _
        DisplayNameAttribute("Temporary Library Solution Folder") _
      > _
    Public Property DynamicallyCreatedLibrarySolutionFolderName() As String
        Get
            Return [Get]("Projects", "Dynamic Library Solution Folder", "v-micro\readonly-libraries")
        End Get
        Set(ByVal value As String)
            If value = "v-micro\readonly-libraries" Then value = ""
            [Set]("Projects", "Dynamic Library Solution Folder", value)
            UserConfigSettings.Set("Projects", "Dynamic Library Solution Folder", value)
        End Set
    End Property

    <CategoryAttribute("Show Hidden Platform Sources"), _
        DescriptionAttribute("The suffix for dynamically created cores"), _
          DefaultValue(False), _
          ReadOnlyAttribute(True), _
        DisplayNameAttribute("Temporary Core Suffix") _
      > _
    Public Property DynamicallyCreatedPlatformCoreProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Dynamic Core Projects Name Suffix", ".core.dynamic")
        End Get
        Set(ByVal value As String)
            ' Stored as "" when equal to the default suffix, so an empty stored value always reads
            ' as the default.
            If value = ".core.dynamic" Then value = ""
            [Set]("Projects", "Dynamic Core Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Dynamic Core Projects Name Suffix", value)
        End Set
    End Property

    <CategoryAttribute("Show Hidden Platform Sources"), _
        DescriptionAttribute("The suffix for dynamically created variants"), _
          DefaultValue(False), _
          ReadOnlyAttribute(True), _
        DisplayNameAttribute("Temporary Variant Suffix") _
      > _
    Public Property DynamicallyCreatedPlatformVariantProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Dynamic Variant Projects Name Suffix", ".variant.dynamic")
        End Get
        Set(ByVal value As String)
            If value = ".variant.dynamic" Then value = ""
            [Set]("Projects", "Dynamic Variant Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Dynamic Variant Projects Name Suffix", value)
        End Set
    End Property
    <CategoryAttribute("Show Hidden Platform Sources"), _
     DescriptionAttribute("The suffix for dynamically created libraries. BETA: This is a global override not yet invoked in the release."), _
     DefaultValue(False), _
     ReadOnlyAttribute(True), _
     DisplayNameAttribute("Temporary Library Suffix") _
   > _
    Public Property DynamicallyCreatedPlatformLibraryProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Dynamic Library Projects Name Suffix", ".library.dynamic")
        End Get
        Set(ByVal value As String)
            If value = ".library.dynamic" Then value = ""
            [Set]("Projects", "Dynamic Library Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Dynamic Library Projects Name Suffix", value)
        End Set
    End Property

    <CategoryAttribute("Override Platform Sources"), _
     DescriptionAttribute("The suffix for core projects that override the standard core. BETA: This is a global override not yet invoked in the release."), _
        DefaultValue(False), _
        ReadOnlyAttribute(True), _
        DisplayNameAttribute("Override Core Suffix") _
      > _
    Public Property OverridePlatformCoreProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Override Core Projects Name Suffix", ".core.override")
        End Get
        Set(ByVal value As String)
            ' The default suffix is stored as "" and reads back as the default.
            If value = ".core.override" Then value = ""
            [Set]("Projects", "Override Core Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Override Core Projects Name Suffix", value)
        End Set
    End Property

    <CategoryAttribute("Merge With Platform Sources"), _
    DescriptionAttribute("The suffix for core projects that merge with the standard core. BETA: This is a global override not yet invoked in the release."), _
       DefaultValue(False), _
       ReadOnlyAttribute(True), _
       DisplayNameAttribute("Merge Core Suffix") _
     > _
    Public Property MergeWithPlatformCoreProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Merge With Core Projects Name Suffix", ".core.merge")
        End Get
        Set(ByVal value As String)
            If value = ".core.merge" Then value = ""
            [Set]("Projects", "Merge With Core Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Merge With Core Projects Name Suffix", value)
        End Set
    End Property

    <CategoryAttribute("Override Platform Sources"), _
    DescriptionAttribute("The suffix for variants projects that override the standard variants. BETA: This is a global override not yet invoked in the release."), _
       DefaultValue(False), _
       ReadOnlyAttribute(True), _
       DisplayNameAttribute("Override Variant Suffix") _
     > _
    Public Property OverridePlatformVariantProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Override Variant Projects Name Suffix", ".variant.override")
        End Get
        Set(ByVal value As String)
            If value = ".variant.override" Then value = ""
            [Set]("Projects", "Override Variant Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Override Variant Projects Name Suffix", value)
        End Set
    End Property

    <CategoryAttribute("Override Platform Sources"), _
    DescriptionAttribute("The suffix for platform projects that override the standard platform. BETA: This is a global override not yet invoked in the release."), _
       DefaultValue(False), _
       ReadOnlyAttribute(True), _
       DisplayNameAttribute("Override Platform Suffix") _
     > _
    Public Property OverridePlatformProjectNameSuffix() As String
        Get
            Return [Get]("Projects", "Override Platform Projects Name Suffix", ".platform.override")
        End Get
        Set(ByVal value As String)
            ' The default suffix is stored as "" and reads back as the default.
            If value = ".platform.override" Then value = ""
            [Set]("Projects", "Override Platform Projects Name Suffix", value)
            UserConfigSettings.Set("Projects", "Override Platform Projects Name Suffix", value)
        End Set
    End Property

    <CategoryAttribute("System"), _
         DescriptionAttribute("Stop try to sell me the pro version, do not automatically open the reminder window. Educators can contact us to enable this option."), _
         DisplayNameAttribute("Stop trying to sell me stuff"), _
         DefaultValue(False), _
           Browsable(False) _
       > _
    Public ReadOnly Property StopTryingToSellMeStuff() As Boolean
        Get
            ' Read-only here. The value comes only from the configuration, and nothing on this
            ' page sets it.
            Return [Get]("Auto Prompts", "Stop Trying To Sell Me Stuff", False)
        End Get
    End Property

    ''' <summary>
    ''' Cache only, so it reaches storage on Apply. The key ends in "2", and True is used when
    ''' nothing is stored.
    ''' </summary>
    <CategoryAttribute("Telemetry"), _
       DescriptionAttribute("Automatic discovery of new updates and features. Also sends Telemetry when the app starts, does NOT send any personal information. IE: Can not be used to identify unlicenced users."), _
       DisplayNameAttribute("Check for updates"), _
         DefaultValue(False) _
     > _
    Public Property CheckForUpdates() As Boolean
        Get
            Return [Get]("System", "Check for updates2", True)
        End Get
        Set(ByVal value As Boolean)
            ' Cache only; persisted on apply.
            [Set]("System", "Check for updates2", value)
        End Set
    End Property

    <CategoryAttribute("Telemetry"), _
       DescriptionAttribute("Last Update Check"), _
       DisplayNameAttribute("Last Update Check"), _
         DefaultValue(False) _
     > _
    Public Property LastUpdateCheckDateTime() As Date
        Get
            Dim l As String
            ' Per-version key, chosen the same way as in HasRunOnce.
            If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then
                l = [Get]("System", "Last check for updates 26", "")
            Else
                l = [Get]("System", "Last check for updates 22", "")
            End If
            If l <> "" Then
                Try
                    ' Stored as an XML round-trip string, so DateTimeKind survives; a UTC value
                    ' keeps its "Z". A missing or unparseable value reads as the fixed early
                    ' sentinel date, which is earlier than any real check.
                    Return XmlConvert.ToDateTime(l, XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                End Try
            End If
            Return New Date(1900, 1, 1)
        End Get
        Set(ByVal value As Date)
            ' Serialised with RoundtripKind, so the getter parses back the same instant and kind.
            Dim s As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            If Global.Visual.Micro.TorneZaAPI.SketchBase.VSVersionAsInt(Global.Visual.Micro.TorneZaAPI.SketchBase.VS_VER) = 18 Then
                [Set]("System", "Last check for updates 26", s)
                UserConfigSettings.Set("System", "Last check for updates 26", s)
            Else
                [Set]("System", "Last check for updates 22", s)
                UserConfigSettings.Set("System", "Last check for updates 22", s)
            End If
        End Set
    End Property

    <CategoryAttribute("Telemetry"), _
       DescriptionAttribute("Check for license updates"), _
       DisplayNameAttribute("Check for license updates"), _
         DefaultValue(False) _
     > _
    Public Property LastPowerToolsDebuggerCheckDateTime() As Date
        Get
            Dim l As String
            l = [Get]("System", "Last check for power tools license", "")
            If l <> "" Then
                Try
                    ' Same round-trip format and sentinel as LastUpdateCheckDateTime.
                    Return XmlConvert.ToDateTime(l, XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                End Try
            End If
            Return New Date(1900, 1, 1)
        End Get
        Set(ByVal value As Date)
            Dim s As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "Last check for power tools license", s)
            UserConfigSettings.Set("System", "Last check for power tools license", s)
        End Set
    End Property

    <CategoryAttribute("Telemetry"), _
       DescriptionAttribute("Check if DeActivated"), _
       DisplayNameAttribute("Check if DeActivated"), _
         DefaultValue(False) _
     > _
    Public Property DeActivatedCheckDateTime() As Date
        Get
            Dim l As String
            l = [Get]("System", "DeActivated", "")
            If l <> "" Then
                Try
                    ' Same round-trip format and sentinel as LastUpdateCheckDateTime.
                    Return XmlConvert.ToDateTime(l, XmlDateTimeSerializationMode.RoundtripKind)
                Catch ex As Exception
                End Try
            End If
            Return New Date(1900, 1, 1)
        End Get
        Set(ByVal value As Date)
            Dim s As String = XmlConvert.ToString(value, XmlDateTimeSerializationMode.RoundtripKind)
            [Set]("System", "DeActivated", s)
            UserConfigSettings.Set("System", "DeActivated", s)
        End Set
    End Property

    <CategoryAttribute("System"), _
     DescriptionAttribute("An alternate location to find Visual Micro software updates. Leave empty unless instructed by admin."), _
     DisplayNameAttribute("Url Override") _
    > _
    Public ReadOnly Property AutoUpdateUrlOverride() As String
        Get
            ' Read-only here and hidden from editing, so the value can only come from the
            ' configuration.
            Return [Get]("System", "Url Override", "")
        End Get
    End Property

    ''' <summary>
    ''' Stores the app reference. The parameterless constructor leaves it as Nothing, and the
    ''' members shown use Helper.AddInApp instead.
    ''' </summary>
    Public Sub New(ByVal addInApp As AddInApp)
        Me._addInApp = addInApp
    End Sub

    ''' <summary>
    ''' Public parameterless constructor for when the page is created by type; _addInApp stays
    ''' Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
