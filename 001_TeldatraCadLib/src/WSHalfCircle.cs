using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Shapes;
using System.Windows.Media;
using System.Collections;
using System.Collections.Generic;

namespace Teldatra.CadLib
{
    /// <summary>
    /// 半円 Defines a circle that is divided in two by a diameter
    /// </summary>
    public class WSHalfCircle : WSCircle, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable, WSDataObject.IStyleable
    {
        /// <summary>
        /// 第二中心座標
        /// </summary>
        public WSPoint Position2 { get; set; }

        /// <summary>
        /// Builds one open path for the half circle and adds it to the list. The arc always joins
        /// two points one diameter apart across Position, so only the sweep direction tells the two
        /// halves apart.
        /// </summary>
        public override void RenderTo(IList List)
        {
            // Draws half circle
            // Renders into a path object and adds it to the list of UIElements

            // We need some points and a half circle in between
            PathFigure pathFigure = new PathFigure();
            // Position is stored relative to Zero, so for a subpart the drawn point is shifted by
            // its reference point. For a main part Zero is its own base.
            Point center = Position.ToPoint(Zero);
            // Radius is stored in file units and is scaled by the same factor that ToPoint applies
            // to coordinates, so arc size and arc ends stay in the same screen units.
            double dblRadius = Radius * WSDataObject.cCoordFactor;

            // The axis of the cut follows which offset between the two centres is larger. When the
            // offsets are equal, the horizontal branch below is taken.
            if (Math.Abs(Position.X - Position2.X) > Math.Abs(Position.Y - Position2.Y))
            {
                // vertical line drawing from bottom, ... to top
                if (Position.X < Position2.X)
                {
                    // The end points lie straight above and below Position. A clockwise sweep
                    // bulges toward positive X, which is the side where Position2 lies.
                    pathFigure.StartPoint = new Point(center.X, center.Y - dblRadius);
                    pathFigure.Segments.Add(new ArcSegment(new Point(center.X, center.Y + dblRadius),
                                                                        new Size(dblRadius, dblRadius), 180,
                                                                        false, SweepDirection.Clockwise, true));
                }
                else
                {
                    // Same chord as the branch above, swept the other way so the bulge faces
                    // negative X, again the side of Position2.
                    pathFigure.StartPoint = new Point(center.X, center.Y - dblRadius);
                    pathFigure.Segments.Add(new ArcSegment(new Point(center.X, center.Y + dblRadius),
                                                                        new Size(dblRadius, dblRadius), 180,
                                                                        false, SweepDirection.Counterclockwise, true));
                }
            }
            else
            {
                // horizontal line drawing from left to right or right to left.
                if (Position.Y < Position2.Y)
                {
                    // The end points lie to the left and right of Position. With Position2 below
                    // in screen coordinates (greater Y), a counterclockwise sweep from left to
                    // right bulges toward it.
                    pathFigure.StartPoint = new Point(center.X - dblRadius, center.Y);
                    pathFigure.Segments.Add(new ArcSegment(new Point(center.X + dblRadius, center.Y),
                                                                        new Size(dblRadius, dblRadius), 180,
                                                                        false, SweepDirection.Counterclockwise, true));
                }
                else
                {
                    // Same chord with the opposite sweep, so the bulge faces upward toward the
                    // smaller Position2.Y.
                    pathFigure.StartPoint = new Point(center.X - dblRadius, center.Y);
                    pathFigure.Segments.Add(new ArcSegment(new Point(center.X + dblRadius, center.Y),
                                                                        new Size(dblRadius, dblRadius), 180,
                                                                        false, SweepDirection.Clockwise, true));
                }
            }
            PathGeometry pathGeometry = new PathGeometry();
            pathGeometry.Figures.Add(pathFigure);

            // When printing black or drawing highlighted, the single monochrome brush replaces the
            // palette colour. Otherwise Color must be a valid index into the Colors table.
            System.Windows.Shapes.Path ptObject = new System.Windows.Shapes.Path()
            {
                Data = pathGeometry,
                Stroke = (m_RenderBlack || WSDataObject.m_DoHighlight
                    ? WSDataObject.MonochromeBrush
                    : WSDataObject.Colors[(int)Color])
            };
            LineStyle(ptObject, Style);
            // A stored thickness of 0 means "use the default", so at least 1 pixel is drawn and
            // the shape never disappears.
            ptObject.StrokeThickness = (Thickness > 0 ? Thickness : 1);

            List.Add(ptObject);
        }

