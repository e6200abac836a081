Imports System.IO

Namespace Global.Teldatra.ImageLib

    ''' <summary>
    ''' A GIF file as its header and the list of its blocks (extensions and images), so that
    ''' application extension blocks can be read, added and removed and the file written again.
    ''' </summary>
    Public Class Gif
        Private m_Header As Byte()

        Public ReadOnly Property Blocks As New List(Of BlockBase)

        ''' <summary>
        ''' Reads the header, the logical screen descriptor with its global colour table, and every
        ''' block up to the trailer (0x3B).
        ''' </summary>
        Public Sub Open(Stream As Stream)
            Dim Reader As New BinaryReader(Stream)
            Dim Start As Byte() = Reader.ReadBytes(13)
            If Start.Length < 13 OrElse System.Text.Encoding.ASCII.GetString(Start, 0, 3) <> "GIF" Then Throw New InvalidDataException("No GIF file.")
            Dim Header As New MemoryStream
            Header.Write(Start, 0, 13)
            If (Start(10) And &H80) <> 0 Then Header.Write(Reader.ReadBytes(3 << ((Start(10) And 7) + 1)), 0, 3 << ((Start(10) And 7) + 1))
            m_Header = Header.ToArray
            Blocks.Clear()

            Do
                Dim Introducer As Integer = Stream.ReadByte()
                If Introducer = &H3B OrElse Introducer < 0 Then Exit Do
                Dim Raw As New MemoryStream
                Raw.WriteByte(CByte(Introducer))
                If Introducer = &H21 Then
                    Dim Label As Byte = Reader.ReadByte()
                    If Label = &HFF Then
                        Dim Size As Byte = Reader.ReadByte()
                        Dim Id As Byte() = Reader.ReadBytes(Size)
                        Dim App As New ApplicationBlock(System.Text.Encoding.ASCII.GetString(Id))
                        CopySubBlocks(Reader, App.Stream)
                        Blocks.Add(App)
                        Continue Do
                    End If
                    Raw.WriteByte(Label)
                ElseIf Introducer = &H2C Then
                    Dim Descriptor As Byte() = Reader.ReadBytes(9)
                    Raw.Write(Descriptor, 0, 9)
                    If (Descriptor(8) And &H80) <> 0 Then Raw.Write(Reader.ReadBytes(3 << ((Descriptor(8) And 7) + 1)), 0, 3 << ((Descriptor(8) And 7) + 1))
                    Raw.WriteByte(Reader.ReadByte()) ' LZW minimum code size
                Else
                    Throw New InvalidDataException("Unknown GIF block " & Introducer)
                End If
                Dim Data As New MemoryStream
                CopySubBlocks(Reader, Data)
                WriteSubBlocks(Data.ToArray, Raw)
                Blocks.Add(New RawBlock(Raw.ToArray))
            Loop
        End Sub

        Public Sub Write(Stream As Stream)
            Stream.Write(m_Header, 0, m_Header.Length)
            For Each Block As BlockBase In Blocks
                Block.Write(Stream)
            Next
            Stream.WriteByte(&H3B)
        End Sub

        ''' <summary>
        ''' Appends the data of the sub-blocks that follow (each a length byte and that many bytes,
        ''' ended by a zero length).
        ''' </summary>
        Friend Shared Sub CopySubBlocks(Reader As BinaryReader, Target As Stream)
            Do
                Dim Size As Byte = Reader.ReadByte()
                If Size = 0 Then Exit Do
                Target.Write(Reader.ReadBytes(Size), 0, Size)
            Loop
        End Sub

        Friend Shared Sub WriteSubBlocks(Data As Byte(), Target As Stream)
            For i As Integer = 0 To Data.Length - 1 Step 255
                Dim Size As Integer = Math.Min(255, Data.Length - i)
                Target.WriteByte(CByte(Size))
                Target.Write(Data, i, Size)
            Next
            Target.WriteByte(0)
        End Sub
    End Class

    Public MustInherit Class BlockBase
        Public MustOverride Sub Write(Stream As Stream)
    End Class

    ''' <summary>
    ''' A block kept as read: an image or an extension other than an application extension.
    ''' </summary>
    Public Class RawBlock
        Inherits BlockBase

        Private ReadOnly m_Bytes As Byte()

        Public Sub New(Bytes As Byte())
            m_Bytes = Bytes
        End Sub

        Public Overrides Sub Write(Stream As Stream)
            Stream.Write(m_Bytes, 0, m_Bytes.Length)
        End Sub
    End Class

    ''' <summary>
    ''' An application extension: an 11-character name (identifier and authentication code) and
    ''' its data.
    ''' </summary>
    Public Class ApplicationBlock
        Inherits BlockBase

        Public Property Application As String
        Public Property Stream As Stream = New MemoryStream

        Public Sub New(Application As String)
            Me.Application = Application
        End Sub

        Public Overrides Sub Write(Target As Stream)
            Target.WriteByte(&H21)
            Target.WriteByte(&HFF)
            Target.WriteByte(11)
            Target.Write(System.Text.Encoding.ASCII.GetBytes(Application.PadRight(11).Substring(0, 11)), 0, 11)
            Dim Data As New MemoryStream
            Stream.Seek(0, SeekOrigin.Begin)
            Stream.CopyTo(Data)
            Gif.WriteSubBlocks(Data.ToArray, Target)
        End Sub
    End Class

End Namespace
