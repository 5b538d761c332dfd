/*
 * Builds WPF indicator widgets from an optional image, wrapped in a transparent button when a
 * click handler is given, and a text label whose inline markup is parsed into styled runs. The
 * static Create overloads build the controls and return an AWBarIndicator, whose fluent setters
 * set the result name, multiplier, decimals, monthly mode and threshold colors that shape later
 * rendering. Values arrive through UpdateValue, are filtered by result name, turned into a number
 * or a 12-month sum, colored by threshold, multiplied, formatted and written back into the label.
 * Every label text goes through BarSegment.ParseSegments, which splits lines, toggles bold and
 * small styles, applies inline colors and emits Run and Bold inlines. Most setters do not
 * re-render, so they take effect on the next value update.
 */
namespace teldavik
{
	using System;
	using System.Collections.Generic;
	using System.Globalization;
	using System.IO;
	using System.Text;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Documents;
	using System.Windows.Media;
	using System.Windows.Media.Imaging;

	public partial class AWBarIndicator
  {
    private Button _button;
    private Image _image;
    private TextBlock _label;

    /// <summary>
    /// Prefix and suffix are put around the rendered value on each UpdateLabel call; null skips
    /// them.
    /// </summary>
    private string _prefixValue = "";
    private string _suffixValue = "";
    /// <summary>
    /// The initial text from Create, shown in place of the result when SetShowResult(false) is
    /// used.
    /// </summary>
    private string _prefixOfDefault = "";
    /// <summary>
    /// Color used when rendering the value; it stays black until threshold colors exist and a
    /// numeric value is rendered.
    /// </summary>
    private Color _defaultIndicatorColor;
    /// <summary>
    /// Only UpdateValue calls whose result argument equals this name are applied; with the default
    /// empty name, only empty result names match.
    /// </summary>
    private string _resultName = "";
    /// <summary>
    /// Kept so that prefix, suffix and surface changes can re-render without a new value.
    /// </summary>
    private string _lastValue = "";
    private double _averageSurface = 0;
    private double _lastMultiplier = 1;
    private bool _showMonthly = false;
    private bool _showSurface = false;
    private double _lastSurface = 0;
    /// <summary>
    /// Numeric format built by SetDecimals; while empty, double.ToString uses its general format.
    /// </summary>
    private string _lastDecimalFormat = "";
    private bool _showResult = true;
    private bool _isVisible = true;
    private RoutedEventHandler _onClick;

    /// <summary>
    /// Parallel lists: index i of _thresholds pairs with index i of _thresholdColors, so both are
    /// only appended together.
    /// </summary>
    private List<float> _thresholds = new List<float>();
    private List<Color> _thresholdColors = new List<Color>();

    private AWBarIndicator(Button button, Image image, TextBlock label, string prefixValue, string text, string suffixValue, RoutedEventHandler onClick)
    {
      _button = button;
      _label = label;
      _image = image;
      _prefixValue = prefixValue;
      _suffixValue = suffixValue;
      _defaultIndicatorColor = Colors.Black;
      // A null text is stored as empty so that later concatenation in UpdateLabel has a string.
      _prefixOfDefault = text == null ? "" : text;
      var lastSurface = 0D;

      // If the initial text is numeric, it seeds _lastSurface; a non-numeric text leaves it at 0.
      if (!string.IsNullOrWhiteSpace(text))
        double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out lastSurface);

      _resultName = "";
      _lastSurface = lastSurface;
      _onClick = onClick;
      _lastDecimalFormat = "";
    }

    /// <summary>
    /// A null or empty source gives an indicator with no image and therefore no button; otherwise
    /// the file is resolved under Addin.AssetsFolder.
    /// </summary>
    public static AWBarIndicator Create(string source, RoutedEventHandler onClick = null, string prefix = null, string text = null, string suffix = null, string tooltip = "")
    {
      if (source == null || string.IsNullOrEmpty(source))
        return Create((ImageSource)null, onClick: onClick, prefix: prefix, text: text, suffix: suffix, tooltip: tooltip);

      // BeginInit and EndInit bracket the UriSource assignment, so the bitmap loads once with the
      // final URI.
      var imageSource = new BitmapImage();
      imageSource.BeginInit();
      imageSource.UriSource = new Uri(Path.Combine(Addin.AssetsFolder, source));
      imageSource.EndInit();
      return Create(imageSource, onClick: onClick, prefix: prefix, text: text, suffix: suffix, tooltip: tooltip);
    }

