/*
 * Models a rectangle given by two opposite corners, Point1 and Point2, with Position kept as their
 * minimum corner. It reads three binary forms: a stream record whose 4-byte header the caller has
 * already consumed, a full record in a byte array, and a shorter sub-part record without a length
 * field. Write and WriteSubPart produce the last two forms. Selection, partial moves and border
 * measuring all work on corners relative to Zero. Rotate and the flips recompute Position after
 * transforming the corners.
 */
namespace Teldatra.CadLib
{
  using System;
  using System.Collections;
  using System.Diagnostics;
  using System.IO;
  using System.Windows;
  using System.Windows.Shapes;

  public class WSRect : WSDataObject, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable, WSDataObject.IStyleable
  {
    /// <summary>
    /// Corners come in no fixed order, which is why Position is derived with Math.Min.
    /// </summary>
    public WSPoint Point1;
    public WSPoint Point2;

    /// <summary>
    /// The drag direction of a selection rectangle (the board's SelectDir after an insert).
    /// </summary>
    public enum Direction
    {
      DualHor
    }

    /// <summary>
    /// A WPF Rectangle draws its stroke inside its bounds, so the size grows by one stroke
    /// thickness and the margin moves back by half of it, centring the border on the corners.
    /// Example: corners (10,10) and (30,20) with thickness 2 give width 22, height 12 and margin
    /// (9,9). The drawn extent is merged into MinPoint and MaxPoint, here reaching (31,21).
    /// </summary>
    public override void RenderTo(IList List)
    {
      var Border = new Rectangle();
      var a = Point1.ToPoint(Zero);
      var b = Point2.ToPoint(Zero);

      Border.StrokeThickness = Thickness == 0 ? 1 : Thickness;
      Border.Width = Math.Abs(a.X - b.X) + Border.StrokeThickness;
      Border.Height = Math.Abs(a.Y - b.Y) + Border.StrokeThickness;
      Border.Stroke = m_RenderBlack || m_DoHighlight ? MonochromeBrush : Colors[(int)Color];
      Border.Margin = new Thickness(Math.Min(a.X, b.X) - (Border.StrokeThickness / 2), Math.Min(a.Y, b.Y) - (Border.StrokeThickness / 2), 0, 0);
      LineStyle(Border, Style);
      List.Add(Border);

      MinPoint.X = Math.Min(MinPoint.X, Border.Margin.Left);
      MinPoint.Y = Math.Min(MinPoint.Y, Border.Margin.Top);

      MaxPoint.X = Math.Max(MaxPoint.X, Border.Margin.Left + Border.Width);
      MaxPoint.Y = Math.Max(MaxPoint.Y, Border.Margin.Top + Border.Height);
    }

    public byte Thickness
    {
      get;
      set;
    }
    public byte Style
    {
      get;
      set;
    }

    /// <summary>
    /// Matches the byte-array record, whose last field the constructor reads at pos + 14.
    /// </summary>
    public override int Length
    {
      get
      {
        return 16;
      }
    }

    public WSRect()
    {

    }

    /// <summary>
    /// sTyp and sSize come from a header already read off the stream, so only sSize - 4 bytes
    /// remain. Field offsets are therefore 4 lower than in the byte-array record, and the style is
    /// the high byte of sTyp. A short read leaves every field at its default.
    /// </summary>
    public WSRect(ushort sTyp, ushort sSize, Stream Str)
    {
      bytes = new byte[sSize - 4];
      if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
      {
        Reserved1 = BitConverter.ToInt16(bytes, 0);
        Color = (ColorType)bytes[2];
        Thickness = bytes[3];
        // Stops in an attached debugger when a thickness above 2 is read; without a debugger this
        // has no effect.
        if (Thickness > 2 && Debugger.IsAttached)
          Debugger.Break();

        Style = (byte)(sTyp >> 8);
        Point1 = new WSPoint(BitConverter.ToInt16(bytes, 4), BitConverter.ToInt16(bytes, 6));
        Point2 = new WSPoint(BitConverter.ToInt16(bytes, 8), BitConverter.ToInt16(bytes, 10));
        Position = new WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
      }
    }