        /// <summary>
        /// Returns the length of the Circle object
        /// </summary>
        public override int Length
        {
            // This is the fixed record size written by Write: 1 type byte + 1 style byte + 2
            // length + 2 reserved + 1 colour + 1 thickness + 4 × 2 point coordinates + 2 radius.
            // Depending on the WSCircle types of Thickness and Radius, that gives 18.
            get { return 18; }
        }

        /// <summary>
        /// Main constructor
        /// </summary>
        public WSHalfCircle() : base() { }

        /// <summary>
        /// Constructor read into memorystream. The file must be positioned at the first entrance of the object
        /// Object must be read with a for-next loop
        /// </summary>
        /// <param name="sTyp">unsigned short for WSObject type</param>
        /// <param name="sSize">unsigned short for objectlength</param>
        /// <param name="Str">Filestream or memoryStream for object data</param>
        public WSHalfCircle(UInt16 sTyp, UInt16 sSize, Stream Str) : base(sTyp, sSize, Str)
        {
            // The base stream constructor fills the byte buffer from the record body. Position2
            // and the radius follow the first point, at offsets 8, 10 and 12.
            Position2 = new WSPoint(BitConverter.ToInt16(bytes, 8), BitConverter.ToInt16(bytes, 10));
            // Radius is read as a signed 16-bit value. Anything above 32767 in the file becomes
            // negative.
            Radius = BitConverter.ToInt16(bytes, 12);
        }

        /// <summary>
        /// Constructor read into array. The array position must be at the first entrance of the object
        /// Object must be read with a do-while loop
        /// </summary>
        /// <param name="bytes">Filecontent of open file (byte array)</param>
        /// <param name="pos">Must be the current file position and will be modified to the next entrance</param>
        public WSHalfCircle(ref byte[] bytes, ref int pos) : base(ref bytes, ref pos)
        {
            // The base array constructor has already moved pos past the record. The last six bytes
            // are therefore Position2.X, Position2.Y and Radius, read backwards from pos.
            Position2 = new WSPoint(BitConverter.ToInt16(bytes, pos - 6), BitConverter.ToInt16(bytes, pos - 4));
            Radius = BitConverter.ToInt16(bytes, pos - 2);
        }

        /// <summary>
        /// Creates a new object relative to the abspos offset
        /// </summary>
        /// <param name="abspos">Offset point for folder positioning</param>
        protected WSHalfCircle(WSPoint abspos) : base(abspos) { }   // Constructor for subparts

        /// <summary>
        /// Creates a new object relative to the abspos offset from the file data
        /// Usage: Used for subparts in WSFolder only
        /// </summary>
        /// <param name="abspos">Offset point for folder positioning</param>
        /// <param name="bytes">Filecontent of open file (byte array)</param>
        /// <param name="pos">Must be the current file position and will be modified to the next entrance</param>
        public WSHalfCircle(WSPoint abspos, ref byte[] bytes, ref int pos) : base(abspos, ref bytes, ref pos)
        {
            // Subpart records carry no length field, so the base leaves pos partway through the
            // record. Reading starts at pos - 2 and pos is then advanced by the 4 bytes consumed
            // here.
            Position2 = new WSPoint(BitConverter.ToInt16(bytes, pos - 2), BitConverter.ToInt16(bytes, pos));
            Radius = BitConverter.ToInt16(bytes, pos + 2);
            // Advances pos past Position2.Y and Radius so the next subpart starts right after this
            // one.
            pos += 4;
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
            // Type code 0x14 marks a half circle. The order of the fields below must match the
            // readers' offsets byte for byte.
            writer.Write((byte)ObjectType.HalfCircle);
            writer.Write(Style);
            // The length written here must equal the bytes actually emitted. The array reader
            // skips the record by this value.
            writer.Write((Int16)Length); // length
            writer.Write(Reserved1);    //Dummy
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Position2.X);
            writer.Write(Position2.Y);
            writer.Write(Radius);
        }