    public static AWBarIndicator Create(ImageSource source, RoutedEventHandler onClick = null, string prefix = null, string text = null, string suffix = null, string tooltip = "")
    {
      var image = source == null ? null : new Image
      {
        Source = source,
        VerticalAlignment = VerticalAlignment.Center,
        HorizontalAlignment = HorizontalAlignment.Left,
        Height = 48,
        Width = 48
      };

      // A button is made only when there is both an image and a handler; with an image but no
      // handler, the bare image is used and is not clickable.
      var btn = image == null || onClick == null
        ? null
        : new Button
        {
          Height = 42,
          Width = 42,
          Margin = new Thickness(0, 12, 0, 12),
          Content = image,
          Foreground = new BrushConverter().ConvertFromString("Transparent") as Brush,
          Background = new BrushConverter().ConvertFromString("Transparent") as Brush,
        };

      if (btn != null && onClick != null)
        btn.Click += onClick;

      string labelText = null;
      // The label exists only if at least one of prefix, text or suffix is non-null; an empty
      // string still counts.
      if (prefix != null || text != null || suffix != null)
      {
        labelText = "";
        if (prefix != null)
        {
          // The prefix is stored with the looked-up string appended, and the suffix with it
          // prepended, so the indicator keeps these joined forms, not the raw arguments.
          prefix = prefix + StringLookup.Lookup("", 63475);
          labelText = prefix;
        }

        if (text != null)
          labelText = labelText + text;

        if (suffix != null)
        {
          suffix = StringLookup.Lookup("", 63475) + suffix;
          labelText = labelText + suffix;
        }
      }

      var label = labelText == null ? null : new TextBlock
      {
        VerticalAlignment = VerticalAlignment.Center,
        HorizontalAlignment = HorizontalAlignment.Left,
        FontSize = 16,
      };

      if (label != null)
      {
        // With a handler, the whole label text becomes one hyperlink that raises the same click
        // handler as the button.
        if (onClick != null)
        {
          var hl = new Hyperlink();
          hl.Inlines.AddRange(BarSegment.ParseSegments(labelText, 16, 10));
          hl.Click += onClick;
          label.Inlines.Add(hl);
        }
        else
          label.Inlines.AddRange(BarSegment.ParseSegments(labelText, 16, 10));
      }

      // The tooltip is attached to the button if one exists, otherwise to the image, and
      // separately to the label.
      if (tooltip.Length > 0)
      {
        if (btn != null)
          btn.ToolTip = CreateLabel(tooltip, 14, 10, "", null, 0D);
        else if (image != null)
          image.ToolTip = CreateLabel(tooltip, 14, 10, "", null, 0D);

        if (label != null)
          label.ToolTip = CreateLabel(tooltip, 14, 10, "", null, 0D);
      }

      return new AWBarIndicator(btn, image, label, prefix, text, suffix, onClick);
    }
    
    /// <summary>
    /// Shorthand for the weight overload that always uses bold and passes the font sizes through.
    /// </summary>
    public static TextBlock CreateLabel(string text, int normalFontSize = 16, int subFontSize = 10, string tooltip = "", RoutedEventHandler onClick = null, double margin = 0D)
    {
      var fontWeight = FontWeights.Bold;
      return CreateLabel(text, fontWeight, tooltip, onClick, margin, normalFontSize, subFontSize);
    }
    
    public static TextBlock CreateLabel(string text, FontWeight weight, string tooltip = "", RoutedEventHandler onClick = null, double margin = 0D,int normalFontSize = 16, int subFontSize = 10)
    {
      var label = new TextBlock
      {
        VerticalAlignment = VerticalAlignment.Center,
        HorizontalAlignment = HorizontalAlignment.Left,
        FontWeight = weight,
        Margin = new Thickness(margin, 0, 0, 0)
      };

      if (onClick != null)
      {
        var hl = new Hyperlink();
        hl.Inlines.AddRange(BarSegment.ParseSegments(text, normalFontSize, subFontSize));
        hl.Click += onClick;
        label.Inlines.Add(hl);
      }
      else
        label.Inlines.AddRange(BarSegment.ParseSegments(text, normalFontSize, subFontSize));
      
      if (tooltip.Length > 0)
        label.ToolTip = CreateLabel(tooltip, FontWeights.Bold, "", null, 0D, 16, 10);
     
      return label;
    }

