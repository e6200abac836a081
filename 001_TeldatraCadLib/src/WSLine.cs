using System;
using System.IO;
using System.Linq;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Shapes;

namespace Teldatra.CadLib
{
    /// <summary>
    /// Defines a line object in hardwaare definition standard. Contains up to 255 points
    /// </summary>
    public class WSLine : WSDataObject, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable, WSDataObject.IStyleable
    {
        //***************************************
        //          PROPERTIES
        //***************************************

        /// <summary>
        /// Line point thickness (0 = use UI settings printing)
        /// </summary>
        public byte Thickness { get; set; }
        /// <summary>
        /// Line style. Supported styles are Solid, Dotted, and Dashed
        /// </summary>
        public byte Style { get; set; }
        /// <summary>
        /// Set of points that are drawn in sequence
        /// </summary>
        public List<WSPoint> Points { get; set; } = new List<WSPoint>();

        /// <summary>
        /// Renders the object to the passed accumulator list
        /// </summary>
        /// <param name="List">UIElement rendering accumulator list</param>
        public override void RenderTo(IList List)
        {
            // Throws when Points is empty. Every line must hold at least one point.
            WSPoint ptOlder = Points[0];
            Point ptOld = ptOlder.ToPoint(Zero);
            for (int i = 1; i < Points.Count; i++)
            {
                WSPoint ptNewer = Points[i];

                // Repeated points are skipped, so zero-length segments are never added to the
                // visual tree.
                if (ptOlder != ptNewer)                                                     // prevents dead lines (inner mirror - crash of PrintVisual Canvas)
                {
                    // The new point is kept only after a segment is drawn, so the next comparison
                    // is against the last drawn end.
                    ptOlder = ptNewer;
                    Line ptRenderLine = new Line()
                    {
                        X1 = ptOld.X,
                        Y1 = ptOld.Y,
                        StrokeThickness = Thickness > 0 ? Thickness : 1
                    };
                    LineStyle(ptRenderLine, Style);
                    ptOld = ptNewer.ToPoint(Zero);
                    ptRenderLine.X2 = ptOld.X;
                    ptRenderLine.Y2 = ptOld.Y;
                    ptRenderLine.Stroke = (m_RenderBlack || WSDataObject.m_DoHighlight
                        ? WSDataObject.MonochromeBrush
                        : WSDataObject.Colors[(int)Color]);
                    List.Add(ptRenderLine);

                    // Adjust Overall Dimensons
                    WSDataObject.MinPoint.X = Math.Min(WSDataObject.MinPoint.X, Math.Min(ptRenderLine.X1, ptRenderLine.X2));
                    WSDataObject.MinPoint.Y = Math.Min(WSDataObject.MinPoint.Y, Math.Min(ptRenderLine.Y1, ptRenderLine.Y2));
                    WSDataObject.MaxPoint.X = Math.Max(WSDataObject.MaxPoint.X, Math.Max(ptRenderLine.X1, ptRenderLine.X2));
                    WSDataObject.MaxPoint.Y = Math.Max(WSDataObject.MaxPoint.Y, Math.Max(ptRenderLine.Y1, ptRenderLine.Y2));
                }
            }
        }


        /// <summary>
        /// Calculates and returns the length of the object
        /// </summary>
        public override int Length
        {
            // Ten bytes of header (type, style, length, reserved, colour, thickness, count) plus
            // four bytes per point. For example, 3 points give 22.
            get { return Points.Count * 4 + 10; }
        }


        //***************************************
        //          CONSTRUCTORS
        //***************************************

        /// <summary>
        /// Constuctor required for combined objects. not intended for outside use !
        /// </summary>
        protected WSLine() : base()
        {
            // Do Nothing constructor
        }

