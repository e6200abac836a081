' Declares the application's menu commands as shared WPF routed UI commands, each owned by
' MainWindow and exposed through a read-only property, and supplies shared Executed handlers that
' open the matching windows, files or programs. Several handlers act only when the command
' parameter is a Project and otherwise do nothing or open a window without a project.
' CreateAndOpenPartList_Executed runs a material import on a background task and then reuses
' OpenPartList_Executed with the same arguments. Handlers that start external processes or load
' saved search data catch exceptions and report them or fall back, instead of letting them reach
' the caller.
Imports System.Windows.Input
Imports System.Windows
Imports CyteVik.Labels
Imports Teldatra.CadLib.DataBank

Public Class CyteVikCommands

#Region "Commands from Menu"

    ''' <summary>
    ''' Each command is created once per process; the first argument is the menu text, the second
    ''' the command name, and MainWindow is the owner type used for routing.
    ''' </summary>
    Private Shared m_ShowInfo As New RoutedUICommand("Informationen zu XchangeCAD...", "ShowInfo", GetType(MainWindow))
    Private Shared m_SendMail As New RoutedUICommand("Mail an den Autor...", "SendMail", GetType(MainWindow))
    Private Shared m_OpenExcel As New RoutedUICommand("Excel öffnen...", "OpenExcel", GetType(MainWindow))
    Private Shared m_OpenSearch As New RoutedUICommand("Projektauswahl öffnen...", "OpenSearch", GetType(MainWindow))
    Private Shared m_OpenPLCEditor As New RoutedUICommand("SPS-Editor öffnen...", "OpenPLCEditor", GetType(MainWindow))
    Private Shared m_OpenDatabase As New RoutedUICommand("Makrodatenbank öffnen...", "OpenDatabase", GetType(MainWindow))
    Private Shared m_OpenViewDatabase As New RoutedUICommand("Aufbaumakro Editor...", "OpenViewDatabase", GetType(MainWindow))
    Private Shared m_OpenPartList As New RoutedUICommand("Materialliste öffnen...", "OpenPartList", GetType(MainWindow))
    Private Shared m_OpenOrders As New RoutedUICommand("Bestellungen...", "OpenOrders", GetType(MainWindow))
    Private Shared m_OpenStockOrders As New RoutedUICommand("Lager...", "OpenStockOrders", GetType(MainWindow))
    Private Shared m_ImportPartsFromDrawing As New RoutedUICommand("Materialliste einlesen", "ImportPartsFromDrawing", GetType(MainWindow))
    Private Shared m_OpenGlobalSearch As New RoutedUICommand("Global Search öffnen...", "OpenGlobalSearch", GetType(MainWindow))

    ''' <summary>
    ''' The properties only return the shared fields, so callers can bind to a command but cannot
    ''' replace it.
    ''' </summary>
    Public Shared ReadOnly Property ShowInfo As RoutedUICommand
        Get
            Return m_ShowInfo
        End Get
    End Property

    Public Shared ReadOnly Property SendMail As RoutedUICommand
        Get
            Return m_SendMail
        End Get
    End Property

    Public Shared ReadOnly Property OpenExcel As RoutedUICommand
        Get
            Return m_OpenExcel
        End Get
    End Property

    Public Shared ReadOnly Property OpenSearch As RoutedUICommand
        Get
            Return m_OpenSearch
        End Get
    End Property

    Public Shared ReadOnly Property OpenPLCEditor As RoutedUICommand
        Get
            Return m_OpenPLCEditor
        End Get
    End Property

    Public Shared ReadOnly Property OpenDatabase As RoutedUICommand
        Get
            Return m_OpenDatabase
        End Get
    End Property

    Public Shared ReadOnly Property OpenViewDatabase As RoutedUICommand
        Get
            Return m_OpenViewDatabase
        End Get
    End Property

    Public Shared ReadOnly Property OpenPartList As RoutedUICommand
        Get
            Return m_OpenPartList
        End Get
    End Property

    Public Shared ReadOnly Property OpenOrders As RoutedUICommand
        Get
            Return m_OpenOrders
        End Get
    End Property

    Public Shared ReadOnly Property OpenStockOrders As RoutedUICommand
        Get
            Return m_OpenStockOrders
        End Get
    End Property

    Public Shared ReadOnly Property ImportPartsFromDrawing As RoutedUICommand
        Get
            Return m_ImportPartsFromDrawing
        End Get
    End Property

    Public Shared ReadOnly Property OpenGlobalSearch As RoutedUICommand
        Get
            Return m_OpenGlobalSearch
        End Get
    End Property


    ''' <summary>
    ''' Shows the shared frmCollection instance rather than creating a new window; sender and e are
    ''' not used.
    ''' </summary>
    Public Shared Sub OpenDatabase_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        frmCollection.Instance.Show()
    End Sub


    Public Shared Sub OpenViewDatabase_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        frmMacroEditor.Instance.Show()
    End Sub

    Public Shared Sub OpenOrders_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        OrderManager.Instance.Show()
    End Sub

    ''' <summary>
    ''' A Project parameter opens the part list for that project; any other parameter, including
    ''' Nothing, opens it without one. CreateAndOpenPartList_Executed also ends here after a
    ''' successful import.
    ''' </summary>
    Public Shared Sub OpenPartList_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.Parameter Is Project Then
            frmDB.Instance.Show(DirectCast(e.Parameter, Project))
        Else
            frmDB.Instance.Show()
        End If
    End Sub

    Public Shared Sub ShowInfo_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Application.ShowInfoWindow()
    End Sub

    ''' <summary>
    ''' The mailto URI is passed as the process file name so that the system hands it to a mail
    ''' program; any exception from Start is shown through ErrorMsg instead of being propagated.
    ''' </summary>
    Public Shared Sub SendMail_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)

        Try
            Dim myProcess = New System.Diagnostics.Process()
            With myProcess
                .StartInfo.FileName = "mailto:support@vendor.example"
                .Start()
            End With
        Catch ex As Exception
            ErrorMsg.Show(ex, "Es ist ein Fehler aufgetreten")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the handlers that show a shared Instance, this creates a new search window on every
    ''' execution.
    ''' </summary>
    Public Shared Sub OpenGlobalSearch_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim SearchWindow = New GlobalSearch()
        SearchWindow.Show()

    End Sub

    ''' <summary>
    ''' Opens the project's workbook (intern\mat&lt;ID&gt;.xls) in its program. Does nothing unless
    ''' the parameter is a Project.
    ''' </summary>
    Public Shared Sub OpenExcel_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.Parameter Is Project Then
            ' A Nothing result from OpenExcelFile is treated as failure and reported to the user.
            If XLProjectData.OpenExcelFile(DirectCast(e.Parameter, Project).ID) Is Nothing Then
                MsgBox("Die Excel-Datei des Projekts konnte nicht geöffnet werden.", vbExclamation, "Excel öffnen")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the PLC module window of the project. Does nothing unless the parameter is a Project.
    ''' </summary>
    Public Shared Sub OpenPLCEditor_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.Parameter Is Project Then
            ' ShowDialog blocks until the editor is closed, and each execution builds a new editor
            ' for the given project.
            Dim Editor As New PLCClipboard(DirectCast(e.Parameter, Project))
            Editor.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Opens the orders and stock database (registry value srcOrders) in its program.
    ''' </summary>
    Public Shared Sub OpenStockOrders_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            Dim myProcess = New System.Diagnostics.Process()
            With myProcess
                ' The configured path is opened with the "open" verb; a missing or unopenable
                ' target raises an exception that is shown by ErrorMsg.
                .StartInfo.FileName = Config.OpenOrdersDB
                .StartInfo.Verb = "open"
                .Start()
            End With
        Catch ex As Exception
            ErrorMsg.Show(ex, "Lager")
        End Try
    End Sub

    ''' <summary>
    ''' Imports the project's material on a background task, then shows the part list for that
    ''' project. The AppStarting cursor is set for the duration and is reset on both the failure and
    ''' the success path before any message box or window appears.
    ''' </summary>
    Public Shared Async Sub CreateAndOpenPartList_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If TypeOf e.Parameter Is Project Then
            Mouse.OverrideCursor = Cursors.AppStarting

            Dim selectedProject = CType(e.Parameter, Project)
            ' The project is refreshed on the UI thread before the import task starts, so the
            ' import works from current project data.
            selectedProject.Refresh()
            ' Task.Run keeps the UI thread free during the import; the Await resumes on the UI
            ' context, so the cursor, message box and window code after it run there. A False
            ' result stops here.
            If Await Task.Run(Function() selectedProject.ImportMaterialEx()) = False Then
                Mouse.OverrideCursor = Nothing
                MsgBox("Bei der Erzeugung der Materialliste ist ein Fehler aufgetreten!", vbExclamation, "Fehler")
                Exit Sub
            End If
            Mouse.OverrideCursor = Nothing
            ' The shared frmDB state is set to the imported project and refreshed before
            ' OpenPartList_Executed shows the form with the same Project parameter.
            frmDB.Project = selectedProject
            frmDB.Refresh()
            OpenPartList_Executed(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Licensed installations open the search form, first restoring the last search from
    ''' lastsearch.xml in the application path if that file exists; unlicensed ones open a
    ''' ProjectSelector instead. Any exception in either branch, such as a failing load, falls back
    ''' to showing the search form without restored headers.
    ''' </summary>
    Public Shared Async Sub OpenSearch_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If Config.Licensed Then
                Dim filename = System.IO.Path.Combine(Config.ApplicationPath, "lastsearch.xml")
                If IO.File.Exists(filename) Then
                    ' The awaited load keeps the UI responsive while the saved headers are read.
                    Dim lastHeaders = Await SerializerExtension.Load(Of Headers)(filename)
                    Dim frm = frmSearch.Instance
                    frm.LoadHeaders(lastHeaders)

                    frm.Show()
                Else
                    frmSearch.Instance.Show()
                End If

            Else
                Dim model = New ProjectSelector()
                model.Show()
            End If

        Catch ex As Exception
            frmSearch.Instance.Show()
        End Try
    End Sub

#End Region


End Class
