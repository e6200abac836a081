' Maps the data points of PLC modules onto parts of a CAD library, and writes the XML mapping
' files that drive this. The class is itself a dictionary from a library pin name (the data
' element's WSName) to a data point name (its Name). Create or CreatePLCModules reads a "modules"
' file whose Library attribute is resolved under Config.CadLibPath, fills the dictionary and looks
' up the matching WSPart. SetPLCData then walks that part's input pins, adds any missing address
' and symbol texts to the part, and returns PLCData entries filled from DataSource. The WriteXML
' methods produce starting mapping files from imports or from a library.
Imports Teldatra.CadLib

Public Class PLCModule
    Inherits Dictionary(Of String, String)

    Public Property Name As String
    Public Property WSName As String
    Public Property Part As WSPart
    ''' <summary>
    ''' When this is Nothing, SetPLCData still builds every entry but leaves Value and Symbol empty.
    ''' </summary>
    Public DataSource As IDataPointList
    ''' <summary>
    ''' Full library path, set only by the two loaders, so a module made with New has none and
    ''' GetWSPart cannot open a library for it.
    ''' </summary>
    Private m_Lib As String


    Public ReadOnly Property Library As String
        Get
            Return m_Lib
        End Get
    End Property

    ''' <summary>
    ''' Uses the Part resolved at load time and truncates texts to the template's TextLength.
    ''' </summary>
    Public Overloads Function SetPLCData() As List(Of PLCData)
        Return SetPLCData(Part, True)
    End Function

    Public Overloads Function SetPLCData(TruncateText As Boolean) As List(Of PLCData)
        Return SetPLCData(Part, TruncateText)
    End Function


    ''' <summary>
    ''' Returns Nothing if iData is Nothing, the Library attribute is empty, or no module Name
    ''' equals iData.Name; otherwise Part may still be Nothing if the library or part is not found.
    ''' </summary>
    Public Shared Function Create(XMLFile As String, iData As IDataPointList) As PLCModule
        If iData Is Nothing Then Return Nothing
        Dim result = LoadXMLAdapter(XMLFile, iData)
        If result IsNot Nothing Then
            result.Part = result.GetWSPart
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds one module per child of "modules" without a DataSource, so their SetPLCData results
    ''' carry empty texts; an empty Library attribute makes the whole result Nothing rather than an
    ''' empty list.
    ''' </summary>
    Public Shared Function CreatePLCModules(XMLFile As String) As List(Of PLCModule)
        Dim result As New List(Of PLCModule)
        Dim module0 As PLCModule
        Dim doc As New Xml.XmlDocument
        Dim s As IO.FileStream = IO.File.Open(XMLFile, IO.FileMode.Open, IO.FileAccess.Read)
        Try
            ' The Finally closes the file even when Load throws on malformed XML.
            doc.Load(s)
        Finally
            s.Close()
        End Try
        Dim [lib] = doc("modules").GetAttribute("Library")
        If [lib].Length > 0 Then
            [lib] = IO.Path.Combine(Config.CadLibPath, [lib])
            ' Each child node is cast to XmlElement, so every child of "modules" and of each
            ' module must be an element.
            For Each root_node As Xml.XmlElement In doc("modules").ChildNodes
                module0 = New PLCModule
                module0.m_Lib = [lib]
                module0.Name = root_node.GetAttribute("Name")
                module0.WSName = root_node.GetAttribute("WSName")
                For Each child_node As Xml.XmlElement In root_node.ChildNodes
                    ' Key is the pin name and value the data point name; a pin name repeated
                    ' within one module makes Dictionary.Add throw.
                    module0.Add(child_node.GetAttribute("WSName"), child_node.GetAttribute("Name"))
                Next
                module0.Part = module0.GetWSPart()
                result.Add(module0)
            Next
        Else
            Return Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Scans the modules in file order and returns at the first whose Name equals iData.Name, so
    ''' later duplicates are ignored.
    ''' </summary>
    Private Shared Function LoadXMLAdapter(XMLFile As String, iData As IDataPointList) As PLCModule
        Dim result As New PLCModule
        result.DataSource = iData
        Dim doc As New Xml.XmlDocument
        Dim s As IO.FileStream = IO.File.Open(XMLFile, IO.FileMode.Open, IO.FileAccess.Read)
        Try
            doc.Load(s)
        Finally
            s.Close()
        End Try
        Dim [lib] = doc("modules").GetAttribute("Library")
        If [lib].Length > 0 Then
            result.m_Lib = IO.Path.Combine(Config.CadLibPath, [lib])
            For Each root_node As Xml.XmlElement In doc("modules").ChildNodes
                If root_node.GetAttribute("Name") = iData.Name Then
                    result.Name = iData.Name
                    result.WSName = root_node.GetAttribute("WSName")
                    For Each child_node As Xml.XmlElement In root_node.ChildNodes
                        result.Add(child_node.GetAttribute("WSName"), child_node.GetAttribute("Name"))
                    Next
                    Return result
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the library on every call; an empty WSName or a library that fails to open yields
    ''' Nothing.
    ''' </summary>
    Private Function GetWSPart() As WSPart
        If WSName = "" Then Return Nothing
        Dim z As WSLib = WSLib.Open(m_Lib)
        If z Is Nothing Then Return Nothing
        ' The first library part whose name text equals WSName wins.
        Dim parts = From x As WSPart In z.Children Where x.Name.Value = WSName Select x
        If parts.Any Then
            Return parts.First
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Input pins are consumed in order, grouped by the part's address layout a: row i2 makes
    ''' a(i2,0) entries, each taking a(i2,1) consecutive pins. With a = {{2,3}} and six input pins,
    ''' two entries result, pins 1-3 and 4-6, with MemberCount 2 then 1. Texts are placed at each
    ''' entry's first pin plus the offset the template text has from the first input pin.
    ''' </summary>
    Private Overloads Function SetPLCData(Part As WSPart, TruncateText As Boolean) As List(Of PLCData)
        If Part Is Nothing Then Return Nothing
        Dim dataObjects = From x In Part.Pins Where x.Mode = WSPin.PinMode.Input Select x
        If Not dataObjects.Any Then Return Nothing
        Dim Rel As WSDataObject.WSPoint
        Dim Rel_Sym As WSDataObject.WSPoint
        Dim PLCText = Part.GetPLCText()
        ' Without a PLC text template nothing can be placed, so no list is returned.
        If PLCText Is Nothing Then Return Nothing
        Dim Stream As IO.MemoryStream
        Dim Writer As IO.BinaryWriter
        Stream = New IO.MemoryStream
        Writer = New IO.BinaryWriter(Stream)
        PLCText.WriteSubPart(Writer)
        Writer.Flush()
        ' The serialized template is kept as bytes so a new WSText can be built from it for each
        ' pin lacking an address text.
        Dim p() As Byte = Stream.ToArray
        Writer.Close()
        Stream.Close()
        ' Offset from the first input pin to the template; applied to each entry's first pin to
        ' find or place that entry's text.
        Rel = PLCText.Position.Relative(dataObjects.First.Position)
        Dim TextLength = PLCText.TextLength
        Dim multiline As Boolean = PLCText.MultiLine
        Dim aligncenter As Boolean = PLCText.AlignCenter
        Dim result As New List(Of PLCData)
        ' The symbol template is optional; without it every entry's symbol text stays Nothing.
        Dim sym = Part.GetPLCSym
        Dim sym_array() As Byte = Nothing
        If sym IsNot Nothing Then
            Stream = New IO.MemoryStream
            Writer = New IO.BinaryWriter(Stream)
            sym.WriteSubPart(Writer)
            Writer.Flush()
            sym_array = Stream.ToArray
            Writer.Close()
            Stream.Close()
            Rel_Sym = sym.Position.Relative(dataObjects.First.Position)
        End If
        Dim a = Part.GetPLCAdress
        If a IsNot Nothing Then
            Dim AdressEnum As IEnumerator(Of WSPin) = dataObjects.GetEnumerator
            ' Current stays on one pin for the whole j iteration and advances only inside the k
            ' loop.
            If Not AdressEnum.MoveNext Then Return Nothing
            For i2 = 0 To a.GetUpperBound(0)
                For j = 1 To a(i2, 0)
                    ' An existing address text is found only by exact position equality, so a text
                    ' moved even slightly is not matched and a second one is created.
                    Dim wsdataobjects = (From x As WSDataObject In Part.Children Where TypeOf x Is WSText AndAlso DirectCast(x, WSText).Id = WSDataObject.TextParameters.PlcAdress AndAlso x.Position.Equals(Rel.Absolute(AdressEnum.Current.Position)) Select CType(x, WSText)).FirstOrDefault
                    Dim wssymbols As WSText = Nothing
                    If sym IsNot Nothing Then
                        ' Symbol texts carry the same Id as address texts and are told apart only
                        ' by their position offset Rel_Sym.
                        wssymbols = (From x As WSDataObject In Part.Children Where TypeOf x Is WSText AndAlso DirectCast(x, WSText).Id = WSDataObject.TextParameters.PlcAdress AndAlso x.Position.Equals(Rel_Sym.Absolute(AdressEnum.Current.Position)) Select CType(x, WSText)).FirstOrDefault
                    End If
                    Dim IP As PLCData
                    ' The created text is added to Part.Children, so the part is changed and a
                    ' later call finds it instead of adding another.
                    If wsdataobjects Is Nothing Then
                        Dim v As Integer = 0
                        wsdataobjects = New WSText(Part.Position, p, v)
                        wsdataobjects.Id = WSDataObject.TextParameters.PlcAdress
                        wsdataobjects.Position = AdressEnum.Current.Position.Absolute(Rel)
                        wsdataobjects.Visible = True
                        Part.Children.Add(wsdataobjects)
                    End If
                    If wssymbols Is Nothing AndAlso sym IsNot Nothing Then
                        Dim v As Integer = 0
                        wssymbols = New WSText(Part.Position, sym_array, v)
                        wssymbols.Id = WSDataObject.TextParameters.PlcAdress
                        wssymbols.Position = AdressEnum.Current.Position.Absolute(Rel_Sym)
                        wssymbols.Visible = True
                        ' A new symbol text starts blank rather than with the template's value.
                        wssymbols.Value = ""
                        Part.Children.Add(wssymbols)
                    End If
                    IP = New PLCData(Part, wsdataobjects, wssymbols)
                    IP.MultiLine = multiline
                    IP.AlignCenter = aligncenter
                    ' Counts this entry and those still to come in the row, e.g. 3, 2, 1 for
                    ' a(i2,0) = 3.
                    IP.MemberCount = a(i2, 0) - j + 1
                    ' 100 is the length limit used when truncation is off.
                    IP.TextLength = IIf(TruncateText, TextLength, 100)
                    ' The data point is looked up by the entry's first pin name; an unmapped pin
                    ' gets empty texts like a missing DataSource.
                    If DataSource IsNot Nothing AndAlso Me.ContainsKey(AdressEnum.Current.Name) Then
                        Dim txt = DataSource.GetDPText(Me.Item(AdressEnum.Current.Name)).Truncate(IP.TextLength)
                        If txt IsNot Nothing Then
                            IP.Value = txt
                        Else
                            IP.Value = ""
                        End If
                        Dim sm = DataSource.GetDPSymbol(Me.Item(AdressEnum.Current.Name)).Truncate(IP.TextLength)
                        If sm IsNot Nothing Then
                            IP.Symbol = sm
                        Else
                            IP.Symbol = ""
                        End If
                    Else
                        IP.Value = ""
                        IP.Symbol = ""
                    End If
                    ' Assigns this entry's a(i2,1) pins and advances the enumerator past them.
                    For k = 1 To a(i2, 1)
                        IP.Pins.Add(AdressEnum.Current)
                        ' When pins run out mid-layout, the partly filled entry is still returned
                        ' and the remaining layout rows are skipped.
                        If Not AdressEnum.MoveNext Then
                            result.Add(IP)
                            Return result
                        End If
                    Next
                    result.Add(IP)
                Next
            Next
            Return result
        End If
        ' A part without an address layout yields Nothing even though texts may exist.
        Return Nothing
    End Function

    ''' <summary>
    ''' Library is written empty, which makes Create and CreatePLCModules reject the file until a
    ''' library name is filled in; Name and WSName are both the data point name, so pins must be
    ''' named after their data points.
    ''' </summary>
    Public Shared Sub WriteXMLfromPDF(PLCSystem As PLCSystem, PDFFile As String, XMLFile As String)
        Dim n As BaseAdapter = PLCSystem.Import(PDFFile)
        Dim xdoc As New Xml.XmlDocument
        Dim dataNode As Xml.XmlNode = xdoc.CreateNode(Xml.XmlNodeType.Element, "modules", "")
        dataNode.Attributes.Append(xdoc.CreateAttribute("Library")).Value = ""
        xdoc.AppendChild(dataNode)
        Dim mNode As Xml.XmlElement
        For Each p1 As IDataPointList In n
            mNode = xdoc.CreateElement("module")
            mNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p1.Name
            mNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p1.Name
            For Each p2 In p1
                Dim dNode = xdoc.CreateElement("data")
                dNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p2.DataPoint
                dNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p2.DataPoint
                mNode.AppendChild(dNode)
            Next
            dataNode.AppendChild(mNode)
        Next
        xdoc.Save(XMLFile)
    End Sub

    ''' <summary>
    ''' Same layout as the PDF variant, but the imported adapter's lists and points are cast to the
    ''' spreadsheet types.
    ''' </summary>
    Public Shared Sub WriteXMLfromXLS(PLCSystem As PLCSystem, XLSFile As String, XMLFile As String)
        Dim n As BaseAdapter = PLCSystem.Import(XLSFile)
        Dim xdoc As New Xml.XmlDocument
        Dim dataNode As Xml.XmlNode = xdoc.CreateNode(Xml.XmlNodeType.Element, "modules", "")
        dataNode.Attributes.Append(xdoc.CreateAttribute("Library")).Value = ""
        xdoc.AppendChild(dataNode)
        Dim mNode As Xml.XmlElement
        For Each p1 As XLDataPointList In n
            mNode = xdoc.CreateElement("module")
            mNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p1.Name
            mNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p1.Name
            For Each p2 As XLDataPoint In p1
                Dim dNode = xdoc.CreateElement("data")
                dNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p2.DataPoint
                dNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p2.DataPoint
                mNode.AppendChild(dNode)
            Next
            dataNode.AppendChild(mNode)
        Next
        xdoc.Save(XMLFile)
    End Sub

    ''' <summary>
    ''' Loads the spreadsheet with XLDataAdapter directly instead of through a PLCSystem import, and
    ''' writes the same empty-Library layout.
    ''' </summary>
    Public Shared Sub WriteXMLfromXL(XLSFile As String, XMLFile As String)
        Dim n As New XLDataAdapter
        n.Load(XLSFile)

        Dim xdoc As New Xml.XmlDocument
        Dim dataNode As Xml.XmlNode = xdoc.CreateNode(Xml.XmlNodeType.Element, "modules", "")
        dataNode.Attributes.Append(xdoc.CreateAttribute("Library")).Value = ""
        xdoc.AppendChild(dataNode)
        Dim mNode As Xml.XmlElement
        For Each p1 As XLDataPointList In n
            mNode = xdoc.CreateElement("module")
            mNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p1.Name
            mNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p1.Name
            For Each p2 As XLDataPoint In p1
                Dim dNode = xdoc.CreateElement("data")
                dNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p2.DataPoint
                dNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p2.DataPoint
                mNode.AppendChild(dNode)
            Next
            dataNode.AppendChild(mNode)
        Next
        xdoc.Save(XMLFile)
    End Sub

    ''' <summary>
    ''' Only the file name is stored as Library, matching the loaders that combine it with
    ''' Config.CadLibPath, so the library must sit in that folder.
    ''' </summary>
    Public Shared Sub WriteXMLfromBIB(BIBFile As String, XMLFile As String)
        Dim n As WSLib = WSLib.Open(BIBFile)

        Dim xdoc As New Xml.XmlDocument
        Dim dataNode As Xml.XmlNode = xdoc.CreateNode(Xml.XmlNodeType.Element, "modules", "")
        dataNode.Attributes.Append(xdoc.CreateAttribute("Library")).Value = IO.Path.GetFileName(BIBFile)
        xdoc.AppendChild(dataNode)
        Dim mNode As Xml.XmlElement
        ' Only parts in PLCConfig mode are written, and those for which GetPLCData returns Nothing
        ' are skipped.
        For Each p0 As WSPart In From x As WSPart In n.Children Where x.Mode = WSPart.PartMode.PLCConfig Select x
            Dim plcs = WSPageExtension.GetPLCData(Nothing, p0)
            If plcs Is Nothing Then Continue For
            mNode = xdoc.CreateElement("module")
            mNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p0.Name.Value
            mNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p0.Name.Value
            For Each p1 As PLCData In plcs
                Dim dNode = xdoc.CreateElement("data")
                dNode.Attributes.Append(xdoc.CreateAttribute("Name")).Value = p1.Name
                dNode.Attributes.Append(xdoc.CreateAttribute("WSName")).Value = p1.Name
                mNode.AppendChild(dNode)
            Next
            dataNode.AppendChild(mNode)
        Next
        xdoc.Save(XMLFile)
    End Sub

End Class
