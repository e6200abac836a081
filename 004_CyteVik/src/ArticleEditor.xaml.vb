' A WPF dialog that shows one article in the preview control and saves it as a new record or as an
' update, as chosen by the mode passed to the constructor. ShowDialog must be given the article
' before the window opens. OK and Cancel set DialogResult, which ShowDialog then returns.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ArticleEditor
    Public Enum EditorMode
        Insert
        Update
    End Enum
    Private m_Editormode As EditorMode
    Private m_Article As ArticleViewModel

    Public Sub New(Mode As EditorMode)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        m_Editormode = Mode
    End Sub
    ''' <summary>
    ''' A missing article returns False without opening the window.
    ''' </summary>
    Public Overloads Function ShowDialog(Article As ArticleViewModel) As Boolean?
        If Article Is Nothing Then Return False

        m_Article = Article
        preview.SelectedObject = m_Article
        preview.SelectedObjectTypeName = m_Article.Artikel

        MyBase.ShowDialog()
        Return Me.DialogResult
    End Function

    ''' <summary>
    ''' Enter and Escape are consumed here, so they only move focus to the preview.
    ''' </summary>
    Private Sub ArticleEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter OrElse e.Key = Key.Escape Then
            preview.Focus()
            e.Handled = True
        End If
    End Sub
    Private Sub ArticleEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Activate()
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Select Case m_Editormode
                Case EditorMode.Insert
                    ' In Insert mode, an article that already exists is rejected with a message,
                    ' and the dialog stays open.
                    If Not m_Article.ExistsArticle Then
                        ' If the save returns False, the dialog stays open for correction.
                        If m_Article.Insert Then
                            Me.DialogResult = True
                            Me.Close()
                        End If
                    Else
                        MsgBox("Der Artikel existiert bereits.", MsgBoxStyle.Critical, "Datenbankfehler")
                    End If
                Case EditorMode.Update
                    If m_Article.Update Then
                        Me.DialogResult = True
                        Me.Close()
                    End If
            End Select
        Catch ex As Exception
            ErrorMsg.Show(ex, "Datenbankverbindung konnte nicht hergestellt werden")
        End Try
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

End Class
