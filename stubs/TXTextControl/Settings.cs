// Stand-in for TX Text Control (not served): settings, enumerations, event arguments, bars,
// barcodes and the spell checker of the text control.
using System;
using System.Globalization;
using System.Windows.Forms;

namespace TXTextControl
{
    public class LoadSettings
    {
        public ApplicationFieldFormat ApplicationFieldFormat { get; set; }
        public string[] ApplicationFieldTypeNames { get; set; }
        public string LoadedFile { get; set; } = "";
        public PageSize PageSize { get; set; }
        public PageMargins PageMargins { get; set; }
    }

    public class SaveSettings
    {
        public int ImageMaxResolution { get; set; }
        public string ImageSavePath { get; set; }
        public string SavedFile { get; set; } = "";
        public PageSize PageSize { get; set; }
        public PageMargins PageMargins { get; set; }
    }

    [Flags] public enum AppendSettings { None = 0, StartWithNewParagraph = 1, StartWithNewSection = 8 }
    [Flags] public enum StreamType { PlainText = 1, RichTextFormat = 2, HTMLFormat = 4, InternalFormat = 8, MSWord = 16, AdobePDF = 32, InternalUnicodeFormat = 64, WordprocessingML = 128, AdobePDFA = 256 }
    public enum BinaryStreamType { InternalFormat = 1, MSWord = 2, AdobePDF = 3, InternalUnicodeFormat = 4, WordprocessingML = 5, AdobePDFA = 6 }
    public enum StringStreamType { PlainText = 1, RichTextFormat = 2, HTMLFormat = 3 }
    public enum ApplicationFieldFormat { MSWord = 1, MSWordTXFormFields = 7 }
    public enum HeaderFooterType { Header = 1, FirstPageHeader = 2, Footer = 4, FirstPageFooter = 8 }
    public enum ViewMode { Normal = 0, PageView = 1 }
    public enum ListType { None = 0, Bulleted = 1, Numbered = 2 }
    public enum NumberFormat { ArabicNumbers = 0, Letters = 1, CapitalLetters = 2, RomanNumbers = 3, SmallRomanNumbers = 4 }
    public enum HorizontalAlignment { Left = 0, Center = 1, Right = 2 }
    public enum ImageSaveMode { SaveAsData = 0, SaveAsFileReference = 1 }
    public enum ImageInsertionMode { AsCharacter = 0, DisplaceText = 1 }
    public enum TextFrameInsertionMode { AsCharacter = 0, DisplaceText = 1 }
    [Flags] public enum HeaderFooterActivationStyle { ActivateNone = 0, AllowActivationWithMouseClick = 1, AllowDeactivationWithKeyboard = 2 }
    public enum HighlightMode { Never = 0, Activated = 1, Always = 2 }
    public enum TableAddPosition { Before = 0, After = 1 }

    /// <summary>The stand-in is no licensed product: it reports no product level.</summary>
    public class VersionInfo
    {
        public int Level { get; }
    }

    public class HeaderFooterEventArgs : EventArgs
    {
        public HeaderFooterEventArgs(HeaderFooter headerFooter) { HeaderFooter = headerFooter; }
        public HeaderFooter HeaderFooter { get; }
    }
    public class ImageEventArgs : EventArgs
    {
        public ImageEventArgs(Image image) { Image = image; }
        public Image Image { get; }
    }
    public class TextFrameEventArgs : EventArgs
    {
        public TextFrameEventArgs(TextFrame frame) { TextFrame = frame; }
        public TextFrame TextFrame { get; }
    }
    public class DocumentLinkEventArgs : EventArgs
    {
        public DocumentLinkEventArgs(DocumentLink link) { DocumentLink = link; }
        public DocumentLink DocumentLink { get; }
    }
    public class HypertextLinkEventArgs : EventArgs
    {
        public HypertextLinkEventArgs(HypertextLink link) { HypertextLink = link; }
        public HypertextLink HypertextLink { get; }
    }
    public class AdaptFontEventArgs : EventArgs
    {
        public string FontName { get; set; }
        public string AdaptedFontName { get; set; }
    }
    public delegate void FieldClickedEventHandler(TextField field);

    /// <summary>
    /// These bars are empty controls that show nothing and are never filled or updated, while TX
    /// Text Control's button bar, ruler bars and status bar show and change the formatting and
    /// position of the text.
    /// </summary>
    public class ButtonBar : ToolStrip { }
    public class RulerBar : Control { }
    public class StatusBar : StatusStrip { }
}

namespace TXTextControl.Barcode
{
    public class TXBarcodeControl
    {
        public string Text { get; set; } = "";
        public int UpperTextLength { get; set; }
    }
}

namespace TXTextControl.DataVisualization
{
    public class BarcodeFrame : TXTextControl.FrameBase
    {
        public TXTextControl.Barcode.TXBarcodeControl Barcode { get; } = new TXTextControl.Barcode.TXBarcodeControl();
    }
}

namespace TXTextControl.Proofing
{
    /// <summary>The stand-in checks no spelling.</summary>
    public class TXSpellChecker : System.ComponentModel.Component
    {
        public CultureInfo[] DetectableLanguageScopes { get; set; }
        /// <summary>
        /// No options dialog is shown here and Cancel always comes back, while TX Text Control
        /// opens the spell checker's options dialog.
        /// </summary>
        public DialogResult OptionsDialog() => DialogResult.Cancel;
    }
    public class TXSpell { }
}
