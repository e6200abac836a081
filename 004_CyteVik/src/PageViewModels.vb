' View models for the page properties window that wrap CadLib objects directly: a page's variable
' texts, one text line of each part, and the page's size and type. Getters read from the model
' each time and setters write to it at once, then raise PropertyChanged. PageTextViewModel and
' PartTextViewModel are made only through their shared factory functions. PageSizeViewModel and
' PageTypeViewModel are built from a page.
Imports System.ComponentModel
Imports Teldatra.CadLib
Imports Teldatra.CadLib.WSDataObject

''' <summary>
''' One page variable of the page properties window (VarGrid): all texts of the page with that
''' variable's Id, edited together.
''' </summary>
Public Class PageTextViewModel
    Implements INotifyPropertyChanged

    Private m_Texts As List(Of WSText)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Private, so rows come only from GetListFromPage, which passes only non-empty lists; the
    ''' First call below relies on that.
    ''' </summary>
    Private Sub New(Name As String, Texts As List(Of WSText))
        Me.Name = Name
        m_Texts = Texts
    End Sub

    Public ReadOnly Property Name As String

    Public Property Text As String
        Get
            ' Only the first text is shown when the texts differ, but a write sets all of them to
            ' the same value.
            Return m_Texts.First.Value
        End Get
        Set(value As String)
            For Each t In m_Texts
                t.Value = value
            Next
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Text)))
        End Set
    End Property

    ''' <summary>
    ''' One row for each of Variable1 to Variable10 that the page holds.
    ''' </summary>
    Public Shared Function GetListFromPage(Page As WSPage) As List(Of PageTextViewModel)
        Dim Vars = {TextParameters.Variable1, TextParameters.Variable2, TextParameters.Variable3, TextParameters.Variable4, TextParameters.Variable5,
                    TextParameters.Variable6, TextParameters.Variable7, TextParameters.Variable8, TextParameters.Variable9, TextParameters.Variable10}
        ' A variable with no text on the page gets no row. Name is the enum member's name, e.g.
        ' "Variable3".
        Return (From v In Vars Let Texts = Page.GetWSTexts(v).ToList Where Texts.Any
                Select New PageTextViewModel(v.ToString, Texts)).ToList
    End Function
End Class

''' <summary>
''' One text line (function line or a sub line) of one part (TextGrid of the page properties).
''' A part without that text gets a new hidden one when a value is written.
''' </summary>
Public Class PartTextViewModel
    Implements INotifyPropertyChanged

    Private m_Part As WSPart
    Private m_Parameter As TextParameters

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub New(Part As WSPart, Parameter As TextParameters)
        m_Part = Part
        m_Parameter = Parameter
    End Sub

    Public ReadOnly Property Id As String
        Get
            Return m_Part.Id.Value
        End Get
    End Property

    ''' <summary>
    ''' Creates the text only when it is missing. Only setters call this, so reading a row never
    ''' adds a text to the part.
    ''' </summary>
    Private Function GetText() As WSText
        Dim t = m_Part.GetTextParameter(m_Parameter)
        If t Is Nothing Then t = m_Part.CreateTextParameter(m_Parameter)
        Return t
    End Function

    Public Property Text As String
        Get
            ' Nothing when the part has no such text; the row stays empty until a value is
            ' written.
            Return m_Part.GetTextParameter(m_Parameter)?.Value
        End Get
        Set(value As String)
            GetText().Value = value
            OnChanged(NameOf(Text))
        End Set
    End Property

    Public Property IsVisible As Boolean
        Get
            Dim t = m_Part.GetTextParameter(m_Parameter)
            ' A missing text counts as not visible.
            Return t IsNot Nothing AndAlso t.Visible
        End Get
        Set(value As Boolean)
            GetText().Visible = value
            OnChanged(NameOf(IsVisible))
        End Set
    End Property

    Public Property FontSize As FontSizeValuePair
        Get
            Dim t = m_Part.GetTextParameter(m_Parameter)
            If t Is Nothing Then Return Nothing
            ' The size is matched by key. A font size that is not in FontSizes reads as Nothing.
            Return FontSizeValuePair.FontSizes.FirstOrDefault(Function(x) x.Key = t.FontSize)
        End Get
        Set(value As FontSizeValuePair)
            ' A cleared selection is ignored and creates no text.
            If value Is Nothing Then Return
            GetText().FontSize = value.Key
            OnChanged(NameOf(FontSize))
        End Set
    End Property

    Private Sub OnChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Public Shared Function GetElementFromParts(Parts As IEnumerable(Of WSPart), Parameter As TextParameters) As List(Of PartTextViewModel)
        ' One row for every part, whether or not it already has this text.
        Return Parts.Select(Function(p) New PartTextViewModel(p, Parameter)).ToList
    End Function

    Public Shared Function GetElementFromPage(Page As WSPage, Parameter As TextParameters) As List(Of PartTextViewModel)
        ' Only parts that are direct children of the page are listed.
        Return GetElementFromParts(Page.Children.OfType(Of WSPart), Parameter)
    End Function
End Class

''' <summary>
''' The page size combo: Size is one of the keys of PageSizeValuePair.PageSizes.
''' </summary>
Public Class PageSizeViewModel
    Implements INotifyPropertyChanged

    Private m_Page As WSPage

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(Page As WSPage)
        m_Page = Page
    End Sub

    Public Property Size As WSPoint
        Get
            ' Reads and writes the page's size directly, with no copy kept in the view model.
            Return m_Page.WSPageSize
        End Get
        Set(value As WSPoint)
            m_Page.WSPageSize = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Size)))
        End Set
    End Property
End Class

''' <summary>
''' The page type combo: Type is one of the keys of PageTypeValuePair.PageTypes.
''' </summary>
Public Class PageTypeViewModel
    Implements INotifyPropertyChanged

    Private m_Page As WSPage

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(Page As WSPage)
        m_Page = Page
    End Sub

    Public Property Type As PageType
        Get
            Return m_Page.Type
        End Get
        Set(value As PageType)
            m_Page.Type = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Type)))
        End Set
    End Property
End Class