    /// <summary>
    /// pos points at the record's type byte. It is advanced by the length stored at pos + 2, not by
    /// a fixed 16, so a longer record is skipped as a whole.
    /// </summary>
    public WSRect(ref Byte[] bytes, ref Int32 pos)
    {
      Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
      Color = (ColorType)bytes[pos + 6];
      Thickness = bytes[pos + 7];
      Style = bytes[pos + 1];
      Point1 = new WSPoint(BitConverter.ToInt16(bytes, pos + 8), BitConverter.ToInt16(bytes, pos + 10));
      Point2 = new WSPoint(BitConverter.ToInt16(bytes, pos + 12), BitConverter.ToInt16(bytes, pos + 14));
      Position = new WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
      pos = pos + BitConverter.ToInt16(bytes, pos + 2);
    }

    /// <summary>
    /// Sets the defaults for a rectangle inside a part: colour Part, thickness 1 and style 0.
    /// ToSubPart then overwrites these fields.
    /// </summary>
    protected WSRect(WSPoint abspos)
    {
      Zero = abspos;

      Reserved1 = 0;
      Color = ColorType.Part;
      Thickness = 1;
      Style = 0;
    }

    /// <summary>
    /// The opposite corner is found by adding size to origin through Absolute.
    /// </summary>
    public WSRect(WSPoint abspos, WSPoint origin, WSPoint size)
    {
      Zero = abspos;
      Position = origin;
      Point1 = origin;
      Point2 = origin.Absolute(size);

      Reserved1 = 0;
      Color = ColorType.Part;
      Thickness = 1;
      Style = 0;
    }

    /// <summary>
    /// The sub-part layout has no length field, so every offset is 2 lower than in the full record,
    /// and pos always advances by 14.
    /// </summary>
    public WSRect(WSPoint abspos, ref Byte[] bytes, ref Int32 pos)
    {
      Zero = abspos;
      Reserved1 = BitConverter.ToInt16(bytes, pos + 2);
      Color = (ColorType)bytes[pos + 4];
      Thickness = bytes[pos + 5];
      Style = bytes[pos + 1];
      Point1 = new WSPoint(BitConverter.ToInt16(bytes, pos + 6), BitConverter.ToInt16(bytes, pos + 8));
      Point2 = new WSPoint(BitConverter.ToInt16(bytes, pos + 10), BitConverter.ToInt16(bytes, pos + 12));
      Position = new WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
      pos = pos + 14;
    }

    /// <summary>
    /// Must keep the order that the byte-array constructor reads.
    /// </summary>
    public override void Write(BinaryWriter writer)
    {
      writer.Write((byte)ObjectType.Rectangle);
      writer.Write(Style);

      writer.Write((Int16)Length);
      writer.Write(Reserved1);
      writer.Write((byte)Color);
      writer.Write(Thickness);

      writer.Write(Point1.X);
      writer.Write(Point1.Y);

      writer.Write(Point2.X);
      writer.Write(Point2.Y);
    }

    /// <summary>
    /// Same as Write without the length field, giving the 14-byte layout read by the sub-part
    /// constructor.
    /// </summary>
    public override void WriteSubPart(System.IO.BinaryWriter writer)
    {
      writer.Write((byte)ObjectType.Rectangle);
      writer.Write(Style);

      writer.Write(Reserved1);
      writer.Write((byte)Color);
      writer.Write(Thickness);

      writer.Write(Point1.X);
      writer.Write(Point1.Y);

      writer.Write(Point2.X);
      writer.Write(Point2.Y);
    }

    public WSDataObject ToSubPart(WSPoint abspos)
    {
      return new WSRect(abspos)
      {
        Reserved1 = Reserved1,
        Color = Color,
        Thickness = Thickness,
        Style = Style,
        Point1 = Point1.Relative(abspos),
        Point2 = Point2.Relative(abspos),
        Position = Position.Relative(abspos)
      };
    }

