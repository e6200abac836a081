''' <summary>
''' Bundles one circuit's parts (an optional fuse, the target part, its cables and terminals and a
''' page position) and turns their text parameters into display strings. Callers fill the five
''' settable properties first. Every derived property except FuseId reads from Target, so Target
''' must be set before any of them is read. CableIds and TerminalIds also need non-null lists. Text
''' values have CRLF pairs replaced by single spaces so each fits on one line. The three Primary
''' properties share one rule: Target wins when it carries a ParentId text parameter, otherwise Fuse
''' wins if present, otherwise Target again.
''' </summary>
Public Class CircuitInfo
    Private _Fuse As Teldatra.CadLib.WSPart
    Private _Target As Teldatra.CadLib.WSPart
    Private _Cables As List(Of Teldatra.CadLib.WSPart)
    Private _Terminals As List(Of Teldatra.CadLib.WSPart)
    Private _Position As Teldatra.CadLib.WSDataObject.PageUri

    Public Property Fuse As Teldatra.CadLib.WSPart
        Get
            Return _Fuse
        End Get
        Set(value As Teldatra.CadLib.WSPart)
            _Fuse = value
        End Set
    End Property

    Public Property Target As Teldatra.CadLib.WSPart
        Get
            Return _Target
        End Get
        Set(value As Teldatra.CadLib.WSPart)
            _Target = value
        End Set
    End Property

    Public Property Cables As List(Of Teldatra.CadLib.WSPart)
        Get
            Return _Cables
        End Get
        Set(value As List(Of Teldatra.CadLib.WSPart))
            _Cables = value
        End Set
    End Property

    Public Property Terminals As List(Of Teldatra.CadLib.WSPart)
        Get
            Return _Terminals
        End Get
        Set(value As List(Of Teldatra.CadLib.WSPart))
            _Terminals = value
        End Set
    End Property

    Public Property Position As Teldatra.CadLib.WSDataObject.PageUri
        Get
            Return _Position
        End Get
        Set(value As Teldatra.CadLib.WSDataObject.PageUri)
            _Position = value
        End Set
    End Property

    Public ReadOnly Property Path As String
        Get
            ' Resolves the page path through Position using the target's parent, so both Position
            ' and Target must be set; the fuse plays no part here.
            Return Position.GetPagePath(Target.Parent)
        End Get
    End Property

    Public ReadOnly Property PrimaryId As String
        Get
            ' A ParentId parameter on Target makes the target win even when a fuse exists; the
            ' final Return gives the same result for the no-fuse case. PrimaryName and
            ' PrimaryArticle repeat this exact order and must be changed in step with it.
            If Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.ParentId) IsNot Nothing Then Return TargetId
            If Fuse IsNot Nothing Then Return FuseId
            Return TargetId
        End Get
    End Property

    Public ReadOnly Property PrimaryName As String
        Get
            If Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.ParentId) IsNot Nothing Then Return Target.Name.Value
            If Fuse IsNot Nothing Then Return Fuse.Name.Value
            Return Target.Name.Value
        End Get
    End Property

    Public ReadOnly Property PrimaryArticle As String
        Get
            ' Goes through FuseArticle rather than reading the fuse directly, so the CRLF
            ' replacement and the empty result for a fuse without an article apply here too.
            If Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.ParentId) IsNot Nothing Then Return Article
            If Fuse IsNot Nothing Then Return FuseArticle
            Return Article
        End Get
    End Property

    Public ReadOnly Property TargetId As String
        Get
            Return Target.Id.Value
        End Get
    End Property

    Public ReadOnly Property FuseId As String
        Get
            If Fuse IsNot Nothing Then
                Return Fuse.Id.Value
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property FuseText2 As String
        Get
            If Fuse IsNot Nothing Then
                ' A fuse without a Text2 parameter yields an empty string, not the target's Text2;
                ' only a missing fuse falls back to Text2 below.
                Dim TextParameter As Teldatra.CadLib.WSText = Fuse.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.Text2)
                If TextParameter IsNot Nothing Then
                    Return TextParameter.Value.Replace(ControlChars.CrLf, " ")
                Else
                    Return String.Empty
                End If
            End If
            Return Text2
        End Get
    End Property

    Public ReadOnly Property FuseArticle As String
        Get
            If Fuse IsNot Nothing Then
                Dim TextParameter As Teldatra.CadLib.WSText = Fuse.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.Article)
                If TextParameter IsNot Nothing Then
                    Return TextParameter.Value.Replace(ControlChars.CrLf, " ")
                Else
                    Return String.Empty
                End If
            End If
            ' Reached only without a fuse, so FuseArticle then returns the same string as Article.
            Return Article
        End Get
    End Property

    Public ReadOnly Property FunText As String
        Get
            Dim TextParameter As Teldatra.CadLib.WSText = Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.FunctionalText)
            If TextParameter IsNot Nothing Then
                ' Replace handles only the CRLF pair; a lone LF or CR stays in the returned value.
                Return TextParameter.Value.Replace(ControlChars.CrLf, " ")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Article As String
        Get
            Dim TextParameter As Teldatra.CadLib.WSText = Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.Article)
            If TextParameter IsNot Nothing Then
                Return TextParameter.Value.Replace(ControlChars.CrLf, " ")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Text1 As String
        Get
            Dim TextParameter As Teldatra.CadLib.WSText = Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.Text1)
            If TextParameter IsNot Nothing Then
                Return TextParameter.Value.Replace(ControlChars.CrLf, " ")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Text2 As String
        Get
            Dim TextParameter As Teldatra.CadLib.WSText = Target.GetTextParameter(Teldatra.CadLib.WSDataObject.TextParameters.Text2)
            If TextParameter IsNot Nothing Then
                Return TextParameter.Value.Replace(ControlChars.CrLf, " ")
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property CableIds As String
        Get
            ' Any throws on a Nothing list, so Cables must be assigned; an empty list gives an
            ' empty string.
            If Cables.Any Then
                ' Grouping by Id drops repeated cables while keeping first-seen order: Ids W1, W2,
                ' W1 give "W1, W2". Each group's first element is used only for its Id, which
                ' equals the group key.
                Return String.Join(", ", Cables.GroupBy(Function(x) x.Id.Value).Select(Function(x) x.First().Id.Value))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property TerminalIds As String
        Get
            Dim sb As New System.Text.StringBuilder
            If Terminals.Any Then
                ' The label comes from the first terminal only. When its Id is empty, the label is
                ' taken from the page's GetIdFromLeftTerminal, which needs the terminal's Parent
                ' to be a WSPage or DirectCast throws.
                If Terminals.First.Id.Value.Length > 0 Then
                    sb.Append(Terminals.First.Id.Value)
                Else
                    sb.Append(DirectCast(Terminals.First.Parent, Teldatra.CadLib.WSPage).GetIdFromLeftTerminal(Terminals.First).Id)
                End If
                sb.Append(": ")
                ' Lists the number of each terminal's first pin and skips empty numbers, so
                ' terminals labelled X with pins 1, empty and 3 give "X: 1, 3". Every terminal
                ' needs at least one pin or First throws.
                sb.Append(String.Join(", ", (From t In Terminals Select t.Pins.First.Number).Where(Function(x) x.Length > 0)))
            End If
            Return sb.ToString
        End Get
    End Property

End Class
