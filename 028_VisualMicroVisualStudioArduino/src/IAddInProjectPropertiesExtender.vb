''' <summary>
''' Marked non-CLS-compliant because MicroAutoReportFrequency is UInt32.
''' </summary>
<System.CLSCompliant(False)>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInProjectPropertiesExtender
    Inherits IAddInProjectBasePropertiesExtender

    ''' <summary>
    ''' The interface is dual, so early-bound COM clients call members by vtable slot. Keep the
    ''' existing order and add new members only at the end.
    ''' </summary>
    Property MicroDebugRemotePortSpeed As String
    ''' <summary>
    ''' Each property here takes the next vtable slot after MicroDebugRemotePortSpeed, so moving any
    ''' line shifts the slot of every later member.
    ''' </summary>
    Property MicroDebugLocalPort As String
    Property MicroDebugLocalPortSpeed As String
    Property MicroDebugJumpToSource As Boolean
    Property MicroDebugStartUpMessage As String
    ''' <summary>
    ''' Int16 limits the start-up delay to -32768 through 32767; widening the type changes the
    ''' member's COM signature for early-bound clients.
    ''' </summary>
    Property MicroDebugStartUpDelay As Int16
    Property MicroDebugStartUpDelayOrDtrEnabled As Boolean
    Property MicroAutoReportFrequency As UInt32
    ''' <summary>
    ''' The enum comes from the program configuration constants, so COM clients see the property
    ''' through that enum type rather than as a plain integer.
    ''' </summary>
    Property MicroAutoReportFrequencyType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.AutoReportFrequencyType

    Property MicroGlobalAdditionalCompilerCPPFlags As String

    Property MicroGlobalAdditionalCompilerCELFFlags As String

    Property MicroGlobalAdditionalCompilerELF2HEXFlags As String

    ''' <summary>
    ''' The misspelled "Configiration" is also the name that late-bound IDispatch clients look up,
    ''' so correcting it here renames the property for them.
    ''' </summary>
    Property MicroConfigirationDisableOptimizationCore As Boolean

    Property MicroConfigirationDisableOptimizationLibs As Boolean

    Property MicroConfigirationDisableOptimizationProject As Boolean

    Property MicroConfigirationExtraFlagsCore As String

    Property MicroConfigirationExtraFlagsLibs As String

    Property MicroConfigirationExtraFlagsProject As String

End Interface

''' <summary>
''' The project properties that AddInProjectPropertiesExtender implements beyond those of
''' IAddInProjectPropertiesExtender, in the order the class declares them.
''' </summary>
<System.CLSCompliant(False)>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInProjectBasePropertiesExtender
    ''' <summary>
    ''' Declaration order follows AddInProjectPropertiesExtender, as the summary states, so add or
    ''' reorder members in the class and here together to keep this vtable layout in step.
    ''' </summary>
    Property MicroUploadPort As String
    Property MicroDebugEnabled As String
    Property MicroDebugIncludeDisabledBreakpoints As Boolean
    Property MicroDebugValidationSkip As Boolean
    Property MicroDebugRemotePort As String
    Property MicroDebugRemotePinRX As String
    Property MicroDebugRemotePinTX As String
    Property MicroDebugRemoteTransport As String
    Property MicroDebugStartupPause As Boolean
    Property MicroDebugHitCounterType As Global.Visual.Micro.ProgramConfiguration.Constants.DebugConstants.HitCounterType
    ''' <summary>
    ''' Boolean switch paired with the Integer throttle value on the next line; the two are separate
    ''' properties, so setting one does not change the other.
    ''' </summary>
    Property MicroDebugBandWidthThrottleEnabled As Boolean
    Property MicroDebugBandWidthThrottle As Integer
    Property MicroAutoReportAnalogPins As Boolean
    Property MicroAutoReportFreeMemory As Boolean
    Property MicroAutoReportDigitalPins As Boolean
    Property MicroAutoReportI2CScan As Boolean
    Property MicroAutoReportDetailedMemoryUsage As Boolean
    Property MicroAutoReportDisassembledView As Boolean
    Property MicroAutoReportDisassemblySwitches As String
    Property MicroGlobalReCompileLibsOnSourceMacroChange As Boolean
    Property MicroGlobalReCompileLibsOnProjectMacroChange As Boolean
    Property MicroGlobalReCompileIfSourceIsNewer As Boolean
    Property MicroGlobalReCompileCoreOnProjectMacroChange As Boolean
    Property MicroGlobalReCompileLibsOnMcuMacroChange As Boolean
    Property MicroGlobalReCompileCoreOnMcuMacroChange As Boolean
    Property MicroAutoDiscoverIncludes As Boolean
    Property MicroAutoDiscoverIncludesShallow As Boolean
    Property MicroGlobalAutoGenPrototypes As Boolean
    Property MicroGlobalPreProcs As String
    Property MicroGlobalAdditionalCompilerFlags As String
    Property MicroGlobalAdditionalCompilerCFlags As String
    Property MicroGlobalAdditionalCompilerSFlags As String
    Property MicroGlobalAdditionalCompilerARFlags As String
    Property MicroGlobalAdditionalCompilerEEPFlags As String
    Property MicroConfigurationAdditionalPreProcessor As String
    Property MicroConfigurationAdditionalCompilerFlags As String
    ''' <summary>
    ''' Typed Integer rather than Boolean, unlike the other switch-like debug settings in this
    ''' interface.
    ''' </summary>
    Property MicroConfigurationDefineDebugConstant As Integer
End Interface

''' <summary>Shared (library) project node; its properties are read through IDispatch.</summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInSharedProjectPropertiesExtender
End Interface

<System.CLSCompliant(False)>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInCppFileNodePropertiesExtender
    ''' <summary>
    ''' The cookie and IExtenderSite are the values EnvDTE gives an extender provider, so an
    ''' implementation can keep them and later identify itself to the site.
    ''' </summary>
    Sub Init(ByVal VmApp As AddInApp, ByVal ExtenderObject As Object, ByVal ExtenderCookie As Integer, ByVal ExtenderSite As EnvDTE.IExtenderSite)
End Interface

<System.CLSCompliant(False)>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAddInCppFolderNodePropertiesExtender
    ''' <summary>
    ''' Same Init signature as the file-node extender, so a caller can set up folder and file
    ''' extenders with the same four arguments.
    ''' </summary>
    Sub Init(ByVal VmApp As AddInApp, ByVal ExtenderObject As Object, ByVal ExtenderCookie As Integer, ByVal ExtenderSite As EnvDTE.IExtenderSite)
    ''' <summary>
    ''' Folder nodes expose only this one property beyond Init; file nodes declare no properties at
    ''' all.
    ''' </summary>
    Property MicroCacheLibrarySearchUntilRebuildOrChange As Boolean
End Interface
