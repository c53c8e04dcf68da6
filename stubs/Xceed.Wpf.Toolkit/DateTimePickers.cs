// Stand-in for the date/time pickers of the Xceed WPF toolkit: a text box that shows and parses Value,
// raising ValueChanged when Value changes.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace Xceed.Wpf.Toolkit
{
    public abstract class DateTimeTextBox : TextBox
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(DateTime?), typeof(DateTimeTextBox),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged));

        public static readonly RoutedEvent ValueChangedEvent =
            EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, typeof(RoutedPropertyChangedEventHandler<object>), typeof(DateTimeTextBox));

        private bool _updatingText;
        private bool _valueFromText;

        protected abstract string Format { get; }

        public DateTime? Value { get { return (DateTime?)GetValue(ValueProperty); } set { SetValue(ValueProperty, value); } }

        public event RoutedPropertyChangedEventHandler<object> ValueChanged
        {
            add { AddHandler(ValueChangedEvent, value); }
            remove { RemoveHandler(ValueChangedEvent, value); }
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var box = (DateTimeTextBox)d;
            if (!box._valueFromText)
            {
                box._updatingText = true;
                box.Text = box.Value.HasValue ? box.Value.Value.ToString(box.Format, CultureInfo.CurrentCulture) : "";
                box._updatingText = false;
            }
            box.RaiseEvent(new RoutedPropertyChangedEventArgs<object>(e.OldValue, e.NewValue, ValueChangedEvent));
        }

        // Typed text that reads as a date/time sets Value; empty text clears it; other text leaves Value as it was.
        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (_updatingText) return;
            DateTime parsed;
            _valueFromText = true;
            if (Text.Trim() == "") Value = null;
            else if (DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsed)) Value = parsed;
            _valueFromText = false;
        }
    }

    /// <summary>
    /// Unlike the toolkit's DateTimePicker, which adds a drop-down calendar and lets the caller set
    /// its format, this one is a plain text box whose format is fixed to "G".
    /// </summary>
    public class DateTimePicker : DateTimeTextBox
    {
        protected override string Format { get { return "G"; } }
    }

    /// <summary>
    /// Unlike the toolkit's TimePicker, this one offers no drop-down list of times and keeps its
    /// format fixed to "T".
    /// </summary>
    public class TimePicker : DateTimeTextBox
    {
        protected override string Format { get { return "T"; } }
    }
}