        /// <summary>
        /// Constructor
        /// Creates a new WSLine from the binary file
        /// Usage: Main parts only
        /// </summary>
        /// <param name="sTyp">unsigned short for WSObject type</param>
        /// <param name="sSize">unsigned short for objectlength</param>
        /// <param name="Str">Filestream or memoryStream for object data</param>
        public WSLine(UInt16 sTyp, UInt16 sSize, Stream Str)
        {
            // The stream has already been positioned after the type and length words. This body
            // therefore starts at Reserved1.
            bytes = new byte[sSize - 4];
            if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
            {
                Reserved1 = BitConverter.ToInt16(bytes, 0);
                Color = (ColorType)bytes[2];
                Thickness = bytes[3];
                // The style is the high byte of the type word, which puts it second in the file
                // after the type byte.
                Style = (byte)(sTyp >> 8);                                                      // Style is inverted in subpart streams
                // The count is read from one byte, so at most 255 points are loaded. Point i sits
                // at offsets 2 + 4i and 4 + 4i, straight after the count word.
                for (int i = 1; i <= bytes[4]; i++)
                {
                    Points.Add(new WSPoint(BitConverter.ToInt16(bytes, 2 + i * 4), BitConverter.ToInt16(bytes, 4 + i * 4)));
                }
                // Throws when the count is zero.
                Position = Points.First(); // Position of object is defined by the first point in the point set
            }
        }



        /// <summary>
        /// Constructor
        /// Creates a new WSLine from the byte array
        /// Usage: Main parts only
        /// </summary>
        /// <param name="bytes">file contents as single byte array</param>
        /// <param name="pos">current position in file contents byte array </param>
        public WSLine(ref byte[] bytes, ref int pos)
        {
            Reserved1 = BitConverter.ToInt16(bytes, (pos + 4));
            Color = (ColorType)bytes[(pos + 6)];
            Thickness = bytes[pos + 7];
            // Byte pos + 1 is the style that follows the type byte.
            Style = bytes[pos + 1];
            for (int i = 1; i <= bytes[(pos + 8)]; i++)
            {
                Points.Add(new WSPoint(BitConverter.ToInt16(bytes, (pos + 6 + i * 4)), BitConverter.ToInt16(bytes, (pos + 8 + i * 4))));
            }
            Position = Points.First(); // Position of object is defined by the first point in the point set

            // Skips the record by its stored length field, not by the point count.
            pos = pos + BitConverter.ToInt16(bytes, (pos + 2));
        }

        /// <summary>
        /// Constructor
        /// Creates a new WSLine from scratch with a given reference point (subpart creation
        /// Usage: Subparts only
        /// </summary>
        /// <param name="AbsPos"> Subpart reference position (WSFolder must also be updated !!)</param>
        public WSLine(WSPoint AbsPos)
        {
            Zero = AbsPos;

            // Default header for a new subpart line: solid, 1 px, part colour.
            Reserved1 = 0;                                          // default constants for this object type
            Color = ColorType.Part;
            Style = 0;                                  // Solid
            Thickness = 1;
        }
        /// <summary>
        /// Constructor
        /// Creates a new WSLine from the byte array at the given file position
        /// Usage: Subparts only
        /// </summary>
        /// <param name="abspos">origin of the subpart</param>
        /// <param name="bytes">file contents as single byte array</param>
        /// <param name="pos">position in byte array </param>
        public WSLine(WSPoint abspos, ref byte[] bytes, ref int pos)
        {
            Zero = abspos;
            Reserved1 = BitConverter.ToInt16(bytes, (pos + 2));
            Color = (ColorType)bytes[(pos + 4)];
            Thickness = bytes[pos + 5];
            Style = bytes[pos + 1];

            // Point i sits at offsets 4 + 4i and 6 + 4i, because subparts have no length field.
            for (int i = 1; i <= bytes[(pos + 6)]; i++)
            {
                Points.Add(new WSPoint(BitConverter.ToInt16(bytes, (pos + 4 + i * 4)), BitConverter.ToInt16(bytes, (pos + 6 + i * 4))));
            }

            Position = Points.First(); // Position of object is defined by the first point in the point set

            // 8 header bytes plus 4 per point gives the next record start. For example, 2 points
            // give pos + 16.
            pos = pos + bytes[pos + 6] * 4 + 8;
        }

        //***************************************
        //          WRITE PROCEDURES //
        //***************************************

