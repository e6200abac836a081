/*
 * Stores an ellipse as the two bounding-box corners Position and Position2, on top of the circle
 * fields it inherits, and its loading constructors set Radius to 0. It loads from a stream
 * payload, a full byte-array record or a sub-part record. It writes the full form with a length
 * field, or the sub-part form without one. ToSubPart and ToMainPart convert the corners between
 * absolute and reference-relative form, and RenderTo draws them offset by Zero.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows;
using System.Windows.Shapes;

namespace Teldatra.CadLib
{
    // zeigt eine Kreislinie oder Ellipse an
    public class WSEllipsis: WSCircle,ICombineable,ISelectable,ISplitable,IMeasurePartBorder,IChangeable,IStyleable
	{
		public override void RenderTo(IList List)
		{
			Ellipse El=new Ellipse();
			// Size comes from the raw corner difference times cCoordFactor: corners (10,20) and
			// (30,25) give 20 and 5 times the factor, whichever corner is larger.
			El.Width=Math.Abs(Position.X-Position2.X)*cCoordFactor;
			El.Height=Math.Abs(Position.Y-Position2.Y)*cCoordFactor;
			Point P1=Position.ToPoint(Zero);
			Point P2=Position2.ToPoint(Zero);
			El.Margin=new System.Windows.Thickness(Math.Min(P1.X,P2.X),Math.Min(P1.Y,P2.Y),0,0);
			// A Thickness of 0 still draws with a stroke of 1.
			El.StrokeThickness=(Thickness==0)?1:Thickness;
        	LineStyle(El,Style);
            El.Stroke = (m_RenderBlack || m_DoHighlight) ? MonochromeBrush : Colors[(byte)Color];
			List.Add(El);
		}
		public WSPoint Position2 {get;set;}
		public override int Length {get {return 16;}}
		
		protected WSEllipsis(){}
		
		public WSEllipsis(ushort sTyp, ushort sSize, Stream Str) : base(sTyp, sSize, Str)
		{
			// After Reserved1, Color, Thickness and Position in the payload, the second corner
			// sits at offsets 8 and 10, the same order Write uses.
			Position2=new WSPoint(BitConverter.ToInt16(bytes,8),BitConverter.ToInt16(bytes,10));
			Radius=0;
		}

		public WSEllipsis(ref byte[] bytes,ref int pos) : base(ref bytes,ref pos)
		{
			// Reads the record's last four bytes, counting back from pos as the base constructor
			// leaves it.
			Position2=new WSPoint(BitConverter.ToInt16(bytes,pos-4),BitConverter.ToInt16(bytes,pos-2));
			Radius=0;
		}

		protected WSEllipsis(WSPoint abspos) : base(abspos){}
		
		public WSEllipsis(WSPoint abspos, ref byte[] bytes, ref int pos) : base(abspos,ref bytes,ref pos)
		{
			// The sub-part layout has no length field, so X is read at pos-2 and Y at pos, and pos
			// is then moved 2 bytes on to pass Y.
			Position2=new WSPoint(BitConverter.ToInt16(bytes,pos-2),BitConverter.ToInt16(bytes,pos));
			Radius=0;
			pos+=2;
		}

		public override void Write(BinaryWriter writer)
		{
			writer.Write((byte)ObjectType.Ellipse);
			writer.Write(Style);
			writer.Write((Int16)Length);
			writer.Write(Reserved1);
			writer.Write((byte)Color);
			writer.Write(Thickness);
			writer.Write(Position.X);
			writer.Write(Position.Y);
			writer.Write(Position2.X);
			writer.Write(Position2.Y);
		}

		public override void WriteSubPart(BinaryWriter writer)
		{
			writer.Write((byte)ObjectType.Ellipse);
			writer.Write(Style);
			writer.Write(Reserved1);
			writer.Write((byte)Color);
			writer.Write(Thickness);
			writer.Write(Position.X);
			writer.Write(Position.Y);
			writer.Write(Position2.X);
			writer.Write(Position2.Y);
		}

		public WSDataObject ToSubPart(WSPoint abspos)
		{
			return new WSEllipsis(abspos)
			{Style=Style,Color=Color,Thickness=Thickness,
			 Position=Position.Relative(abspos),
			 Position2=Position2.Relative(abspos),
			 Radius=Radius};
		}
		
		public void Move(WSPoint delta)
		{
			Position=Position.Absolute(delta);
			Position2=Position2.Absolute(delta);
		}

		public void MeasurePartBorder(WSPoint abspos,ref WSPoint minpos,ref WSPoint maxpos)
		{
			WSPoint P=Position.Absolute(abspos);
			// Each corner, placed by abspos, widens minpos and maxpos by Radius on every side;
			// with the Radius of 0 set on loading, only the corners count.
			minpos.X=Math.Min(minpos.X,(Int16)(P.X-Radius));minpos.Y=Math.Min(minpos.Y,(Int16)(P.Y-Radius));
			maxpos.X=Math.Max(maxpos.X,(Int16)(P.X+Radius));maxpos.Y=Math.Max(maxpos.Y,(Int16)(P.Y+Radius));

			P=Position2.Absolute(abspos);
			minpos.X=Math.Min(minpos.X,(Int16)(P.X-Radius));minpos.Y=Math.Min(minpos.Y,(Int16)(P.Y-Radius));
			maxpos.X=Math.Max(maxpos.X,(Int16)(P.X+Radius));maxpos.Y=Math.Max(maxpos.Y,(Int16)(P.Y+Radius));
		}

		public void MoveReference(WSPoint delta)
		{
			Zero=Zero.Absolute(delta);
			Position=Position.Relative(delta);
			Position2=Position2.Relative(delta);
		}


		public  WSDataObject ToMainPart()
		{
			return new WSEllipsis()
			{Style=Style,Color=Color,Thickness=Thickness,
			 Position=Position.Absolute(Zero),
			 Position2=Position2.Absolute(Zero),
			 Radius=Radius};
		}

		public void Rotate(WSPoint RotationPoint)
		{
			Position=Position.Rotate(RotationPoint);
			Position2=Position2.Rotate(RotationPoint);
		}

		public void FlipX(WSPoint FlipPoint)
		{
			Position=Position.FlipX(FlipPoint);
			Position2=Position2.FlipX(FlipPoint);
		}

		public void FlipY(WSPoint FlipPoint)
		{
			Position=Position.FlipY(FlipPoint);
			Position2=Position2.FlipY(FlipPoint);
		}
    }
} 
