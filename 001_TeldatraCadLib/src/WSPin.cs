/*
 * Models one pin of a part: a point that carries a number text and a name text, and is read from
 * and written back to the part's binary data. The constructor parses the pin fields from a shared
 * byte buffer and advances the caller's position. The number text and then the name text each
 * consume their own bytes from that same buffer, so this read order fixes the layout. EncodeMode
 * picks between the wide V550/V531 layout and the compact one in parsing, in Length and in
 * WriteSubPart alike. Move, Rotate, FlipX and FlipY move the pin point together with its texts and
 * update the orientation where the edit changes the side.
 */
namespace Teldatra.CadLib
{
  using System;
  using System.Collections;
  using System.Windows;
  using System.Windows.Controls;
  using System.Windows.Media;
  using System.Windows.Shapes;

  public class WSPin : WSDataObject, WSDataObject.IMeasurePartBorder, WSDataObject.ISplitable, WSDataObject.ISelectable, WSDataObject.IChangeable
  {
    /// <summary>
    /// Draws the pin point as a small X: two diagonals of thickness 1, each reaching one unit
    /// either side of the point. The X is skipped entirely when m_RenderBlack is set, but the name
    /// and number texts are rendered in either case. Highlighting swaps the palette colour chosen
    /// by Color for MonochromeBrush.
    /// </summary>
    public override void RenderTo(IList List)
    {
      var Point = Position.ToPoint(Zero);
      if (!m_RenderBlack)
      {
        var PinStart = new Line();
        PinStart.X1 = Point.X - 1;
        PinStart.Y1 = Point.Y - 1;
        PinStart.X2 = Point.X + 1;
        PinStart.Y2 = Point.Y + 1;
        PinStart.StrokeThickness = 1;
        PinStart.Stroke = m_DoHighlight ? MonochromeBrush : Colors[(int)Color];
        List.Add(PinStart);
        PinStart = new Line();
        PinStart.X1 = Point.X - 1;
        PinStart.Y1 = Point.Y + 1;
        PinStart.X2 = Point.X + 1;
        PinStart.Y2 = Point.Y - 1;
        PinStart.StrokeThickness = 1;
        PinStart.Stroke = m_DoHighlight ? MonochromeBrush : Colors[(int)Color];
        List.Add(PinStart);
      }

      m_Name.RenderTo(List);
      m_Number.RenderTo(List);
    }

    public PinOrientation Orientation
    {
      get
      {
        return m_Orientation;
      }

      // Unlike Rotate and the flips, which assign m_Orientation directly, this setter also turns
      // both texts to the new orientation.
      set
      {
        m_Orientation = value;
        m_Name.Turn(m_Orientation);
        m_Number.Turn(m_Orientation);
      }
    }

    protected PinOrientation m_Orientation;
    protected WSPinNameText m_Name;
    protected WSPinNrText m_Number;
    public enum PinMode : short
    {
      Bridge,
      Input = 1,
      Transfer = 2,
      Passive = 5
    }
    /// <summary>
    /// Stored in the record as one byte. Auto is 0, and the sides run from 17 to 20 by implicit
    /// numbering after Left.
    /// </summary>
    public enum PinOrientation : byte
    {
      Auto,
      Left = 17,
      Right,
      Top,
      Bottom
    }

    /// <summary>
    /// Selects the 16-byte layout with explicit text offsets over the 8-byte one, and drives both
    /// Length and WriteSubPart.
    /// </summary>
    protected bool LongP;
    protected short Unknown1;
    public PinMode Mode { get; set; }

    public WSPinNrText GetNumberText()
    {
      return m_Number;
    }
    public WSPinNameText GetNameText()
    {
      return m_Name;
    }

    public string Number
    {
      get
      {
        return m_Number.Value;
      }
      set
      {
        m_Number.Value = value;
      }
    }

    public string Name
    {
      get
      {
        return m_Name.Value;
      }
      set
      {
        m_Name.Value = value;
      }
    }

    /// <summary>
    /// Example: a short pin in V531 encoding counts 8 + 2 = 10 bytes plus whatever the two texts
    /// report. A long pin in any other encoding counts 16 plus the texts.
    /// </summary>
    public override int Length
    {
      get
      {
        int l = m_Number.Length;
        l += m_Name.Length;
        if (LongP)
        {
          l += 16;
        }
        else
        {
          l += 8;
        }


        if ((EncodeMode == VersionCode.V550) || (EncodeMode == VersionCode.V531))
          l += 2;
        return l;
      }
    }

