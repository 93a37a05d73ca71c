/*
 * Holds the package's identifiers as string constants, which can be used where C# needs
 * compile-time values such as attribute arguments, along with a command id and Guid objects parsed
 * from three of those strings.
 */
namespace Visual.Micro.Studio
{
    using System;
    /// <summary>
    /// Helper class that exposes all GUIDs used across VS Package.
    /// </summary>
    internal static class GuidList
    {
        public const string guidVisual_Micro_StudioPkgString = "c2b94433-1774-4242-8062-987a4484f1ed";
        public const string guidVisual_Micro_StudioCmdSetString = "301e87df-4b93-4c75-9387-f1e86d69c556";
        public const string guidVisual_Micro_StudioCmdSetString2 = "D7FEC6D1-0C44-41EF-82FE-C0A56B36AA21";
        public const string guidToolWindowPersistanceString = "a751319d-3e51-454e-abb8-25bd13024495";
        public const string guidVisual_Micro_StudioEditorFactoryString = "e38ad560-2e41-429e-a0dc-2566dcdb2e7a";
        public const string guidDynamicMenuPackageCmdSet = "358BCC05-3706-442B-9BAD-30DFE8770AA2";

        public const uint cmdidMyCommand = 0x7104;

        /// <summary>
        /// These are parsed in the type initializer, so a malformed string would make the first
        /// access to these readonly fields throw a TypeInitializationException, while the const
        /// members, inlined at compile time, stay usable.
        /// </summary>
        public static readonly Guid guidVisual_Micro_StudioCmdSet = new Guid(guidVisual_Micro_StudioCmdSetString);
        public static readonly Guid guidVisual_Micro_StudioCmdSet2 = new Guid(guidVisual_Micro_StudioCmdSetString2);
        public static readonly Guid guidVisual_Micro_StudioEditorFactory = new Guid(guidVisual_Micro_StudioEditorFactoryString);
    };
}
