Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' One label of the label print window (frmCert): its text, and whether it is chosen for printing
''' (Visibility). Dragging one label onto another copies the values (TakeValues).
''' </summary>
Public Class CertViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Page margin of the printed label sheet.
    ''' </summary>
    Public Shared ReadOnly Property CertPageMargin As New Thickness(20)

    Private m_Text As String
    Private m_Visibility As Visibility = Visibility.Collapsed

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Text As String
        Get
            Return m_Text
        End Get
        Set(value As String)
            m_Text = value
            OnChanged(NameOf(Text))
        End Set
    End Property

    ''' <summary>
    ''' Visible marks a label to print.
    ''' </summary>
    Public Property Visibility As Visibility
        Get
            Return m_Visibility
        End Get
        Set(value As Visibility)
            m_Visibility = value
            OnChanged(NameOf(Visibility))
            OnChanged(NameOf(IsChosen))
        End Set
    End Property

    ''' <summary>
    ''' The check box of a label, as Visibility.
    ''' </summary>
    Public Property IsChosen As Boolean
        Get
            Return m_Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    ''' <summary>
    ''' Labels the project: "number - name", chosen for printing.
    ''' </summary>
    Public Sub SetProject(Project As Project)
        Text = Project.ID & " - " & Project.Name
        Visibility = Visibility.Visible
    End Sub

    Public Sub TakeValues(Other As CertViewModel)
        Text = Other.Text
        Visibility = Other.Visibility
    End Sub

    Public Overrides Function ToString() As String
        Return m_Text
    End Function

    Private Sub OnChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
End Class
