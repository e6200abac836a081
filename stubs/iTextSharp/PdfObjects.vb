' Stand-in for the PDF reader and object types of iTextSharp 5 (iTextSharp.text.pdf), which no
' package registry serves. Only the members that 004_CyteVik calls; the file is read by PdfPig and
' its objects are PdfPig tokens.
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Tokens

Namespace iTextSharp.text.pdf

    ''' <summary>
    ''' An open PDF file.
    ''' </summary>
    Public Class PdfReader
        Private ReadOnly m_Document As PdfDocument

        Public Sub New(filename As String)
            Try
                m_Document = PdfDocument.Open(filename)
            Catch ex As UglyToad.PdfPig.Core.PdfDocumentFormatException
                Throw New iTextSharp.text.exceptions.InvalidPdfException(ex.Message, ex)
            End Try
        End Sub

        Friend ReadOnly Property Document As PdfDocument
            Get
                Return m_Document
            End Get
        End Property

        Public ReadOnly Property NumberOfPages As Integer
            Get
                Return m_Document.NumberOfPages
            End Get
        End Property

        ''' <summary>
        ''' The document catalog (the root dictionary).
        ''' </summary>
        Public ReadOnly Property Catalog As PdfDictionary
            Get
                Return New PdfDictionary(m_Document.Structure.Catalog.CatalogDictionary, Me)
            End Get
        End Property

        Public Sub Close()
            m_Document.Dispose()
        End Sub

        ''' <summary>
        ''' The object that obj refers to when it is an indirect reference, else obj itself.
        ''' </summary>
        Public Shared Function GetPdfObject(obj As PdfObject) As PdfObject
            Dim reference = TryCast(obj, PdfIndirectReference)
            If reference Is Nothing Then Return obj
            Dim target = reference.Reader.m_Document.Structure.GetObject(reference.Reference)
            Return PdfObject.Wrap(If(target Is Nothing, Nothing, target.Data), reference.Reader)
        End Function

        ''' <summary>
        ''' The data of a stream with its filters applied.
        ''' </summary>
        Public Shared Function GetStreamBytes(stream As PRStream) As Byte()
            Dim source = stream.Reader.m_Document.Structure
            Return stream.Stream.Decode(source.FilterProvider, source.TokenScanner).ToArray
        End Function
    End Class

    ''' <summary>
    ''' Any object of a PDF file.
    ''' </summary>
    Public Class PdfObject
        Friend ReadOnly Token As IToken
        Friend ReadOnly Reader As PdfReader

        Friend Sub New(token As IToken, reader As PdfReader)
            Me.Token = token
            Me.Reader = reader
        End Sub

        Friend Shared Function Wrap(token As IToken, reader As PdfReader) As PdfObject
            If token Is Nothing Then Return Nothing
            If TypeOf token Is StreamToken Then Return New PRStream(DirectCast(token, StreamToken), reader)
            If TypeOf token Is DictionaryToken Then Return New PdfDictionary(DirectCast(token, DictionaryToken), reader)
            If TypeOf token Is ArrayToken Then Return New PdfArray(DirectCast(token, ArrayToken), reader)
            If TypeOf token Is NameToken Then Return New PdfName(DirectCast(token, NameToken).Data)
            If TypeOf token Is IndirectReferenceToken Then Return New PdfIndirectReference(DirectCast(token, IndirectReferenceToken), reader)
            If TypeOf token Is StringToken Then Return New PdfString(DirectCast(token, StringToken).Data, token, reader)
            If TypeOf token Is HexToken Then Return New PdfString(DirectCast(token, HexToken).Data, token, reader)
            Return New PdfObject(token, reader)
        End Function

        Public Overrides Function ToString() As String
            Return Token.ToString
        End Function
    End Class

    Public Class PdfName
        Inherits PdfObject

        Public Shared ReadOnly NAMES As New PdfName("Names")
        Public Shared ReadOnly EMBEDDEDFILES As New PdfName("EmbeddedFiles")
        Public Shared ReadOnly EF As New PdfName("EF")

        Public Sub New(name As String)
            MyBase.New(NameToken.Create(name), Nothing)
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return DirectCast(Token, NameToken).Data
            End Get
        End Property
    End Class

    Public Class PdfString
        Inherits PdfObject

        Private ReadOnly m_Value As String

        Friend Sub New(value As String, token As IToken, reader As PdfReader)
            MyBase.New(token, reader)
            m_Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

    ''' <summary>
    ''' A reference to an object stored elsewhere in the file; PdfReader.GetPdfObject reads it.
    ''' </summary>
    Public Class PdfIndirectReference
        Inherits PdfObject

        Friend Sub New(token As IndirectReferenceToken, reader As PdfReader)
            MyBase.New(token, reader)
        End Sub

        Friend ReadOnly Property Reference As UglyToad.PdfPig.Core.IndirectReference
            Get
                Return DirectCast(Token, IndirectReferenceToken).Data
            End Get
        End Property
    End Class

    Public Class PdfDictionary
        Inherits PdfObject

        Private ReadOnly m_Dictionary As DictionaryToken

        Friend Sub New(dictionary As DictionaryToken, reader As PdfReader)
            Me.New(dictionary, dictionary, reader)
        End Sub

        Friend Sub New(token As IToken, dictionary As DictionaryToken, reader As PdfReader)
            MyBase.New(token, reader)
            m_Dictionary = dictionary
        End Sub

        ''' <summary>
        ''' The entry as stored: an indirect reference stays a PdfIndirectReference. Nothing when the
        ''' key is missing.
        ''' </summary>
        Public Function [Get](key As PdfName) As PdfObject
            Dim value As IToken = Nothing
            If Not m_Dictionary.TryGet(NameToken.Create(key.Name), value) Then Return Nothing
            Return Wrap(value, Reader)
        End Function

        Public ReadOnly Property Keys As ICollection(Of PdfName)
            Get
                Return m_Dictionary.Data.Keys.Select(Function(x) New PdfName(x)).ToList
            End Get
        End Property

        ''' <summary>
        ''' The entry as a dictionary, read through an indirect reference; Nothing when it is missing
        ''' or no dictionary.
        ''' </summary>
        Public Function GetAsDict(key As PdfName) As PdfDictionary
            Return TryCast(PdfReader.GetPdfObject([Get](key)), PdfDictionary)
        End Function

        Public Function GetAsArray(key As PdfName) As PdfArray
            Return TryCast(PdfReader.GetPdfObject([Get](key)), PdfArray)
        End Function

        Public Function GetAsIndirectObject(key As PdfName) As PdfIndirectReference
            Return TryCast([Get](key), PdfIndirectReference)
        End Function
    End Class

    Public Class PdfArray
        Inherits PdfObject

        Private ReadOnly m_Array As ArrayToken

        Friend Sub New(array As ArrayToken, reader As PdfReader)
            MyBase.New(array, reader)
            m_Array = array
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return m_Array.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PdfObject
            Get
                Return Wrap(m_Array(index), Reader)
            End Get
        End Property

        Public Function GetAsDict(index As Integer) As PdfDictionary
            Return TryCast(PdfReader.GetPdfObject(Item(index)), PdfDictionary)
        End Function
    End Class

    ''' <summary>
    ''' A stream read from the file: its dictionary and its still encoded data.
    ''' </summary>
    Public Class PRStream
        Inherits PdfDictionary

        Friend ReadOnly Stream As StreamToken

        Friend Sub New(stream As StreamToken, reader As PdfReader)
            MyBase.New(stream, stream.StreamDictionary, reader)
            Me.Stream = stream
        End Sub
    End Class

End Namespace

Namespace iTextSharp.text.exceptions

    ''' <summary>
    ''' The file is no readable PDF.
    ''' </summary>
    Public Class InvalidPdfException
        Inherits IO.IOException

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace
