/*
 * Holds the formatting state of a text edit (font family, size, bold, italic, underline, two
 * alignments, list flags, font, fill and border colors, border width) and tells listeners when a
 * part of it changes. Each property setter compares the new value with the stored one and raises
 * that property's own event only on a real change. Repeated assignments of the same value
 * therefore stay silent. Reset pushes every property to a default through these setters, so it
 * raises events only for properties that actually move. GetFont turns the family, size and style
 * flags into a new Font.
 */
using System;
using System.Drawing;
namespace Quaratia.Ubiquity {
  public class TextEditController {
    public event EventHandler SilentReset;
    public event EventHandler FontFamilyNameChanged;
    public event EventHandler FontSizeChanged;
    public event EventHandler BoldChanged;
    public event EventHandler ItalicChanged;
    public event EventHandler UnderlineChanged;
    public event EventHandler HorizontalAlignmentChanged;
    public event EventHandler VerticalAlignmentChanged;
    public event EventHandler BulletedListChanged;
    public event EventHandler NumberedListChanged;
    public event EventHandler FontColorChanged;
    public event EventHandler FillColorChanged;
    public event EventHandler BorderColorChanged;
    public event EventHandler BorderWidthChanged;

    /// <summary>
    /// Each raiser checks for null first, so raising an event with no subscribers does nothing
    /// instead of throwing.
    /// </summary>
    private void OnSilentReset(EventArgs e) {
      if(SilentReset != null)
        SilentReset(this, e);
    }
    private void OnFontFamilyNameChanged(EventArgs e) {
      if(FontFamilyNameChanged != null)
        FontFamilyNameChanged(this, e);
    }
    private void OnFontSizeChanged(EventArgs e) {
      if(FontSizeChanged != null)
        FontSizeChanged(this, e);
    }
    private void OnBoldChanged(EventArgs e) {
      if(BoldChanged != null)
        BoldChanged(this, e);
    }
    private void OnItalicChanged(EventArgs e) {
      if(ItalicChanged != null)
        ItalicChanged(this, e);
    }
    private void OnUnderlineChanged(EventArgs e) {
      if(UnderlineChanged != null)
        UnderlineChanged(this, e);
    }
    private void OnHorizontalAlignmentChanged(EventArgs e) {
      if(HorizontalAlignmentChanged != null)
        HorizontalAlignmentChanged(this, e);
    }
    private void OnVerticalAlignmentChanged(EventArgs e) {
      if(VerticalAlignmentChanged != null)
        VerticalAlignmentChanged(this, e);
    }
    private void OnBulletedListChanged(EventArgs e) {
      if(BulletedListChanged != null)
        BulletedListChanged(this, e);
    }
    private void OnNumberedListChanged(EventArgs e) {
      if(NumberedListChanged != null)
        NumberedListChanged(this, e);
    }
    private void OnFontColorChanged(EventArgs e) {
      if(FontColorChanged != null)
        FontColorChanged(this, e);
    }
    private void OnFillColorChanged(EventArgs e) {
      if(FillColorChanged != null)
        FillColorChanged(this, e);
    }
    private void OnBorderColorChanged(EventArgs e) {
      if(BorderColorChanged != null)
        BorderColorChanged(this, e);
    }
    private void OnBorderWidthChanged(EventArgs e) {
      if(BorderWidthChanged != null)
        BorderWidthChanged(this, e);
    }
    public TextEditController() {
    }
    /// <summary>
    /// Assigns through the public setters rather than the fields, so listeners see every property
    /// that moves. On a fresh instance, FontSize 0 and the false flags already match their defaults
    /// and raise nothing, while the family, alignments and colors do raise.
    /// </summary>
    public void Reset() {
      FontFamilyName = "";
      FontSize = 0;
      Bold = false;
      Italic = false;
      Underline = false;
      // -1 is not one of the named StringAlignment members (Near, Center, Far), so any later real
      // alignment counts as a change and raises the event.
      HorizontalAlignment = (StringAlignment) (-1);
      VerticalAlignment = (StringAlignment) (-1);
      BulletedList = false;
      NumberedList = false;
      FontColor = Color.Black;
      FillColor = Color.Transparent;
      BorderColor = Color.Transparent;
      BorderWidth = -1;
    }

