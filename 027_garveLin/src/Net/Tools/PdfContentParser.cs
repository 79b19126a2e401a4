/*
 * Extracts positioned text from one PDF page's content stream using iTextSharp's tokenizer.
 * EnumerateTextElements resets the per-page state and hands each parsed operator to RunOperator.
 * RunOperator updates the graphics state, moves the text line start, shows text, or opens and
 * closes marked-content blocks. A marked block joins the results in items only when its non-empty
 * parts are merged at EMC.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using iTextSharp.text.pdf;

namespace garveLin.Net.Tools {
    public partial class Pdf {
        private partial class SimplePdfDocumentContentParser {
            /// <summary>
            /// Runs the text operators of one page's content stream and returns the text parts,
            /// the ranges they form and the marked-content blocks, in the order they end.
            /// </summary>
            internal IEnumerable<IFoundTextFragment> EnumerateTextElements(byte[] content, PdfDictionary resources, int pageNumber) {
                // Missing resources become an empty dictionary, so the Tf font lookup yields null
                // instead of throwing.
                this.Resources = resources ?? new PdfDictionary();
                this.items = new List<IFoundTextFragment>();
                this.mTextStartLocation = new PointF(-1, -1);
                this.currentTextPart = new FoundText(pageNumber);
                this.currentTextRange = new FoundTextRange(pageNumber);
                this.currentTextRange.Blocks.Add(this.currentTextPart);

                var parser = new PdfContentParser(new PrTokeniser(content));
                var operands = new List<PdfObject>();
                // Parse fills operands with the operator as its last element, and an empty list
                // marks the end of the stream.
                while (parser.Parse(operands).Count > 0) {
                    var op = operands[operands.Count - 1].ToString();
                    this.RunOperator(op, operands, pageNumber);
                }
                this.FinishCurrentTextRange();
                return this.items;
            }

            private void RunOperator(string op, List<PdfObject> operands, int pageNumber) {
                float Number(int index) => ((PdfNumber)operands[index]).FloatValue;
                switch (op) {
                    case "q":
                        this.SaveGS();
                        break;
                    case "Q":
                        this.RestoreGS();
                        break;
                    case "BT":
                        this.SetLineStart(new Matrix());
                        break;
                    case "Tf":
                        // For "/F1 12 Tf", operands[0] is /F1, which is looked up in the page's
                        // Font dictionary. Only an indirect reference changes the font, while the
                        // size 12 is set either way.
                        var fontRef = this.Resources.GetAsDict(PdfName.Font)?.Get((PdfName)operands[0]) as PrIndirectReference;
                        if (fontRef != null) {
                            this.GraphicsState.SetFont(fontRef);
                        }
                        this.GraphicsState.FontSize = Number(1);
                        break;
                    case "Tc":
                        this.GraphicsState.CharacterSpacing = Number(0);
                        break;
                    case "Tw":
                        this.GraphicsState.WordSpacing = Number(0);
                        break;
                    case "Tz":
                        // Tz is a percentage: 100 gives 1.0 and 50 gives 0.5.
                        this.GraphicsState.HorizontalScaling = Number(0) / 100f;
                        break;
                    // Leading is kept as the move that T* applies, so it is the negative of TL.
                    case "TL":
                        this.GraphicsState.Leading = -Number(0);
                        break;
                    case "TD":
                        // Leading is stored unnegated because TD's ty is already the move: "0 -14
                        // TD" leaves Leading at -14, just as "14 TL" does.
                        this.GraphicsState.Leading = Number(1);
                        this.MoveLineStart(Number(0), Number(1));
                        break;
                    case "Td":
                        this.MoveLineStart(Number(0), Number(1));
                        break;
                    case "Tm":
                        this.SetLineStart(new Matrix(Number(0), Number(1), Number(2), Number(3), Number(4), Number(5)));
                        break;
                    case "T*":
                        this.MoveToNewLine();
                        break;
                    case "Tj":
                    case "TJ":
                        this.ShowText(operands[0]);
                        break;
                    case "'":
                        this.MoveToNewLine();
                        this.ShowText(operands[0]);
                        break;
                    // The " operator takes word spacing, character spacing and the string, in that
                    // order.
                    case "\"":
                        this.GraphicsState.WordSpacing = Number(0);
                        this.GraphicsState.CharacterSpacing = Number(1);
                        this.MoveToNewLine();
                        this.ShowText(operands[2]);
                        break;
                    case "BMC":
                    case "BDC":
                        // Only one marked block is tracked at a time; a new BMC or BDC replaces
                        // the current one, and nesting is not followed.
                        this.currentMarkedTextBlock = new FoundMarkedTextBlock(pageNumber);
                        break;
                    case "EMC":
                        this.FinishMarkedTextBlock();
                        break;
                }
            }

            /// <summary>
            /// Td and TD move from the start of the current line, not from where the text ended.
            /// </summary>
            private void MoveLineStart(float tx, float ty) {
                // The text matrix keeps its scale and skew, but its translation is swapped for the
                // line start. Translate prepends, so tx and ty are scaled too: with a scale of 2
                // and a line start of (72, 700), "0 -14 Td" lands at (72, 672).
                var e = this.GraphicsState.TextMatrix.Elements;
                var m = new Matrix(e[0], e[1], e[2], e[3], this.GraphicsState.TextLineStartPosition.X, this.GraphicsState.TextLineStartPosition.Y);
                m.Translate(tx, ty);
                this.SetLineStart(m);
            }

            private void SetLineStart(Matrix m) {
                this.SetNewTextOutPosition(m);
                this.GraphicsState.TextLineStartPosition = new PointF(m.OffsetX, m.OffsetY);
            }

            private void FinishMarkedTextBlock() {
                var block = this.currentMarkedTextBlock;
                this.currentMarkedTextBlock = null;
                // Parts without text are dropped before merging, and when none are left the block
                // is discarded.
                var parts = block?.Blocks.Where(b => !string.IsNullOrEmpty(b.Text)).ToList();
                if (parts == null || parts.Count == 0) {
                    return;
                }
                block.Text = string.Concat(parts.Select(b => b.Text));
                // Parts "Hel" at (0, 0, 10, 5) and "lo" at (10, 0, 6, 5) give "Hello" with bounds
                // (0, 0, 16, 5) and the larger of their font sizes.
                block.Bounds = parts.Select(b => b.Bounds).Aggregate(RectangleF.Union);
                block.FontSize = parts.Max(b => b.FontSize);
                this.items.Add(block);
            }
        }
    }
}
