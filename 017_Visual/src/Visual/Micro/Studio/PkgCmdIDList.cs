/*
 * Collects the numeric identifiers for the package's menus, menu groups, toolbars, toolbar groups,
 * submenus and commands as constants. The values fall into bands by kind: menus and menu groups in
 * 0x1020–0x1037, toolbars in 0x2021–0x2032, toolbar groups from 0x2101, submenu ids in
 * 0x2301–0x2508, and commands from 0x100 to 0x145e. Because each member is const, its value is
 * copied into the reading code at compile time, so changing one means rebuilding every user.
 */
namespace Visual.Micro.Studio
{
    /// <summary>
    /// Helper class that encapsulates all CommandIDs uses across VS Package.
    /// </summary>
    internal static class PkgCmdIDList
    {
        /// <summary>
        /// These are hex literals: 0x1020 is 4128 in decimal, and this block goes from 0x1029
        /// straight to 0x1030 because hex digits A to F come after 9.
        /// </summary>
        public const int IDM_MENU_VISUALMICRO = 0x1020;
        public const int IDM_MENU_TOOLS = 0x1021;
        public const int IDM_MENU_GROUP_VISUALMICRO = 0x1022;
        public const int IDM_MENU_GROUP_FILE_NEW = 0x1025;
        public const int IDM_MENU_GROUP_FILE_OPEN = 0x1026;
        public const int IDM_MENU_GROUP_PROJECT = 0x1027;
        public const int IDM_MENU_GROUP_TOOLS = 0x1028;
        public const int IDM_MENU_GROUP_HELP = 0x1029;
        public const int IDM_MENU_GROUP_VIEW = 0x1030;
        public const int IDM_MENU_GROUP_BOARD_OPTIONS = 0x1031;
        public const int IDM_MENU_GROUP_LIBRARIES = 0x1032;
        public const int IDM_MENU_GROUP_PROGRAMMER = 0x1033;
        public const int IDM_MENU_GROUP_WINDOW = 0x1033;
        public const int IDM_MENU_GROUP_SERIAL_OTHER = 0x1034;
        public const int IDM_MENU_GROUP_VIEW_SETTINGS = 0x1035;
        public const int IDM_MENU_GROUP_FILE = 0x1036;
        public const int IDM_MENU_GROUP_VISUALMICRO_EXPLORER = 0x1037;
        /// <summary>
        /// Toolbar ids run from 0x2021 to 0x2026 and then resume at 0x2031 for the two later bars.
        /// </summary>
        public const int IDM_BAR_BOARDS = 0x2021;
        public const int IDM_BAR_SERIAL = 0x2022;
        public const int IDM_BAR_LIBRARY = 0x2023;
        public const int IDM_BAR_SIMPLE = 0x2024;
        public const int IDM_BAR_PROGRAMMER = 0x2025;
        public const int IDM_BAR_BOARD_OPTIONS = 0x2026;
        public const int IDM_BAR_VM_MINI = 0x2031;
        public const int IDM_BAR_BOARD_DEBUG_OPTIONS = 0x2032;
        /// <summary>
        /// Toolbar content groups have their own 0x21xx band: 0x2101–0x2105, then 0x2114–0x2117 for
        /// IDM_BAR_GROUP_SIMPLE1 to IDM_BAR_GROUP_SIMPLE4.
        /// </summary>
        public const int IDM_BAR_GROUP_BOARDS = 0x2101;
        public const int IDM_BAR_GROUP_SERIAL = 0x2102;
        public const int IDM_BAR_GROUP_LIBRARY_ADD = 0x2103;
        public const int IDM_BAR_GROUP_LIBRARY_MISC = 0x2104;
        public const int IDM_BAR_GROUP_PROGRAMMER = 0x2105;
        public const int IDM_BAR_GROUP_SIMPLE1 = 0x2114;
        public const int IDM_BAR_GROUP_SIMPLE2 = 0x2115;
        public const int IDM_BAR_GROUP_SIMPLE3 = 0x2116;
        public const int IDM_BAR_GROUP_SIMPLE4 = 0x2117;
        /// <summary>
        /// The Tools menu item group and the submenu and group ids below use 0x2301 and
        /// 0x2505–0x2508, outside the toolbar bands above.
        /// </summary>
        public const int IDM_MENU_TOOLS_ITEMGROUP= 0x2301;
        public const int IDM_SUBMENU_LIBRARY_SELECTOR= 0x2505;
        public const int IDG_SUBMENU_LIBRARY_SELECTOR= 0x2506;
        public const int IDG_VISUALMICRO_SKETCH = 0x2507;
        public const int IDM_SUBMENU_ADD_SOURCE_CODE = 0x2508;

