/*
 * Draws a filled rectangle from the corners Point1 and Point2 of its rectangle base, reusing that
 * base's loading constructors and writing records under the FilledRect type. RenderTo draws the
 * fill offset by Zero and widens the shared MinPoint and MaxPoint bounds. ToSubPart and ToMainPart
 * convert the corners and Position between absolute and reference-relative form.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows;
using System.Windows.Shapes;

namespace Teldatra.CadLib
{
    public class WSFilledRect : WSRect, ICombineable,ISelectable,ISplitable,IMeasurePartBorder,IChangeable
	{
		public override void RenderTo(IList List)
		{
			Rectangle Rec=new Rectangle();
			Point P1=Point1.ToPoint(Zero);
			Point P2=Point2.ToPoint(Zero);
			Rec.Width=Math.Abs(P1.X-P2.X);
			Rec.Height=Math.Abs(P1.Y-P2.Y);
            Rec.Fill = (m_RenderBlack || m_DoHighlight) ? MonochromeBrush : Colors[(byte)Color];
			Rec.Margin=new System.Windows.Thickness(Math.Min(P1.X,P2.X),Math.Min(P1.Y,P2.Y),0,0);
			List.Add(Rec);
 			// Grows the running extent of everything rendered so far: corners (40,10) and (10,30)
 			// give margin (10,10), width 30 and height 20, so MaxPoint reaches at least (40,30).
 			MinPoint.X=Math.Min(MinPoint.X,Rec.Margin.Left);
			MinPoint.Y=Math.Min(MinPoint.Y,Rec.Margin.Top);
			MaxPoint.X=Math.Max(MaxPoint.X,Rec.Margin.Left+Rec.Width);
			MaxPoint.Y=Math.Max(MaxPoint.Y,Rec.Margin.Top+Rec.Height);
		}
		
		public WSFilledRect(){}
		public WSFilledRect(ushort sTyp, ushort sSize, Stream Str) : base(sTyp, sSize, Str){}

		public WSFilledRect(ref byte[] bytes,ref int pos) : base(ref bytes,ref pos){}

		protected WSFilledRect(WSPoint abspos) : base(abspos) {}
		
		public WSFilledRect(WSPoint abspos, ref byte[] bytes, ref int pos): base(abspos,ref bytes,ref pos){}

		public override void Write(BinaryWriter writer)
		{
			writer.Write((byte)ObjectType.FilledRect);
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
		/// Same fields and order as Write, but without the length field.
		/// </summary>
		public override void WriteSubPart(BinaryWriter writer)
		{
			writer.Write((byte)ObjectType.FilledRect);
			writer.Write(Style);
			writer.Write(Reserved1);
			writer.Write((byte)Color);
			writer.Write(Thickness);
			writer.Write(Point1.X);
			writer.Write(Point1.Y);
			writer.Write(Point2.X);
			writer.Write(Point2.Y);
		}

		/// <summary>
		/// Unlike the ellipse's ToSubPart, this one also converts Position along with the corners.
		/// </summary>
		public WSDataObject ToSubPart(WSPoint abspos)
		{ 
			return new WSFilledRect(abspos) 
			{Color=Color,Thickness=Thickness,Style=Style,
			 Point1=Point1.Relative(abspos),
			 Point2=Point2.Relative(abspos),
			 Position=Position.Relative(abspos)};
		}
		
  		public WSDataObject ToMainPart() 
		{ 
			return new WSFilledRect() 
			{Color=Color,Thickness=Thickness,Style=Style,
			 Point1=Point1.Absolute(Zero),
			 Point2=Point2.Absolute(Zero),
			 Position=Position.Absolute(Zero)};}
	}
}
