/*
 * Represents a text object placed freely on the drawing: it is read from a binary record, written
 * back to one and shown as a WPF TextBlock. The three constructors read the same fixed fields
 * (colour, anchor, orientation, position, font, stretch factors, size), then the main text and two
 * auxiliary texts. They differ only in whether a four-byte header with a length comes first. Write
 * emits that header with Length, and WriteSubPart leaves out the length, matching the
 * constructors. RenderTo builds the TextBlock, ArrangeFreeText rotates, stretches and anchors it,
 * and the result widens the static bounds held in WSDataObject. ToSubPart and ToMainPart convert
 * by serializing with ToArray and parsing the bytes again.
 */
namespace Teldatra.CadLib
{
	using System;
	using System.IO;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Media;
	using System.Collections;
	using System.Linq;

	/// <summary>
	/// Beschreibt ein einfaches Textobject, das frei auf dem Bildschirm bewegt
	/// werden kann und die Schriftart mit <c>WSFreeText.FontType</c> hat.
	/// </summary>
	public class WSFreeText: WSText, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable
	{
		#region Spezial Fonts

		///<summary>Proportionale Schriftart</summary>
		protected static FontFamily cPropFont = new FontFamily("Arial");
		///<summary>Zusätzliche Schriftart</summary>
		protected static FontFamily cSpecialFont = new FontFamily("Times New Roman");
		///<summary>Größenfaktoe für den Proportionalen Font</summary>
		protected static double cPropFontFactor = 17.5;

		#endregion

		#region Enumerations

		///<summary>
		/// Enumeration: Schriftartauswahl
		/// </summary>
		public enum FontType: byte
		{
			/// <summary>Standard Font (Teldatra 3D)</summary>
			Standard = 4,
			/// <summary>Proportional Font (Arial)</summary>
			Proportional = 5,
			/// <summary>Special Font (Times New Roman)</summary>
			Special = 6
		}

		#endregion

		#region Properties

		///<summary>Schriftart: Teldatra 3D, Arial oder Times New Roman</summary>
		/// <seealso cref="FontType"/>
		public FontType Font { get; set; }
		///<summary>Zeichensatzvariable in horizontaler Richtung (1.0 = unskaliert)</summary>
		public float StretchX { get; set; }
		///<summary>Zeichensatzvariable in vertikaler Richtung (1.0 = unskaliert)</summary>
		public float StretchY { get; set; }
		///<summary>Breite</summary>
		public short Width { get; set; }
		///<summary>Höhe</summary>
		public short Height { get; set; }
		/// <summary>
		/// Berechnen der Gesamtgröße des Freitext-Objektes in Byte
		/// </summary>
		public override int Length
		{
			get
			{
				// Byte count that Write stores as the length field and that the byte-array
				// constructor uses to step to the next object. Each of the three texts is padded
				// so the running total stays even, then the header and fixed fields are added.
				// Example: visible text "Hello" with two empty auxiliary texts gives 5→6, 6→8,
				// 8→10, plus 28 = 38.
				int icnt = this.Value.Length;						// Länge Textinhalt

				// The extra byte comes before the padding, so it can change the branch taken: with
				// 5 characters the block grows from 6 to 8 bytes when the object is invisible.
				if (this.Visible == false) icnt++;
				// Odd totals get one byte and even totals two, so each block ends on an even count
				// and adds at least one byte beyond its content; an empty string still takes 2.
				if ((icnt & 1) == 1)								// Länge + Count +
					icnt += 1;										// RFU + Textinhalt (Count=Gerade)
				else												// Länge + Count +
					icnt += 2;										// RFU + Textinhalt (Count=Ungerade)

				// The running total is even at this point, so the parity test below depends only
				// on the length of m_Value2; the same holds for m_Value3.
				icnt += this.m_Value2.Length;						// kp-Inhalt
				if ((icnt & 1) == 1)								// Länge + Count +
					icnt += 1;										// RFU + Sprite (Count=Gerade)
				else												// Länge + Count +
					icnt += 2;										// RFU + Sprite (Count=Ungerade)

				icnt += this.m_Value3.Length;						// bp-Inhalt
				if ((icnt & 1) == 1)								// Länge + Count +
					icnt += 1;										// RFU + Tishufont ind. (Count=Gerade)
				else												// Länge + Count +
					icnt += 2;										// RFU + Tishufont ind. (Count=Ungerade)

				// 28 is the 4-byte header (type, id, length) plus the 24 bytes of fixed fields
				// that come before the texts in the record.
				icnt += 28;											// Länge + Type + Länge + Zusätzlicher Daten (Count=Gerade)

				return icnt;
			}
		}
		/// <summary>
		/// Schriftgröße
		/// </summary>
		public override byte FontSize
		{
			// Derived from StretchY at 17.5 points per unit and truncated by the byte cast:
			// StretchY 1.0 gives 17, and StretchY 2.0 gives 35.
			get
			{
				return (byte) (cPropFontFactor * this.StretchY);
			}
			// Stores the size only as StretchY (value / 17.5) and leaves StretchX alone, so the
			// horizontal stretch ratio used when rendering also changes.
			set
			{
				this.StretchY = (float) (value / cPropFontFactor);
			}
		}
		/// <summary>
		/// Orientierung in Grad
		/// </summary>
		public Int16 Degrees
		{
			// Orientation holds tenths of a degree, and integer division drops the remainder, so
			// 900 and 905 both read as 90.
			get
			{
				return (Int16) ((Int16) this.Orientation / 10);
			}
			// Multiplies back to tenths. Any value is accepted; ArrangeFreeText lays out unnamed
			// orientations the same way as 90 degrees.
			set
			{
				this.Orientation = (TextOrientation) (value * 10);
			}
		}
		/// <summary>
		/// RFU1
		/// </summary>
		public byte Unknown1;