    private string _FontFamilyName;
    public string FontFamilyName {
      get {
        return _FontFamilyName;
      }
      set {
        // While the field is null, every assignment raises the event, including assigning null.
        // Once it is set, assigning null also raises, because Equals(null) is false. Comparison is
        // ordinal and case-sensitive, so "Arial" to "arial" counts as a change.
        if(_FontFamilyName == null || !_FontFamilyName.Equals(value)) {
          _FontFamilyName = value;
          OnFontFamilyNameChanged(EventArgs.Empty);  
        }
      }
    }
    private float _FontSize;
    public float FontSize {
      get {
        return _FontSize;
      }
      set {
        // Exact float comparison: 12f to 12.0001f raises the event. NaN never equals itself, so
        // assigning NaN raises it every time.
        if(_FontSize != value) {
          _FontSize = value;
          OnFontSizeChanged(EventArgs.Empty);
        }
      }
    }
    private bool _Bold;
    public bool Bold {
      get {
        return _Bold;
      }
      set {
        if(_Bold != value) {
          _Bold = value;
          OnBoldChanged(EventArgs.Empty);
        }
      }
    }
    private bool _Italic;
    public bool Italic {
      get {
        return _Italic;
      }
      set {
        if(_Italic != value) {
          _Italic = value;
          OnItalicChanged(EventArgs.Empty);
        }
      }
    }
    private bool _Underline;
    public bool Underline {
      get {
        return _Underline;
      }
      set {
        if(_Underline != value) {
          _Underline = value;
          OnUnderlineChanged(EventArgs.Empty);
        }
      }
    }
    private StringAlignment _HorizontalAlignment;
    public StringAlignment HorizontalAlignment {
      get {
        return _HorizontalAlignment;
      }
      set {
        // Enum Equals compares the underlying values, so casting the same number twice raises
        // nothing the second time.
        if(!_HorizontalAlignment.Equals(value)) {
          _HorizontalAlignment = value;
          OnHorizontalAlignmentChanged(EventArgs.Empty);
        }
      }
    }
    private StringAlignment _VerticalAlignment;
    public StringAlignment VerticalAlignment {
      get {
        return _VerticalAlignment;
      }
      set {
        if(!_VerticalAlignment.Equals(value)) {
          _VerticalAlignment = value;
          OnVerticalAlignmentChanged(EventArgs.Empty);
        }
      }
    }
    private bool _BulletedList;
    public bool BulletedList {
      get {
        return _BulletedList;
      }
      set {
        // The bulleted and numbered flags are independent; setting one leaves the other as it was.
        if(!_BulletedList.Equals(value)) {
          _BulletedList = value;
          OnBulletedListChanged(EventArgs.Empty);
        }
      }
    }
    private bool _NumberedList;
    public bool NumberedList {
      get {
        return _NumberedList;
      }
      set {
        if(!_NumberedList.Equals(value)) {
          _NumberedList = value;
          OnNumberedListChanged(EventArgs.Empty);
        }
      }
    }
    private Color _FontColor;
    public Color FontColor {
      get {
        return _FontColor;
      }
      set {
        // Color.Equals compares the known-color identity and name as well as ARGB, so switching
        // from Color.Black to Color.FromArgb(255, 0, 0, 0) raises the event even though the pixels
        // match.
        if(!_FontColor.Equals(value)) {
          _FontColor = value;
          OnFontColorChanged(EventArgs.Empty);
        }
      }
    }
    private Color _FillColor;
    public Color FillColor {
      get {
        return _FillColor;
      }
      set {
        if(!_FillColor.Equals(value)) {
          _FillColor = value;
          OnFillColorChanged(EventArgs.Empty);
        }
      }
    }

    /// <summary>
    /// Reads the fields directly and builds a fresh Font on each call, which the caller owns and
    /// should dispose. The Font constructor rejects a size of zero or less, so after Reset a
    /// positive FontSize must be set before calling this.
    /// </summary>
    public Font GetFont() {
      // Regular is zero, so ORing in flags builds the combination: Bold and Underline set gives
      // Bold | Underline, and no flags leaves Regular.
      FontStyle fontStyle = FontStyle.Regular;
      if(_Bold)
        fontStyle |= FontStyle.Bold;
      if(_Italic)
        fontStyle |= FontStyle.Italic;
      if(_Underline)
        fontStyle |= FontStyle.Underline;
      return new Font(_FontFamilyName, _FontSize, fontStyle);
    }

    private Color _BorderColor;
    public Color BorderColor {
      get {
        return _BorderColor;
      }
      set {
        if(!_BorderColor.Equals(value)) {
          _BorderColor = value;
          OnBorderColorChanged(EventArgs.Empty);
        }
      }
    }
    private float _BorderWidth;
    public float BorderWidth {
      get {
        return _BorderWidth;
      }
      set {
        // Same exact float comparison as FontSize. Reset's -1 differs from the initial 0, so the
        // first Reset raises this event.
        if(_BorderWidth != value) {
          _BorderWidth = value;
          OnBorderWidthChanged(EventArgs.Empty);
        }
      }
    }
  }
}
