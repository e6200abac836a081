' A WPF window that previews inlet rectangles from a view model taken from its own resources, and
' exports them to a DXF file. The parameterized constructor first chains to the parameterless one,
' then passes the filters to the view model, loads it, binds the list and grid, and subscribes the
' canvas redraw to its property changes. Selection changes and grid edits also redraw, and grid
' edits rebuild the inlets first.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Microsoft.Win32
Imports Teldatra.CadLib

Public Class frmInlets

    Private m_AOKFilter As String = ""
    Private m_BMKZFilter As String = Nothing
    Private inlet As InletViewModel
    Private m_Project As Project

    Public Sub New(Project As Project, AOKFilter As String, Optional BMKZFilter As String = Nothing)
        ' Must run first: it calls InitializeComponent and fetches inlet from the resources, so
        ' without it inlet would be Nothing below.
        Me.New()
        m_Project = Project
        If m_Project IsNot Nothing AndAlso m_Project.Name IsNot Nothing Then
            Title &= " - " & m_Project.Name
        End If
        m_AOKFilter = AOKFilter
        m_BMKZFilter = BMKZFilter
        ' A missing or empty AOK filter is replaced with "%" before it reaches the view model.
        If m_AOKFilter Is Nothing OrElse m_AOKFilter = "" Then
            m_AOKFilter = "%"
        End If
        inlet.AOKFilter = m_AOKFilter
        inlet.BMKZFilter = m_BMKZFilter

        lstRects.ItemsSource = inlet.Rectangles
        inlet.Load()

        ' Draws once by hand, because the PropertyChanged handler is attached only afterwards, so
        ' changes raised during Load do not redraw.
        DrawCanvas(inlet, Nothing)

        InletGrid.ItemsSource = inlet.InletTypes
        AddHandler inlet.PropertyChanged, AddressOf DrawCanvas

    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Preview.Background = WSDataObject.SystemColors(WSDataObject.ColorType.Background)
        inlet = CType(Me.Resources("tvm"), InletViewModel)

    End Sub

    ''' <summary>
    ''' Setting these after construction only changes the fields; the view model keeps the filters
    ''' it got in the constructor.
    ''' </summary>
    Public Property AOKFilter As String
        Get
            Return m_AOKFilter
        End Get
        Set(value As String)
            m_AOKFilter = value
        End Set
    End Property

    Public Property BMKZFilter As String
        Get
            Return m_BMKZFilter
        End Get
        Set(value As String)
            m_BMKZFilter = value
        End Set
    End Property

    Private Sub DrawCanvas(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        Dim ca = Preview.Children
        ' Clearing first keeps each render from stacking on the previous drawing.
        ca.Clear()
        inlet.RenderTo(ca)

    End Sub

    Private Sub btnCreate_Click(sender As Object, e As RoutedEventArgs) Handles btnCreate.Click

        Dim dlg As New SaveFileDialog
        Dim BMPsID = ""
        If m_Project IsNot Nothing Then
            BMPsID = m_Project.ID.ToString
            If inlet.CreateSubdirectories Then
                Try
                    Dim p = inlet.ExportPath
                    ' If ExportPath does not exist, InitialDirectory stays unset. Example: ID
                    ' 12345 drops its last three digits, giving ExportPath\LK12XXX\12345; IDs
                    ' below 10000 go under LK1XXX.
                    If System.IO.Directory.Exists(p) Then
                        If m_Project.ID >= 10000 Then
                            p = Path.Combine(p, "LK" & BMPsID.Substring(0, BMPsID.Length - 3) & "XXX")
                        Else
                            p = Path.Combine(p, "LK1XXX")
                        End If
                        If Not System.IO.Directory.Exists(p) Then
                            System.IO.Directory.CreateDirectory(p)
                        End If
                        p = Path.Combine(p, BMPsID)
                        If Not System.IO.Directory.Exists(p) Then
                            System.IO.Directory.CreateDirectory(p)
                        End If
                        dlg.InitialDirectory = p
                    End If
                Catch ex As Exception
                    ' Any failure while creating the folders falls back to ExportPath itself.
                    dlg.InitialDirectory = inlet.ExportPath
                End Try
            Else
                dlg.InitialDirectory = Path.Combine(m_Project.ProjectPath, "intern")
            End If
        End If
        ' ExportFile is a format string whose {0} gets the project ID, or an empty string without
        ' a project.
        dlg.FileName = String.Format(inlet.ExportFile, BMPsID)
        dlg.Filter = "Dxf Datei|*.dxf"
        ' ShowDialog returns a nullable Boolean, so cancel or Nothing skips saving; after saving,
        ' the chosen path goes to the clipboard.
        If dlg.ShowDialog() Then
            inlet.SaveToDxf(dlg.FileName)
            Clipboard.SetText(dlg.FileName)
        End If

    End Sub

    Private Sub lstRects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstRects.SelectionChanged

        DrawCanvas(inlet, Nothing)

    End Sub

    Private Sub InletGrid_SourceUpdated(sender As Object, e As DataTransferEventArgs) Handles InletGrid.SourceUpdated

        ' Rebuilds the inlets from the edited grid values before the redraw.
        inlet.CreateInlets()
        DrawCanvas(inlet, Nothing)

    End Sub

End Class