        /// <summary>
        /// From here the command ids are declared uint rather than int, so one of these needs an
        /// explicit cast where an int is expected.
        /// </summary>
        public const uint cmdidToolsVisualMicro = 0x100;
        public const uint cmdidSerialMonitor = 0x101;

        /// <summary>
        /// Most list commands pair a list id with an Items id one higher, for example
        /// cmdidBoardsList 0x103 and cmdidBoardsListItems 0x104.
        /// </summary>
        public const uint cmdidBoardsList = 0x103;
        public const uint cmdidBoardsListItems = 0x104;
        public const uint cmdidMcuAppsList = 0x111;
        public const uint cmdidMcuAppsListItems = 0x112;
        public const uint cmdidSerialPortsList = 0x113;
        public const uint cmdidSerialPortsListItems = 0x114;
        public const uint cmdidOtherSerialPortsList = 0x115;
        public const uint cmdidOtherSerialPortsListItems = 0x116;
        public const uint cmdidProgrammersList = 0x117;
        public const uint cmdidProgrammersListItems = 0x118;
        public const uint cmdidLibraryList = 0x119;
        public const uint cmdidLibraryListItems = 0x120;
        public const uint cmdidCoreLibraryList = 0x121;
        public const uint cmdidCoreLibraryListItems = 0x122;
        public const uint cmdidUserLibraryList = 0x123;
        public const uint cmdidUserLibraryListItems = 0x124;
        public const uint cmdidHardwareLibraryList = 0x125;
        public const uint cmdidHardwareLibraryListItems = 0x126;
        /// <summary>
        /// Board option lists start at 0x200 and board debug option lists at 0x2C8, which is 712 in
        /// decimal.
        /// </summary>
        public const uint cmdidBoardOption1 = 0x200;
        public const uint cmdidBoardOption1Items = 0x201;
        public const uint cmdidBoardDebugOption1 = 0x2C8;
        public const uint cmdidBoardDebugOption1Items = 0x2C9;
        /// <summary>
        /// Debug port and speed lists take 0x320–0x329, again as list and Items pairs.
        /// </summary>
        public const uint cmdidDebugLocalPortsList = 0x320;
        public const uint cmdidDebugLocalPortsListItems = 0x321;
        public const uint cmdidDebugRemotePortsList = 0x322;
        public const uint cmdidDebugRemotePortsListItems = 0x323;
        public const uint cmdidDebugLocalSpeedList = 0x324;
        public const uint cmdidDebugLocalSpeedItems = 0x325;
        public const uint cmdidDebugRemoteSpeedList = 0x326;
        public const uint cmdidDebugRemoteSpeedItems = 0x327;
        public const uint cmdidHwDebugLocalPortsList = 0x328;
        public const uint cmdidHwDebugLocalPortsListItems = 0x329;
        /// <summary>
        /// Commands for the solution, tools, sketch and add-item menus are int constants, numbered
        /// upward from 0x1392.
        /// </summary>
        public const int cmdidSolutionNewArduinoSketch = 0x1392;
        public const int cmdidSolutionOpenArduinoSketch = 0x1393;
        public const int cmdidSolutionAddExistingArduinoSketch = 0x1394;
        public const int cmdidToolsProgrammerList = 0x1451;
        public const int cmdidToolsSetUploadUsingProgrammer = 0x1452;
        public const int cmdidToolsBurnBootloader = 0x1453;
        public const int cmdidToolsReloadCurrentCore = 0x1454;
        public const int cmdidToolsConfigurationManager = 0x1455;
        public const int cmdidToolsAutoHideBoardsBarUI = 0x1456;
        public const int cmdidToolsAutoHideSerialBarUI = 0x1457;
        public const int cmdidToolsPlatformExplorer = 0x1458;
        public const int cmdidVisualMicroHome = 0x1459;
        public const int cmdidVisualMicroHelp = 0x145a;
        public const int cmdidSketchUploadLastBuild = 0x145b;
        public const int cmdidSketchUploadWwwFiles = 0x145c;
        public const int cmdidStandardAddItemImportAllFiles = 0x145d;
        public const int cmdidStandardAddItemShowAllFiles = 0x145e;
        /// <summary>
        /// Values resume at 0x1397 after the 0x1451–0x145e run, so the order of declaration does
        /// not follow numeric order. Check a new id against the whole list, not only the entries
        /// next to it.
        /// </summary>
        public const int cmdidSolutionNewArduinoSketchFileMenu = 0x1397;
        public const int cmdidSolutionOpenArduinoSketchFileMenu = 0x1398;
        public const int cmdidStandardAddItemArduinoCode = 0x1399;
        public const int cmdidStandardAddItemArduinoCCode = 0x139a;
        public const int cmdidStandardAddItemArduinoCppCode = 0x139b;
        public const int cmdidToolsDefaultDebugBreakPause = 0x139c;
        public const int cmdidToolsCompilerWarnings = 0x139d;
        public const int cmdidToolsVerboseMessages = 0x139e;
        public const int cmdidToolsTutorialMode = 0x139f;
        public const int cmdidToolsAlwaysUseDebugger = 0x13a0;
        public const int cmdidToolsBUYUpgrade = 0x13a1;
        public const int cmdidToolsActiveDebugState = 0x13a2;
        public const int cmdidSketchCompileUpload = 0x13a3;
        public const int cmdidSketchCompile = 0x13a4;
        public const int cmdidToolsInstallLibraryFromZip = 0x13a5;
        public const int cmdidStandardAddItemLibsMenuArduino = 0x13a6;
        public const int cmdidStandardAddItemLibsMenuUser = 0x13a7;
        public const int cmdidStandardAddItemArduino = 0x13a8;
        public const int cmdidStandardAddItemLibsMenu = 0x13a9;
        public const int cmdidStandardAddItemArduinoCppClass = 0x13aa;
        public const int cmdidVisualMicroResetOldUI = 0x13ab;
        public const int cmdidStandardAddItemArduinoLocalLibrary = 0x13ac;
        public const int cmdidToolsLibsMenuRefresh = 0x13ad;
        public const int cmdidViewVMProjectProperties = 0x13ae;
        public const int cmdidToolsActiveDebugContinue = 0x13af;
        public const int cmdidSketchRebuild = 0x13b0;
        public const int cmdidCreateNewProjectBoardTXT = 0x13b2;
        public const int cmdidStandardAddExistingCore = 0x13b3;
        public const int cmdidToolsDefaultDebugFullSpeedNoThrottle = 0x13b4;