    /// <summary>
    /// Used on re-render: each call creates a new hyperlink subscribed to the handler, replacing
    /// the one removed by Inlines.Clear.
    /// </summary>
    private static Hyperlink AddClick(string text, RoutedEventHandler onClick, int normalFontSize = 16, int subFontSize = 10)
    {
      var hl = new Hyperlink();
      hl.Inlines.AddRange(BarSegment.ParseSegments(text, normalFontSize, subFontSize));
      hl.Click += onClick;
      return hl;
    }

    public string ResultName => _resultName;

    public AWBarIndicator SetShowResult(bool show)
    {
      _showResult = show;
      return this;
    }

    /// <summary>
    /// A null name is ignored, keeping the previous name instead of clearing it.
    /// </summary>
    public AWBarIndicator SetResultName(string resultName)
    {
      if (resultName == null)
        return this;

      _resultName = resultName;
      return this;
    }

    /// <summary>
    /// The multiplier is applied after threshold selection, so thresholds compare against the
    /// unmultiplied value.
    /// </summary>
    public AWBarIndicator SetMultiplier(double multipler)
    {
      _lastMultiplier = multipler;
      return this;
    }

    public AWBarIndicator SetIsMonthly(bool isMonthly)
    {
      _showMonthly = isMonthly;
      return this;
    }

    /// <summary>
    /// Builds a format such as decimals 2 forced giving "#.00", or not forced giving "#.##"; zero
    /// or negative decimals give "#".
    /// </summary>
    public AWBarIndicator SetDecimals(int decimals, bool forced = false)
    {
      var builder = new StringBuilder("#");

      if (decimals > 0)
      {
        builder.Append(".");

        char c = forced ? '0' : '#';
        for (var i = decimals - 1; i >= 0; i--)
          builder.Append(c);
      }

      _lastDecimalFormat = builder.ToString();

      return this;
    }

    public AWBarIndicator AddThresholdColor(Color color)
    {
      return AddThresholdColor(0, color);
    }

    public AWBarIndicator AddThresholdColor(float threshold, Color color)
    {
      _thresholds.Add(threshold);
      _thresholdColors.Add(color);
      return this;
    }

    /// <summary>
    /// Re-renders with the last value; unlike Create, the new prefix gets no looked-up separator
    /// added.
    /// </summary>
    public bool UpdatePrefix(string prefix)
    {
      _prefixValue = prefix;
      return UpdateValue(_lastValue);
    }

    public bool UpdateSuffix(string suffix)
    {
      _suffixValue = suffix;
      return UpdateValue(_lastValue);
    }

    public AWBarIndicator ShowSurface(bool status)
    {
      _showSurface = status;
      UpdateValue(_lastValue);
      return this;
    }

    /// <summary>
    /// A value that does not parse is ignored, keeping the previous surface and skipping the
    /// re-render.
    /// </summary>
    public void UpdateSurface(string value)
    {
      if (!double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, out var serfaceValue))
        return;

