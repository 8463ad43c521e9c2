// Stand-in for the ControlzEx package: only the members SiMon uses
// (ThemeManager.Current.AddLibraryTheme(new LibraryTheme(uri, provider)) in 014 Bootstrapper.AddThemes).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace ControlzEx.Theming
{
    /// <summary>Source of library themes; MahApps.Metro derives its provider from it.</summary>
    public abstract class LibraryThemeProvider
    {
    }

    /// <summary>Theme resources of one library, loaded from a XAML resource dictionary.</summary>
    public class LibraryTheme
    {
        public LibraryTheme(Uri resourceAddress, LibraryThemeProvider libraryThemeProvider)
        {
            LibraryThemeProvider = libraryThemeProvider;
            Resources = new ResourceDictionary { Source = resourceAddress };
        }

        public LibraryThemeProvider LibraryThemeProvider { get; }

        public ResourceDictionary Resources { get; }
    }

    /// <summary>A theme made of the library themes added to it.</summary>
    public class Theme
    {
        public Theme(LibraryTheme libraryTheme)
        {
            AddLibraryTheme(libraryTheme);
        }

        public List<LibraryTheme> LibraryThemes { get; } = new List<LibraryTheme>();

        public ResourceDictionary Resources { get; } = new ResourceDictionary();

        public Theme AddLibraryTheme(LibraryTheme libraryTheme)
        {
            LibraryThemes.Add(libraryTheme);
            Resources.MergedDictionaries.Add(libraryTheme.Resources);
            return this;
        }
    }

    /// <summary>Keeps the themes known to the application.</summary>
    public class ThemeManager
    {
        private readonly ObservableCollection<Theme> _Themes = new ObservableCollection<Theme>();

        public static ThemeManager Current { get; } = new ThemeManager();

        public ReadOnlyObservableCollection<Theme> Themes => new ReadOnlyObservableCollection<Theme>(_Themes);

        /// <summary>Adds the library theme as a new theme and returns that theme.</summary>
        public Theme AddLibraryTheme(LibraryTheme libraryTheme)
        {
            var theme = new Theme(libraryTheme);
            _Themes.Add(theme);
            return theme;
        }
    }
}