    /// <summary>
    /// The selection box is converted to coordinates relative to Zero before testing. Window mode
    /// selects when any of the four corners lies in the box, and Full mode needs both stored
    /// corners inside. Any other mode returns false, and a miss leaves Selected unchanged.
    /// </summary>
    public virtual bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
    {
      var pos1 = Pos1.Relative(Zero);
      var pos2 = Pos2.Relative(Zero);
      switch (Mode)
      {
        case SelectionMode.Select_Window:
          if (Point1.IsInRange(pos1, pos2) || Point2.IsInRange(pos1, pos2) || (new WSPoint(Point1.X, Point2.Y)).IsInRange(pos1, pos2) || (new WSPoint(Point2.X, Point1.Y)).IsInRange(pos1, pos2))
          {
            Selected = true;
            return true;
          }
          break;
        case SelectionMode.Select_Full:
          if (Point1.IsInRange(pos1, pos2) && Point2.IsInRange(pos1, pos2))
          {
            Selected = true;
            return true;
          }
          break;
      }
      return false;
    }

    /// <summary>
    /// Only an exact hit on Point1 or Point2 counts; the other two corners and the edges do not.
    /// </summary>
    public bool IsSelected(WSPoint Pos1)
    {
      var pos1 = Pos1.Relative(Zero);
      if (pos1 == Point1 || pos1 == Point2)
      {
        Selected = true;
        return true;
      }
      return false;
    }

    public bool Selected
    {
      get;
      set;
    }

    public virtual void Move(WSPoint delta)
    {
      Point1 = Point1.Absolute(delta);
      Point2 = Point2.Absolute(delta);
      Position = Position.Absolute(delta);
    }


    /// <summary>
    /// Stretches the rectangle by moving only those stored points that lie inside the box given by
    /// P1 and P2, converted against Zero. A box around one corner therefore drags that corner
    /// alone.
    /// </summary>
    public virtual void MovePartial(WSPoint delta, WSPoint P1, WSPoint P2)
    {
      var pos1 = P1.Relative(Zero);
      var pos2 = P2.Relative(Zero);

      if (Point1.IsInRange(pos1, pos2))
        Point1 = Point1.Absolute(delta);
      if (Point2.IsInRange(pos1, pos2))
        Point2 = Point2.Absolute(delta);
      if (Position.IsInRange(pos1, pos2))
        Position = Position.Absolute(delta);
    }

    /// <summary>
    /// The two stored corners are enough, because they bound the rectangle on every side.
    /// </summary>
    public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
    {


      WSPoint a = Point1.Absolute(abspos);
      minpos.X = Math.Min(minpos.X, a.X);
      minpos.Y = Math.Min(minpos.Y, a.Y);
      maxpos.X = Math.Max(maxpos.X, a.X);
      maxpos.Y = Math.Max(maxpos.Y, a.Y);

      a = Point2.Absolute(abspos);
      minpos.X = Math.Min(minpos.X, a.X);
      minpos.Y = Math.Min(minpos.Y, a.Y);
      maxpos.X = Math.Max(maxpos.X, a.X);
      maxpos.Y = Math.Max(maxpos.Y, a.Y);
    }

    /// <summary>
    /// Zero moves by delta, and every stored point is re-expressed against it with Relative.
    /// </summary>
    public virtual void MoveReference(WSPoint delta)
    {
      Zero = Zero.Absolute(delta);
      Point1 = Point1.Relative(delta);
      Point2 = Point2.Relative(delta);
      Position = Position.Relative(delta);
    }

    /// <summary>
    /// Points are converted to absolute coordinates against Zero; the copy's own Zero keeps its
    /// default.
    /// </summary>
    public WSDataObject ToMainPart()
    {
      return new WSRect
      {
        Color = Color,
        Thickness = Thickness,
        Style = Style,
        Point1 = Point1.Absolute(Zero),
        Point2 = Point2.Absolute(Zero),
        Position = Position.Absolute(Zero)
      };
    }

    /// <summary>
    /// Rotation can change which corner is smaller, so Position is recomputed from the transformed
    /// corners rather than transformed itself; the flips do the same.
    /// </summary>
    public void Rotate(WSPoint RotationPoint)
    {
      Point1 = Point1.Rotate(RotationPoint);
      Point2 = Point2.Rotate(RotationPoint);
      Position = new WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
    }

    public void FlipX(WSPoint FlipPoint)
    {
      Point1 = Point1.FlipX(FlipPoint);
      Point2 = Point2.FlipX(FlipPoint);
      Position = new WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
    }

    public void FlipY(WSPoint FlipPoint)
    {
      Point1 = Point1.FlipY(FlipPoint);
      Point2 = Point2.FlipY(FlipPoint);
      Position = new WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
    }
  }
}
