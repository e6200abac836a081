' Parses a binary library image into a list of WSPart records. Open(String) opens the file and
' passes its stream to Open(Stream). That method needs a header of at least 48 bytes and reads a
' table of offset pairs. It sizes each entry's two blocks from the next higher offset in the table
' and writes each pair into a framed record in a memory buffer. That buffer replaces bytes, and
' WSPart objects are then read from it in order. Failed header or table checks give Nothing rather
' than a partial library.
Imports System.IO
Imports System.Windows
Imports Teldatra.CadLib

Public Class WSLib
  Inherits WSDataObject
  Public Property Version As Integer
  Public Property Size As Integer
  Public Property Crc As UInteger
  Public Shared Property CoordFactor() As Double
    Get
      Return cCoordFactor
    End Get
    Set(value As Double)
      ' A zero or negative factor is not stored; cStartCoordFactor is used instead.
      If value > 0 Then
        cCoordFactor = value
      Else
        cCoordFactor = cStartCoordFactor
      End If
    End Set
  End Property
  Protected Sub New()
  End Sub
  Private m_List As List(Of WSPart)
  Public ReadOnly Property Children As List(Of WSPart)
    Get
      Return m_List
    End Get
  End Property

  Public Overrides ReadOnly Property Length As Integer
    Get
      Return Size
    End Get
  End Property
  Private m_Name As String
  Public ReadOnly Property Name As String
    Get
      Return m_Name
    End Get
  End Property
  Public Shared Function Open(ByVal strFile As String) As WSLib
    If File.Exists(strFile) Then
      Dim str As New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
      Dim lst = Open(str)
      str.Close()
      ' Only the bare file name is kept, and only when parsing succeeded.
      If lst IsNot Nothing Then lst.m_Name = Path.GetFileName(strFile)
      Return lst
    Else

      Return Nothing
    End If
  End Function
  Private m_Count As Integer
  Public Shared Function Open(ByVal str As Stream) As WSLib
    Dim i As Integer
    Dim res As New WSLib
    res.m_List = New List(Of WSPart)
    i = str.Length
    ReDim res.bytes(i - 1)
    ' The whole stream must be read in one call. A short read, or an image under 48 bytes, falls
    ' through to the Nothing return at the end.
    If str.Read(res.bytes, 0, i) = i AndAlso i >= 48 Then
      res.Version = BitConverter.ToInt32(res.bytes, 0)
      res.m_Count = BitConverter.ToInt32(res.bytes, 4)
      res.Crc = BitConverter.ToUInt32(res.bytes, 44)
      Dim pf = BitConverter.ToInt32(res.bytes, 8)
      Dim pt = BitConverter.ToInt32(res.bytes, 32)
      res.Size = BitConverter.ToInt32(res.bytes, 36)
      ' The table must have room for count entries plus one more, because that extra slot is
      ' overwritten just below.
      If res.m_Count < 0 OrElse pf < 0 OrElse pt < 0 OrElse pt > i OrElse res.Size < 0 OrElse res.Size > i OrElse
         CLng(pf) + (CLng(res.m_Count) + 1) * 8 > i Then
        res.m_List = Nothing
        Return Nothing
      End If
      ' Writes a closing pair (pt, Size) after the last entry, so every real offset has a larger
      ' value to measure against. The checks fmd < pt and fme < Size make sure First always finds
      ' one.
      res.bytes(pf + (res.m_Count * 8) + 0) = (pt >> 0) And 255
      res.bytes(pf + (res.m_Count * 8) + 1) = (pt >> 8) And 255
      res.bytes(pf + (res.m_Count * 8) + 2) = (pt >> 16) And 255
      res.bytes(pf + (res.m_Count * 8) + 3) = (pt >> 24) And 255
      res.bytes(pf + (res.m_Count * 8) + 4) = (res.Size >> 0) And 255
      res.bytes(pf + (res.m_Count * 8) + 5) = (res.Size >> 8) And 255
      res.bytes(pf + (res.m_Count * 8) + 6) = (res.Size >> 16) And 255
      res.bytes(pf + (res.m_Count * 8) + 7) = (res.Size >> 24) And 255

      Dim ms As New MemoryStream(res.Size + 10000)
      Dim bw As New BinaryWriter(ms)
      Dim vf, vt As New List(Of Integer)


      For i = 0 To res.m_Count
        vf.Add(BitConverter.ToInt32(res.bytes, pf + (i * 8)))
        vt.Add(BitConverter.ToInt32(res.bytes, pf + (i * 8) + 4))
      Next
      vf.Sort()
      vt.Sort()
      For i = 0 To res.m_Count - 1
        Dim fmd = BitConverter.ToInt32(res.bytes, pf + (i * 8))
        Dim fme = BitConverter.ToInt32(res.bytes, pf + (i * 8) + 4)
        If fmd < 0 OrElse fmd >= pt OrElse fme < 0 OrElse fme >= res.Size Then
          ms.Close()
          res.m_List = Nothing
          Return Nothing
        End If
        ' A block runs up to the next larger start among all entries, so entries with the same
        ' start get the same length. For example, starts 100 and 140 with pt 200 give lengths 40
        ' and 60.
        Dim f = vf.Where(Function(x) x > fmd).First() - fmd
        Dim t = vt.Where(Function(x) x > fme).First() - fme
        ' The record size is stored as a Short, so a block pair too large for it rejects the whole
        ' library.
        If CLng(f) + t + 13 > Short.MaxValue Then
          ms.Close()
          res.m_List = Nothing
          Return Nothing
        End If
        If f < 1 Then Stop
        If t < 1 Then Stop
        ' The record header is six Shorts (12 bytes), and the second one holds the total record
        ' size. With f = 41 and t = 20 that is 41 + 1 pad + 20 + 12 = 74.
        bw.Write(CShort(&HF))
        If (f And 1) <> 0 Then
          bw.Write(CType(f + t + 13, Short))
        Else
          bw.Write(CType(f + t + 12, Short))
        End If
        bw.Write(CShort(0))
        bw.Write(CShort(0))
        bw.Write(CShort(0))
        bw.Write(CShort(1))
        bw.Write(res.bytes, fmd, f)
        ' Pads an odd first block so the second block starts at an even offset within the record.
        If (f And 1) <> 0 Then bw.Write(CByte(0))
        bw.Write(res.bytes, fme, t)

      Next
      bw.Flush()
      i = ms.Position
      ms.Seek(0, SeekOrigin.Begin)
      ' From here on, bytes holds the framed records, not the original file image.
      ReDim res.bytes(i - 1)
      If ms.Read(res.bytes, 0, i) = i Then
        ms.Close()

        Dim p = 0
        While p < i
          Dim itm = New WSPart(res.bytes, p)
          If itm Is Nothing Then Exit While
          res.m_List.Add(itm)
        End While
        Return res
      Else
        ms.Close()
      End If
    End If
    res.m_List = Nothing
    Return Nothing

  End Function
  Public Sub Close()
    m_Name = Nothing
    ' After Close, Children returns Nothing.
    m_List = Nothing
  End Sub
  Public Overrides Function Render() As List(Of FrameworkElement)
    If m_List Is Nothing Then Return Nothing
    Throw New NotImplementedException
  End Function
  Public Overrides Sub RenderTo(List As IList)

  End Sub
  Public Overrides Sub Write(writer As BinaryWriter)
    Throw New NotImplementedException
  End Sub
  Public Overrides Sub WriteSubPart(writer As BinaryWriter)
    Throw New NotImplementedException
  End Sub
End Class
