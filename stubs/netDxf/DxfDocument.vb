' Stand-in for the netDxf library (DXF drawings), which no package registry serves. Only the members
' that 004_CyteVik calls: a document of MTEXT entities with their text styles, saved as an ASCII DXF
' file in code page 1252 (HEADER, TABLES with the STYLE table, ENTITIES).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports netDxf.Entities
Imports netDxf.Tables

Namespace netDxf

    ''' <summary>
    ''' A point or direction in drawing units.
    ''' </summary>
    Public Structure Vector3
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Structure

    ''' <summary>
    ''' A drawing: the entities added to it, written out by Save.
    ''' </summary>
    Public Class DxfDocument
        Private ReadOnly m_Entities As New List(Of MText)

        Public Sub AddEntity(entity As MText)
            m_Entities.Add(entity)
        End Sub

        ''' <summary>
        ''' The texts added so far, in order.
        ''' </summary>
        Public ReadOnly Property MTexts As IEnumerable(Of MText)
            Get
                Return m_Entities
            End Get
        End Property

        ''' <summary>
        ''' Writes the drawing as an ASCII DXF file (AutoCAD 2000 group codes).
        ''' </summary>
        Public Function Save(file As String) As Boolean
            Dim writer As New DxfWriter
            Dim styles = {TextStyle.Default}.Concat(m_Entities.Select(Function(x) x.Style)).
                GroupBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase).Select(Function(x) x.First).ToList

            writer.Section("HEADER")
            writer.Pair(9, "$ACADVER")
            writer.Pair(1, "AC1015")
            writer.Pair(9, "$DWGCODEPAGE")
            writer.Pair(3, "ANSI_1252")
            writer.Pair(9, "$HANDSEED")
            writer.Pair(5, (styles.Count + m_Entities.Count + 2).ToString("X"))
            writer.EndSection()

            writer.Section("TABLES")
            writer.Pair(0, "TABLE")
            writer.Pair(2, "STYLE")
            writer.Pair(5, writer.NextHandle)
            writer.Pair(100, "AcDbSymbolTable")
            writer.Pair(70, styles.Count)
            For Each style In styles
                writer.Pair(0, "STYLE")
                writer.Pair(5, writer.NextHandle)
                writer.Pair(100, "AcDbSymbolTableRecord")
                writer.Pair(100, "AcDbTextStyleTableRecord")
                writer.Pair(2, style.Name)
                writer.Pair(70, 0)
                writer.Pair(40, 0.0)
                writer.Pair(41, 1.0)
                writer.Pair(50, 0.0)
                writer.Pair(71, 0)
                writer.Pair(42, 2.5)
                writer.Pair(3, style.FontFile)
                writer.Pair(4, "")
            Next
            writer.Pair(0, "ENDTAB")
            writer.EndSection()

            writer.Section("ENTITIES")
            For Each entity In m_Entities
                entity.Write(writer)
            Next
            writer.EndSection()
            writer.Pair(0, "EOF")

            IO.File.WriteAllText(file, writer.ToString, DxfWriter.CodePage)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Builds the group code / value lines of a DXF file.
    ''' </summary>
    Friend Class DxfWriter
        ''' <summary>
        ''' The file's code page, named in $DWGCODEPAGE.
        ''' </summary>
        Public Shared ReadOnly CodePage As Encoding = Encoding.GetEncoding(1252)

        Private ReadOnly m_Text As New StringBuilder

        ''' <summary>
        ''' True when the code page holds the character.
        ''' </summary>
        Public Shared Function CanWrite(c As Char) As Boolean
            Return CodePage.GetString(CodePage.GetBytes({c})) = c
        End Function
        Private m_Handle As Integer

        Public Function NextHandle() As String
            m_Handle += 1
            Return m_Handle.ToString("X")
        End Function

        Public Sub Pair(code As Integer, value As String)
            m_Text.Append(code.ToString(CultureInfo.InvariantCulture).PadLeft(3)).Append(ControlChars.CrLf)
            m_Text.Append(value).Append(ControlChars.CrLf)
        End Sub

        Public Sub Pair(code As Integer, value As Integer)
            Pair(code, value.ToString(CultureInfo.InvariantCulture))
        End Sub

        Public Sub Pair(code As Integer, value As Double)
            Pair(code, value.ToString("0.0###############", CultureInfo.InvariantCulture))
        End Sub

        Public Sub Section(name As String)
            Pair(0, "SECTION")
            Pair(2, name)
        End Sub

        Public Sub EndSection()
            Pair(0, "ENDSEC")
        End Sub

        Public Overrides Function ToString() As String
            Return m_Text.ToString
        End Function
    End Class

End Namespace

Namespace netDxf.Tables

    ''' <summary>
    ''' A named text style and its font file.
    ''' </summary>
    Public Class TextStyle
        Friend Shared ReadOnly [Default] As New TextStyle("Standard", "simplex.shx")

        Public Sub New(name As String, font As String)
            Me.Name = name
            FontFile = font
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FontFile As String
    End Class

End Namespace
