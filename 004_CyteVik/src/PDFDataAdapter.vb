Imports System.Xml
Imports iTextSharp.text.pdf

''' <summary>
''' Base of the adapters that read signal lists from PDF documents: Load opens the file and hands
''' the reader to the adapter's own Load.
''' </summary>
Public MustInherit Class PDFDataAdapter
    Inherits BaseAdapter

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(config As XmlNode, XMLFile As String)
        MyBase.New(config, XMLFile)
    End Sub

    Public Overrides Sub Load(strFile As String)
        Dim reader As New PdfReader(strFile)
        Try
            Load(reader)
        Finally
            reader.Close()
        End Try
    End Sub

    Protected MustOverride Overloads Sub Load(reader As PdfReader)

End Class
