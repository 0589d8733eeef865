Imports System.Text.RegularExpressions

''' <summary>
''' Builds a SQL statement from a template by replacing slot names with SQL fragments, taken from
''' the PARAM, SLOTS and QUERY tables of a DataSet.
''' </summary>
Public Class SqlBuilder
    ''' <summary>
    ''' One named piece, either a parameter "P" plus its number or a slot "S" plus its number,
    ''' stored in a Collection under that name.
    ''' </summary>
    Protected Class SqlPart
        Public Name As String
        Public Type As String
        ''' <summary>
        ''' The minimum number of non-null dependencies a slot needs to keep its fragment. Zero
        ''' means it has none to wait for.
        ''' </summary>
        Public Dependence_Type As Integer
        Public Dependences() As String
        Public Processed As Boolean
        Public IsNull As Boolean
        Public RawValue As String
        Public Value As String

    End Class
    ''' <summary>
    ''' Returns True only when every slot could be resolved. sSql receives the template and, on
    ''' success, the template with every slot name replaced.
    ''' </summary>
    Public Shared Function GetSql(ByVal nSql As Integer, ByRef oDS As System.Data.DataSet, ByRef sSql As String) As Boolean
        Dim p As SqlPart = New SqlPart
        Dim P_Dt As DataTable = oDS.Tables("PARAM")
        Dim S_Dt As DataTable = oDS.Tables("SLOTS")
        Dim SQL_Dt As DataTable = oDS.Tables("QUERY")
        Dim Part As DataRow
        Dim Slot As DataRow
        Dim Query As DataRow
        Dim dp As Collection = New Collection
        Dim curSlot As String
        Dim SlotsToProcess As Integer
        Dim dpProcessed As Integer
        Dim DepsOK As Integer
        Dim nDep As Integer

        'seleciona o sql solicitado
        For Each Query In SQL_Dt.Rows
            ' If several rows match, the last one wins. With no match, sSql keeps the value passed
            ' in.
            If Query("NUMERO") = nSql Then
                sSql = Query("SQL")
            End If
        Next

        'carrega os parametros (prioridade máxima)
        For Each Part In P_Dt.Rows
            p = New SqlPart
            p.Name = "P" & Part("NUMERO").ToString
            p.Type = "P"
            p.Dependence_Type = 0
            p.Dependences = Nothing
            p.Processed = True

            ' A parameter is null when its value is DBNull, blank, or a boolean "False".
            ' Boolean.Parse throws on any text other than True or False.
            If Part("VALOR").GetType Is GetType(System.DBNull) Then
                p.IsNull = True
                p.RawValue = ""
                p.Value = ""
            Else
                If Part("TIPO") = eParamType.TypeBoolean Then
                    p.IsNull = Not Boolean.Parse(Part("VALOR"))
                ElseIf Trim(Part("VALOR")) = "" Then
                    p.IsNull = True
                Else
                    p.IsNull = False
                End If

                p.RawValue = Part("VALOR")
                ' Single quotes are doubled so the value can sit inside a SQL string literal.
                p.Value = p.RawValue.Replace("'", "''")
            End If
            ' A repeated number throws, because a Collection key must be unique.
            dp.Add(p, p.Name)
        Next

        'carrega as condições (quantidade de objetos para processar).
        'identifica a dependência.
        SlotsToProcess = 0
        For Each Slot In S_Dt.Rows
            p = New SqlPart
            p.Name = "S" & Slot("NUMERO").ToString
            p.Type = "S"

            If Slot("DEPENDS").GetType Is GetType(System.DBNull) Then
                p.Dependence_Type = 0
                p.Dependences = Nothing
                p.Processed = True
            Else

                curSlot = Slot("DEPENDS")
                If curSlot.Length = 0 Then
                    p.Dependence_Type = 0
                    p.Dependences = Nothing
                    p.Processed = True
                Else
                    ' DEPENDS is one type character followed by comma-separated names with no
                    ' spaces. For example, "2P1,P3,S4" needs 2 non-null results among P1, P3 and
                    ' S4. "T" needs all of them and "Q" needs at least one.
                    curSlot = curSlot.Substring(1)
                    p.Dependences = curSlot.Split(","c)

                    curSlot = Slot("DEPENDS")
                    curSlot = curSlot.Substring(0, 1)
                    If curSlot = "T" Then
                        p.Dependence_Type = p.Dependences.Length
                    ElseIf curSlot = "Q" Then
                        p.Dependence_Type = 1 'necessário pelo menos 1 filho
                    Else
                        ' Only one character is parsed, so the count runs from 0 to 9, and any
                        ' other letter throws FormatException.
                        p.Dependence_Type = Integer.Parse(curSlot)
                    End If
                    p.Processed = False
                    SlotsToProcess += 1
                End If
            End If

            If Slot("SQL_PART").GetType Is GetType(System.DBNull) Then
                p.IsNull = True
                p.RawValue = ""
            Else
                p.IsNull = False
                p.RawValue = Slot("SQL_PART")
            End If
            If p.Processed Then
                p.Value = p.RawValue
            Else
                p.Value = ""
            End If
            dp.Add(p, p.Name)
        Next

        dpProcessed = 1
        ' Each pass resolves every slot whose dependencies are all processed. A slot placed
        ' earlier in the Collection can unblock a later one in the same pass. The loop stops when
        ' everything is resolved or a pass makes no progress, for example with circular or
        ' unresolvable dependencies.
        Do While SlotsToProcess > 0 And dpProcessed > 0 'enquanto tiver algo para processar e continuar a evoluir.
            dpProcessed = 0
            'procura slots a processar
            For Each p In dp
                If p.Type = "S" And p.Processed = False Then
                    ' DepsOK counts dependencies already processed and nDep counts those that are
                    ' also non-null. The slot proceeds only when DepsOK reaches the number of
                    ' dependencies.
                    DepsOK = 0
                    nDep = 0
                    'vê se depende de algum
                    If Not p.Dependences Is Nothing Then
                        For Each curSlot In p.Dependences
                            'se depende, vê se já foi processado
                            If CBool(dp(curSlot).Processed) = True Then
                                If Not CBool(dp(curSlot).IsNull) Then
                                    nDep += 1
                                End If
                                DepsOK += 1
                            End If
                        Next
                    Else
                        DepsOK = 999
                    End If
                    'vê se existem quantidades suficientes de resultados (dp) nos slots dependentes que foram processados
                    If DepsOK >= p.Dependences.Length Then
                        'resultados dos slots suficiente para processar este
                        'vê se resultados suficientes não nulos (existe(m) algum(ns) valor(es)). Tamanho do join.
                        If nDep >= p.Dependence_Type Then
                            ' Only non-null dependencies are substituted, so a null one leaves its
                            ' name in the fragment as written.
                            p.Value = p.RawValue
                            For Each curSlot In p.Dependences
                                If Not CBool(dp(curSlot).IsNull) Then
                                    ' (?!\d) keeps "P1" from matching inside "P12". The evaluator
                                    ' inserts the value literally, so a "$" in it is not read as a
                                    ' replacement token.
                                    p.Value = Regex.Replace(p.Value, Regex.Escape(curSlot) & "(?!\d)", New MatchEvaluator(Function(m As Match) CStr(dp(curSlot).Value)))
                                End If
                            Next
                        Else
                            ' Too few non-null results make this slot null too, which in turn
                            ' counts against any slot that depends on it.
                            p.IsNull = True
                            p.Value = ""
                        End If
                        p.Processed = True
                        dpProcessed += 1
                        SlotsToProcess -= 1
                    End If
                End If
            Next

        Loop

        If SlotsToProcess = 0 Then
            For Each p In dp
                ' Only slot names are replaced in the template, each with its value padded by a
                ' space before and a space plus line break after. Null slots become blank, and
                ' parameters reach the template only through slots.
                If p.Type = "S" Then
                    'Verificação para joga dependencias nulas no sql
                    sSql = Regex.Replace(sSql, Regex.Escape(p.Name) & "(?!\d)", New MatchEvaluator(Function(m As Match) " " & p.Value & " " & System.Environment.NewLine))
                End If
            Next
        End If
        dp = Nothing

        ' On False, sSql keeps the unreplaced template.
        If SlotsToProcess = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
