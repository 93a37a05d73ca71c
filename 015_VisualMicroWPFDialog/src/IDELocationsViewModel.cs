/*
 * Backs a dialog where the user sets folder and URL settings for each registered IDE application.
 * Load builds one IDELocationModel per entry in SketchBase.mcuApplications and picks a selection.
 * The view model's string properties read and write through that selected model, and each change
 * re-runs validation for its field. Validation results are kept in _errors and reported through
 * INotifyDataErrorInfo. SaveChangedValidLocations copies the changed models back into
 * SketchBase.mcuApplications.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Microsoft.VisualStudio.Shell;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.WPFDialog
{
	public class IDELocationsViewModel : ObservableObject, INotifyDataErrorInfo
	{
		/// <summary>
		/// Maps a property name to its current messages. A key is present only while it has at
		/// least one non-blank message, so HasErrors is simply whether any key exists.
		/// </summary>
		private readonly Dictionary<string, List<string>> _errors = new Dictionary<string, List<string>>();

		public ObservableCollection<IDELocationModel> AllIDELocations { get; } = new ObservableCollection<IDELocationModel>();

		private IDELocationModel _selectedLocation;

		public string IDEFolderLocationHelp
		{
			get
			{
				string folderHint = "e.g. c:\\arduino";
				// Auto mode needs no folder, so it gets a fixed message. Otherwise a caption
				// containing the first tested name gets the first executable hint, and any other
				// caption gets the second. A null caption is treated as "" and so falls to the
				// second hint.
				if (IsAutoIDE == true)
				{
					return "This default option does not require an IDE location to be configured";
				}
				if (SelectedLocation != null)
				{
					if ((SelectedLocation.MCUAppCaption ?? "").Contains("Arduino"))
					{
						folderHint = "where the Arduino.exe exists e.g. c:\\arduino";
					}
					else
					{
						folderHint = "where the Energia.exe exists e.g. c:\\energia";
					}
				}
				else
				{
					folderHint = "where the Arduino.exe exists e.g. c:\\arduino";
				}
				return $"* Enter the IDE folder location ({folderHint})";
			}
		}

		public bool ShowBoardManagerURLs
		{
			get
			{
				if (SelectedLocation != null)
				{
					return SelectedLocation.AllowBoardsContributions;
				}
				return false;
			}
		}

		public event EventHandler<DataErrorsChangedEventArgs> ErrorsChanged;

		public bool HasErrors => _errors.Count > 0;

		/// <summary>
		/// With no selection this reads false, and IsManualIDE reads true.
		/// </summary>
		public bool? IsAutoIDE => _selectedLocation?.IsAutoIDE ?? false;

		public bool? IsManualIDE => !(_selectedLocation?.IsAutoIDE ?? false);

		public IDELocationModel SelectedLocation
		{
			get
			{
				return _selectedLocation;
			}
			set
			{
				// SetProperty returns true only when the reference actually changes. Every
				// pass-through property below reads from _selectedLocation, so all of them are
				// re-announced here.
				if (SetProperty(ref _selectedLocation, value, "SelectedLocation"))
				{
					OnPropertyChanged("IDEFolderLocation");
					OnPropertyChanged("SketchBookLocation");
					OnPropertyChanged("DownloadedBoardsLocation");
					OnPropertyChanged("BoardManagerURLs");
					OnPropertyChanged("MCUApp");
					OnPropertyChanged("MCUAppCaption");
					OnPropertyChanged("IsAutoIDE");
					OnPropertyChanged("IsManualIDE");
					OnPropertyChanged("IDEFolderLocationHelp");
					OnPropertyChanged("Hint");
					OnPropertyChanged("SelectedDownloadUrl");
					OnPropertyChanged("ShowBoardManagerURLs");
					// Drops errors from the previous location before validating the new one.
					ClearAllErrors();
					// Validation is queued to the main thread instead of run inline.
					// SelectedLocation is checked again when the delegate runs, so a null
					// selection at that moment skips validation.
					ThreadHelper.JoinableTaskFactory.RunAsync(async delegate
					{
						await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync();
						if (SelectedLocation != null)
						{
							ValidateAll();
						}
					});
				}
			}
		}

		public string SelectedDownloadUrl => _selectedLocation?.DownloadUrl ?? "";

		public IRelayCommand SaveCommand { get; }

		public ICollectionView FilteredIDELocation { get; }

		public void Load()
		{
			// Rebuilds the list from scratch, with one model per key of
			// SketchBase.mcuApplications.
			AllIDELocations.Clear();
			int count = 0;
			if (AllIDELocations.Count == 0)
			{
				foreach (KeyValuePair<string, MCUApplication> mcuApplication in SketchBase.mcuApplications)
				{
					IDELocationModel item = new IDELocationModel(mcuApplication.Key);
					AllIDELocations.Add(item);
					count++;
				}
			}
			try
			{
				IDELocationModel location = null;
				MCUApplication currentMCUApplication = SketchBase.CurrentMCUApplication;
				if (currentMCUApplication != null)
				{
					string inLocationId = currentMCUApplication.getId();
					// Prefers the model whose MCUApp equals the current application's id. If there
					// is no match or no current application, it falls back to the first model, or
					// null when the list is empty.
					location = AllIDELocations.FirstOrDefault((IDELocationModel a) => a.MCUApp == inLocationId);
				}
				if (location == null)
				{
					location = AllIDELocations.FirstOrDefault();
				}
				SelectedLocation = location;
			}
			catch (Exception)
			{
			}
			// The constructor obtains the view before calling Load, so this branch runs from the
			// first Load onward.
			if (FilteredIDELocation != null)
			{
				FilteredIDELocation.Refresh();
				FilteredIDELocation.Filter = null;
			}
		}

		public IDELocationsViewModel()
		{
			FilteredIDELocation = CollectionViewSource.GetDefaultView(AllIDELocations);
			FilteredIDELocation.Filter = null;
			Load();
		}

		private bool ApplyFilter(object obj)
		{
			if (!(obj is IDELocationModel location))
			{
				return false;
			}
			if (_selectedLocation == null)
			{
				return true;
			}
			if (string.IsNullOrWhiteSpace(_selectedLocation.MCUApp))
			{
				return true;
			}
			// A match is any case-insensitive substring hit. For example, a selection of "ard"
			// keeps a location whose MCUApp is "Arduino1".
			return location.MCUApp?.IndexOf(_selectedLocation.MCUApp, StringComparison.OrdinalIgnoreCase) >= 0;
		}

		public string IDEFolderLocation
		{
			get
			{
				return _selectedLocation?.IDEFolderLocation ?? "";
			}
			set
			{
				// Ignored when nothing is selected or the value is unchanged, so no notification
				// or validation happens then.
				if (_selectedLocation == null || _selectedLocation.IDEFolderLocation == value)
				{
					return;
				}
				if (!string.IsNullOrEmpty(value))
				{
					// A path to an executable is reduced to its folder. For example,
					// "C:\tools\ide\app.EXE" is stored as "C:\tools\ide". The lowered copy is used
					// only for the test.
					if (value.ToLower().EndsWith(".exe"))
					{
						_selectedLocation.IDEFolderLocation = Path.GetDirectoryName(value);
					}
					else
					{
						_selectedLocation.IDEFolderLocation = value;
					}
				}
				else
				{
					_selectedLocation.IDEFolderLocation = value;
				}
				OnPropertyChanged("IDEFolderLocation");
				Validate("IDEFolderLocation");
			}
		}

		public string SketchBookLocation
		{
			get
			{
				return _selectedLocation?.SketchBookLocation ?? "";
			}
			set
			{
				if (_selectedLocation != null && _selectedLocation.SketchBookLocation != value)
				{
					_selectedLocation.SketchBookLocation = value;
					OnPropertyChanged("SketchBookLocation");
					Validate("SketchBookLocation");
				}
			}
		}

		public string DownloadedBoardsLocation
		{
			get
			{
				return _selectedLocation?.DownloadedBoardsLocation ?? "";
			}
			set
			{
				if (_selectedLocation != null && _selectedLocation.DownloadedBoardsLocation != value)
				{
					_selectedLocation.DownloadedBoardsLocation = value;
					OnPropertyChanged("DownloadedBoardsLocation");
					Validate("DownloadedBoardsLocation");
				}
			}
		}

		public string BoardManagerURLs
		{
			get
			{
				return _selectedLocation?.BoardManagerURLs ?? "";
			}
			set
			{
				if (_selectedLocation != null && _selectedLocation.BoardManagerURLs != value)
				{
					_selectedLocation.BoardManagerURLs = value;
					OnPropertyChanged("BoardManagerURLs");
					Validate("BoardManagerURLs");
				}
			}
		}

		public string MCUApp
		{
			get
			{
				return SelectedLocation?.MCUApp ?? "";
			}
			set
			{
				if (SelectedLocation != null && SelectedLocation.MCUApp != value)
				{
					_selectedLocation.MCUApp = value;
					OnPropertyChanged("MCUApp");
					OnPropertyChanged("MCUAppCaption");
					OnPropertyChanged("IsAutoIDE");
					OnPropertyChanged("IsManualIDE");
				}
			}
		}

		public string MCUAppCaption
		{
			get
			{
				return _selectedLocation?.MCUAppCaption ?? "";
			}
			set
			{
				if (_selectedLocation != null && _selectedLocation.MCUAppCaption != value)
				{
					_selectedLocation.MCUAppCaption = value;
					OnPropertyChanged("MCUAppCaption");
				}
			}
		}

		public string Hint => _selectedLocation?.Hint ?? "";

		private void Save(IDELocationModel SaveMe)
		{
			// MCUApp must be a key of SketchBase.mcuApplications, which holds for models built by
			// Load. Only these four fields are copied back, and the caption is not.
			SketchBase.mcuApplications[SaveMe.MCUApp].SketchbookPathUserChoice = SaveMe.SketchBookLocation;
			SketchBase.mcuApplications[SaveMe.MCUApp].IdePath = SaveMe.IDEFolderLocation;
			SketchBase.mcuApplications[SaveMe.MCUApp].AdditionalBoardSupportUrls = SaveMe.BoardManagerURLs;
			SketchBase.mcuApplications[SaveMe.MCUApp].IdeDownloadedContributionsFolderOverride = SaveMe.DownloadedBoardsLocation;
		}

		private bool CanSave()
		{
			return true;
		}

		public bool SaveChangedValidLocations()
		{
			bool result = false;
			// Writes every model whose IsDirty flag is set, then clears the flag. Returns true
			// when at least one model was written.
			foreach (IDELocationModel location in AllIDELocations)
			{
				if (location.IsDirty)
				{
					result = true;
					Save(location);
					location.IsDirty = false;
				}
			}
			return result;
		}

		public void Refresh()
		{
			// Load's selection change also queues a main-thread validation. This call validates
			// immediately on top of that.
			Load();
			ValidateAll();
		}

		public IEnumerable GetErrors(string propertyName)
		{
			if (string.IsNullOrWhiteSpace(propertyName))
			{
				// A null or blank name asks for entity-level errors, so the messages of every
				// property are returned as one flattened sequence.
				return _errors.SelectMany((KeyValuePair<string, List<string>> kvp) => kvp.Value);
			}
			if (_errors.TryGetValue(propertyName, out var value))
			{
				return value;
			}
			return Array.Empty<string>();
		}

		private void ClearAllErrors()
		{
			if (_errors.Count != 0)
			{
				// Keys are copied before clearing. This way each notified property finds no
				// messages when the binding calls GetErrors again.
				List<string> list = _errors.Keys.ToList();
				_errors.Clear();
				foreach (string item in list)
				{
					this.ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(item));
				}
				OnPropertyChanged("HasErrors");
			}
		}

		private void ClearErrors(string propertyName)
		{
			SetErrors(propertyName, null);
		}

		private void SetErrors(string propertyName, params string[] errors)
		{
			List<string> list = new List<string>();
			if (errors != null)
			{
				// Blank messages are dropped. Passing null or only blanks therefore removes the
				// entry, which is what ClearErrors relies on.
				list = (from e in errors
					where !string.IsNullOrWhiteSpace(e)
					select e).ToList();
			}
			bool changed = false;
			if (list.Count == 0)
			{
				if (_errors.Remove(propertyName))
				{
					changed = true;
				}
			}
			else
			{
				_errors[propertyName] = list;
				changed = true;
			}
			// ErrorsChanged and HasErrors are raised only if an entry was added, replaced or
			// removed. Clearing a property that had no errors raises nothing.
			if (changed)
			{
				this.ErrorsChanged?.Invoke(this, new DataErrorsChangedEventArgs(propertyName));
				OnPropertyChanged("HasErrors");
			}
		}

		private void Validate(string propertyName)
		{
			switch (propertyName)
			{
			// "SelectedLocation" expands to the four editable path and URL fields. Names not
			// listed are ignored.
			case "SelectedLocation":
				Validate("IDEFolderLocation");
				Validate("SketchBookLocation");
				Validate("DownloadedBoardsLocation");
				Validate("BoardManagerURLs");
				break;
			case "IDEFolderLocation":
				ValidateIDEFolderLocation();
				break;
			case "SketchBookLocation":
				ValidateSketchBookLocation();
				break;
			case "DownloadedBoardsLocation":
				ValidateDownloadedBoardsLocation();
				break;
			case "BoardManagerURLs":
				ValidateBoardManagerURLs();
				break;
			}
		}

		public void ValidateAll()
		{
			Validate("SelectedLocation");
			Validate("IDEFolderLocation");
			Validate("SketchBookLocation");
			Validate("DownloadedBoardsLocation");
			Validate("BoardManagerURLs");
		}

		private void ValidateIDEFolderLocation()
		{
			List<string> list = new List<string>();
			string path = IDEFolderLocation ?? "";
			// Quotes and trailing slashes are stripped before checking. For example, "\"c:\ide\\""
			// becomes "c:\ide".
			path = path.Replace("\"", "").TrimEnd('\\', '/');
			// An empty IDE folder is allowed and clears any earlier error.
			if (string.IsNullOrEmpty(path))
			{
				ClearErrors("IDEFolderLocation");
				return;
			}
			if (!System.IO.Directory.Exists(path))
			{
				list.Add("Error: This is not a valid location. Please correct or remove this folder path.");
			}
			// Both checks can fail together, so the field may carry two messages. The presence of
			// this manifest file in the folder marks the incompatible store install.
			if (File.Exists(Path.Combine(path, "AppxManifest.xml")))
			{
				list.Add("Error: Please install the Desktop Version of Arduino IDE and retry (Windows App Store Version is not compatible with Visual Micro)");
			}
			if (list.Count > 0)
			{
				SetErrors("IDEFolderLocation", list.ToArray());
			}
			else
			{
				ClearErrors("IDEFolderLocation");
			}
		}

		private void ValidateSketchBookLocation()
		{
			List<string> list = new List<string>();
			string path = SketchBookLocation ?? "";
			path = path.Replace("\"", "").TrimEnd('\\', '/');
			// A null or empty result from ValidateFolderPath counts as a valid folder.
			string folderError = ValidationHelpers.ValidateFolderPath(path);
			string downloadedBoardsPath = (DownloadedBoardsLocation ?? "").Replace("\"", "").TrimEnd('\\', '/');
			if (string.IsNullOrEmpty(folderError))
			{
				// The contributions clash is checked first and returns early, so only one clash
				// message is shown at a time. The comparison is ordinal and case-sensitive, and
				// two blank fields never clash.
				if (downloadedBoardsPath == path && !string.IsNullOrEmpty(path.Trim()))
				{
					list.Add("This cannot be the same as the Contributions location. Please correct or remove this folder path.");
					// Only this field is revalidated. The contributions field keeps its own clash
					// message until that field is validated again.
					SetErrors("SketchBookLocation", list.ToArray());
					return;
				}
				string ideFolderPath = (IDEFolderLocation ?? "").Replace("\"", "").TrimEnd('\\', '/');
				if (ideFolderPath == path && !string.IsNullOrEmpty(path.Trim()))
				{
					list.Add("This cannot be the same as the IDE location. Please correct or remove this folder path.");
					SetErrors("SketchBookLocation", list.ToArray());
				}
				else
				{
					ClearErrors("SketchBookLocation");
				}
			}
			else
			{
				list.Add("Error: " + folderError);
				SetErrors("SketchBookLocation", list.ToArray());
			}
		}

		private void ValidateDownloadedBoardsLocation()
		{
			List<string> list = new List<string>();
			string path = DownloadedBoardsLocation ?? "";
			path = path.Replace("\"", "").TrimEnd('\\', '/');
			string folderError = ValidationHelpers.ValidateFolderPath(path);
			if (string.IsNullOrEmpty(folderError))
			{
				string sketchBookPath = (SketchBookLocation ?? "").Replace("\"", "").TrimEnd('\\', '/');
				// This mirrors the sketchbook check with the order reversed: the sketchbook clash
				// wins over the IDE clash.
				if (path == sketchBookPath && !string.IsNullOrEmpty(path.Trim()))
				{
					list.Add("This cannot be the same as the Sketchbook location. Please correct or remove this folder path.");
					SetErrors("DownloadedBoardsLocation", list.ToArray());
					return;
				}
				string ideFolderPath = (IDEFolderLocation ?? "").Replace("\"", "").TrimEnd('\\', '/');
				if (ideFolderPath == path && !string.IsNullOrEmpty(path.Trim()))
				{
					list.Add("This cannot be the same as the IDE location. Please correct or remove this folder path.");
					SetErrors("DownloadedBoardsLocation", list.ToArray());
				}
				else
				{
					ClearErrors("DownloadedBoardsLocation");
				}
			}
			else
			{
				list.Add("Error: " + folderError);
				SetErrors("DownloadedBoardsLocation", list.ToArray());
			}
		}

		private void ValidateBoardManagerURLs()
		{
			List<string> list = new List<string>();
			foreach (string item in (BoardManagerURLs ?? "").Split(',').ToList())
			{
				if (!string.IsNullOrEmpty(item.Trim()) && !Uri.IsWellFormedUriString(item.Trim(), UriKind.Absolute))
				{
					list.Add("Malformed URL: " + item.Trim());
				}
			}
			// Always called, so an empty list clears earlier URL errors.
			SetErrors("BoardManagerURLs", list.ToArray());
		}
	}
}
