Imports Teldatra.CadLib
''' <summary>
''' Tag split into area (AK, starts "="), location (OK, starts "+") and device (Id, starts "-").
''' ToString joins them back in that order.
''' </summary>
Public Structure IdData
    Public AK As String
    Public OK As String
    Public Id As String
    ''' <summary>
    ''' Extrai as informações de um atributo de tag a partir do texto do atributo
    ''' </summary>
    ''' <param name="FullId"></param>
    Public Sub New(FullId As String)
        If Not FullId Is Nothing AndAlso FullId.Length > 0 Then
            Select Case FullId(0)
                Case "+"
                    ' Only the last "-" starts the Id, so "+L1-K5-2" gives OK "+L1-K5" and Id
                    ' "-2".
                    Dim TmpArray() As String = FullId.Split("-")
                    If TmpArray.Count > 1 Then
                        Id = "-" & TmpArray.Last
                        OK = FullId.Substring(0, FullId.Length - Id.Length)
                        AK = ""
                    Else
                        AK = ""
                        OK = ""
                        Id = FullId
                    End If
                Case "="
                    Dim TmpArray() As String = FullId.Split("-")
                    If TmpArray.Count > 1 Then
                        Id = "-" & TmpArray.Last
                        ' Example: "=A1+L1-K5" gives Id "-K5", then AK "=A1" and OK "+L1". Without
                        ' a "+", the rest is all AK.
                        Dim TmpStr As String = FullId.Substring(0, FullId.Length - Id.Length)
                        TmpArray = TmpStr.Split("+")
                        If TmpArray.Count > 1 Then
                            OK = "+" & TmpArray.Last
                            AK = TmpStr.Substring(0, TmpStr.Length - OK.Length)
                        Else
                            AK = TmpStr
                            OK = ""
                        End If
                    Else
                        AK = ""
                        OK = ""
                        Id = FullId
                    End If
                ' Text not starting with "=" or "+" is taken entirely as Id.
                Case Else
                    AK = ""
                    OK = ""
                    Id = FullId
            End Select
        Else
            AK = ""
            OK = ""
            Id = ""
        End If
    End Sub

    ''' <summary>
    ''' Extrai o texto completo de uma IdTag a partir de um WSSymbolIdText
    ''' </summary>
    ''' <param name="IdText"></param>
    Public Sub New(IdText As WSSymbolIdText)
        Me.New(IdText.Value)
    End Sub

    ''' <summary>
    ''' Cria uma IdData a partir do IdText da IdTag considerando as definições de AOKs (onde há multiplos AK e OK de acordo com o símbolo e posição) 
    ''' </summary>
    ''' <param name="IdText"></param>
    ''' <param name="AOKRanges">Ranges de áreas e referências de AOK. Com a posição, é possível determinar qual AK e OK vale para o símbolo em questão</param>
    Public Sub New(IdText As WSSymbolIdText, AOKRanges As List(Of AOKRange))
        Me.New(IdText.Value)
        Dim Part As WSPart = DirectCast(IdText.Parent, WSPart)
        If Not Part Is Nothing Then
            ' The first range containing the part position wins, so range order decides overlaps.
            ' Parts already in the text are kept, and only an empty AK or OK is filled.
            For Each AOKRItem As AOKRange In AOKRanges
                If Part.Position.IsInRange(AOKRItem.Point1, AOKRItem.Point2) Then 'Se o símbolo tem o mesmo parent da IdTag, compara as posições
                    'Se estiver dentro de alguma área de AOK
                    Dim TmpArray() As String
                    TmpArray = AOKRItem.Id.Split("+")
                    If TmpArray.Count > 1 Then
                        If OK = "" Then
                            OK = "+" & TmpArray.Last
                        End If
                        If AK = "" Then
                            ' Drops the last "+" segment and its sign, so range "=A1+L1" gives AK
                            ' "=A1".
                            AK = AOKRItem.Id.Substring(0, AOKRItem.Id.Length - TmpArray.Last.Length - 1)
                        End If
                    Else
                        If AK = "" Then
                            AK = AOKRItem.Id
                        End If
                    End If
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cria uma IdData a partir de uma posição (geralmente do PortA), retornando qual seria o AK e/ou OK dessa posição, com base nos AOK Ranges
    ''' </summary>
    ''' <param name="Position">Posição a ser comparada aos ranges</param>
    ''' <param name="AOKRanges">Ranges de áreas e referências de AOK. Com a posição, é possível determinar qual AK e OK vale para tal posição</param>
    Public Sub New(Position As WSDataObject.WSPoint, AOKRanges As List(Of AOKRange))
        ' If no range matches, AK and OK stay Nothing, which VB's = and & treat as "".
        Id = ""
        For Each AOKRItem As AOKRange In AOKRanges
            If Position.IsInRange(AOKRItem.Point1, AOKRItem.Point2) Then
                Dim TmpArray() As String
                TmpArray = AOKRItem.Id.Split("+")
                If TmpArray.Count > 1 Then
                    OK = "+" & TmpArray.Last
                    AK = AOKRItem.Id.Substring(0, AOKRItem.Id.Length - OK.Length)
                Else
                    OK = ""
                    AK = AOKRItem.Id
                End If
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Retorna a string completa da IdTag
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return AK & OK & Id
    End Function

    Shared Operator =(Id1 As IdData, Id2 As IdData) As Boolean
        Return Id1.AK = Id2.AK AndAlso Id1.OK = Id2.OK AndAlso Id1.Id = Id2.Id
    End Operator

    Shared Operator <>(Id1 As IdData, Id2 As IdData) As Boolean
        Return Not Id1.AK = Id2.AK OrElse Not Id1.OK = Id2.OK OrElse Not Id1.Id = Id2.Id
    End Operator

    ''' <summary>
    ''' Filtra a IdData atual retirando partes do texto desnecessário caso o ID coincida com o contexto da IdData a ser comparado (geralmente PortA as outras, carcaçado componente). Para qualquer IdData retorna o melhor texto apresentável (acostadas em português)
    ''' </summary>
    ''' <param name="IdData">IdData a ser comparado e filtrado</param>
    ''' <returns>Retorna nova IdData cujo texto é o melhor texto de apresentação de tags (acostadas em português)</returns>
    Public Function RelativeToThis(IdData As IdData) As IdData
        ' Example with this "=A1+L1": "=A1+L1-K5" becomes "-K5", "=A1+L2-K5" becomes "+L2-K5", and
        ' "=A2+L1-K5" stays whole. OK is dropped only when AK matches too.
        Dim Result As New IdData

        If IdData.AK = AK Then
            Result.AK = ""
            If IdData.OK = OK Then
                Result.OK = ""
            Else
                Result.OK = IdData.OK
            End If
        Else
            Result.AK = IdData.AK
            Result.OK = IdData.OK
        End If

        Result.Id = IdData.Id
        Return Result
    End Function

    ''' <summary>
    ''' Reverse of RelativeToThis. With this "=A1+L1", "-K5" becomes "=A1+L1-K5" and "+L2-K5"
    ''' becomes "=A1+L2-K5". A given AK is used with its own OK, even if that OK is empty.
    ''' </summary>
    Public Function AbsoluteFromThis(IdData As IdData) As IdData
        Dim Result As New IdData

        If IdData.AK = "" Then
            Result.AK = AK
            If IdData.OK = "" Then
                Result.OK = OK
            Else
                Result.OK = IdData.OK
            End If
        Else
            Result.AK = IdData.AK
            Result.OK = IdData.OK
        End If

        Result.Id = IdData.Id
        Return Result
    End Function

End Structure
