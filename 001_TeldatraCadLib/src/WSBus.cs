/*
 * Draws and stores a bus as a polyline built on the line base, with its thickness fixed at 4.
 * Every constructor sets that thickness after the base has loaded, and the writers store a zero
 * byte in its place. Rendering widens the MinPoint and MaxPoint bounds, and the part conversions
 * copy all points against Zero.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.IO;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows;
using Teldatra.CadLib;

namespace Teldatra.CadLib
{
    public class WSBus : WSLine, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable
    {
        /// <summary>
        /// Draws one Line per neighbouring pair of points, so three points give two segments and
        /// one point draws nothing. Points must not be empty, since Points[0] is read before the
        /// loop.
        /// </summary>
        public override void RenderTo(IList List)
        {
            Point start, end;
            Line line;
            start = Points[0].ToPoint(Zero);
            for (int t = 1; t < Points.Count; t++)
            {
                line = new Line();
                line.X1 = start.X;
                line.Y1 = start.Y;
                end = Points[t].ToPoint(Zero);
                line.X2 = end.X;
                line.Y2 = end.Y;
                line.StrokeThickness = Thickness != 0 ? (double)Thickness : 1;
                LineStyle(line, Style);
                // The fixed bus palette entry is used, whatever Color holds.
                line.Stroke = m_RenderBlack || m_DoHighlight ? MonochromeBrush : Colors[(int)ColorType.Bus];
                List.Add(line);
                // These bounds are only ever widened here, so they keep growing across calls.
                MinPoint.X = Math.Min(MinPoint.X, Math.Min(line.X1, line.X2));
                MinPoint.Y = Math.Min(MinPoint.Y, Math.Min(line.Y1, line.Y2));
                MaxPoint.X = Math.Max(MaxPoint.X, Math.Max(line.X1, line.X2));
                MaxPoint.Y = Math.Max(MaxPoint.Y, Math.Max(line.Y1, line.Y2));
                start = end;
            }
        }

        protected WSBus() { }

        public WSBus(ushort sTyp, ushort sSize, Stream Str)
            : base(sTyp, sSize, Str)
        {
            // This replaces whatever thickness the base loaded, because the stored byte is always
            // written as zero.
            Thickness = 4;
        }

        public WSBus(ref byte[] bytes, ref int pos)
            : base(ref bytes, ref pos)
        {
            Thickness = 4;
        }

        protected WSBus(WSDataObject.WSPoint AbsPos)
            : base(AbsPos)
        {
            Color = WSDataObject.ColorType.Bus;
            Thickness = 4;
        }

        public WSBus(WSDataObject.WSPoint abspos, ref byte[] bytes, ref int pos)
            : base(abspos, ref bytes, ref pos)
        {
            Thickness = 4;
        }

        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Bus);
            writer.Write(Style);
            writer.Write((Int16)Length);
            writer.Write(Reserved1);
            writer.Write((byte)Color);
            writer.Write((byte)0);
            // The point count is written as Int16, and each point follows as X then Y.
            writer.Write((Int16)Points.Count);
            foreach (WSDataObject.WSPoint point in Points)
            {
                writer.Write(point.X);
                writer.Write(point.Y);
            }
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Bus);
            writer.Write(Style);
            writer.Write(Reserved1);
            writer.Write((byte)Color);
            writer.Write((byte)0);
            writer.Write((Int16)Points.Count);
            foreach (WSDataObject.WSPoint point in Points)
            {
                writer.Write(point.X);
                writer.Write(point.Y);
            }
        }

        public WSDataObject ToSubPart(WSDataObject.WSPoint abspos)
        {
            WSBus bus = new WSBus(abspos);
            bus.Color = Color;
            bus.Thickness = Thickness;
            bus.Style = Style;
            bus.Position = Position.Relative(abspos);
            foreach (WSDataObject.WSPoint point in Points)
                bus.Points.Add(point.Relative(abspos));
            return bus;
        }

        public WSDataObject ToMainPart()
        {
            WSBus bus = new WSBus();
            bus.Color = Color;
            bus.Thickness = Thickness;
            bus.Style = Style;
            bus.Position = Position.Absolute(Zero);
            foreach (WSDataObject.WSPoint point in Points)
                bus.Points.Add(point.Absolute(Zero));
            return bus;
        }
    }
}