        /// <summary>
        /// Writes the object data into the specified memory stream
        /// </summary>
        /// <param name="writer">Memory Stream writer object</param>
        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Line);
            writer.Write(Style);
            writer.Write((Int16)Length); // length
            writer.Write(Reserved1);    //Dummy
            writer.Write((byte)Color);
            writer.Write(Thickness);
            // The count is written as 16 bits, but readers use only its low byte. More than 255
            // points would be read back wrong.
            writer.Write((Int16)Points.Count);
            foreach (var TmpPoint in Points)
            {
                writer.Write(TmpPoint.X);
                writer.Write(TmpPoint.Y);
            }
        }

        /// <summary>
        /// Writes the object data as a subpart into the specifed memory stream
        /// </summary>
        /// <param name="writer">Memory Stream writer object</param>
        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Line);
            writer.Write(Style);
            writer.Write(Reserved1);    //Dummy
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write((Int16)Points.Count);
            foreach (var TmpPoint in Points)
            {
                writer.Write(TmpPoint.X);
                writer.Write(TmpPoint.Y);
            }
        }

        /// <summary>
        /// Converts a mainpart object into a subpart object
        /// </summary>
        /// <param name="abspos">Offset point for folder positioning</param>
        /// <returns>converted WSLine Object</returns>
        public WSDataObject ToSubPart(WSPoint abspos)
        {
            // The new line gets abspos as Zero, and every point is stored relative to it, so the
            // line keeps its place on screen.
            WSLine wslTemp = new WSLine(abspos);                                                // Create a new object

            wslTemp.Reserved1 = this.Reserved1;
            wslTemp.Color = this.Color;
            wslTemp.Thickness = this.Thickness;
            wslTemp.Style = this.Style;
            wslTemp.Position = this.Position.Relative(abspos);

            foreach (WSPoint itmTemp in Points)
            {
                wslTemp.Points.Add(itmTemp.Relative(abspos));
            }
            return wslTemp;
        }

        /// <summary>
        /// Defines if an object lies within a selected area (the object contains a point that lies within a given area)
        /// </summary>
        /// <param name="Pos1">Upper left position</param>
        /// <param name="Pos2">Bottom Right Position</param>
        /// <param name="Mode">Selction Mode (Select Full or Select part)</param>
        /// <returns> True if selected / False if not selected</returns>
        public bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
        {
            // The selection box is moved into the line's own coordinates instead of moving every
            // point.
            WSPoint ptOffset1 = Pos1.Relative(Zero);
            WSPoint ptOffset2 = Pos2.Relative(Zero);

            if (Mode == SelectionMode.Select_Part)
            {
                foreach (WSPoint shtTemp in Points)
                {
                    if (shtTemp.IsInRange(ptOffset1, ptOffset2))
                    {
                        Selected = true;
                        return true;
                    }
                }
                return false;
            }
            if (Mode == SelectionMode.Select_Full)
            {
                // A full selection needs every vertex in the box. An empty point list counts as
                // selected here.
                if (Points.All<WSPoint>((WSPoint pnt) => pnt.IsInRange(ptOffset1, ptOffset2)))
                {
                    Selected = true;
                    return true;
                }
                return false;
            }
            return false;
        }

        /// <summary>
        /// Defines if an object lies within a selected point
        /// </summary>
        /// <param name="Pos1">Upper left position</param>
        /// <returns>True if selected / False if not selected</returns>
        public bool IsSelected(WSPoint Pos1)
        {
            WSPoint ptOffset = Pos1.Relative(Zero);

            foreach (WSPoint shtTemp in Points)
            {
                // A single click selects only on an exact vertex hit, not anywhere along a
                // segment.
                if (shtTemp == ptOffset)
                {
                    Selected = true;
                    return true;
                }
            }
            return false;
        }



        /// <summary>
        /// Returns if an object is Selected
        /// </summary>
        public bool Selected { get; set; }

        /// <summary>
        /// Moves the object for the given offset
        /// </summary>
        /// <param name="delta">Distance the object should be moved</param>
        public void Move(WSPoint delta)
        {
            for (int i = 0; i < Points.Count; i++)
            {
                Points[i] = Points[i].Absolute(delta);
            }
            Position = Position.Absolute(delta);
        }

        /// <summary>
        /// Moves all points of an object that lie with a given range for the given offset
        /// </summary>
        /// <param name="delta">Distance the object should be moved</param>
        public void MovePartial(WSPoint delta, WSPoint P1, WSPoint P2)
        {
            // Only vertices inside the box move, so a window selection can stretch a line.
            WSPoint ptOffset1 = P1.Relative(Zero);
            WSPoint ptOffset2 = P2.Relative(Zero);
            for (int i = 0; i < Points.Count; i++)
            {
                if (Points[i].IsInRange(ptOffset1, ptOffset2))
                {
                    Points[i] = Points[i].Absolute(delta);
                }
            }
            // Position is checked on its own, so it can end up different from Points[0] after a
            // partial move.
            if (Position.IsInRange(ptOffset1, ptOffset2))
            {
                Position = Position.Absolute(delta);
            }
        }

        /// <summary>
        /// Measures the boundaries (upper left and lower right corner) of the object
        /// </summary>
        /// <param name="abspos">Position of the subpart</param>
        /// <param name="minpos">Minimum side</param>
        /// <param name="maxpos">Maximum side</param>
        public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
        {
            for (int i = 0; i < Points.Count; i++)
            {
                WSPoint absposa = Points[i].Absolute(abspos); // subpart adjusted absolute position
                minpos.X = Math.Min(minpos.X, absposa.X);
                minpos.Y = Math.Min(minpos.Y, absposa.Y);
                maxpos.X = Math.Max(maxpos.X, absposa.X);
                maxpos.Y = Math.Max(maxpos.Y, absposa.Y);

            }
        }

        /// <summary>
        /// Moves the reference point (Zero) of an object only and adjusts the position relative to the new reference point without moving the objectz
        /// </summary>
        /// <param name="delta">Position adjustment vector (old position - new position)</param>
        public void MoveReference(WSPoint delta)
        {
            Zero = Zero.Absolute(delta);
            for (int i = 0; i < Points.Count; i++)
            {
                Points[i] = Points[i].Relative(delta);
            }
            // Position is taken again from the first point, not shifted on its own, so the two
            // stay equal.
            Position = Points.First(); // Position of object is defined by the first point in the point set
        }

        /// <summary>
        /// Converts a subpart object into a mainpart object 
        /// </summary>
        /// <returns>WSDataObject new mainpart object on success / null if function fails</returns>
        public WSDataObject ToMainPart()
        {
            // The protected default constructor leaves Zero at its default, so the absolute
            // coordinates below stand as they are.
            WSLine Temp = new WSLine();                                                // Create a new object

            Temp.Color = this.Color;
            Temp.Thickness = this.Thickness;
            Temp.Style = this.Style;
            Temp.Position = this.Position.Absolute(this.Zero);

            foreach (WSPoint itmTemp in Points)
            {
                Temp.Points.Add(itmTemp.Absolute(this.Zero));
            }
            return Temp;
        }

        /// <summary>
        /// 回転 Rotate, Points rotate counter clock wise for the angle of 90° 
        /// </summary>
        /// <param name="RotationPoint"></param>
        public void Rotate(WSPoint RotationPoint)
        {
            for (int i = 0; i < Points.Count(); i++)
            {
                Points[i] = Points[i].Rotate(RotationPoint);
                // Position follows Points[0] after the loop. An empty list leaves it unchanged.
                Position = Points[0];
            }
        }

        /// <summary>
        /// Flips the object in the X-direction for the given Flipping point
        /// </summary>
        /// <param name="FlipPoint">Center of the mirroring operation</param>
        public void FlipX(WSPoint FlipPoint)
        {
            for (int i = 0; i < Points.Count(); i++)
            {
                Points[i] = Points[i].FlipX(FlipPoint);
                Position = Points[0];
            }
        }
        /// <summary>
        /// Flips the object in the Y-direction for the given Flipping point
        /// </summary>
        /// <param name="FlipPoint">Center of the mirroring operation</param>
        public void FlipY(WSPoint FlipPoint)
        {
            for (int i = 0; i < Points.Count(); i++)
            {
                Points[i] = Points[i].FlipY(FlipPoint);
                Position = Points[0];
            }
        }
    }
}