    /// <summary>
    /// Used by ToMainPart. The copy always gets the long layout, whatever the source had, and it
    /// assigns the source's text fields instead of constructing new texts.
    /// </summary>
    private WSPin(WSPin Pin)
    {
      Zero = Pin.Zero;
      Color = Pin.Color;
      Position = Pin.Position;
      LongP = true;
      Unknown1 = Pin.Unknown1;
      Mode = Pin.Mode;
      m_Orientation = Pin.m_Orientation;

      m_Name = Pin.m_Name;
      m_Number = Pin.m_Number;
    }

    /// <summary>
    /// pos must point at the pin record inside bytes. partsize is only used to recognise pins on
    /// the right or bottom edge when the stored orientation is Auto.
    /// </summary>
    public WSPin(WSPoint abspos, WSPoint partsize, ref byte[] bytes, ref int pos, bool LongPin)
    {
      Zero = abspos;
      Color = ColorType.Pin;
      Position = new WSPoint(BitConverter.ToInt16(bytes, pos), BitConverter.ToInt16(bytes, pos + 2));

      LongP = LongPin;
      WSPoint NrRel, NameRel;
      // Long pins carry signed one-byte offsets for the number and name texts in four 2-byte
      // slots. Short pins fall back to an offset of (3,3) for both texts.
      if (LongPin)
      {
        NrRel = new WSPoint((sbyte)bytes[pos + 4], (sbyte)bytes[pos + 6]);
        NameRel = new WSPoint((sbyte)bytes[pos + 8], (sbyte)bytes[pos + 10]);
        pos = pos + 16;
      }
      else
      {
        NrRel = new WSPoint(3, 3);
        NameRel = new WSPoint(3, 3);
        pos = pos + 8;
      }

      // pos now sits just past the fixed block, so the trailing fields are addressed backwards
      // from it. Example for a short pin starting at 100: pos is 108. The compact encoding reads
      // Unknown1 at 104, Mode at 105 and the orientation at 106. V550/V531 reads Unknown1 from
      // 104-105, Mode from 106-107 and the orientation from 108, then moves pos to 110; this is
      // the extra 2 counted in Length.
      if ((EncodeMode == VersionCode.V550) || (EncodeMode == VersionCode.V531))
      {
        Unknown1 = BitConverter.ToInt16(bytes, pos - 4);

        Mode = (PinMode)BitConverter.ToInt16(bytes, pos - 2);
        m_Orientation = (PinOrientation)bytes[pos];
        pos = pos + 2;
      }
      else
      {
        Unknown1 = bytes[pos - 4];

        Mode = (PinMode)bytes[pos - 3];
        m_Orientation = (PinOrientation)bytes[pos - 2];
      }

      // PinPos is the pin's absolute point, the anchor that both texts are placed against.
      WSPoint PinPos = Position.Absolute(Zero);
      // With Auto stored, only the texts receive a guessed orientation; m_Orientation itself stays
      // Auto. Edges are tested in the order left, right, top, bottom, so a corner pin with X = 0
      // is treated as a left pin.
      if (m_Orientation == PinOrientation.Auto)
      {
        // The pin has no orientation set, we need to guess
        if (Position.X == 0)
        {
          // Pin on the left side
          if (NrRel.Y < 0)
          {
            // On the left edge, a negative Y offset of the number text selects Right for both
            // texts.
            m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
            m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
          }
          else
          {
            m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Left, ref bytes, ref pos, this);
            m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Left, ref bytes, ref pos, this);
          }
        }
        else if (Position.X == partsize.X)
        {
          // Pin on the right side
          m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
          m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
        }
        else if (Position.Y == 0)
        {
          // Pin on the top
          if (NrRel.Y < 0)
          {
            m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Top, ref bytes, ref pos, this);
            m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Top, ref bytes, ref pos, this);
          }
          else
          {
            m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
            m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
          }
        }
        else if (Position.Y == partsize.Y)
        {
          // Pin at the bottom
          if (NrRel.X < 0)
          {
            m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Bottom, ref bytes, ref pos, this);
            m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Bottom, ref bytes, ref pos, this);
          }
          else
          {
            m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
            m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Right, ref bytes, ref pos, this);
          }
        }
        else
        {
          // Pin in the middle, the texts determine the orientation from their positions
          m_Number = new WSPinNrText(PinPos, NrRel, WSPin.PinOrientation.Auto, ref bytes, ref pos, this);
          m_Name = new WSPinNameText(PinPos, NameRel, WSPin.PinOrientation.Auto, ref bytes, ref pos, this);
        }
      }
      else
      {
        // The number text must be read before the name text, because each text constructor
        // advances pos past its own bytes.
        m_Number = new WSPinNrText(PinPos, NrRel, m_Orientation, ref bytes, ref pos, this);
        m_Name = new WSPinNameText(PinPos, NameRel, m_Orientation, ref bytes, ref pos, this);
      }
    }

    /// <summary>
    /// A pin has no standalone top-level record; its bytes come from WriteSubPart within the
    /// enclosing part.
    /// </summary>
    public override void Write(System.IO.BinaryWriter writer)
    {
      throw new NotSupportedException();
    }

    /// <summary>
    /// Emits the layout the constructor reads back. First the position, then for long pins the
    /// number and name text positions. Next come Unknown1 and Mode, as shorts in V550/V531 or as
    /// single bytes otherwise. Then the orientation byte, and a constant 6 in the slot the reader
    /// skips. The number text and then the name text follow.
    /// </summary>
    public override void WriteSubPart(System.IO.BinaryWriter writer)
    {
      if (LongP)
      {
        writer.Write(Position.X);
        writer.Write(Position.Y);

        writer.Write(m_Number.Position.X);
        writer.Write(m_Number.Position.Y);
        writer.Write(m_Name.Position.X);
        writer.Write(m_Name.Position.Y);

        if ((EncodeMode == VersionCode.V550) || (EncodeMode == VersionCode.V531))
        {
          writer.Write(Unknown1);
          writer.Write((short)Mode);
        }
        else
        {
          writer.Write((byte)Unknown1);
          writer.Write((byte)Mode);
        }

        // Auto is written back as Auto, not as the orientation the texts were given while parsing.
        writer.Write((byte)m_Orientation);
        writer.Write((byte)6);

        m_Number.WriteSubPart(writer);
        m_Name.WriteSubPart(writer);
      }
      else
      {
        writer.Write(Position.X);
        writer.Write(Position.Y);

        if ((EncodeMode == VersionCode.V550) || (EncodeMode == VersionCode.V531))
        {
          writer.Write(Unknown1);
          writer.Write((short)Mode);
        }
        else
        {
          writer.Write((byte)Unknown1);
          writer.Write((byte)Mode);
        }

        writer.Write((byte)m_Orientation);
        writer.Write((byte)6);

        m_Number.WriteSubPart(writer);
        m_Name.WriteSubPart(writer);
      }
    }

    /// <summary>
    /// Only the pin point widens the bounds; its texts are not measured here.
    /// </summary>
    public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
    {
      WSPoint start = Position.Absolute(abspos);

      minpos.X = Math.Min(minpos.X, start.X);
      minpos.Y = Math.Min(minpos.Y, start.Y);

      maxpos.X = Math.Max(maxpos.X, start.X);
      maxpos.Y = Math.Max(maxpos.Y, start.Y);
    }

    /// <summary>
    /// Shifts the reference point Zero by delta and re-expresses Position against the new reference
    /// with Relative. The texts are not touched.
    /// </summary>
    public void MoveReference(WSPoint delta)
    {
      Zero = Zero.Absolute(delta);
      Position = Position.Relative(delta);
    }

    /// <summary>
    /// The name text is tried before the number text, so the name wins when both match the type and
    /// are hit. Returns null when neither matches.
    /// </summary>
    public ISelectable GetObjectByRelativePosition(WSPoint WSPosition, Type ObjectType)
    {
      if (ObjectType.IsAssignableFrom(m_Name.GetType()) && m_Name.IsSelected(WSPosition))
        return m_Name;
      else if (ObjectType.IsAssignableFrom(m_Number.GetType()) && m_Number.IsSelected(WSPosition))
        return m_Number;
      else
        return null;
    }

    /// <summary>
    /// A hit sets Selected, but a miss never clears it, so deselection is left to the caller.
    /// </summary>
    public bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
    {
      if (AbsolutePosition.IsInRange(Pos1, Pos2))
      {
        Selected = true;
        return true;
      }
      return false;
    }

    /// <summary>
    /// Requires an exact match with the absolute pin point.
    /// </summary>
    public bool IsSelected(WSPoint Pos1)
    {
      if (AbsolutePosition == Pos1)
      {
        Selected = true;
        return true;
      }
      return false;
    }

    public bool Selected { get; set; }

    /// <summary>
    /// The texts receive the same delta twice: once as a reference shift and once as a move of
    /// their own.
    /// </summary>
    public void Move(WSPoint delta)
    {
      Position = Position.Absolute(delta);
      m_Number.MoveReference(delta);
      m_Name.MoveReference(delta);
      m_Number.Move(delta);
      m_Name.Move(delta);
    }

    /// <summary>
    /// From here on, Length and WriteSubPart use the 16-byte long layout, which stores the text
    /// offsets explicitly.
    /// </summary>
    public void GetNewPins()
    {
      LongP = true;
    }

    /// <summary>
    /// Wraps a long-layout copy of the pin in a new 20 by 20 part whose border is a rectangle from
    /// (0,0) to (20,20). The pin is placed at (10,10), the rectangle's centre, and made the part's
    /// reference. The part's name is set to Pin and hidden.
    /// </summary>
    public WSDataObject ToMainPart()
    {
      var Clone = new WSPin(this);
      // The part origin is derived from the pin's location offset by (10,10), matching the (10,10)
      // the clone is given below.
      var Part = WSPart.CreateNew(Zero.Absolute(Clone.Position.Relative(new WSPoint(10, 10))));

      var Rect = new WSRect(Part.Position, new WSPoint(0, 0), new WSPoint(20, 20));
      Part.Children.Add(Rect);
      Clone.Position = new WSPoint(10, 10);
      Part.Pins.Add(Clone);
      Part.Reference = Clone.Position;
      Part.Size = new WSPoint(20, 20);
      Part.Name.Value = "Pin";
      Part.Name.Visible = false;
      var pos = 0;
      // The part is serialised and parsed back from offset 0, so the caller receives the object
      // the WSPart reader builds, not the one assembled here.
      var MyBytes = Part.ToArray();
      return new WSPart(ref MyBytes, ref pos);
    }

    /// <summary>
    /// The texts are rotated about their own reference, since their positions are relative to the
    /// pin. The pin is then moved by the difference between its rotated and old position, and the
    /// texts follow through Move. Orientation steps Left to Bottom to Right to Top and back to
    /// Left; Auto stays Auto.
    /// </summary>
    public void Rotate(WSPoint RotationPoint)
    {
      m_Name.Rotate(WSPoint.Zero);
      m_Number.Rotate(WSPoint.Zero);

      var oldpos = Position;

      var newpos = Position;
      newpos = newpos.Rotate(RotationPoint);

      Move(newpos.Relative(oldpos));
      switch (m_Orientation)
      {
        case PinOrientation.Bottom: m_Orientation = PinOrientation.Right; break;
        case PinOrientation.Left: m_Orientation = PinOrientation.Bottom; break;
        case PinOrientation.Right: m_Orientation = PinOrientation.Top; break;
        case PinOrientation.Top: m_Orientation = PinOrientation.Left; break;
      }
    }

    /// <summary>
    /// Only Top and Bottom pins swap orientation and get their texts mirrored. Left, Right and Auto
    /// pins move but keep their texts and orientation.
    /// </summary>
    public void FlipX(WSPoint FlipPoint)
    {
      var oldpos = Position;

      var newpos = Position;
      newpos = newpos.FlipX(FlipPoint);

      Move(newpos.Relative(oldpos));

      switch (m_Orientation)
      {
        case PinOrientation.Top:
          m_Name.FlipX(WSPoint.Zero);
          m_Number.FlipX(WSPoint.Zero);
          m_Orientation = PinOrientation.Bottom;
          break;
        case PinOrientation.Bottom:
          m_Name.FlipX(WSPoint.Zero);
          m_Number.FlipX(WSPoint.Zero);
          m_Orientation = PinOrientation.Top;
          break;
      }
    }

    /// <summary>
    /// Left and Right swap. Auto pins keep Auto but still have their texts mirrored. Top and Bottom
    /// pins only move.
    /// </summary>
    public void FlipY(WSPoint FlipPoint)
    {
      var oldpos = Position;

      var newpos = Position;
      newpos = newpos.FlipY(FlipPoint);

      Move(newpos.Relative(oldpos));

      switch (m_Orientation)
      {
        case PinOrientation.Left:
          m_Name.FlipY(WSPoint.Zero);
          m_Number.FlipY(WSPoint.Zero);
          m_Orientation = PinOrientation.Right;
          break;
        case PinOrientation.Right:
          m_Name.FlipY(WSPoint.Zero);
          m_Number.FlipY(WSPoint.Zero);
          m_Orientation = PinOrientation.Left;
          break;
        case PinOrientation.Auto:
          m_Name.FlipY(WSPoint.Zero);
          m_Number.FlipY(WSPoint.Zero);
          break;
      }
    }
  }
}
