// Stand-in for the MahApps.Metro WPF control library (MetroWindow, Flyout, FlyoutsControl, ProgressRing, ControlsHelper):
// plain WPF controls with only the members the program uses.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")]

namespace MahApps.Metro.Controls
{
    /// <summary>A Window whose background and text follow the theme base colour, with its flyouts laid over the content.</summary>
    public class MetroWindow : Window
    {
        /// <summary>
        /// In this stub the window's own template reads none of these title-bar and glow
        /// properties, so setting them only stores the value, unlike MahApps.Metro, where they set
        /// the window's glow, title bar colour, icon and caption buttons.
        /// </summary>
        public static readonly DependencyProperty GlowBrushProperty =
            DependencyProperty.Register("GlowBrush", typeof(Brush), typeof(MetroWindow));
        public static readonly DependencyProperty WindowTitleBrushProperty =
            DependencyProperty.Register("WindowTitleBrush", typeof(Brush), typeof(MetroWindow));
        public static readonly DependencyProperty ShowIconOnTitleBarProperty =
            DependencyProperty.Register("ShowIconOnTitleBar", typeof(bool), typeof(MetroWindow), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowMinButtonProperty =
            DependencyProperty.Register("ShowMinButton", typeof(bool), typeof(MetroWindow), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowMaxRestoreButtonProperty =
            DependencyProperty.Register("ShowMaxRestoreButton", typeof(bool), typeof(MetroWindow), new PropertyMetadata(true));
        public static readonly DependencyProperty ShowDialogsOverTitleBarProperty =
            DependencyProperty.Register("ShowDialogsOverTitleBar", typeof(bool), typeof(MetroWindow), new PropertyMetadata(true));
        public static readonly DependencyProperty FlyoutsProperty =
            DependencyProperty.Register("Flyouts", typeof(FlyoutsControl), typeof(MetroWindow));

        public MetroWindow()
        {
            SetResourceReference(BackgroundProperty, ThemeManager.BackgroundBrushKey);
            SetResourceReference(ForegroundProperty, ThemeManager.ForegroundBrushKey);
            Template = CreateTemplate();
        }

        public Brush GlowBrush { get { return (Brush)GetValue(GlowBrushProperty); } set { SetValue(GlowBrushProperty, value); } }
        public Brush WindowTitleBrush { get { return (Brush)GetValue(WindowTitleBrushProperty); } set { SetValue(WindowTitleBrushProperty, value); } }
        public bool ShowIconOnTitleBar { get { return (bool)GetValue(ShowIconOnTitleBarProperty); } set { SetValue(ShowIconOnTitleBarProperty, value); } }
        public bool ShowMinButton { get { return (bool)GetValue(ShowMinButtonProperty); } set { SetValue(ShowMinButtonProperty, value); } }
        public bool ShowMaxRestoreButton { get { return (bool)GetValue(ShowMaxRestoreButtonProperty); } set { SetValue(ShowMaxRestoreButtonProperty, value); } }
        public bool ShowDialogsOverTitleBar { get { return (bool)GetValue(ShowDialogsOverTitleBarProperty); } set { SetValue(ShowDialogsOverTitleBarProperty, value); } }
        public FlyoutsControl Flyouts { get { return (FlyoutsControl)GetValue(FlyoutsProperty); } set { SetValue(FlyoutsProperty, value); } }

        // Border > Grid { AdornerDecorator > ContentPresenter (the window's content), ContentPresenter (the flyouts on top) }
        private static ControlTemplate CreateTemplate()
        {
            var border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.BackgroundProperty, new TemplateBindingExtension(BackgroundProperty));
            border.SetValue(Border.BorderBrushProperty, new TemplateBindingExtension(BorderBrushProperty));
            border.SetValue(Border.BorderThicknessProperty, new TemplateBindingExtension(BorderThicknessProperty));
            var grid = new FrameworkElementFactory(typeof(Grid));
            var adorner = new FrameworkElementFactory(typeof(AdornerDecorator));
            adorner.AppendChild(new FrameworkElementFactory(typeof(ContentPresenter)));
            var flyouts = new FrameworkElementFactory(typeof(ContentPresenter));
            flyouts.SetValue(ContentPresenter.ContentProperty, new TemplateBindingExtension(FlyoutsProperty));
            grid.AppendChild(adorner);
            grid.AppendChild(flyouts);
            border.AppendChild(grid);
            return new ControlTemplate(typeof(MetroWindow)) { VisualTree = border };
        }
    }

