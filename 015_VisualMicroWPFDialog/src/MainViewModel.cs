using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Visual.Micro.ContentAPI.contributions.packages;

namespace Visual.Micro.WPFDialog
{
	/// <summary>
	/// View model for creating a portable solution. Its properties pass straight through to
	/// ArduinoPortableSolution, and null strings are read back as "". The board-package choice is
	/// checked here (INotifyDataErrorInfo), as the ComboBox binding asks.
	/// </summary>
	public class MainViewModel : ObservableObject, INotifyDataErrorInfo
	{
		public IRelayCommand SaveCommand { get; }

		public ArduinoSolutionModel ArduinoPortableSolution { get; } = new ArduinoSolutionModel();

		public string SolutionName
		{
			get
			{
				return ArduinoPortableSolution.SolutionName ?? "";
			}
			set
			{
				ArduinoPortableSolution.SolutionName = value;
			}
		}

		public string SolutionFolder
		{
			get
			{
				return ArduinoPortableSolution.SolutionFolder ?? "";
			}
			set
			{
				ArduinoPortableSolution.SolutionFolder = value;
			}
		}

		public string SketchName
		{
			get
			{
				return ArduinoPortableSolution.SketchName ?? "";
			}
			set
			{
				ArduinoPortableSolution.SketchName = value;
			}
		}

		public KeyValuePair<string, ContributedPlatform>? SelectedPlatform
		{
			get
			{
				return ArduinoPortableSolution.SelectedPlatform;
			}
			set
			{
				ArduinoPortableSolution.SelectedPlatform = value;
			}
		}

		public MainViewModel()
		{
			SaveCommand = new RelayCommand(Save, CanSave);
			// The setters raise no notifications themselves. Change events come from the model and
			// are forwarded here under the same names.
			ArduinoPortableSolution.PropertyChanged += delegate(object s, PropertyChangedEventArgs e)
			{
				switch (e.PropertyName)
				{
				case "SolutionName":
					OnPropertyChanged("SolutionName");
					break;
				case "SolutionFolder":
					OnPropertyChanged("SolutionFolder");
					break;
				case "SketchName":
					OnPropertyChanged("SketchName");
					break;
				case "SelectedPlatform":
					OnPropertyChanged("SelectedPlatform");
					ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs("SelectedPlatform"));
					break;
				}
			};
		}

		public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;

		public bool HasErrors => SelectedPlatform?.Value == null;

		public IEnumerable GetErrors(string propertyName)
		{
			if ((string.IsNullOrEmpty(propertyName) || propertyName == "SelectedPlatform") && HasErrors)
			{
				return new[] { "Board Package is required." };
			}
			return new string[0];
		}

		private void Save()
		{
		}

		private bool CanSave()
		{
			return true;
		}
	}
}