        /// <summary>
        /// The trial-state upgrade commands take 0x1405 and 0x1406, between the 0x13b4 and 0x1451
        /// runs.
        /// </summary>
        public const int cmdidToolsBUYUpgradeTrialMode = 0x1405;
        public const int cmdidToolsBUYUpgradeTrialEnded = 0x1406;

        public const int cmdidViewVMProjectConvertToLinuxIntellisense = 0x1407;
        /// <summary>
        /// The deep discovery settings pair a list id with an Items id one higher: 0x140A/0x140B,
        /// 0x140C/0x140D and 0x140E/0x140F.
        /// </summary>
        public const int cmdidSketchDeepIncludeDiscovery = 0x140A;
        public const int cmdidSketchDeepIncludeDiscoveryItems = 0x140B;
        public const int cmdidSketchDeepLibInLib = 0x140C;
        public const int cmdidSketchDeepLibInLibItems = 0x140D;
        public const int cmdidSketchDeepLibInSketch = 0x140E;
        public const int cmdidSketchDeepLibInSketchItems = 0x140F;
        public const int cmdidSketchAnalyseCompile = 0x1410;
        /// <summary>
        /// The portable-solution command and its Create step take the last two ids of this run,
        /// 0x1411 and 0x1412.
        /// </summary>
        public const int cmdidSolutionNewArduinoPortableSolution = 0x1411;
        public const int cmdidSolutionNewArduinoPortableSolutionCreate = 0x1412;

        public static int getId(string name) 
        {
            return 0;
        }

    };
}
