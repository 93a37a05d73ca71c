/*
 * Exposes the project's strongly typed properties through MEF and builds VisualMicroDebugger
 * property objects from them. It can build them asynchronously from freshly fetched property page
 * catalogs or synchronously from a cached catalog snapshot. The constructors only pass their
 * arguments to the base class. The async path hands this instance to a static continuation as task
 * state, and the snapshot path can reject a snapshot built for another project version.
 */
using Microsoft.VisualStudio.ProjectSystem;
using Microsoft.VisualStudio.ProjectSystem.Properties;
using System;
using System.ComponentModel.Composition;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Threading.Tasks;

namespace Visual.Micro.Studio
{
    /// <summary>
    /// Provides properties using strongly-typed accessors for the project. Property value changes are persisted in the project file.
    /// </summary>
    [Export]
    internal class ProjectProperties : StronglyTypedPropertyAccess
    {
        /// <summary>
        /// MEF calls this constructor for the export and supplies only the configured project.
        /// </summary>
        [ImportingConstructor]
        public ProjectProperties(ConfiguredProject configuredProject) : base(configuredProject)
        {

        }

        public ProjectProperties(ConfiguredProject configuredProject, string file, string itemType, string itemName) : base(configuredProject, file, itemType, itemName)
        {

        }

        public ProjectProperties(ConfiguredProject configuredProject, IProjectPropertiesContext projectPropertiesContext) : base(configuredProject, projectPropertiesContext)
        {

        }

        public ProjectProperties(ConfiguredProject configuredProject, UnconfiguredProject unconfiguredProject) : base(configuredProject, unconfiguredProject)
        {

        }

        /// <summary>
        /// One static delegate is reused on every call, and the instance reaches it through the
        /// continuation's state argument instead of a captured closure.
        /// </summary>
        private static Func<Task<System.Collections.Immutable.IImmutableDictionary<string, IPropertyPagesCatalog>>, object, VisualMicroDebugger> CreateVisualMicroDebuggerPropertiesDelegate = CreateVisualMicroDebuggerProperties;

        private static VisualMicroDebugger CreateVisualMicroDebuggerProperties(Task<System.Collections.Immutable.IImmutableDictionary<string, IPropertyPagesCatalog>> namedCatalogs, object state)
        {
            ProjectProperties instance = (ProjectProperties)state;
            // Result is read only after the catalogs task has finished, so it does not block; if
            // that task faulted, Result rethrows and the returned task faults as well.
            return new VisualMicroDebugger(instance.ConfiguredProject, namedCatalogs.Result, PropertyPageContexts.Project, instance.File, instance.ItemType, instance.ItemName);
        }

        internal Task<VisualMicroDebugger> GetVisualMicroDebuggerPropertiesAsync()
        {
            // ExecuteSynchronously lets the continuation run on the thread that completes the
            // catalog fetch, and CancellationToken.None means it is never skipped.
            return this.GetNamedCatalogsAsync()
                .ContinueWith(
                    CreateVisualMicroDebuggerPropertiesDelegate,
                    state: this,
                    cancellationToken: CancellationToken.None,
                    continuationOptions: TaskContinuationOptions.ExecuteSynchronously,
                    scheduler: TaskScheduler.Default);
        }

        /// <summary>
        /// Gets the current cached <see cref="VisualMicroDebugger"/> properties snapshot.
        /// </summary>
        internal bool TryGetCurrentVisualMicroDebuggerPropertiesSnapshot(out VisualMicroDebugger snapshot, bool requiredToMatchProjectVersion = true)
        {
            snapshot = null;
            
            if (this.TryGetCurrentCatalogSnapshot(out var cs))
            {
                if (requiredToMatchProjectVersion)
                {
                    // A cached catalog whose source version differs from the current project
                    // version is rejected and snapshot stays null; passing false accepts it
                    // anyway.
                    if (this.ConfiguredProject.ProjectVersion.CompareTo(cs.DataSourceVersions[ProjectDataSources.ConfiguredProjectVersion]) != 0)
                        return false;
                }

                // The rule is looked up by the name VisualMicroDebugger in the project context; if
                // no rule is found the method falls through and returns false.
                var r = this.GetSnapshotRule(cs.Value, PropertyPageContexts.Project, nameof(VisualMicroDebugger));
                if (r != null)
                {
                    snapshot = new VisualMicroDebugger(r, this.ConfiguredProject);
                    return true;
                }
            }

            return false;
        }
    }
}