		#endregion

		#region Arrange Text on screen

		/// <summary>
		/// Arrange a <c>TextBlock</c> with rotation, scaling and alignment
		/// </summary>
		/// <param name="Obj">Object to render.</param>
		protected void ArrangeFreeText(TextBlock Obj)
		{
			// Anchor point on the canvas, computed from Position and the Zero reference. Every
			// case below offsets the Margin from it so that the corner or edge chosen by Padding
			// lands on this point.
			Point position = this.Position.ToPoint(this.Zero);

			// Each case sets LayoutTransform before calling Measure, because WPF includes the
			// layout transform in DesiredSize, so the offsets use the rotated bounding box. The
			// ScaleTransform is a render transform, which does not affect DesiredSize. The offsets
			// therefore use the unstretched size, and RenderTransformOrigin fixes which edge stays
			// on the anchor during stretching.
			switch (this.Orientation)
			{
				case TextOrientation.Normal:
					Obj.LayoutTransform = null;
					Obj.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
					// The stretch factor is StretchX/StretchY×1.4, because the vertical size
					// already follows StretchY through FontSize. For example, StretchX 0.5 with
					// StretchY 1.0 gives 0.7.
					Obj.RenderTransform = new ScaleTransform(this.StretchX / this.StretchY * 1.4, 1);
					// For unrotated text, Right and Center shift by the full or half measured
					// width. They also pin Width to that width, so the stretch origin (1 or 0.5)
					// keeps that edge or the centre on the anchor.
					switch (this.Padding)
					{
						case TextPadding.LeftTop:
							Obj.Margin = new Thickness(position.X, position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.RightTop:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width, position.Y, 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(1, 0);
							break;
						case TextPadding.CenterTop:
							Obj.Margin = new Thickness(position.X -Obj.DesiredSize.Width / 2, position.Y, 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(0.5, 0);
							break;
						case TextPadding.LeftBottom:
							Obj.Margin = new Thickness(position.X, position.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.RightBottom:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width, position.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(1, 0);
							break;
						case TextPadding.CenterBottom:
							Obj.Margin = new Thickness(position.X -Obj.DesiredSize.Width / 2, position.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(0.5, 0);
							break;
						case TextPadding.LeftMiddle:
							// Middle uses 80% of one line height; in the example above, the top
							// moves 16 up.
							Obj.Margin = new Thickness(position.X, position.Y - (Obj.DesiredSize.Height * 0.8) / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.RightMiddle:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width, position.Y - (Obj.DesiredSize.Height * 0.8) / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(1, 0);
							break;
						case TextPadding.CenterMiddle:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / 2, position.Y - (Obj.DesiredSize.Height * 0.8) / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(0.5, 0);
							break;
					}
					break;
				// Upside-down text swaps the roles of the anchors. Left uses the right edge of the
				// box, Top subtracts one line height, and Middle uses 20% instead of 80%.
				case TextOrientation.Degree180:
					// The angle is the orientation in degrees, negated because a positive WPF
					// angle turns clockwise on screen; a value of 1800 gives -180.
					Obj.LayoutTransform = new RotateTransform(-(Int16) this.Orientation / 10);
					Obj.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
					Obj.RenderTransform = new ScaleTransform(this.StretchX / this.StretchY * 1.4, 1);
					switch (Padding)
					{
						case TextPadding.LeftTop:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width, position.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(1, 0);
							break;
						case TextPadding.RightTop:
							Obj.Margin = new Thickness(position.X, position.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.CenterTop:
							Obj.Margin = new Thickness(position.X -Obj.DesiredSize.Width / 2, position.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(0.5, 0);
							break;
						case TextPadding.LeftBottom:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width, position.Y, 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(1, 0);
							break;
						case TextPadding.RightBottom:
							Obj.Margin = new Thickness(position.X, position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.CenterBottom:
							Obj.Margin = new Thickness(position.X -Obj.DesiredSize.Width / 2, position.Y, 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(0.5, 0);
							break;
						case TextPadding.LeftMiddle:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width, position.Y - (Obj.DesiredSize.Height * 0.2) / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(1, 0);
							break;
						case TextPadding.RightMiddle:
							Obj.Margin = new Thickness(position.X, position.Y - (Obj.DesiredSize.Height * 0.2) / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.CenterMiddle:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / 2, position.Y - (Obj.DesiredSize.Height * 0.2) / m_Value.Split(split, StringSplitOptions.None).Count(), 0, 0);
							Obj.Width = Obj.DesiredSize.Width;
							Obj.RenderTransformOrigin = new Point(0.5, 0);
							break;
					}
					break;
				// Text turned vertical stacks its lines horizontally, so one line's thickness is
				// DesiredSize.Width divided by the line count. Right and Center now shift along Y
				// and pin Height instead of Width.
				case TextOrientation.Degree270:
					Obj.LayoutTransform = new RotateTransform(-(Int16) this.Orientation / 10);
					Obj.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
					// The stretch applies to Y here because the length of the rotated line runs
					// vertically.
					Obj.RenderTransform = new ScaleTransform(1, this.StretchX / this.StretchY * 1.4);
					switch (Padding)
					{
						case TextPadding.LeftTop:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.RightTop:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							// Origin (0,1) keeps the bottom edge on the anchor while the Y stretch
							// is applied.
							Obj.RenderTransformOrigin = new Point(0, 1);
							break;
						case TextPadding.CenterTop:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height / 2, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 0.5);
							break;
						case TextPadding.LeftBottom:
							Obj.Margin = new Thickness(position.X, position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.RightBottom:
							Obj.Margin = new Thickness(position.X, position.Y - Obj.DesiredSize.Height, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 1);
							break;
						case TextPadding.CenterBottom:
							Obj.Margin = new Thickness(position.X, position.Y - Obj.DesiredSize.Height / 2, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 0.5);
							break;
						case TextPadding.LeftMiddle:
							Obj.Margin = new Thickness(position.X - (Obj.DesiredSize.Width * 0.2) / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.RightMiddle:
							Obj.Margin = new Thickness(position.X - (Obj.DesiredSize.Width * 0.2) / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 1);
							break;
						case TextPadding.CenterMiddle:
							Obj.Margin = new Thickness(position.X - (Obj.DesiredSize.Width * 0.2) / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height / 2, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 0.5);
							break;
					}
					break;

				// 90 degrees, the diagonal orientations and any unnamed value share one layout.
				// For the diagonals, DesiredSize is the box around the rotated text, so the
				// offsets refer to that box.
				case TextOrientation.Degree90:
				case TextOrientation.Degree45:
				case TextOrientation.Degree135:
				case TextOrientation.Degree225:
				case TextOrientation.Degree315:
				default:	// Undefiniert
					Obj.LayoutTransform = new RotateTransform(-(Int16) this.Orientation / 10);
					Obj.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
					Obj.RenderTransform = new ScaleTransform(1, this.StretchX / this.StretchY * 1.4);
					switch (Padding)
					{
						case TextPadding.LeftTop:
							Obj.Margin = new Thickness(position.X, position.Y - Obj.DesiredSize.Height, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 1);
							break;
						case TextPadding.RightTop:
							Obj.Margin = new Thickness(position.X, position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.CenterTop:
							Obj.Margin = new Thickness(position.X, position.Y - Obj.DesiredSize.Height / 2, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 0.5);
							break;
						case TextPadding.LeftBottom:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 1);
							break;
						case TextPadding.RightBottom:
							Obj.Margin = new Thickness(position.X - Obj.DesiredSize.Width / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.CenterBottom:
							Obj.Margin = new Thickness(position.X -Obj.DesiredSize.Width / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height / 2, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 0.5);
							break;
						case TextPadding.LeftMiddle:
							Obj.Margin = new Thickness(position.X - (Obj.DesiredSize.Width * 0.8) / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 1);
							break;
						case TextPadding.RightMiddle:
							Obj.Margin = new Thickness(position.X - (Obj.DesiredSize.Width * 0.8) / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y, 0, 0);
							Obj.RenderTransformOrigin = new Point(0, 0);
							break;
						case TextPadding.CenterMiddle:
							Obj.Margin = new Thickness(position.X - (Obj.DesiredSize.Width * 0.8) / m_Value.Split(split, StringSplitOptions.None).Count(), position.Y - Obj.DesiredSize.Height / 2, 0, 0);
							Obj.Height = Obj.DesiredSize.Height;
							Obj.RenderTransformOrigin = new Point(0, 0.5);
							break;
					}
					break;
			}
		}

		#endregion

		#region Single Object

		/// <summary>
		/// Ausgabe eines Free Text Objektes auf einen Zielcanvas.
		/// </summary>
		/// <param name="List">Zielcanvas</param>
		public override void RenderTo(IList List)
		{
			// Invisible objects are drawn only when ShowInvisible is set. Empty text adds nothing
			// and leaves the shared bounds unchanged.
			if (this.Visible || ShowInvisible)
			{
				if (m_Value.Length > 0)
				{
					TextBlock Obj = new TextBlock();

					// Monochrome rendering or highlighting overrides the palette colour indexed by
					// Color.
					Obj.Foreground = WSDataObject.m_RenderBlack || WSDataObject.m_DoHighlight ? MonochromeBrush : WSDataObject.Colors[(Byte) this.Color];
					Obj.Text = this.m_Value;
					// Standard and any other font value fall back to cFont.
					if (this.Font == FontType.Proportional) Obj.FontFamily = cPropFont;
					else if (this.Font == FontType.Special) Obj.FontFamily = cSpecialFont;
					else Obj.FontFamily = cFont;
					// The font size is 17.5 points per unit of StretchY times the global
					// cFontFactor. The line height below leaves out cFontFactor.
					Obj.FontSize = cPropFontFactor * this.StretchY * WSDataObject.cFontFactor;
					// ArrangeFreeText runs before LineHeight and Padding are assigned. Its
					// Measure, and the DesiredSize read for the bounds below, therefore reflect
					// the default line stacking.
					this.ArrangeFreeText(Obj);

					// The line height is about 1.67 times the 17.5-point base: StretchY 1.0 gives
					// about 29.17, and the top padding is a tenth of that, about 2.92.
					Double lineHeight = cPropFontFactor * StretchY * 1.66667;

					Obj.LineHeight = lineHeight;
					Obj.LineStackingStrategy = LineStackingStrategy.BlockLineHeight;
					Obj.Padding = new Thickness(0, lineHeight * 0.1, 0, 0);

					// Widens the static bounding box kept in WSDataObject, using the Margin as the
					// top-left corner and DesiredSize as the extent. The render stretch is not
					// included.
					WSDataObject.MinPoint.X = Math.Min(WSDataObject.MinPoint.X, Obj.Margin.Left);
					WSDataObject.MinPoint.Y = Math.Min(WSDataObject.MinPoint.Y, Obj.Margin.Top);
					WSDataObject.MaxPoint.X = Math.Max(WSDataObject.MaxPoint.X, Obj.Margin.Left + Obj.DesiredSize.Width);
					WSDataObject.MaxPoint.Y = Math.Max(WSDataObject.MaxPoint.Y, Obj.Margin.Top + Obj.DesiredSize.Height);
					List.Add(Obj);
					// A highlight pass adds its block to the list but keeps m_Text pointing at the
					// block from the normal pass.
					if (WSDataObject.m_DoHighlight == false) m_Text = Obj;
				}
			}
		}

		#endregion

		#region Generate List Objects

		/// <summary>
		/// Erstellen eines FreeText Objektes aus einem Datenstrom
		/// </summary>
		/// <param name="sTyp">Datenstromobjekttyp</param>
		/// <param name="sSize">Datenstromobjektgröße</param>
		/// <param name="Str">Datenstrom</param>
		public WSFreeText(UInt16 sTyp, UInt16 sSize, Stream Str)
		{
			// sSize includes the 4-byte header (type, id, length) that Write puts before this
			// data, so only the remainder is read. An sSize below 4 gives a negative array size
			// and throws.
			bytes = new Byte[sSize - 4];

			// A short read leaves every field unparsed.
			if (Str.Read(this.bytes, 0, sSize - 4) == sSize - 4)
			{
				// The id is the high byte of the type word.
				Id = (TextParameters) (sTyp >> 8);

				// Offsets are those of Write minus the 4-byte header: the fixed fields occupy
				// bytes 0–23, and the main text starts at 24.
				Reserved1 = BitConverter.ToInt16(this.bytes, 0);
				Color = (ColorType) bytes[2];
				Padding = (TextPadding) this.bytes[3];
				Orientation = (TextOrientation) BitConverter.ToInt16(this.bytes, 4);
				Position = new WSPoint(BitConverter.ToInt16(this.bytes, 6), BitConverter.ToInt16(this.bytes, 8));
				Font = (FontType) this.bytes[10];
				Unknown1 = this.bytes[11];
				StretchY = BitConverter.ToSingle(this.bytes, 12);
				StretchX = BitConverter.ToSingle(this.bytes, 16);
				Width = BitConverter.ToInt16(this.bytes, 20);
				Height = BitConverter.ToInt16(this.bytes, 22);
				Int32 pos = 24;
				// Last valid index, passed as the limit for both auxiliary texts.
				Int32 bound = bytes.GetUpperBound(0);
				// pos is passed by reference, and the three texts are read in the order Write
				// emits them.
				m_Value = GetText(ref bytes, ref pos, 0);
				m_Value2 = GetAuxText(ref bytes, ref pos, 0, bound);
				m_Value3 = GetAuxText(ref bytes, ref pos, 0, bound);
			}
		}

		/// <summary>
		/// Erstellen eines FreeText Objektes aus einem Byte-Array.
		/// </summary>
		/// <param name="bytes">Byte-Array mit Daten</param>
		/// <param name="pos">Position im Byte-Array. Die Position wird auf das nächste Objekt weitergestellt.</param>
		public WSFreeText(ref Byte[] bytes, ref Int32 pos)
		{
			// pos2 keeps the record start for the text readers, because pos itself moves on to the
			// next object below.
			Int32 pos2 = pos;

			// bytes[pos] holds the object type and is not read here.
			this.Id = (TextParameters) bytes[pos + 1];	// 0x0E, id

			Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
			Color = (ColorType) bytes[pos + 6];
			Padding = (TextPadding) bytes[pos + 7];
			Orientation = (TextOrientation) BitConverter.ToInt16(bytes, pos + 8);
			Position = new WSPoint(BitConverter.ToInt16(bytes, pos + 10), BitConverter.ToInt16(bytes, pos + 12));
			Font = (FontType) bytes[pos + 14];
			Unknown1 = bytes[pos + 15];
			StretchY = BitConverter.ToSingle(bytes, pos + 16);
			StretchX = BitConverter.ToSingle(bytes, pos + 20);
			Width = BitConverter.ToInt16(bytes, pos + 24);
			Height = BitConverter.ToInt16(bytes, pos + 26);
			// Advances the caller's position by the record's length field, which Length computes
			// including the 4-byte header. For example, a Length of 38 moves pos from 100 to 138.
			pos = pos + BitConverter.ToInt16(bytes, pos + 2);
			// The main text begins 28 bytes into the record, after the header and fixed fields.
			// pos - 1 is now the last byte of this record and bounds the auxiliary texts.
			m_Value = GetText(ref bytes, ref pos2, 28);
			m_Value2 = GetAuxText(ref bytes, ref pos2, 0, pos - 1);
			m_Value3 = GetAuxText(ref bytes, ref pos2, 0, pos - 1);
		}

		/// <summary>
		/// Erstellen eines FreeText Objektes aus einem Byte-Array.
		/// </summary>
		/// <param name="abspos">Schriftquelle des Unterobjektes</param>
		/// <param name="bytes">Byte-Array mit Daten</param>
		/// <param name="pos">Position im Byte-Array
		/// <para>Die Position muss auf dem nächsten Objekt weitergestellt werden.</para>
		/// </param>
		public WSFreeText(WSPoint abspos, ref Byte[] bytes, ref Int32 pos)
		{
			// In the sub-part layout the type and id are followed directly by the fixed fields
			// with no length, so every offset is 2 smaller than in the previous constructor and
			// the text starts at 26. Zero becomes the reference that ArrangeFreeText passes to
			// Position.ToPoint.
			this.Zero = abspos;
			Id = (TextParameters) bytes[pos + 1];
			Reserved1 = BitConverter.ToInt16(bytes, pos + 2);
			Color = (ColorType) bytes[pos + 4];
			Padding = (TextPadding) bytes[pos + 5];
			Orientation = (TextOrientation) BitConverter.ToInt16(bytes, pos + 6);
			Position = new WSPoint(BitConverter.ToInt16(bytes, pos + 8), BitConverter.ToInt16(bytes, pos + 10));
			Font = (FontType) bytes[pos + 12];
			Unknown1 = bytes[pos + 13];
			StretchY = BitConverter.ToSingle(bytes, pos + 14);
			StretchX = BitConverter.ToSingle(bytes, pos + 18);
			Width = BitConverter.ToInt16(bytes, pos + 22);
			Height = BitConverter.ToInt16(bytes, pos + 24);
			// With no length of its own in this layout, the auxiliary texts are bounded only by
			// the end of the array.
			Int32 bound = bytes.GetUpperBound(0);
			m_Value = GetText(ref bytes, ref pos, 26);
			m_Value2 = GetAuxText(ref bytes, ref pos, 0, bound);
			m_Value3 = GetAuxText(ref bytes, ref pos, 0, bound);
		}

		#endregion

		#region Write methods

		/// <summary>
		/// Schreibt ein Freitext Objekt in einen Schreibstrom.
		/// </summary>
		/// <param name="writer">Schreibstrom</param>
		public override void Write(BinaryWriter writer)
		{
			// Record layout: type byte, id byte and Length as a 16-bit value, then the 24 bytes of
			// fixed fields in the order the constructors read them, then the three texts.
			writer.Write((byte) ObjectType.FreeText);
			writer.Write((byte) this.Id);
			writer.Write((short) this.Length);
			
			writer.Write(this.Reserved1);
			writer.Write((byte) this.Color);
			writer.Write((byte) this.Padding);
			writer.Write((short) this.Orientation);
			writer.Write(this.Position.X);
			writer.Write(this.Position.Y);
			writer.Write((byte) this.Font);
			writer.Write(this.Unknown1);
			writer.Write(this.StretchY);
			writer.Write(this.StretchX);
			writer.Write(this.Width);
			writer.Write(this.Height);
			writer.Write(GetBytes(m_Value ));
			writer.Write(GetAuxBytes(m_Value2));
			writer.Write(GetAuxBytes(m_Value3));
		}

		/// <summary>
		/// Schreibt das Object in einen Schreibstrom.
		/// </summary>
		/// <param name="writer">Schreibstrom</param>
		public override void WriteSubPart(BinaryWriter writer)
		{
			// Same as Write without the length field, matching the constructor that takes abspos.
			writer.Write((byte) ObjectType.FreeText);
			writer.Write((byte) this.Id);
			writer.Write(this.Reserved1);
			writer.Write((byte) this.Color);
			writer.Write((byte) this.Padding);
			writer.Write((short) this.Orientation);
			writer.Write(this.Position.X);
			writer.Write(this.Position.Y);
			writer.Write((byte) this.Font);
			writer.Write(this.Unknown1);
			writer.Write(this.StretchY);
			writer.Write(this.StretchX);
			writer.Write(this.Width);
			writer.Write(this.Height);
			writer.Write(GetBytes(m_Value ));
			writer.Write(GetAuxBytes(m_Value2));
			writer.Write(GetAuxBytes(m_Value3));
		}

		#endregion

		#region Special methods for interface

		/// <summary>
		/// Konvertieren des Objektes in ein Unterobjekt
		/// </summary>
		/// <param name="abspos">absolute Position der Unterobjektquelle</param>
		/// <returns>Liefert das konvertierte Objekt als Unterobjekt.</returns>
		public WSDataObject ToSubPart(WSPoint abspos)
		{
			// Conversion goes through serialization: the bytes are parsed again by the sub-part
			// constructor.
			Byte[] buffer = this.ToArray();			// Quelle als MS-Array
			Int32 pos = 2;							// Startposition

			// In the layout Write produces, starting at index 2 makes the sub-part constructor
			// read the id from index 3 and the fixed fields from index 4. Copying the id over the
			// length's high byte at index 3 supplies the id it expects there.
			buffer[3] = buffer[1];		// Core Lib indicator patch

			// Erzeugung Unterobjekt mit relativen Positionen
			WSFreeText _part = new WSFreeText(abspos ,ref buffer, ref pos);

			// noch für SubParts relative Positionsangaben erzeugen.
			_part.Position = _part.Position.Relative(abspos);

			// Position is made relative to abspos, while the constructor has already set Zero to
			// abspos.
			return _part;
		}

		/// <summary>
		/// Ermitteln des Randbereichs für das selektierte Objekt.
		/// </summary>
		/// <param name="abspos">Absoluter Nullpunkt</param>
		/// <param name="minpos">linker unterer Randpunkt</param>
		/// <param name="maxpos">rechter oberer Randpunkt</param>
		public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
		{
		}

		/// <summary>
		/// Verschieben einer Position
		/// </summary>
		/// <param name="delta">relative X/Y Koordinaten</param>
		public void MoveReference(WSPoint delta)
		{
			// Aktualisieren der Positionsvariablen
			this.Zero = this.Zero.Absolute(delta);
			// Zero and Position are both changed by the same delta, Zero through Absolute and
			// Position through Relative.
			this.Position = this.Position.Relative(delta);
		}

		/// <summary>
		/// Konvertieren des Objektes in ein Unterobjekt
		/// </summary>
		/// <returns>Liefert das konvertierte Objekt als Unterobjekt.</returns>
		public WSDataObject ToMainPart()
		{
			// Parses again with the constructor that expects the length field, starting at the
			// type byte.
			Byte[] buffer = this.ToArray();			// Quelle als MS-Array
			Int32 pos = 0;							// Startposition

			// Erzeugung Unterobjekt mit relativen Positionen
			WSFreeText _part = new WSFreeText(ref buffer, ref pos);

			// noch für SubParts relative Positionsangaben erzeugen.
			_part.Position = _part.Position.Absolute(this.Zero);

			// Position is converted with Absolute against this object's Zero. The byte-array
			// constructor does not set Zero on the new object.
			return _part;
		}

		#endregion
	}

}
