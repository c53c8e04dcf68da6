// Stand-in for the theme manager of the MahApps.Metro WPF control library: swaps the base-colour dictionary
// (Themes/Light.xaml, Themes/Dark.xaml) and the accent dictionary (Accents/<Name>.xaml) merged into the
// application's resources.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace MahApps.Metro
{
    /// <summary>An accent: its name and the resource dictionary holding its brushes.</summary>
    public class ColorScheme
    {
        internal ColorScheme(string name)
        {
            Name = name;
            Source = ThemeManager.PackUri("Accents/" + name + ".xaml");
        }

        public string Name { get; private set; }
        internal Uri Source { get; private set; }

        /// <summary>The accent's highlight brush, shown as a swatch where accents are listed.</summary>
        public Brush ShowcaseBrush
        {
            get { return (Brush)new ResourceDictionary { Source = Source }[ThemeManager.HighlightBrushKey]; }
        }
    }

    /// <summary>A base colour ("Light" or "Dark") together with an accent; named "Base.Accent".</summary>
    public class Theme
    {
        internal Theme(string baseColorScheme, ColorScheme colorScheme)
        {
            BaseColorScheme = baseColorScheme;
            ColorScheme = colorScheme;
        }

        public string Name { get { return BaseColorScheme + "." + ColorScheme.Name; } }
        public string BaseColorScheme { get; private set; }
        public ColorScheme ColorScheme { get; private set; }
        internal Uri BaseSource { get { return ThemeManager.PackUri("Themes/" + BaseColorScheme + ".xaml"); } }
    }

    public static class ThemeManager
    {
        internal const string HighlightBrushKey = "HighlightBrush";
        internal const string BackgroundBrushKey = "ThemeBackgroundBrush";
        internal const string ForegroundBrushKey = "ThemeForegroundBrush";

        private static readonly string[] BaseColors = { "Light", "Dark" };

        public static ReadOnlyCollection<ColorScheme> ColorSchemes { get; } = new ReadOnlyCollection<ColorScheme>(
            new[] { "Red", "Green", "Purple", "Blue", "Orange", "Teal", "Brown", "Steel" }.Select(n => new ColorScheme(n)).ToList());

        internal static Uri PackUri(string path)
        {
            return new Uri("pack://application:,,,/MahApps.Metro;component/" + path, UriKind.Absolute);
        }

        /// <summary>The theme named "Base.Accent" (e.g. "Dark.Blue"), or null when there is none of that name.</summary>
        public static Theme GetTheme(string name)
        {
            if (name == null) return null;
            var parts = name.Split('.');
            if (parts.Length != 2) return null;
            var baseColor = BaseColors.FirstOrDefault(b => string.Equals(b, parts[0], StringComparison.OrdinalIgnoreCase));
            var scheme = FindScheme(parts[1]);
            return baseColor == null || scheme == null ? null : new Theme(baseColor, scheme);
        }

        public static Theme ChangeTheme(Application app, Theme theme)
        {
            if (app == null) throw new ArgumentNullException("app");
            if (theme == null) throw new ArgumentNullException("theme");
            var merged = app.Resources.MergedDictionaries;
            foreach (var old in merged.Where(IsThemeDictionary).ToList())
                merged.Remove(old);
            merged.Add(new ResourceDictionary { Source = theme.BaseSource });
            merged.Add(new ResourceDictionary { Source = theme.ColorScheme.Source });
            return theme;
        }

        /// <summary>Keeps the current accent and sets the base colour ("Light" or "Dark").</summary>
        public static Theme ChangeThemeBaseColor(Application app, string baseColor)
        {
            if (app == null) throw new ArgumentNullException("app");
            var current = DetectTheme(app);
            var theme = GetTheme(baseColor + "." + current.ColorScheme.Name);
            if (theme == null) throw new ArgumentException("Unknown base colour: " + baseColor, "baseColor");
            return ChangeTheme(app, theme);
        }

        /// <summary>Keeps the current base colour and sets the accent.</summary>
        public static Theme ChangeThemeColorScheme(Application app, string colorScheme)
        {
            if (app == null) throw new ArgumentNullException("app");
            var current = DetectTheme(app);
            var theme = GetTheme(current.BaseColorScheme + "." + colorScheme);
            if (theme == null) throw new ArgumentException("Unknown colour scheme: " + colorScheme, "colorScheme");
            return ChangeTheme(app, theme);
        }

        // The theme whose dictionaries are merged now; the first base colour and accent stand for a missing part.
        private static Theme DetectTheme(Application app)
        {
            string baseColor = BaseColors[0];
            ColorScheme scheme = ColorSchemes[0];
            foreach (var d in app.Resources.MergedDictionaries)
            {
                var b = BaseColors.FirstOrDefault(n => SameSource(d, PackUri("Themes/" + n + ".xaml")));
                if (b != null) baseColor = b;
                var s = ColorSchemes.FirstOrDefault(c => SameSource(d, c.Source));
                if (s != null) scheme = s;
            }
            return new Theme(baseColor, scheme);
        }

        private static ColorScheme FindScheme(string name)
        {
            return ColorSchemes.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        private static bool IsThemeDictionary(ResourceDictionary d)
        {
            return BaseColors.Any(n => SameSource(d, PackUri("Themes/" + n + ".xaml"))) || ColorSchemes.Any(c => SameSource(d, c.Source));
        }

        // A dictionary merged from XAML may carry the URI in its pack, relative or absolute form: compare the part from the assembly on.
        private static bool SameSource(ResourceDictionary d, Uri source)
        {
            if (d.Source == null) return false;
            string Tail(string s) { int i = s.IndexOf("/MahApps.Metro;component/", StringComparison.OrdinalIgnoreCase); return i < 0 ? s : s.Substring(i); }
            return string.Equals(Tail(d.Source.OriginalString), Tail(source.OriginalString), StringComparison.OrdinalIgnoreCase);
        }
    }
}
