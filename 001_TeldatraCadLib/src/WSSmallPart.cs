/*
 * Reads a compact part entry from a stream: its position, a name text, a mode, an id text, and a
 * flag saying whether the entry counts as listed. The class is read-only. Rendering and both write
 * paths throw NotSupportedException, and Length reports 0.
 */
namespace Teldatra.CadLib
{
  using System;
  using System.Collections.Generic;
  using System.IO;
  using System.Windows;

  public class WSSmallPart : WSDataObject
  {
    public override List<FrameworkElement> Render()
    {
      throw new NotSupportedException();
    }

    public override void RenderTo(System.Collections.IList List)
    {
      throw new NotSupportedException();
    }

    public string Name
    {
      get;
      set;
    }
    public string Id
    {
      get;
      set;
    }
    public PartMode Mode
    {
      get;
      set;
    }
    public bool IsListed
    {
      get;
      set;
    }

    public override int Length
    {
      get
      {
        return 0;
      }
    }

    /// <summary>
    /// Offsets are into the record body that follows the 4-byte header. The name text starts at
    /// body offset 8. The entry is unlisted when that first byte is 0x2E or 0x00, or when the first
    /// two bytes are 0x21 then 0x2E.
    /// </summary>
    public WSSmallPart(ushort sTyp, ushort sSize, Stream Str)
    {
      bytes = new byte[sSize - 4];
      if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
      {
        Position = new WSPoint(BitConverter.ToInt16(bytes, 2), BitConverter.ToInt16(bytes, 4));
        int pos = 8;
        if (bytes[pos] == 0x2E)
          IsListed = false;
        else if ((bytes[pos] == 0x21) && (bytes[pos + 1] == 0x2E))
          IsListed = false;
        else
          IsListed = true;

        if (bytes[pos] == 0x00)
          IsListed = false;
        // The name text advances pos past itself. Mode is read at that point, and the id text
        // begins 18 bytes later.
        WSText Txt = new WSSymbolNameText(Position, ref bytes, ref pos, this);
        Name = Txt.Value;
        Mode = (PartMode)BitConverter.ToInt16(bytes, pos);
        pos = pos + 18;

        // A zero byte 4 bytes into the id text also marks the entry unlisted.
        if (bytes[pos + 4] == 0x00)
          IsListed = false;

        Txt = new WSSymbolIdText(Position, ref bytes, ref pos, this);
        Id = Txt.Value;
      }
    }

    public override void Write(System.IO.BinaryWriter writer)
    {
      throw new NotSupportedException();
    }

    public override void WriteSubPart(System.IO.BinaryWriter writer)
    {
      throw new NotSupportedException();
    }
  }
}