        /// <summary>
        /// Writes the object data as a subpart into the specifed memory stream
        /// </summary>
        /// <param name="writer">Memory Stream writer object</param>
        public override void WriteSubPart(BinaryWriter writer)
        {
            // Subpart layout is the main layout without the 2-byte length field. Readers of
            // subparts derive the size from the type instead.
            writer.Write((byte)ObjectType.HalfCircle);
            writer.Write(Style);
            writer.Write(Reserved1);    //Dummy
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Position2.X);
            writer.Write(Position2.Y);
            writer.Write(Radius);
        }

        /// <summary>
        /// Converts a mainpart object into a subpart object
        /// </summary>
        /// <param name="abspos">Offset point for folder positioning</param>
        /// <returns>converted WSHalfCircle Object</returns>
        public WSDataObject ToSubPart(WSPoint abspos)
        {
            // The copy keeps its coordinates relative to abspos and takes abspos as Zero, so it
            // still draws at the same place on screen.
            return new WSHalfCircle(abspos)
            {
                Style = this.Style,
                Color = this.Color,
                Thickness = this.Thickness,
                Position = this.Position.Relative(abspos),
                Position2 = this.Position2.Relative(abspos),
                Radius = this.Radius
            };
        }

        /// <summary>
        /// Moves the object for the given offset
        /// </summary>
        /// <param name="delta">Distance the object should be moved</param>
        public void Move(WSPoint delta)
        {
            // Both centres move together so the direction of the bulge does not change.
            Position = Position.Absolute(delta);
            Position2 = Position2.Absolute(delta);
        }

        /// <summary>
        /// Measure the objects border points
        /// </summary>
        /// <param name="abspos">Subpart position</param>
        /// <param name="minpos">Minimum Point</param>
        /// <param name="maxpos">Maximum side</param>
        public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
        {
            // The box is the union of two full circles around both centres. That is wider than the
            // half circle itself but always contains it.
            WSPoint absposa = Position.Absolute(abspos); // subpart adjusted absolute position
            // The casts to Int16 wrap around when a coordinate plus or minus Radius leaves the
            // range −32768 to 32767.
            minpos.X = Math.Min(minpos.X, (Int16)(absposa.X - Radius));
            minpos.Y = Math.Min(minpos.Y, (Int16)(absposa.Y - Radius));
            maxpos.X = Math.Max(maxpos.X, (Int16)(absposa.X + Radius));
            maxpos.Y = Math.Max(maxpos.Y, (Int16)(absposa.Y + Radius));
            //
            absposa = Position2.Absolute(abspos); // subpart adjusted absolute position
            minpos.X = Math.Min(minpos.X, (Int16)(absposa.X - Radius));
            minpos.Y = Math.Min(minpos.Y, (Int16)(absposa.Y - Radius));
            maxpos.X = Math.Max(maxpos.X, (Int16)(absposa.X + Radius));
            maxpos.Y = Math.Max(maxpos.Y, (Int16)(absposa.Y + Radius));
        }

        /// <summary>
        /// Moves the reference point (Zero) of an object only and adjusts the position relative to the new reference point without moving the objectz
        /// </summary>
        /// <param name="delta">Position adjustment vector (old position - new position)</param>
        public void MoveReference(WSPoint delta)
        {
            // The reference point and the stored offsets shift in opposite directions. Their sum,
            // and so the drawn position, stays the same.
            Zero = Zero.Absolute(delta);
            Position = Position.Relative(delta);
            Position2 = Position2.Relative(delta);
        }

        /// <summary>
        /// Converts a subpart object into a mainpart object 
        /// </summary>
        /// <returns>WSDataObject new mainpart object on success / null if function fails</returns>
        public WSDataObject ToMainPart()
        {
            // The main part gets absolute coordinates, Position + Zero, and a default Zero.
            // Reserved1 is not copied.
            return new WSHalfCircle()
            {
                Style = this.Style,
                Color = this.Color,
                Thickness = this.Thickness,
                Position = this.Position.Absolute(this.Zero),
                Position2 = Position2.Absolute(this.Zero),
                Radius = this.Radius
            };
        }

        /// <summary>
        /// 回転 Rotate, Points rotate counter clock wise for the angle of 90° 
        /// </summary>
        /// <param name="RotationPoint"></param>
        public void Rotate(WSPoint RotationPoint)
        {
            // Both centres are rotated about the same point, so the cut and the bulge turn with
            // the shape.
            Position = Position.Rotate(RotationPoint);
            Position2 = Position2.Rotate(RotationPoint);
        }

        /// <summary>
        /// Flips the object in the X-direction for the given Flipping point
        /// </summary>
        /// <param name="FlipPoint">Center of the mirroring operation</param>
        public void FlipX(WSPoint FlipPoint)
        {
            Position = Position.FlipX(FlipPoint);
            Position2 = Position2.FlipX(FlipPoint);
        }

        /// <summary>
        /// Flips the object in the Y-direction for the given Flipping point
        /// </summary>
        /// <param name="FlipPoint">Center of the mirroring operation</param>
        public void FlipY(WSPoint FlipPoint)
        {
            Position = Position.FlipY(FlipPoint);
            Position2 = Position2.FlipY(FlipPoint);
        }
    }
}