    public enum Position { Left, Right, Top, Bottom }

    /// <summary>A panel shown over the window's edge while IsOpen is true.</summary>
    public class Flyout : HeaderedContentControl
    {
        public static readonly DependencyProperty IsOpenProperty =
            DependencyProperty.Register("IsOpen", typeof(bool), typeof(Flyout), new PropertyMetadata(false, (d, e) => ((Flyout)d).Place()));
        public static readonly DependencyProperty PositionProperty =
            DependencyProperty.Register("Position", typeof(Position), typeof(Flyout), new PropertyMetadata(Position.Left, (d, e) => ((Flyout)d).Place()));

        public Flyout()
        {
            SetResourceReference(BackgroundProperty, ThemeManager.BackgroundBrushKey);
            Place();
        }

        public bool IsOpen { get { return (bool)GetValue(IsOpenProperty); } set { SetValue(IsOpenProperty, value); } }
        public Position Position { get { return (Position)GetValue(PositionProperty); } set { SetValue(PositionProperty, value); } }

        /// <summary>
        /// Opening and closing here only switch Visibility and alignment at once, with none of the
        /// slide animation that MahApps.Metro's flyouts play.
        /// </summary>
        private void Place()
        {
            Visibility = IsOpen ? Visibility.Visible : Visibility.Collapsed;
            bool side = Position == Position.Left || Position == Position.Right;
            HorizontalAlignment = Position == Position.Left ? HorizontalAlignment.Left
                : Position == Position.Right ? HorizontalAlignment.Right : HorizontalAlignment.Stretch;
            VerticalAlignment = side ? VerticalAlignment.Stretch
                : Position == Position.Top ? VerticalAlignment.Top : VerticalAlignment.Bottom;
        }
    }

    /// <summary>Holds a window's flyouts, laid over one another.</summary>
    public class FlyoutsControl : ItemsControl
    {
        public FlyoutsControl()
        {
            ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(Grid)));
        }
    }

    /// <summary>A busy indicator: an indeterminate bar while IsActive is true.</summary>
    public class ProgressRing : Control
    {
        public static readonly DependencyProperty IsActiveProperty =
            DependencyProperty.Register("IsActive", typeof(bool), typeof(ProgressRing), new PropertyMetadata(true));

        public ProgressRing()
        {
            var bar = new FrameworkElementFactory(typeof(ProgressBar));
            // When IsActive is false this bar stays shown and only stops being indeterminate,
            // while MahApps.Metro's ring, a circle of spinning dots, hides.
            bar.SetValue(ProgressBar.IsIndeterminateProperty, new TemplateBindingExtension(IsActiveProperty));
            bar.SetValue(MinHeightProperty, 4.0);
            bar.SetResourceReference(ForegroundProperty, ThemeManager.HighlightBrushKey);
            Template = new ControlTemplate(typeof(ProgressRing)) { VisualTree = bar };
        }

        public bool IsActive { get { return (bool)GetValue(IsActiveProperty); } set { SetValue(IsActiveProperty, value); } }
    }

    public static class ControlsHelper
    {
        /// <summary>Character casing asked for a control's content (stored; plain WPF content keeps its case).</summary>
        public static readonly DependencyProperty ContentCharacterCasingProperty =
            DependencyProperty.RegisterAttached("ContentCharacterCasing", typeof(CharacterCasing), typeof(ControlsHelper),
                new PropertyMetadata(CharacterCasing.Normal));

        public static CharacterCasing GetContentCharacterCasing(UIElement element) { return (CharacterCasing)element.GetValue(ContentCharacterCasingProperty); }
        public static void SetContentCharacterCasing(UIElement element, CharacterCasing value) { element.SetValue(ContentCharacterCasingProperty, value); }
    }
}
