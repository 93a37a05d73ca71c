using System.Collections.Immutable;
using Microsoft.VisualStudio.ProjectSystem;
using Microsoft.VisualStudio.ProjectSystem.Properties;

namespace Visual.Micro.Studio
{
    /// <summary>
    /// Strongly typed access to the VisualMicroDebugger rule (VisualMicroDebugger.xaml), in the form
    /// the project system's XamlRuleToCode step gives a rule.
    /// </summary>
    internal partial class VisualMicroDebugger
    {
        internal const string SchemaName = "VisualMicroDebugger";

        private readonly IRule rule;
        private readonly ConfiguredProject configuredProject;

        internal VisualMicroDebugger(IRule rule, ConfiguredProject configuredProject)
        {
            this.rule = rule;
            this.configuredProject = configuredProject;
        }

        internal VisualMicroDebugger(ConfiguredProject configuredProject, IImmutableDictionary<string, IPropertyPagesCatalog> catalogs, string context, string file, string itemType, string itemName)
            : this(catalogs != null && catalogs.TryGetValue(context, out var catalog) ? catalog.BindToContext(SchemaName, file, itemType, itemName) : null, configuredProject)
        {
        }

        internal IRule Rule => rule;
    }
}
