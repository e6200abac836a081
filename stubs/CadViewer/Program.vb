' Stand-in for the outside CAD viewer program that 004_CyteVik starts with a drawing file
' (WSCViewer.StartCadViewer), embeds (AppControl) and reads the window title of (WSTitle). It only
' shows the file: its window title names the file's folder, file group and page in the form that
' WSTitle reads: "CadViewer - <folder> [ <group>   Bl.<page>]" for a page file "<group>.<page>"
' (page = 4 digits), else "CadViewer - <folder> [ <file name>]".
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace CadViewer

    Public Module Program

        <STAThread>
        Public Sub Main(args As String())
            Application.EnableVisualStyles()
            Application.Run(New ViewerForm(If(args.Length > 0, args(0), Nothing)))
        End Sub

        ''' <summary>
        ''' The window title for a file; Nothing gives the program name alone.
        ''' </summary>
        Public Function GetTitle(file As String) As String
            If String.IsNullOrEmpty(file) Then Return "CadViewer"
            Dim fullName = Path.GetFullPath(file)
            Dim folder = Path.GetDirectoryName(fullName)
            Dim name = Path.GetFileName(fullName)
            Dim page = Regex.Match(name, "^(?<group>.+)\.(?<page>\d{4})$")
            If page.Success Then
                Return "CadViewer - " & folder & " [ " & page.Groups("group").Value & "   Bl." & page.Groups("page").Value & "]"
            End If
            Return "CadViewer - " & folder & " [ " & name & "]"
        End Function
    End Module

    ''' <summary>
    ''' The viewer window: the file's name, size and date.
    ''' </summary>
    Public Class ViewerForm
        Inherits Form

        Public Sub New(file As String)
            Text = GetTitle(file)
            Width = 800
            Height = 600

            Dim info As New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter}
            If String.IsNullOrEmpty(file) Then
                info.Text = "Keine Datei angegeben."
            ElseIf Not IO.File.Exists(file) Then
                info.Text = Path.GetFullPath(file) & Environment.NewLine & "Datei nicht gefunden."
            Else
                Dim details As New FileInfo(file)
                info.Text = details.FullName & Environment.NewLine &
                            details.Length.ToString("N0") & " Bytes, geändert " & details.LastWriteTime.ToString("g")
            End If
            Controls.Add(info)
        End Sub
    End Class

End Namespace
