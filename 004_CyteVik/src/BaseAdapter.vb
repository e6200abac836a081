Imports System.Xml

''' <summary>
''' Abstract adapter that is itself a list of IDataPointList items; subclasses fill it in Load,
''' while the constructor reads settings from an XML config node.
''' </summary>
Public MustInherit Class BaseAdapter
    Inherits List(Of IDataPointList)
    Protected m_FileFilterList As New List(Of String)
    Protected m_StartTextList As New List(Of ReplaceText)
    Protected m_ReplaceTextList As New List(Of ReplaceText)

    Public Property XMLFile As String
    Public Property ImportSymbol As Boolean
    Public ReadOnly Property FileFilterList As List(Of String)
        Get
            Return m_FileFilterList
        End Get
    End Property
    Public ReadOnly Property StartTextList As List(Of ReplaceText)
        Get
            Return m_StartTextList
        End Get
    End Property
    Public ReadOnly Property ReplaceTextList As List(Of ReplaceText)
        Get
            Return m_ReplaceTextList
        End Get
    End Property

    ''' <summary>
    ''' Subclasses implement reading the file given by its path; nothing in this class calls it.
    ''' </summary>
    Public MustOverride Sub Load(strFile As String)
    Public Sub New()
    End Sub
    Public Sub New(config As XmlNode, XMLFile As String)
        Me.New()
        'Load config
        Me.XMLFile = XMLFile
        ' With a Nothing config only XMLFile is set, so ImportSymbol stays False and all three
        ' lists stay empty.
        If Not config Is Nothing Then
            'Load importSymbol value
            Dim _SymbolElement As XmlElement = config("importsymbol")
            If Not _SymbolElement Is Nothing Then
                ' Boolean.Parse throws FormatException unless the text reads True or False
                ' (case-insensitive); a missing value attribute raises a null reference instead.
                ImportSymbol = Boolean.Parse(_SymbolElement.Attributes("value").InnerText)
            Else
                ' Without an importsymbol element, ImportSymbol defaults to True.
                ImportSymbol = True
            End If

            'Load sources
            Dim _element As XmlElement = config("sources")
            Dim sourceelement As XmlElement
            Dim autoEditElement As XmlElement = config("autoedit")
            If Not _element Is Nothing Then
                ' Only direct child elements named "file" are taken; text, comments and other
                ' elements are skipped, and each selected Object is cast back to XmlElement on
                ' assignment.
                For Each sourceelement In From x In _element.ChildNodes.Cast(Of Object)() Where TypeOf x Is XmlElement AndAlso DirectCast(x, XmlElement).Name = "file" Select x
                    ' Each entry is stored as "name|extension", e.g. name "Data files" and
                    ' extension "*.csv" give "Data files|*.csv", the shape of a file-dialog filter
                    ' pair.
                    FileFilterList.Add(sourceelement.Attributes("name").InnerText & "|" & sourceelement.Attributes("extension").InnerText)
                Next
            End If

            'Load autoedit
            If Not autoEditElement Is Nothing Then
                Dim autoEditPartElement As XmlElement = autoEditElement("starttext")
                Dim startTextElement As XmlElement
                If Not autoEditPartElement Is Nothing Then
                    For Each startTextElement In From x In autoEditPartElement.ChildNodes.Cast(Of Object)() Where TypeOf x Is XmlElement AndAlso DirectCast(x, XmlElement).Name = "data" Select x
                        ' The attribute names Text and Trigger are case-sensitive; a data element
                        ' lacking either raises a null reference.
                        StartTextList.Add(New ReplaceText With {.Text = startTextElement.Attributes("Text").InnerText, .Trigger = startTextElement.Attributes("Trigger").InnerText})
                    Next
                End If
                ' The same autoedit element is reused for the replacetext section, which is read
                ' whether or not starttext exists.
                autoEditPartElement = autoEditElement("replacetext")
                If Not autoEditPartElement Is Nothing Then
                    For Each replaceTextElement As XmlElement In From x In autoEditPartElement.ChildNodes.Cast(Of Object)() Where TypeOf x Is XmlElement AndAlso DirectCast(x, XmlElement).Name = "data" Select x
                        ReplaceTextList.Add(New ReplaceText With {.Text = replaceTextElement.Attributes("Text").InnerText, .Trigger = replaceTextElement.Attributes("Trigger").InnerText})
                    Next
                End If
            End If
        End If
    End Sub
End Class

''' <summary>
''' A pair of strings read from autoedit data elements.
''' </summary>
Public Class ReplaceText
    Public Property Text As String
    Public Property Trigger As String
End Class
