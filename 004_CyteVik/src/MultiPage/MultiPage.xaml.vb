' Shows a full-width dialog with one preview view model per page and returns whether OK closed it.
' ShowDialog(List) must run before the connect button, because it fills the page and model lists
' that the connect handler uses. That handler takes its PLC database from the project given to the
' constructor.
Imports System.Windows
Imports Teldatra.CadLib

Namespace MultiPage
Partial Public Class PagePreview
    Inherits System.Windows.Window

    Private m_Model As List(Of WSCViewModel)
    Private m_List As List(Of WSPage)
    Private m_Project As Project

    Sub New()
        InitializeComponent()
        Me.Left = 0
        Me.Top = 0
        ' The window starts at the top-left corner and spans the whole work area width.
        Me.Width = System.Windows.SystemParameters.WorkArea.Width
    End Sub
    Sub New(ByVal Project As Project)
        Me.New()
        m_Project = Project
    End Sub

    Public Overloads Function ShowDialog(ByVal List As List(Of WSPage)) As Boolean
        ' A Nothing list returns False without opening the window.
        If List Is Nothing Then Return False

        '
        '-- Seiten übernehmen
        '
        m_List = List
        m_Model = New List(Of WSCViewModel)
        For Each Item As WSPage In List
            Dim VModel As New WSCViewModel
            VModel.Load(Item)
            m_Model.Add(VModel)
        Next
        Me.PageList.ItemsSource = m_Model
        ' Starts scrolled fully right so the last pages are visible.
        Scroll.ScrollToRightEnd()

        ' DialogResult is set by OK or Cancel and is read here as a plain Boolean.
        Return MyBase.ShowDialog().Value
    End Function

    Protected Overridable Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Protected Overridable Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As RoutedEventArgs) Handles btnConnect.Click
        Try
            '
            '-- Verbindung zur SPS-Datenbank aufbauen
            '
            Dim DB As IPLCDatabase = m_Project.DrawingSource.GetPLCDatabase()
            Dim Connector As New PLCConnector()
            ' A Nothing result means the connector changed nothing, so no re-rendering and no
            ' database or editor update follow.
            Dim Result As List(Of PLCDataPoint) = Connector.ShowDialog(m_List, DB.GetFreeDataPoints(), Nothing)
            If Result IsNot Nothing Then
                For Each Model In m_Model
                    Model.Render()
                Next
                DB.UpdateDataPoints(Result)
            End If
            DB.Close()

            '
            '-- Wenn in Änderungen gegeben hat, die Eingabe-Listen aktuallisieren 
            '   z.B. für Nummernkreis-Verwaltung
            If Result IsNot Nothing Then PLCEditor.Update()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub
End Class
End Namespace
