// Stand-in for MaterialDesignThemes written for this repository (the real package is not served
// here): the attached Hint property that the views set on text boxes, combo boxes and date
// pickers. On a text box, password box, combo box or date picker it is drawn as a plain label
// above the field: when the field first loads, its top margin grows by the label's height and the
// label goes there on the field's AdornerLayer; a later load puts it back if the layer dropped it.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace MaterialDesignThemes.Wpf;

public static class HintAssist
{
    public static readonly DependencyProperty HintProperty = DependencyProperty.RegisterAttached(
        "Hint", typeof(object), typeof(HintAssist), new FrameworkPropertyMetadata(null, OnHintChanged));

    private static readonly DependencyProperty LabelProperty = DependencyProperty.RegisterAttached(
        "Label", typeof(HintLabel), typeof(HintAssist), new FrameworkPropertyMetadata(null));

    public static object? GetHint(DependencyObject element) => element.GetValue(HintProperty);

    public static void SetHint(DependencyObject element, object? value) => element.SetValue(HintProperty, value);

    private static void OnHintChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (e.OldValue is null && d is TextBox or PasswordBox or ComboBox or DatePicker)
            ((Control)d).Loaded += OnFieldLoaded;
    }

    private static void OnFieldLoaded(object sender, RoutedEventArgs e)
    {
        var field = (Control)sender;
        if (field.GetValue(LabelProperty) is not HintLabel label)
        {
            field.SetValue(LabelProperty, label = new HintLabel(field));
            var margin = field.Margin;
            field.Margin = new Thickness(margin.Left, margin.Top + label.TextHeight, margin.Right, margin.Bottom);
        }
        if (VisualTreeHelper.GetParent(label) is null)
            AdornerLayer.GetAdornerLayer(field)?.Add(label);
    }

    /// <summary>The hint's text in the field's font, arranged in the room above the field's top edge.</summary>
    private sealed class HintLabel : Adorner
    {
        private readonly TextBlock _text;

        public HintLabel(Control field) : base(field)
        {
            IsHitTestVisible = false;
            _text = new TextBlock { Text = GetHint(field)?.ToString(), FontFamily = field.FontFamily, FontSize = field.FontSize, Opacity = 0.7 };
            AddVisualChild(_text);
            _text.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            TextHeight = _text.DesiredSize.Height;
        }

        public double TextHeight { get; }

        protected override int VisualChildrenCount => 1;

        protected override Visual GetVisualChild(int index) => _text;

        protected override Size ArrangeOverride(Size finalSize)
        {
            _text.Arrange(new Rect(0, -TextHeight, finalSize.Width, TextHeight));
            return finalSize;
        }
    }
}
