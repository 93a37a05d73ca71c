/*
 * Holds the values of a new-solution form as observable properties. Each setter goes through
 * SetProperty, which stores the value and raises PropertyChanged only when it differs from the
 * current one, so bound views refresh without redundant notifications.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Visual.Micro.ContentAPI.contributions.packages;

namespace Visual.Micro.WPFDialog
{
    public class ArduinoSolutionModel: ObservableObject
    {
        string solutionName;
        public string SolutionName {
            get { return solutionName; }
            set {SetProperty(ref solutionName,value);}
        }

        private string solutionFolder;

        public string SolutionFolder
        {
            get { return solutionFolder; }
            set { SetProperty(ref solutionFolder, value); }
        }

        private string sketchName;

        public string SketchName
        {
            get { return sketchName; }
            set { SetProperty(ref sketchName, value); }
        }

        /// <summary>
        /// Nullable so that no platform being chosen is distinct from a default key/value pair.
        /// </summary>
        private KeyValuePair<string, ContributedPlatform>? selectedPlatform;
        public KeyValuePair<string, ContributedPlatform>? SelectedPlatform
        {
            get { return selectedPlatform; }
            set { SetProperty(ref selectedPlatform, value); }
        }

    };
}
