''' <summary>
''' Class to bind with the CertViewModels form user interface
''' </summary>
Public Class CertViewModelList
    Inherits System.Collections.ObjectModel.ObservableCollection(Of CertViewModel)  'This is because XAML serialization of 'ObservableCollection(Of CertViewModel)' is not supported

    ''' <summary>
    ''' XAML needs a public parameterless constructor to create this list.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
