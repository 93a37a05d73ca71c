/*
 * Models one platform entry of a package index as Newtonsoft.Json deserializes it, along with the
 * target-package and target-platform objects built from such entries. A ContributedPlatform
 * carries a name, category, architecture, board list and references to tools, discoverers and
 * monitors. Once setParentPackage links it to its owning package, the resolve methods turn those
 * references into ContributedTool objects, looking first in the parent package and then in all
 * packages. OnlineHelp, asFilterString and info read the parent package, so that link must be set
 * before they are used. ContributedTargetPlatform ties itself to its ContributedPlatform through
 * TargetPlatform when it is constructed, and ContributedTargetPackage keeps target platforms keyed
 * by id.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.Processing.Sketch.JsonHelpers;


namespace Visual.Micro.ContentAPI.contributions.packages
{
    public class ContributedPlatform : DownloadableContribution
    {
        /// <summary>
        /// "architecture":"avr", // Architecture Name of the platform
        /// "name":"Arduino AVR Boards", // Full Name of the platform, will be showed in IDE's boards menu
        /// "category":"Arduino", // Category of the platform, will be showed in IDE's boards menu
        /// </summary>
        [JsonProperty(PropertyName = "help", Required = Required.Default)] //we don't want a default help:{} when publishing platform.json
        private ContributedHelp help;
        /// <summary>
        /// Plain JSON values; Category feeds ContributionsIndex.fillCategories, and all three
        /// appear in asFilterString and info.
        /// </summary>
        public string Name;
        public string Category;
        public string Architecture;

        /// <summary>
        /// Tools required by this platform
        /// "toolsDependencies":[
        ///     {"packager":"arduino", "name":"avrdude", "version":"5.11.1492072106"},
        ///     {"packager":"arduino", "name":"arduinoOTA", "version":"1.1.1"},
        ///     {"packager":"arduino", "name":"avr-gcc", "version":"4.8.1-arduino5"},
        ///     {"packager":"arduino", "name":"arduino-preprocessor", "version":"1.0.0"}
        ///     ],
        /// </summary>
        [JsonConverter(typeof(SingleOrArrayConverter<ContributedToolReference>))]
        public List<ContributedToolReference> ToolsDependencies;


        /// <summary>
        /// Boards that can be configured for this platform
        /// "boards":[
        ///     {"name":"Arduino Uno"},
        ///     {"name":"Arduino Yun"},
        ///     {"name":"Arduino Yun Mini"},
        ///     {"name":"Arduino Industrial 101"},
        ///     {"name":"Arduino Leonardo"},
        ///     {"name":"Arduino Leonardo ETH"},
        ///     {"name":"Arduino/Genuino Micro"},
        ///     {"name":"Arduino Esplora"},
        ///     {"name":"Arduino Mega or Mega 2560"},
        ///     {"name":"Arduino Mega ADK"},
        ///     {"name":"Arduino Nano"}
        ///     ],
        /// </summary>
        [JsonConverter(typeof(SingleOrArrayConverter<ContributedBoard>))]
        public List<ContributedBoard> Boards;

        /// <summary>
        /// dependencies required for discoverytextal of the platform
        /// </summary>
        [JsonConverter(typeof(SingleOrArrayConverter<ContributedDiscovererReference>))]
        public List<ContributedDiscovererReference> DiscoveryDependencies;

        /// <summary>
        /// dependencies required for monitoring the platform
        /// </summary>
        [JsonConverter(typeof(SingleOrArrayConverter<ContributedMonitorReference>))]
        public List<ContributedMonitorReference> MonitorDependencies;

        /// <summary>
        /// Falls back from the platform's own help.online to the parent package's OnlineHelp, then
        /// to an empty string. Example: with no help block and a package OnlineHelp of "x", the
        /// result is "x". Reaching the fallback dereferences getParentPackage(), so
        /// setParentPackage must have run first. A null package OnlineHelp is not equal to "" and
        /// is returned as null.
        /// </summary>
        public string OnlineHelp
        {
            get
            {
                if (help != null && !string.IsNullOrEmpty(help.online)) return help.online;
                else
                    if (getParentPackage().OnlineHelp != "") return getParentPackage().OnlineHelp;///inherit from package
            return "";
            }
        }
        /// <summary>
        /// Back-link to the target platform built from this entry; null until a
        /// ContributedTargetPlatform constructor assigns it.
        /// </summary>
        ContributedTargetPlatform targetPlaform;
        public ContributedTargetPlatform TargetPlatform
        {
            get
            {
                return targetPlaform;
            }
            internal set
            {
                targetPlaform = value;
            }
        }
        /// <summary>
        /// Appends each board name followed by the separator, then trims. Example: boards Uno and
        /// Nano with ", " give "Uno, Nano, ", which becomes "Uno, Nano". Boards must not be null
        /// here, unlike in asFilterString.
        /// </summary>
        public string getBoardsListAsString(string sep) {
            StringWriter ret =new StringWriter();
            foreach (ContributedBoard b in Boards)
            {
                ret.Write(b.Name);
                ret.Write(sep);
            }
            // Trim removes every character of sep from both ends, so a first or last board name
            // that begins or ends with one of those characters loses it as well.
            return ret.ToString().Trim(sep.ToCharArray());
        }
        /// <summary>
        /// Resolution caches stay null until the matching resolve method first runs, which lets the
        /// getters tell "never resolved" (null) apart from "resolved to nothing" (an empty list).
        /// </summary>
        Dictionary<string, ContributedTool> resolvedToolsByName = null;
        List<ContributedTool> resolvedTools = null;
        List<ContributedTool> ownedResolvedTools = null;
        Dictionary<string, ContributedTool> resolvedDiscoverersByName = null;
        List<ContributedTool> resolvedDiscoverers = null;
        List<ContributedTool> ownedResolvedDiscoverers = null;
        Dictionary<string, ContributedTool> resolvedMonitorsByName = null;
        List<ContributedTool> resolvedMonitors = null;
        List<ContributedTool> ownedResolvedMonitors = null;

        /// <summary>
        /// Stores the application in the inherited mcuApp member; JSON fields are filled in
        /// afterwards by deserialization.
        /// </summary>
        public ContributedPlatform(MCUApplication _mcuApp)
        {
            mcuApp = _mcuApp;
        }
        /// <summary>
        /// Each getter returns a new list so callers cannot alter the cached one, but the
        /// ContributedTool objects inside are shared.
        /// </summary>
        public List<ContributedTool> getOwnedResolvedTools()
        { return ownedResolvedTools == null ? null : new List<ContributedTool>(ownedResolvedTools); }

        public List<ContributedTool> getResolvedTools()
        {  return resolvedTools==null?null: new List<ContributedTool>(resolvedTools); }
        public List<ContributedTool> getOwnedResolvedDiscoverers()
        { return ownedResolvedDiscoverers==null?null:new List<ContributedTool>(ownedResolvedDiscoverers); }
        public List<ContributedTool> getOwnedResolvedMonitors()
        { return ownedResolvedMonitors == null ? null : new List<ContributedTool>(ownedResolvedMonitors); }

        /// <summary>
        /// Resolves every ToolsDependencies reference into a ContributedTool and adds the hits to
        /// resolvedTools.
        /// </summary>
        public void resolveToolsDependencies(List<ContributedPackage > packages)
        {
            // The lists are created only on the first call and never cleared, so a later call
            // appends the same tools again after the earlier ones.
            if (resolvedTools==null)
            {
                resolvedToolsByName =  new Dictionary<string, ContributedTool>();
                resolvedTools = new List<ContributedTool>();
                ownedResolvedTools = new List<ContributedTool>();
            }
            if (ToolsDependencies != null)
            foreach (ContributedToolReference tr in ToolsDependencies)
            {
                ContributedTool t = null;
                try
                {
                    // The parent package is searched first, so its match takes precedence over a
                    // match elsewhere; any exception is treated as not found.
                    t = tr.resolve(parentPackage);
                }  catch { }
                try
                {
                if (t == null)
                {
                    // The whole package list is searched only when the parent lookup returned null
                    // or threw.
                    t = tr.resolve(packages);
                }
                }
                catch { }
                try
                {
                    // Unresolved references are dropped without notice, so resolvedTools can be
                    // shorter than ToolsDependencies.
                    if (t == null)
                    {
                    }
                    else
                    {
                        resolvedTools.Add(t);
                    }
                }
                catch { }
            }
            // Rebuilt as a copy after each call, so the owned list always mirrors resolvedTools.
            ownedResolvedTools = new List<ContributedTool>(resolvedTools);
        }
        public void resolveDiscovererDependencies(List<ContributedPackage> packages)
        {
            if (resolvedDiscoverers == null)
            {
                resolvedDiscoverersByName = new Dictionary<string, ContributedTool>();
                resolvedDiscoverers = new List<ContributedTool>();
                ownedResolvedDiscoverers = new List<ContributedTool>();
            }
            // Unlike the tools method, this returns early when no discovery dependencies are
            // declared, leaving the owned list unchanged.
            if (DiscoveryDependencies == null) return;
            // Uses the same two-step lookup as for tools: the parent package, then all packages,
            // ignoring exceptions and skipping misses.
            foreach (ContributedDiscovererReference tr in DiscoveryDependencies)
            {
                ContributedTool t = null;
                try
                {
                    t = tr.resolve(parentPackage);
                }
                catch { }
                try
                {
                    if (t == null)
                    {
                        t = tr.resolve(packages);
                    }
                }
                catch { }
                try
                {
                    if (t == null)
                    {
                    }
                    else
                    {
                        resolvedDiscoverers.Add(t);
                    }
                }
                catch { }
            }
            ownedResolvedDiscoverers = new List<ContributedTool>(resolvedDiscoverers);
        }
        /// <summary>
        /// Mirrors resolveDiscovererDependencies for MonitorDependencies, filling resolvedMonitors
        /// and ownedResolvedMonitors.
        /// </summary>
        public void resolveMonitorDependencies(List<ContributedPackage> packages)
        {
            if (resolvedMonitors == null)
            {
                resolvedMonitorsByName = new Dictionary<string, ContributedTool>();
                resolvedMonitors = new List<ContributedTool>();
                ownedResolvedMonitors = new List<ContributedTool>();
            }
            if (MonitorDependencies == null) return;
            foreach (ContributedMonitorReference tr in MonitorDependencies)
            {
                ContributedTool t = null;
                try
                {
                    t = tr.resolve(parentPackage);
                }
                catch { }
                try
                {
                    if (t == null)
                    {
                        t = tr.resolve(packages);
                    }
                }
                catch { }
                try
                {
                    if (t == null)
                    {
                    }
                    else
                    {
                        resolvedMonitors.Add(t);
                    }
                }
                catch { }
            }
            ownedResolvedMonitors = new List<ContributedTool>(resolvedMonitors);
        }
        /// <summary>
        /// The owning package is passed to the resolve methods and dereferenced by OnlineHelp's
        /// fallback, asFilterString and info.
        /// </summary>
        ContributedPackage parentPackage;
        public ContributedPackage getParentPackage()
        {
            return parentPackage;
        }
        public void setParentPackage(ContributedPackage parentPackage)
        {
            this.parentPackage = parentPackage;
        }

        string _filterStrCache;
        /// <summary>
        /// Builds one lowercased text of name, installed description, package name, maintainer and
        /// email, category, architecture with version, tool references and board names. Board names
        /// are joined with no separator, so Uno and Nano end the text as "unonano".
        /// </summary>
        public string asFilterString()
        {
            // The cache is only written here and never reset, so later changes to installation
            // state or fields are not reflected. An empty result would be rebuilt on every call.
            if (!string.IsNullOrEmpty(_filterStrCache)) return _filterStrCache;
            string s = "";
            ContributedPlatform platf = this;
            s += platf.Name;
            if (platf.isInstalled())
            {
                s += @"
                    " + platf.ToString();
            }
            s += getParentPackage().Name + "\n";
            s += getParentPackage().Maintainer + getParentPackage().Email + "\n";
            s += platf.Category;
            s += platf.Architecture + " " + getParsedVersion() + "\n";
            if (platf.ToolsDependencies != null)
                foreach (ContributedToolReference tr in platf.ToolsDependencies)
                { s += tr.Name + " " + tr.Version + "\n"; }
            if (platf.Boards != null)
                foreach (ContributedBoard b in platf.Boards) s += b.Name;
            _filterStrCache = s.ToLower();
            return _filterStrCache;
        }

        /// <summary>
        /// Produces a labelled, uncached, multi-line description with the same pieces as
        /// asFilterString; each tool dependency and each board gets its own line.
        /// </summary>
        public string info()
        {

            string s;
            s = "";
            ContributedPlatform platf = this;
            s += "Plaform   : name         : " + platf.Name;
            if (platf.isInstalled())
            {
                s += @"
                    " + platf.ToString();
            }
            // No newline follows the name or the installed description, so the package-name label
            // continues on that same line.
            s += "                    Package name      : " + getParentPackage().Name + "\n";
            s += "                    maintaner : " + getParentPackage().Maintainer + " (" + getParentPackage().Email + ")\n";
            s += "\n                    category     : " + platf.Category;
            s += "\n                    architecture : " + platf.Architecture + " " + getParsedVersion() + "\n";
            if (platf.ToolsDependencies != null)
                foreach (ContributedToolReference tr in platf.ToolsDependencies)
                { s += "                    tool dep     : " + tr.Name + " " + tr.Version + "\n"; }
            if (platf.Boards != null)
                foreach (ContributedBoard b in platf.Boards) s += "                    board        : " + b.Name + "\n";

            return s;
        }
        /// <summary>
        /// Both forms give Name(version base-description). Example: Name "AVR" and parsed version
        /// "1.2.3" give "AVR(1.2.3 " plus base.toString() plus ")".
        /// </summary>
        public override string ToString()
        {
            return toString();
        }
        public string toString()
        {
            return Name + "(" + getParsedVersion() + " " + base.toString() + ")";
        }

    }
    /// <summary>
    /// A target package is identified by an id that also becomes its Name. Platforms live in the
    /// inherited _platforms dictionary, keyed by each platform's getId().
    /// </summary>
    public class ContributedTargetPackage : MCUTargetPackage
    {
        private string id;
        public ContributedTargetPackage(string _id)
        {
            id = _id;
            Name = _id;
            _platforms = new Dictionary<string, MCUTargetPlatform>();
        }
        /// <summary>
        /// Dictionary.Add throws ArgumentException when a platform with the same id is already
        /// present.
        /// </summary>
        internal void addPlatform(MCUTargetPlatform p)
        {
            _platforms.Add(p.getId(), p);
        }
        /// <summary>
        /// Removing an id that is not present does nothing.
        /// </summary>
        internal void removePlatform(string pName)
        {
            _platforms.Remove(pName);
        }
        internal bool hasPlatforms()
        {
            return _platforms.Count > 0;
        }
        public string getId()
        {
            return id;
        }
        /// <summary>
        /// Returns the live dictionary, so caller changes affect this package; platforms() returns
        /// a copied list instead.
        /// </summary>
        public Dictionary<string, MCUTargetPlatform> getPlatforms()
        {
            return _platforms;
        }
        public List<MCUTargetPlatform> platforms()
        {
            return new List<MCUTargetPlatform>(_platforms.Values);
        }

        /// <summary>
        /// The indexer throws KeyNotFoundException for an unknown platform id.
        /// </summary>
        public MCUTargetPlatform get(string platform)
        {
            return _platforms[platform];
        }
        /// <summary>
        /// Matches by id only, so a different object with the same id counts as present.
        /// </summary>
        public bool hasPlatform(MCUTargetPlatform platform)
        {
            return _platforms.ContainsKey(platform.getId());
        }
        public string toString()
        {
            return "TargetPackage: " + getId();
        }
    }
    public class ContributedTargetPlatform : MCULegacyTargetPlatform
    {
        public ContributionsIndex index;
        public ContributedPlatform contributedPlatform;

        public ContributedTargetPlatform(string _name, DirectoryInfo _folder, MCUTargetPackage parent, ContributionsIndex _index, ContributedPlatform _contributedPlatform) : base( parent, _name, _folder)
        {
            index = _index;
            contributedPlatform = _contributedPlatform;
            // Sets the back-link so the ContributedPlatform can reach this target platform;
            // _contributedPlatform must not be null.
            _contributedPlatform.TargetPlatform = this;
        }
        /// <summary>
        /// Example: Name "AVR", originalName "old", package name "p" give "AVR (old) - Contributed,
        /// Pkg=p"; a null Name becomes "".
        /// </summary>
        public override string ToString()
        {
            string s = Name;
            if (s == null) s = "";
            if (originalName != null) s += " (" + originalName + ")";
            return s + " - Contributed, Pkg=" + package.getName();
        }
    }
}
