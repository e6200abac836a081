/*
 * Draws and serialises a quarter-circle arc, reusing WSHalfCircle's fields and parsing through
 * constructors that only forward to the base. Position anchors the arc, Position2 only chooses the
 * quadrant while rendering, and Radius sets the size. Write emits the full record including its
 * length field, while WriteSubPart emits the same fields without it. ToSubPart and ToMainPart
 * convert the two points between part-relative and absolute coordinates.
 */
namespace Teldatra.CadLib
{
  using System;
  using System.Collections;
  using System.IO;
  using System.Windows;
  using System.Windows.Media;
  using System.Windows.Shapes;

  public class WSQuarterCircle : WSHalfCircle, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable, WSDataObject.IStyleable
  {
    /// <summary>
    /// Both arc ends lie one scaled radius from the anchor. The start is at Y minus the scaled
    /// radius when Position.Y exceeds Position2.Y, otherwise at Y plus it. The end is at X plus the
    /// scaled radius when Position.X is below Position2.X, otherwise at X minus it. The sweep
    /// direction flips with the quadrant. Example: anchor (50,50), scaled radius 10, first case:
    /// start (50,40), end (60,50), clockwise.
    /// </summary>
    public override void RenderTo(IList List)
    {
      ArcSegment ArcSegment;
      var Circle = new PathFigure();
      var pos1 = Position.ToPoint(Zero);

      if (Position.Y > Position2.Y)
      {
        if (Position.X < Position2.X)
        {
          Circle.StartPoint = new Point(pos1.X, pos1.Y - (Radius * cCoordFactor));
          ArcSegment = new ArcSegment(new Point(pos1.X + (Radius * cCoordFactor), pos1.Y), new Size(Radius * cCoordFactor, Radius * cCoordFactor), 90, false, SweepDirection.Clockwise, true);
        }
        else
        {
          Circle.StartPoint = new Point(pos1.X, pos1.Y - (Radius * cCoordFactor));
          ArcSegment = new ArcSegment(new Point(pos1.X - (Radius * cCoordFactor), pos1.Y), new Size(Radius * cCoordFactor, Radius * cCoordFactor), 90, false, SweepDirection.Counterclockwise, true);
        }
      }
      else
      {
        if (Position.X < Position2.X)
        {
          Circle.StartPoint = new Point(pos1.X, pos1.Y + (Radius * cCoordFactor));
          ArcSegment = new ArcSegment(new Point(pos1.X + (Radius * cCoordFactor), pos1.Y), new Size(Radius * cCoordFactor, Radius * cCoordFactor), 90, false, SweepDirection.Counterclockwise, true);
        }
        else
        {
          Circle.StartPoint = new Point(pos1.X, pos1.Y + (Radius * cCoordFactor));
          ArcSegment = new ArcSegment(new Point(pos1.X - (Radius * cCoordFactor), pos1.Y), new Size(Radius * cCoordFactor, Radius * cCoordFactor), 90, false, SweepDirection.Clockwise, true);
        }
      }

      Circle.Segments.Add(ArcSegment);
      var CirclePathGeo = new PathGeometry();
      CirclePathGeo.Figures.Add(Circle);
      var CirclePath = new System.Windows.Shapes.Path();
      CirclePath.Data = CirclePathGeo;
      CirclePath.Stroke = m_RenderBlack || m_DoHighlight ? MonochromeBrush : Colors[(int)Color];

      LineStyle(CirclePath, Style);
      // A stored thickness of 0 is drawn with thickness 1.
      CirclePath.StrokeThickness = Thickness == 0 ? 1 : Thickness;
      List.Add(CirclePath);
    }

    public WSQuarterCircle()
    {
    }

    public WSQuarterCircle(ushort sTyp, ushort sSize, Stream Str)
      : base(sTyp, sSize, Str)
    {
    }

    public WSQuarterCircle(ref Byte[] bytes, ref Int32 pos)
      : base(ref bytes, ref pos)
    {
    }

    protected WSQuarterCircle(WSPoint abspos)
      : base(abspos)
    {
    }

    public WSQuarterCircle(WSPoint abspos, ref Byte[] bytes, ref Int32 pos)
      : base(abspos, ref bytes, ref pos)
    {
    }

    /// <summary>
    /// Field order is type byte, Style, record length as Int16, Reserved1, Color, Thickness, both
    /// points, then Radius.
    /// </summary>
    public override void Write(System.IO.BinaryWriter writer)
    {
      writer.Write((byte)ObjectType.QuarterCircle);
      writer.Write(Style);

      writer.Write((Int16)Length);
      writer.Write(Reserved1);
      writer.Write((byte)Color);
      writer.Write(Thickness);

      writer.Write(Position.X);
      writer.Write(Position.Y);

      writer.Write(Position2.X);
      writer.Write(Position2.Y);

      writer.Write(Radius);
    }

    /// <summary>
    /// Identical to Write except that the length field is left out.
    /// </summary>
    public override void WriteSubPart(System.IO.BinaryWriter writer)
    {
      writer.Write((byte)ObjectType.QuarterCircle);
      writer.Write(Style);

      writer.Write(Reserved1);
      writer.Write((byte)Color);
      writer.Write(Thickness);

      writer.Write(Position.X);
      writer.Write(Position.Y);

      writer.Write(Position2.X);
      writer.Write(Position2.Y);

      writer.Write(Radius);
    }

    /// <summary>
    /// The copy's reference is abspos, and its points are expressed relative to it.
    /// </summary>
    public WSDataObject ToSubPart(WSPoint abspos)
    {
      return new WSQuarterCircle(abspos)
      {
        Style = Style,
        Color = Color,
        Thickness = Thickness,
        Position = Position.Relative(abspos),
        Position2 = Position2.Relative(abspos),
        Radius = Radius
      };
    }

    /// <summary>
    /// Moves both points by delta; Radius stays the same.
    /// </summary>
    public void Move(WSPoint delta)
    {
      Position = Position.Absolute(delta);
      Position2 = Position2.Absolute(delta);
    }

    /// <summary>
    /// Points are made absolute against Zero. The copy comes from the default constructor, so its
    /// own Zero keeps its default.
    /// </summary>
    public WSDataObject ToMainPart()
    {
      return new WSQuarterCircle
      {
        Style = Style,
        Color = Color,
        Thickness = Thickness,
        Position = Position.Absolute(Zero),
        Position2 = Position2.Absolute(Zero),
        Radius = Radius
      };
    }
  }
}
