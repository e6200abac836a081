Imports System.ComponentModel

''' <summary>
''' One range of groups (Lower to Higher, both included) that gets the AOK Name when the splitting
''' is written.
''' </summary>
Public Class Split
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_Name As String
    Private m_Lower As Integer
    Private m_Higher As Integer

    ''' <summary>
    ''' A new range ends at Higher and starts there too; its name is the next four-digit number of
    ''' the collection, e.g. "0002" as the second split.
    ''' </summary>
    Public Sub New(List As SplitCollection, Higher As Integer)
        m_Name = (List.Count + 1).ToString("0000")
        m_Lower = Higher
        m_Higher = Higher
    End Sub

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    Public Property Lower As Integer
        Get
            Return m_Lower
        End Get
        Set(value As Integer)
            m_Lower = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Lower"))
        End Set
    End Property

    Public Property Higher As Integer
        Get
            Return m_Higher
        End Get
        Set(value As Integer)
            m_Higher = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Higher"))
        End Set
    End Property
End Class
