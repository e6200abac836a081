/*
 * Parameter records made of a 2-byte id and either a short, an int or a string value, each able to
 * write itself to a BinaryWriter and report its byte count through Length.
 */
using System;
using System.IO;
using System.Windows;

namespace Teldatra.CadLib
{
    public abstract class WSParam
    {
        public short Id { get; set; }
        public Int32 Value { get; set; }
        public abstract Int32 Length { get; }
        public abstract void Write(BinaryWriter Obj);
    }
    public class WSParamShort : WSParam
    {
        public WSParamShort(short sId, short sValue)
        {
            this.Id = sId;
            this.Value = sValue;
        }
        public override void Write(BinaryWriter Obj)
        {
            Obj.Write(Id);
            Obj.Write((short)Value);
        }
        public override int Length
        {
            // 2 bytes of id plus 2 bytes of short value.
            get { return (4); }
        }
    }
    public class WSParamInt : WSParam
    {
        public WSParamInt(short sId, int iValue)
        {
            this.Id = sId;
            this.Value = iValue;
        }
        public override void Write(BinaryWriter Obj)
        {
            Obj.Write(Id);
            Obj.Write(Value);
        }
        public override int Length
        {
            // 2 bytes of id plus 4 bytes of int value.
            get { return (6); }
        }
    }
    public class WSParamString : WSParam
    {
        private string m_Value;
        public string GetString()
        {
            return m_Value;
        }
        public WSParamString(short sId, string value)
        {
            this.Id = sId;
            m_Value = value;
        }
        public override void Write(BinaryWriter Obj)
        {
            Obj.Write(this.Id);
            Obj.Write(WSText.GetAuxBytes(m_Value));
        }
        public override Int32 Length
        {
            get
            {
                // Two bytes of id plus the characters, rounded up to an even total with at least
                // one spare byte. For example, "ABC" gives 5, which becomes 6; "AB" gives 4, which
                // becomes 6.
                Int32 Len = 2;
                Len += m_Value.Length;
                if ((Len & 0x01) != 0)
                    Len++;
                else Len += 2;
                return Len;
            }
        }
    }
}