      _averageSurface = serfaceValue;
      UpdateValue(_lastValue);
    }

    /// <summary>
    /// Returns false without storing anything when the result name does not match, so indicators
    /// sharing one feed only react to their own result.
    /// </summary>
    public bool UpdateValue(string result, string value)
    {
      if (result != _resultName)
        return false;

      return UpdateValue(value);
    }

    private bool UpdateValue(string value)
    {
      // Stored before parsing, so a later re-render retries even a value that failed to parse.
      _lastValue = value;
      if (_showMonthly)
      {
        // Monthly mode expects comma-separated values and sums the first 12; entries that fail to
        // parse count as 0, and fewer than 12 entries render an empty value.
        var values = value.Split(',');
        if (values.Length < 12)
          return UpdateLabel("");

        var totalValue = 0f;
        for (int i = 0; i < 12; i++)
        {
          if (float.TryParse(values[i], NumberStyles.Any, CultureInfo.InvariantCulture, out var monthValue))
            totalValue += monthValue;
        }

        // Divides by the average surface only when surface display is on and the surface exceeds
        // 0.01, avoiding a near-zero divisor. Example: twelve 10s sum to 120, and a surface of 60
        // gives 2.
        return UpdateLabel(totalValue / ((_showSurface && _averageSurface > 0.01) ? _averageSurface : 1));
      }

      // Non-monthly values that fail to parse leave the label unchanged and return false.
      if (!double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, out var valueD))
        return false;

      return UpdateLabel(valueD);
    }

    private bool UpdateLabel(double value)
    {
      if (_label == null)
        return false;

      if (_thresholdColors.Count > 0)
      {
        // Picks the highest index whose threshold is less than or equal to the value, defaulting
        // to 0. Example: thresholds 0, 50, 100 with value 75 stop at index 1; value -5 matches
        // none and uses index 0. The result depends on thresholds being added in ascending order.
        int index = 0;

        for (int i = _thresholds.Count - 1; i >= 0; i--)
        {
          if (!(value < _thresholds[i]))
          {
            index = i;
            break;
          }
        }

        _defaultIndicatorColor = _thresholdColors[index];
      }

      value *= _lastMultiplier;
      // With the zero-decimal "#" format, nonzero values are rounded half away from zero first, so
      // 2.5 shows as 3.
      if (value != 0 && _lastDecimalFormat.Length == 1)
        value = Math.Round(value, MidpointRounding.AwayFromZero);

      _lastSurface = value;
      return UpdateLabel(_lastSurface.ToString(_lastDecimalFormat));
    }

    private bool UpdateLabel(string value)
    {
      if (_label == null)
        return false;

      // With results hidden, the initial text is shown instead, but it still receives the color
      // wrapping and the prefix and suffix.
      if (!_showResult)
        value = _prefixOfDefault;

      // Wraps the value in looked-up strings, one of them formatted with the indicator color's R,
      // G, B and A bytes, before adding prefix and suffix.
      value = string.Concat(
        StringLookup.Lookup("", 57685),
        string.Format(StringLookup.Lookup("", 62715), _defaultIndicatorColor.R, _defaultIndicatorColor.G, _defaultIndicatorColor.B, _defaultIndicatorColor.A),
        StringLookup.Lookup("", 61760),
        value,
        StringLookup.Lookup("", 61591));
      if (_prefixValue != null)
        value = _prefixValue + value;

      if (_suffixValue != null)
        value = value + _suffixValue;

      // Old inlines are removed first so each update replaces the text instead of appending to it.
      _label.Inlines.Clear();

      if (_onClick != null)
      {
        _label.Inlines.Add(AddClick(value, _onClick, 16, 10));
        return true;
      }

      _label.Inlines.AddRange(BarSegment.ParseSegments(value, 16, 10));

      return true;
    }

    public Button Button => _button;
    public Image Image => _image;
    public TextBlock Label => _label;

    public bool IsVisible
    {
      get => _isVisible;
      set => _isVisible = value;
    }

    /// <summary>
    /// One piece of label text with its style flags and color, produced while parsing markup.
    /// </summary>
    private struct BarSegment
    {
      private string _text;
      private SegmentStyle _style;
      private Color _color;

      private BarSegment(string text, SegmentStyle style, Color color)
      {
        _text = text;
        _style = style;
        _color = color;
      }

      /// <summary>
      /// Flags combine, so a segment can be both Bold and Small; Skip marks the line-break segments
      /// that the styling passes leave untouched.
      /// </summary>
      [Flags]
      public enum SegmentStyle : int
      {
        Normal = 0,
        Bold = 1,
        Small = 2,
        Skip = 4
      }

      public static List<Inline> ParseSegments(string text, int normalFontSize = 16, int subFontSize = 10)
      {
        var segments = new List<BarSegment>();

        // Rewrites alternative markers into the tokens that the bold and small passes split on
        // below, so either spelling works.
        text = text.Replace(StringLookup.Lookup("", 60856), "");
        text = text.Replace(StringLookup.Lookup("", 57454), StringLookup.Lookup("", 62569));
        text = text.Replace(StringLookup.Lookup("", 58047), StringLookup.Lookup("", 57633));
        text = text.Replace(StringLookup.Lookup("", 59986), StringLookup.Lookup("", 58632));

        // Splits on three separators and rejoins the lines with a Skip segment holding one of
        // them, so line breaks survive rendering but are never split by style tokens.
        var lines = text.Split(new[] { StringLookup.Lookup("", 62661), StringLookup.Lookup("", 62669), StringLookup.Lookup("", 60718) }, StringSplitOptions.None);
        for (int i = 0; i < lines.Length; i++)
        {
          segments.Add(new BarSegment(lines[i], SegmentStyle.Normal, Colors.Black));
          if (i + 1 < lines.Length)
            segments.Add(new BarSegment(StringLookup.Lookup("", 62669), SegmentStyle.Skip, Colors.Black));
        }

        // Bold is applied before Small and colors last; each pass splits the segments made by the
        // previous one, so the styles nest.
        segments = ApplyStyle(segments, StringLookup.Lookup("", 62569), SegmentStyle.Bold);
        segments = ApplyStyle(segments, StringLookup.Lookup("", 57633), SegmentStyle.Small);
        segments = ApplyColors(segments);

        var retVal = new List<Inline>();
        foreach (var segment in segments)
        {
          var run = new Run(segment._text);
          // Small segments use subFontSize and all others normalFontSize; Skip segments render at
          // the normal size in black.
          run.FontSize = (segment._style & SegmentStyle.Small) != 0 ? subFontSize : normalFontSize;
          run.Foreground = new SolidColorBrush(segment._color);

          Inline inline = run;
          if ((segment._style & SegmentStyle.Bold) != 0)
            inline = new Bold(inline);

          retVal.Add(inline);
        }
        return retVal;
      }

      /// <summary>
      /// Splits a segment on the token and alternates the style on and off across its parts,
      /// starting on if the text begins with the token. Example: "a*b*c" with token "*" gives a
      /// normal, b styled, c normal. The toggle state resets for each segment, so a style does not
      /// carry across line breaks.
      /// </summary>
      private static List<BarSegment> ApplyStyle(List<BarSegment> segments, string token, SegmentStyle style)
      {
        var result = new List<BarSegment>();
        foreach (var segment in segments)
        {
          if (segment._style == SegmentStyle.Skip || !segment._text.Contains(token))
          {
            result.Add(segment);
            continue;
          }

          var currentStyle = segment._style;
          // Empty parts are dropped, so adjacent tokens produce no empty runs.
          var parts = segment._text.Split(new[] { token }, StringSplitOptions.RemoveEmptyEntries);
          var toggled = segment._text.StartsWith(token);
          for (int i = 0; i < parts.Length; i++)
          {
            var hasStyle = (currentStyle & style) != 0;
            if (toggled && !hasStyle)
              currentStyle |= style;
            else if (hasStyle)
              currentStyle &= ~style;

            // Color is reset to black here, which is harmless because colors are applied in the
            // later pass.
            result.Add(new BarSegment(parts[i], currentStyle, Colors.Black));
            toggled = !toggled;
          }
        }
        return result;
      }

      private static List<BarSegment> ApplyColors(List<BarSegment> segments)
      {
        var result = new List<BarSegment>();
        var tag = StringLookup.Lookup("", 58477);
        foreach (var segment in segments)
        {
          if (segment._style == SegmentStyle.Skip || !segment._text.Contains(tag))
          {
            result.Add(segment);
            continue;
          }

          // Splits on the opening tag and a second looked-up string, alternating colored and
          // uncolored parts, starting colored if the text begins with the tag.
          var parts = segment._text.Split(new[] { tag, StringLookup.Lookup("", 58794) }, StringSplitOptions.RemoveEmptyEntries);
          var colored = segment._text.StartsWith(tag);
          var color = Colors.Black;
          var colorText = "";
          for (int i = 0; i < parts.Length; i++)
          {
            if (colored)
            {
              // The color text runs up to the looked-up delimiter and is parsed by
              // ColorTranslator.FromHtml; only red, green and blue are kept, so any alpha is
              // dropped.
              colorText = parts[i].Substring(0, parts[i].IndexOf(StringLookup.Lookup("", 59294)));
              var parsed = System.Drawing.ColorTranslator.FromHtml(colorText);
              color = Color.FromRgb(parsed.R, parsed.G, parsed.B);
              // Removes the color text and the two characters that follow it, leaving only the
              // visible text of the part.
              parts[i] = parts[i].Substring(colorText.Length + 2);
            }
            else
              color = Colors.Black;

            result.Add(new BarSegment(parts[i], segment._style, color));
            colored = !colored;
          }
        }
        return result;
      }
    }
  }
}
