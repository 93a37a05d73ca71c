' Defines the property extender objects that expose Arduino settings for a Visual Studio project
' in the property grid. The base class keeps the references handed to Init (extender site, cookie,
' extended project object, add-in app, active project). Its helpers read and write project
' globals, and it caches ProgramSettings for the active solution configuration. The nested
' StringConverter classes supply drop-down lists that all allow free text. The shared-project
' subclass works out its code-scope properties from whether library.properties sits beside the
' project file or the file name is a platform project type. Its pre-compile setter rewrites
' library.properties, keeping a one-time backup in library.properties.origvm that it restores when
' the setting is turned off.
Imports System.ComponentModel
Imports System.IO
Imports Visual.Micro.Visual.Studio.Arduino.Visual.Micro.MicroProjectAPI
Imports Visual.Micro.ProgramConfiguration

''' <summary>
''' Common base for the project extenders. Init must run before any property or helper is used,
''' because they all go through m_VmApp, m_Project or m_VCProject, which are empty until then.
''' </summary>
<CLSCompliant(False)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class AddInProjectPropertiesExtenderBase
    Implements EnvDTE.IFilterProperties

    'The extended object.
    Friend m_VCProject As Object

    'The extender object.
    Friend m_Project As EnvDTE.Project

    'The extender site object, used to determine when the object is being deleted.
    Friend m_ExtenderSite As EnvDTE.IExtenderSite

    'Cookie that identifies this object instance to the extender site.
    Friend m_SiteCookie As Integer

    ' a reference to the applications addin object
    Friend m_VmApp As AddInApp

    ''' <summary>
    ''' Name of the solution configuration that m_vmProgramSettings was built for. vmProgramSettings
    ''' compares it with the current configuration to decide whether the cache is stale.
    ''' </summary>
    Friend m_SolutionActiveConfigName As String = ""
    ''' <summary>
    ''' Cached settings, Nothing until the first read of vmProgramSettings and again after the
    ''' active solution configuration changes.
    ''' </summary>
    Friend m_vmProgramSettings As ProgramSettings

    ''' <summary>
    ''' When set, this object's Globals take precedence over m_Project in GetProjectProperty and
    ''' SetProjectProperty.
    ''' </summary>
    Private m_SharedProject As Object

    ''' <summary>
    ''' m_Project is taken from the app's ActiveProject at the moment Init runs, not from
    ''' ExtenderObject, so the extender stays tied to whichever project was active when it was
    ''' created.
    ''' </summary>
    Public Sub Init(ByVal VmApp As AddInApp, ByVal ExtenderObject As Object, ByVal ExtenderCookie As Integer, ByVal ExtenderSite As EnvDTE.IExtenderSite)
        m_ExtenderSite = ExtenderSite
        m_SiteCookie = ExtenderCookie
        m_VCProject = ExtenderObject
        m_VmApp = VmApp
        m_Project = VmApp.ActiveProject
    End Sub

    Friend ReadOnly Property AppSettings As AddInToolsOptions
        Get
            Return m_VmApp.AppSettings
        End Get
    End Property

    ''' <summary>
    ''' Lazily builds one ProgramSettings per active solution configuration. Example: if the cache
    ''' was built under "Debug" and the solution now builds "Release", the names differ, the cache
    ''' is dropped, and new settings are created with the section "Configuration.Release". Reading
    ''' this property also records the current configuration name.
    ''' </summary>
    Friend ReadOnly Property vmProgramSettings As ProgramSettings
        Get
            Dim activeConfig As EnvDTE.SolutionConfiguration = m_VmApp.AppObject.Solution.SolutionBuild.ActiveConfiguration
            If m_SolutionActiveConfigName <> activeConfig.Name And m_vmProgramSettings IsNot Nothing Then
                m_vmProgramSettings = Nothing
            End If
            m_SolutionActiveConfigName = activeConfig.Name
            If m_vmProgramSettings IsNot Nothing Then
                Return m_vmProgramSettings
            Else
                Dim sketchName As String = m_VmApp.GetSketchFullName(m_Project)
                ' With no sketch name there is nothing to load settings from, so the caller gets
                ' an exception instead of settings.
                If sketchName = "" Then
                    Throw New Exception("n/a")
                End If
                m_vmProgramSettings = New ProgramSettings(sketchName, "Configuration." & m_SolutionActiveConfigName)
                ' AutoSave is set through the ProgramSettingsReader type, so later changes to
                ' these settings are written out without an explicit save call.
                DirectCast(m_vmProgramSettings, ProgramSettingsReader).AutoSave = True
                Return m_vmProgramSettings
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads a global from the startup project, or the active project if there is none. A missing
    ''' variable is first created as an empty, non-persisting value, so the read returns "" instead
    ''' of failing, and a read leaves the variable defined.
    ''' </summary>
    Friend Function GetStartupProjectProperty(ByVal pname As String) As String
        Dim projGlobals As EnvDTE.Globals = m_VmApp.StartupOrActiveProject.Globals
        If Not projGlobals.VariableExists(pname) Then
            projGlobals.VariableValue(pname) = String.Empty
            projGlobals.VariablePersists(pname) = False
        End If
        Return projGlobals.VariableValue(pname).ToString()
    End Function

    ''' <summary>
    ''' An empty value is marked non-persisting so it is not saved with the project; any other value
    ''' persists. The value is written again after the persist flag is set, so it is stored as well
    ''' as flagged.
    ''' </summary>
    Friend Sub SetStartupProjectProperty(ByVal pname As String, ByVal value As String)
        Dim projGlobals As EnvDTE.Globals = m_VmApp.StartupOrActiveProject.Globals
        projGlobals.VariableValue(pname) = value
        If value = String.Empty Then
            projGlobals.VariablePersists(pname) = False
        Else
            projGlobals.VariablePersists(pname) = True
            projGlobals.VariableValue(pname) = value
        End If
    End Sub

    ''' <summary>
    ''' Same read-with-default pattern as GetStartupProjectProperty, applied to m_SharedProject when
    ''' set, otherwise to the project captured by Init.
    ''' </summary>
    Friend Function GetProjectProperty(ByVal pname As String) As String
        Dim proj As Object
        If m_SharedProject IsNot Nothing Then
            proj = m_SharedProject
        Else
            proj = m_Project
        End If
        ' proj is typed Object, so Globals is resolved late-bound at run time.
        Dim projGlobals As EnvDTE.Globals = proj.Globals
        If Not projGlobals.VariableExists(pname) Then
            projGlobals.VariableValue(pname) = String.Empty
            projGlobals.VariablePersists(pname) = False
        End If
        Return projGlobals.VariableValue(pname).ToString()
    End Function

    ''' <summary>
    ''' Same persist rules as SetStartupProjectProperty: empty values are not persisted, non-empty
    ''' ones are, on the shared project if set, else m_Project.
    ''' </summary>
    Friend Sub SetProjectProperty(ByVal pname As String, ByVal value As String)
        Dim proj As Object
        If m_SharedProject IsNot Nothing Then
            proj = m_SharedProject
        Else
            proj = m_Project
        End If
        Dim projGlobals As EnvDTE.Globals = proj.Globals
        projGlobals.VariableValue(pname) = value
        If value = String.Empty Then
            projGlobals.VariablePersists(pname) = False
        Else
            projGlobals.VariablePersists(pname) = True
            projGlobals.VariableValue(pname) = value
        End If
    End Sub

    ''' <summary>
    ''' Only clears the site fields; everything else waits for Init.
    ''' </summary>
    Public Sub New()
        m_ExtenderSite = Nothing
        m_SiteCookie = 0
    End Sub

    ''' <summary>
    ''' Returns "none" for every name, so no property is filtered from the grid.
    ''' </summary>
    Public Function IsPropertyHidden(ByVal PropertyName As String) As EnvDTE.vsFilterProperties Implements EnvDTE.IFilterProperties.IsPropertyHidden
        Return EnvDTE.vsFilterProperties.vsFilterPropertiesNone
    End Function

    ' Common Serial Port Speeds
    Public Class MicroSerialPortSpeeds
        Inherits StringConverter
        ''' <summary>
        ''' True makes the grid show a drop-down for this property.
        ''' </summary>
        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Common baud rates, kept as strings because the converter is a StringConverter.
        ''' </summary>
        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(New String() {"1200",
                                                                            "2400",
                                                                            "9600",
                                                                            "19200",
                                                                            "28800",
                                                                            "38400",
                                                                            "57600",
                                                                            "74880",
                                                                            "115200",
                                                                            "230400",
                                                                            "250000",
                                                                            "500000",
                                                                            "1000000",
                                                                            "2000000"})
        End Function

        ''' <summary>
        ''' False makes the list suggestions only, so a rate not listed, such as 31250, can still be
        ''' typed in.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Drop-down of transport names for remote debugging. Other text is also accepted, because the
    ''' list is not exclusive.
    ''' </summary>
    Public Class MicroDebugRemoteTransports
        Inherits StringConverter
        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(New String() {"HardwareSerial",
                                                                            "SoftwareSerial",
                                                                            "FastSerial",
                                                                            "Bridge",
                                                                            "Udp"})
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Drop-down offering "None" or "Full" as the debug mode, with free text still allowed.
    ''' </summary>
    Public Class MicroDebugModes
        Inherits StringConverter
        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(New String() {"None",
                                                                            "Full"})
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Lists the serial port names present on this machine.
    ''' </summary>
    Public Class LocalSerialPortsConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            ' GetPortNames is queried each time the values are requested, so the list shows the
            ' ports attached at that moment.
            Return New TypeConverter.StandardValuesCollection(IO.Ports.SerialPort.GetPortNames())
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Fixed list of serial object names on the board side, with free text still allowed.
    ''' </summary>
    Public Class RemoteSerialPortsConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(New String() {"Serial",
                                                                            "Serial1",
                                                                            "Serial2",
                                                                            "Serial3",
                                                                            "Serial4",
                                                                            "Serial5",
                                                                            "SerialUSB",
                                                                            "Console"})
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

End Class

''' <summary>
''' Extender for shared projects. Its code-scope properties are derived from the files beside the
''' project file rather than stored in globals.
''' </summary>
<CLSCompliant(False)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class AddInSharedProjectPropertiesExtender
    Inherits AddInProjectPropertiesExtenderBase
    Implements IAddInSharedProjectPropertiesExtender

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Offers "Project" or "Library" as drop-down values for Compile As.
    ''' </summary>
    Public Class MicroCompileSharedProjectAsTypeConverter
        Inherits StringConverter

        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            Return New TypeConverter.StandardValuesCollection(New String() {"Project",
                                                                            "Library"})
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Checks in order: library.properties beside the project file gives "Arduino Library".
    ''' Otherwise a file name that PlatformProjectHelper recognises gives "Arduino Platform".
    ''' Anything else, including any exception while checking, gives the merge text.
    ''' </summary>
    <Category("Code Scope"),
    Description("Specify how this project is compiled, either as project code for the main project or as an Arduino library, core or platform."),
    DisplayName("Compile As"),
          TypeConverter(GetType(MicroCompileSharedProjectAsTypeConverter))>
    Public ReadOnly Property MicroCompileSharedProjectAs As String
        Get
            Try
                ' ProjectFile is read late-bound from the extended object; failures land in the
                ' empty Catch and fall through to the default.
                Dim dirpath As String = System.IO.Path.GetDirectoryName(m_VCProject.ProjectFile)
                Dim fname As String = System.IO.Path.GetFileName(m_VCProject.ProjectFile)
                If IO.File.Exists(IO.Path.Combine(dirpath, "library.properties")) Then
                    Return "Arduino Library"
                ElseIf PlatformProjectHelper.IsPlatformProjectType(fname) Then
                    Return "Arduino Platform"
                End If
            Catch ex As Exception

            End Try
            Return "Merge With Temp Project Code"
        End Get
    End Property

    ''' <summary>
    ''' The getter reports the library's autoprecompile flag. The setter either restores the
    ''' backed-up library.properties (False) or marks the library as pre-compiled (True).
    ''' </summary>
    <Category("Code Scope"),
    Description(
    "Automatically update this library with a pre-compiled archive file, and amend the library.properties to use this." & vbCrLf &
    "NOTE: When changing board change this to False, then True again to build Archive for new Architecture." & vbCrLf &
    "Archive will not be re-compiled once it is present in the library."),
    DisplayName("Auto Add Pre-Compile")>
    Public Property MicroCompileLibraryCompileAutoArchive As Boolean
        Get
            ' Returns True only when the library built from the project folder reports
            ' autoprecompile as "true"; any exception while loading it gives False.
            Try
                Dim dirpath As String = System.IO.Path.GetDirectoryName(m_VCProject.ProjectFile)
                Dim sl As New TorneZaAPI.SketchLibrary()
                Dim [lib] = sl.create(New DirectoryInfo(dirpath))
                If [lib].autoprecompile = "true" Then
                    Return True
                End If
            Catch e2 As Exception

            End Try
            Return False
        End Get
        Set(value As Boolean)
            ' Turning the setting off copies library.properties.origvm back over
            ' library.properties, if a backup exists. The backup file itself is left in place. A
            ' failed copy is reported in the builder output instead of being thrown.
            Dim dirpath As String
            If Not value Then
                dirpath = System.IO.Path.GetDirectoryName(m_VCProject.ProjectFile)
                If System.IO.File.Exists(System.IO.Path.Combine(dirpath, "library.properties.origvm")) Then
                    Try
                        System.IO.File.Copy(System.IO.Path.Combine(dirpath, "library.properties.origvm"),
                                        System.IO.Path.Combine(dirpath, "library.properties"), True)
                    Catch e2 As Exception
                        m_VmApp.SketchEditor.PostBuilderMessage(String.Format("Error: Auto-Precompile could Not access folder file://{0}",
                                                                              dirpath.Replace("\", "/")))
                        m_VmApp.SketchEditor.PostBuilderMessage(
                        "       Ensure the folder is not Read Only and Visual Studio is running as an Administrator.")
                    End Try
                End If
            End If

            ' Turning the setting on does nothing unless the folder holds library.properties.
            If value Then
                dirpath = System.IO.Path.GetDirectoryName(m_VCProject.ProjectFile)
                Dim fname As String = System.IO.Path.GetFileName(m_VCProject.ProjectFile)
                If System.IO.File.Exists(System.IO.Path.Combine(dirpath, "library.properties")) Then
                    Dim sl As New TorneZaAPI.SketchLibrary
                    Dim [lib] = sl.create(New DirectoryInfo(dirpath))
                    ' Proceeds only when the library is marked neither precompiled nor
                    ' precompiled_full; an already pre-compiled library is left as it is.
                    If (Not [lib].precompiled_full And Not [lib].precompiled) Then
                        ' The last known board supplies the MCU and float flags that locate an
                        ' archive. Without it, a message is posted and the property exits with no
                        ' file change.
                        Dim board As TorneZaAPI.Board = m_VmApp.GetLastSketchProjectBoardIfKnown
                        If board Is Nothing Then
                            m_VmApp.SketchEditor.PostBuilderMessage(String.Format(
                            "Auto-Precompile {0}: Board Not Known, Library Not Updated.",
                            [lib].name))
                            Exit Property
                        End If
                        Dim mcu As String = board.PropertyValue("build.mcu")
                        Dim flag_fpu As String = ""
                        Dim flag_float As String = ""
                        ' Pulls the ABI and FPU names out of build.float_flags. Example:
                        ' "-mfloat-abi=hard -mfpu=fpv4-sp-d16" gives flag_float "hard" and
                        ' flag_fpu "fpv4-sp-d16", so the folder searched besides src/<mcu> is
                        ' src/<mcu>/fpv4-sp-d16-hard.
                        Dim flag_a_fpu As String = board.PropertyValue("build.float_flags")
                        If flag_a_fpu <> "" Then
                            For Each F As String In flag_a_fpu.Split(" "c)
                                If F.StartsWith("-mfloat-abi=") Then
                                    flag_float = F.Replace("-mfloat-abi=", "")
                                End If
                                If F.StartsWith("-mfpu=") Then
                                    flag_fpu = F.Replace("-mfpu=", "")
                                End If
                            Next
                        End If
                        ' Archives are looked for under src/<mcu> of the library folder; if that
                        ' folder is missing, bestlib stays empty.
                        Dim libpath As String = System.IO.Path.Combine(dirpath, "src", mcu)
                        Dim bestlib As String = ""
                        If System.IO.Directory.Exists(libpath) Then
                            Dim dir As New IO.DirectoryInfo(libpath)
                            Dim rootpath As String = libpath
                            ' Walks every file below src/<mcu>. A file counts when it is .a or
                            ' .so, its name starts with "lib", and it sits directly in the MCU
                            ' folder or in the fpu-float subfolder. Matching uses rootpath, fixed
                            ' before the loop, and the last match found wins.
                            For Each nfi As System.IO.FileInfo In dir.GetFiles("*", SearchOption.AllDirectories)
                                If _
                                    (nfi.Extension.ToLower() = ".a" Or nfi.Extension.ToLower() = ".so") And
                                    (nfi.DirectoryName = System.IO.Path.Combine(rootpath) Or
                                     nfi.DirectoryName = System.IO.Path.Combine(rootpath, flag_fpu & "-" & flag_float)) And
                                    nfi.Name.ToLower.StartsWith("lib") Then
                                    bestlib = nfi.FullName
                                End If

                                If nfi.DirectoryName <> libpath Then
                                    libpath = nfi.DirectoryName
                                End If
                            Next
                        End If
                        ' An archive for this architecture exists, so the library is marked fully
                        ' pre-compiled with an empty dot_a_linkage and library.properties is
                        ' rewritten. No .origvm backup is made on this path.
                        If bestlib <> "" Then
                            [lib].dot_a_linkage = ""
                            [lib].precompiled = True
                            [lib].precompiled_full = True
                            [lib].autoprecompile = True
                            m_VmApp.SketchEditor.PostBuilderMessage(
                            String.Format(
                            "Auto-Precompile {0}: Archive Found for Current Architecture, Library Updated to use this Archive.",
                            [lib].name))
                            Try
                                IO.File.WriteAllText(System.IO.Path.Combine(dirpath, "library.properties"),
                                                 [lib].getLibraryPropertiesAsFileContent())
                            Catch e2 As Exception
                                m_VmApp.SketchEditor.PostBuilderMessage(String.Format(
                                "Auto-Precompile {0}: Could Not access folder file://{1}",
                                [lib].name, dirpath.Replace("\", "/")))
                            End Try
                        Else
                            ' No archive yet. The first time, library.properties is copied to
                            ' .origvm and rewritten from the loaded library. Then the pre-compile
                            ' flags are set and the file is written again, so later builds can
                            ' produce the archive.
                            Try
                                If Not System.IO.File.Exists(System.IO.Path.Combine(dirpath, "library.properties.origvm")) Then
                                    System.IO.File.Copy(System.IO.Path.Combine(dirpath, "library.properties"),
                                                    System.IO.Path.Combine(dirpath, "library.properties.origvm"))
                                    IO.File.WriteAllText(System.IO.Path.Combine(dirpath, "library.properties"),
                                                     [lib].getLibraryPropertiesAsFileContent())
                                End If
                                [lib].dot_a_linkage = True
                                [lib].precompiled = True
                                [lib].autoprecompile = True
                                IO.File.WriteAllText(System.IO.Path.Combine(dirpath, "library.properties"),
                                                     [lib].getLibraryPropertiesAsFileContent())
                            Catch e2 As Exception
                                m_VmApp.SketchEditor.PostBuilderMessage(String.Format(
                                                                        "Auto-Precompile {0}: Could Not access folder file://{1}",
                                                                        [lib].name, dirpath.Replace("\", "/")))
                                m_VmApp.SketchEditor.PostBuilderMessage(
                                "Ensure the folder is not Read Only and Visual Studio is running as an Administrator.")
                            End Try
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed at True: code in a shared project always has access to the platform.
    ''' </summary>
    <Category("Code Scope"),
    Description("All code has access to the current platform."), DisplayName("Access Platform")>
    Public ReadOnly Property MicroCompileAccessToPlatform As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True for library projects and for the default case, including exceptions. False only when
    ''' the file name is a platform project type.
    ''' </summary>
    <Category("Code Scope"),
    Description("The code of this project can access all libraries And the current platform."),
    DisplayName("Access Libraries")>
    Public ReadOnly Property MicroCompileAccessToLibraries As Boolean
        Get
            Try
                Dim dirpath As String = System.IO.Path.GetDirectoryName(m_VCProject.ProjectFile)
                Dim fname As String = System.IO.Path.GetFileName(m_VCProject.ProjectFile)
                If System.IO.File.Exists(System.IO.Path.Combine(dirpath, "library.properties")) Then
                    Return True
                ElseIf PlatformProjectHelper.IsPlatformProjectType(fname) Then
                    Return False
                End If
            Catch ex As Exception

            End Try
            Return True
        End Get
    End Property

    ''' <summary>
    ''' False when the folder is a library or the file name is a platform project type. True
    ''' otherwise, including when the check throws.
    ''' </summary>
    <Category("Code Scope"),
    Description("Compiled as project code, access to all libraries And the current platform."),
    DisplayName("Access Project")>
    Public ReadOnly Property MicroCompileAccessToProject As Boolean
        Get
            Try
                Dim dirpath As String = System.IO.Path.GetDirectoryName(m_VCProject.ProjectFile)
                Dim fname As String = System.IO.Path.GetFileName(m_VCProject.ProjectFile)
                If System.IO.File.Exists(System.IO.Path.Combine(dirpath, "library.properties")) Then
                    Return False
                ElseIf PlatformProjectHelper.IsPlatformProjectType(fname) Then
                    Return False
                End If
            Catch ex As Exception

            End Try
            Return True
        End Get
    End Property

End Class
