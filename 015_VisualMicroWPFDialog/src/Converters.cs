/*
 * Supplies WPF binding helpers for the new-solution dialog. Two converters map a bool to
 * Visibility, one directly and one inverted. Three validation rules check text bound from the
 * form. The name rules hand the text to ValidationHelpers.ValidateArduinoFileName, treat a null or
 * empty reply as valid and prefix any error with the field's name. The folder rule requires a path
 * that exists on disk.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Visual.Micro.WPFDialog
{
    public class BoolToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Anything that is not a boxed true, including null, gives Collapsed rather than
            // Hidden, so the element also gives up its layout space.
            return value is bool && (bool)value ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only the view-model-to-view direction is supported; a binding that writes back
            // through this converter throws.
            throw new NotSupportedException();
        }
    }
    public class InverseBoolToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return value is bool && (bool)value ? Visibility.Collapsed : Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Reverses Convert: Visible maps back to false, while Collapsed, Hidden or a value
            // that is not a Visibility maps to true.
            return !(value is Visibility && (Visibility)value == Visibility.Visible);
        }
    }

    public class SolutionNameValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, System.Globalization.CultureInfo cultureInfo)
        {
            // A null value becomes an empty string before the check, so an empty solution name
            // still goes through the file-name rules, unlike the sketch rule below.
            string errorText = ValidationHelpers.ValidateArduinoFileName((value ?? "") as string);
            if (string.IsNullOrEmpty(errorText))
            {
                return ValidationResult.ValidResult;
            }
            else
            {
                return new ValidationResult(false, "Solution " + errorText);
            }
        }
    }

    public class SketchNameValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, System.Globalization.CultureInfo cultureInfo)
        {
            // A null sketch name passes without any check; only text that is actually bound is
            // validated.
            if (value != null)
            {
                string errorText = ValidationHelpers.ValidateArduinoFileName(value as string);
                if (string.IsNullOrEmpty(errorText))
                {
                    return ValidationResult.ValidResult;
                }
                else
                {
                    return new ValidationResult(false, "Sketch " + errorText);
                }
            }
            else
            {
                return ValidationResult.ValidResult;
            }

        }
    }

    public class FolderPathValidationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, System.Globalization.CultureInfo cultureInfo)
        {
            string FilesPath = value as string;

            if (string.IsNullOrWhiteSpace(FilesPath))
            {
                return new ValidationResult(false, "Folder Path is required.");
            }

            bool folderFound = false;
            // A malformed path makes DirectoryInfo throw, and the empty catch leaves folderFound
            // false, so bad path syntax and a missing folder both produce the same message.
            try
            {
                System.IO.DirectoryInfo folder = new System.IO.DirectoryInfo(FilesPath);
                if (folder.Exists)
                {
                    folderFound = true;
                }
            }
            catch { }

            if (!folderFound)
            {
                return new ValidationResult(false, "Folder Path must be valid and exist.");
            }

            return ValidationResult.ValidResult;
        }
    }
}
