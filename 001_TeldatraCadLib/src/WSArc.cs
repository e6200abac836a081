/*
 * Describes a circular arc by a centre, a start point, an end point and a radius. It reads the arc
 * from a binary record, writes it back, and draws it as a WPF path. The circle base reads the
 * header, centre, colour, style and thickness, and this class then reads its own fields from later
 * offsets of the same record. Moves, rotations, flips and reference changes apply to all three
 * points alike, and part conversions re-express them against Zero.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.IO;
using System.Windows.Media;
using System.Windows;
using System.Windows.Shapes;
using Teldatra.CadLib;

namespace Teldatra.CadLib
{
    public class WSArc : WSCircle, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable, WSDataObject.IStyleable
    {
        /// <summary>
        /// Read as the last four bytes of the record and written back there; nothing else in this
        /// class uses it.
        /// </summary>
        public int Reserved2;

        /// <summary>
        /// Draws the arc counterclockwise from Position2, projected onto the circle, to Position3,
        /// projected likewise. Nothing is added when the radius is zero or when either end point
        /// sits on the centre, which also keeps the divisions below from dividing by zero.
        /// </summary>
        public override void RenderTo(IList List)
        {
            ArcSegment aSegment;
            PathFigure pFigure = new PathFigure();
            Point Start, Rel1, Rel2;
            double scaledRadius, aRelDist, bRelDist, aRad, bRad;
            PathGeometry pGeom;
            System.Windows.Shapes.Path pPath;
            Start = Position.ToPoint(Zero);
            Rel1 = Position2.Relative(Position).ToPoint();
            Rel2 = Position3.Relative(Position).ToPoint();
            scaledRadius = Radius * cCoordFactor;
            if (scaledRadius == 0)
                return;
            // This is the end point's distance divided by the radius, so dividing Rel1 by it gives
            // a vector exactly scaledRadius long; an end point off the circle is pulled onto it
            // along its ray. Example: Rel1 (0,-20) with radius 10 gives a ratio of 2 and an offset
            // of (0,-10).
            aRelDist = Math.Sqrt(Rel1.X * Rel1.X + Rel1.Y * Rel1.Y) / scaledRadius;
            bRelDist = Math.Sqrt(Rel2.X * Rel2.X + Rel2.Y * Rel2.Y) / scaledRadius;
            if (aRelDist == 0 || bRelDist == 0)
                return;
            aRad = GetRad(Rel1, scaledRadius * aRelDist);
            bRad = GetRad(Rel2, scaledRadius * bRelDist);
            pFigure.StartPoint = new Point(Start.X + Rel1.X / aRelDist, Start.Y + Rel1.Y / aRelDist);
            // The counterclockwise span from start to end, folded into 0..2π, sets the large-arc
            // flag. Example: aRad π/2 and bRad 2π give (3π/2+2π) mod 2π = 3π/2, which is above π,
            // so the long way round is drawn.
            if (((bRad - aRad + (Math.PI * 2)) % (Math.PI * 2)) > Math.PI)
                aSegment = new ArcSegment(new Point(Start.X + Rel2.X / bRelDist, Start.Y + Rel2.Y / bRelDist), new Size(scaledRadius, scaledRadius), 0, true, SweepDirection.Counterclockwise, true);
            else
                aSegment = new ArcSegment(new Point(Start.X + Rel2.X / bRelDist, Start.Y + Rel2.Y / bRelDist), new Size(scaledRadius, scaledRadius), 0, false, SweepDirection.Counterclockwise, true);
            pFigure.Segments.Add(aSegment);
            pGeom = new PathGeometry();
            pGeom.Figures.Add(pFigure);
            pPath = new System.Windows.Shapes.Path();
            pPath.Data = pGeom;
            pPath.Stroke = m_RenderBlack || m_DoHighlight ? MonochromeBrush : Colors[(byte)Color];
            LineStyle(pPath, Style);
            pPath.StrokeThickness = Thickness != 0 ? (double)Thickness : 1;
            List.Add(pPath);
        }

        /// <summary>
        /// Turns a vector whose Y grows downward into an angle that grows counterclockwise on
        /// screen. Negative Y gives Acos(X/rad), in 0..π. Positive X with non-negative Y gives 2π
        /// plus a non-positive arcsine, in 3π/2..2π. Otherwise the result is π minus that arcsine,
        /// in π..3π/2. Examples: (0,-r) gives π/2, (-r,0) gives π, (0,r) gives 3π/2, and (r,0)
        /// gives 2π, which the modulo in RenderTo folds to 0.
        /// </summary>
        private double GetRad(Point relPosition, double rad)
        {
            double result;
            if (relPosition.Y < 0)
                if (relPosition.X > 0)
                    result = Math.Acos(relPosition.X / rad);
                else
                    result = Math.Acos(relPosition.X / rad);
            else if (relPosition.X > 0)
                result = (Math.PI * 2) + Math.Asin(-relPosition.Y / rad);
            else
                result = Math.PI - Math.Asin(-relPosition.Y / rad);
            return result;
        }

        public WSDataObject.WSPoint Position2
        {
            get;
            set;
        }

        public WSDataObject.WSPoint Position3
        {
            get;
            set;
        }

        /// <summary>
        /// This is the four-byte header plus the 22 payload bytes read at offsets 0..21.
        /// </summary>
        public override int Length { get { return 26; } }

        protected WSArc() { }

        /// <summary>
        /// The circle base fills bytes and parses the shared fields, then the arc layout is read
        /// from offset 8 onward. The radius the base took from offset 8 is replaced by the one at
        /// offset 16. The payload must hold at least 22 bytes.
        /// </summary>
        public WSArc(ushort sTyp, ushort sSize, Stream Str)
            : base(sTyp, sSize, Str)
        {
            Position2 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, 8), BitConverter.ToInt16(bytes, 10));
            Position3 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, 12), BitConverter.ToInt16(bytes, 14));
            Radius = BitConverter.ToInt16(bytes, 16);
            Reserved2 = BitConverter.ToInt32(bytes, 18);
        }

        /// <summary>
        /// The base has already moved pos past the record by its stored length, so the fields are
        /// read backwards from the end. This fits only when that stored length is 26.
        /// </summary>
        public WSArc(ref byte[] bytes, ref int pos)
            : base(ref bytes, ref pos)
        {
            Position2 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos - 14), BitConverter.ToInt16(bytes, pos - 12));
            Position3 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos - 10), BitConverter.ToInt16(bytes, pos - 8));
            Radius = BitConverter.ToInt16(bytes, pos - 6);
            Reserved2 = BitConverter.ToInt32(bytes, pos - 4);
        }

        protected WSArc(WSDataObject.WSPoint abspos) : base(abspos) { }

        /// <summary>
        /// Sub-part records carry no length, so after the base's 12 bytes the arc fields start at
        /// pos-2, where the circle layout keeps its radius. Twelve more bytes are consumed, 24 in
        /// all.
        /// </summary>
        public WSArc(WSDataObject.WSPoint abspos, ref byte[] bytes, ref int pos)
            : base(abspos, ref bytes, ref pos)
        {
            Position2 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos - 2), BitConverter.ToInt16(bytes, pos));
            Position3 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 2), BitConverter.ToInt16(bytes, pos + 4));
            Radius = BitConverter.ToInt16(bytes, pos + 6);
            Reserved2 = BitConverter.ToInt32(bytes, pos + 8);
            pos += 12;
        }

        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Arc);
            writer.Write(Style);
            writer.Write((Int16)Length);
            writer.Write(Reserved1);
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Position2.X);
            writer.Write(Position2.Y);
            writer.Write(Position3.X);
            writer.Write(Position3.Y);
            writer.Write(Radius);
            writer.Write(Reserved2);
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Arc);
            writer.Write(Style);
            writer.Write(Reserved1);
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Position2.X);
            writer.Write(Position2.Y);
            writer.Write(Position3.X);
            writer.Write(Position3.Y);
            writer.Write(Radius);
            writer.Write(Reserved2);
        }

        public void Move(WSDataObject.WSPoint delta)
        {
            Position = Position.Absolute(delta);
            Position2 = Position2.Absolute(delta);
            Position3 = Position3.Absolute(delta);
        }

        /// <summary>
        /// Only the centre and both end points, each offset by abspos, widen the bounds; the curve
        /// between the end points is not measured.
        /// </summary>
        public void MeasurePartBorder(WSDataObject.WSPoint abspos, ref WSDataObject.WSPoint minpos, ref WSDataObject.WSPoint maxpos)
        {
            WSDataObject.WSPoint tpos;
            tpos = Position.Absolute(abspos);
            minpos.X = Math.Min(minpos.X, tpos.X);
            minpos.Y = Math.Min(minpos.Y, tpos.Y);
            maxpos.X = Math.Max(maxpos.X, tpos.X);
            maxpos.Y = Math.Max(maxpos.Y, tpos.Y);
            tpos = Position2.Absolute(abspos);
            minpos.X = Math.Min(minpos.X, tpos.X);
            minpos.Y = Math.Min(minpos.Y, tpos.Y);
            maxpos.X = Math.Max(maxpos.X, tpos.X);
            maxpos.Y = Math.Max(maxpos.Y, tpos.Y);
            tpos = Position3.Absolute(abspos);
            minpos.X = Math.Min(minpos.X, tpos.X);
            minpos.Y = Math.Min(minpos.Y, tpos.Y);
            maxpos.X = Math.Max(maxpos.X, tpos.X);
            maxpos.Y = Math.Max(maxpos.Y, tpos.Y);
        }

        public void MoveReference(WSDataObject.WSPoint delta)
        {
            Zero = Zero.Absolute(delta);
            Position = Position.Relative(delta);
            Position2 = Position2.Relative(delta);
            Position3 = Position3.Relative(delta);
        }

        /// <summary>
        /// Hides the circle's ToMainPart. Because WSArc lists the interfaces again, interface calls
        /// reach this version, while a WSCircle-typed reference gets a plain circle. Reserved1 is
        /// not copied.
        /// </summary>
        public new WSDataObject ToMainPart()
        {
            return new WSArc() { Style = Style, Color = Color, Thickness = Thickness, Position = Position.Absolute(Zero), Position2 = Position2.Absolute(Zero), Position3 = Position3.Absolute(Zero), Radius = Radius, Reserved2 = Reserved2 };
        }

        public WSDataObject ToSubPart(WSDataObject.WSPoint abspos)
        {
            return new WSArc(abspos) { Reserved1 = Reserved1, Style = Style, Color = Color, Thickness = Thickness, Position = Position.Relative(abspos), Position2 = Position2.Relative(abspos), Position3 = Position3.Relative(abspos), Radius = Radius, Reserved2 = Reserved2 };
        }

        private double GetRad(WSDataObject.WSPoint Position, WSDataObject.WSPoint Position2)
        {
            double result;
            if (Position.Y > Position2.Y)
                if (Position.X < Position2.X)
                    result = Math.Acos((double)(Position2.X - Position.X) / Radius);
                else
                    result = Math.Acos((double)(Position2.X - Position.X) / Radius);
            else if (Position.X < Position2.X)
                result = Math.PI * 2 + Math.Asin((double)(Position.Y - Position2.Y) / Radius);
            else
                result = Math.PI - Math.Asin((double)(Position.Y - Position2.Y) / Radius);
            return result;
        }

        public void Rotate(WSDataObject.WSPoint RotationPoint)
        {
            Position = Position.Rotate(RotationPoint);
            Position2 = Position2.Rotate(RotationPoint);
            Position3 = Position3.Rotate(RotationPoint);
        }

        public void FlipX(WSDataObject.WSPoint FlipPoint)
        {
            Position = Position.FlipX(FlipPoint);
            Position2 = Position2.FlipX(FlipPoint);
            Position3 = Position3.FlipX(FlipPoint);
        }

        public void FlipY(WSDataObject.WSPoint FlipPoint)
        {
            Position = Position.FlipY(FlipPoint);
            Position2 = Position2.FlipY(FlipPoint);
            Position3 = Position3.FlipY(FlipPoint);
        }
    }
}
