Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Window that runs the update on a background thread and closes itself once the update ends,
''' whether it succeeded or failed.
''' </summary>
Public Class MainWindow

    Private _worker As BackgroundWorker

    ''' <summary>
    ''' Created in Loaded with the Output text box, so the updater writes its progress lines into
    ''' this window.
    ''' </summary>
    Dim m_Updater As Updater

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        m_Updater = New Updater(Output)

        _worker = New BackgroundWorker()
        _worker.WorkerReportsProgress = True
        _worker.WorkerSupportsCancellation = True

        ' Exceptions are caught here and stored as the result rather than left unhandled, so the
        ' completed handler reads them from Result and not from Error.
        AddHandler _worker.DoWork, Sub(s As Object, ev As DoWorkEventArgs)
                                       Try
                                           m_Updater.Update()
                                       Catch ex As Exception
                                           ev.Result = ex
                                       End Try
                                   End Sub

        ' Runs after DoWork ends; a message is shown only when DoWork stored an exception, and the
        ' window closes in both cases.
        AddHandler _worker.RunWorkerCompleted, Sub(s As Object, ev As RunWorkerCompletedEventArgs)
                                                   Dim updateError As Exception = TryCast(ev.Result, Exception)
                                                   If updateError IsNot Nothing Then
                                                       MessageBox.Show(Me, updateError.Message, "Update failed", MessageBoxButton.OK, MessageBoxImage.Error)
                                                   End If
                                                   Me.Close()
                                               End Sub

        ' The worker starts inside Loaded, so the Output text box already exists before Update
        ' writes its first line.
        _worker.RunWorkerAsync()
        Me.Show()
    End Sub

End Class
