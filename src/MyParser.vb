''' <summary>
''' Compiles a line-oriented BASIC dialect into 68000 assembly text. compilar tokenizes each source
''' line and hands it to comando, a recursive-descent parser. The parser records every instruction
''' as an entry in five parallel meta lists through adc_meta, using d1..d7 as an expression register
''' stack and blocos as a stack of open blocks. gera_programa then sorts those entries into main
''' code, routine bodies and data, and equates, and turns each into assembly with traduz. Setup
''' clears the name tables and must run before compilar when the same module compiles a second
''' source.
''' </summary>
Module MyParser
    ' o compilador: le basic_source linha a linha, gera a meta (adc_meta) e, da meta, o assembly em Program
    Public basic_source As String = ""
    Public Program As String = ""
    ''' <summary>
    ''' Entry i of the meta is spread over these lists at index i: operation code, size letter,
    ''' first operand, second operand and result. gera_programa reads them by index, and the end of
    ''' a sub rewrites one meta_p1 slot in place, so entries must never be removed or reordered.
    ''' </summary>
    Public meta_op As New List(Of Integer), meta_s As New List(Of String), meta_p1 As New List(Of String), meta_p2 As New List(Of String), meta_re As New List(Of String)
    ''' <summary>
    ''' Holds whole assembly blocks; traduz looks one up by number when an _incasm entry has the
    ''' text asm_to_inc(N).
    ''' </summary>
    Public asm_to_inc As New List(Of String)
    ''' <summary>
    ''' declara appends each new name to one of these lists by kind; locals go to none of them.
    ''' </summary>
    Public lista_var As New List(Of String), lista_func As New List(Of String), lista_sub As New List(Of String), lista_labels As New List(Of String)
    ''' <summary>
    ''' lista_byref is filled during translation with the by-reference parameters of the routine
    ''' being emitted, and it is cleared at each routine header.
    ''' </summary>
    Public lista_enum As New List(Of String), lista_var_enum As New List(Of String), lista_byref As New List(Of String)
    ''' <summary>
    ''' Auto_dec_vars lets tipo_var create unknown names as integer globals; generate_vector_table
    ''' emits the initial stack and start vectors plus 62 longs pointing at __rte;
    ''' compile_relative_pc picks bra/bsr over jmp/jsr.
    ''' </summary>
    Public Auto_dec_vars, generate_vector_table, compile_relative_pc As Boolean
    ''' <summary>
    ''' Ponteiro_Ram is the first RAM address given to globals and the start of the area cleared at
    ''' startup; ponteiro_stack is loaded into sp.
    ''' </summary>
    Public Ponteiro_Ram, ponteiro_stack As Long
    ''' <summary>
    ''' File names in incfile are resolved against this folder.
    ''' </summary>
    Public pasta_projeto As String = ""

    ' estado da compilacao, reiniciado por zera_indices
    Public in_sub, in_func, sub_can, idx_write, flag_declare, flag_enum_dec, flag_m_var, get_var_size, in_select, sys_func_flag, signed_, addr_get_flag, flag_bitwise As Boolean
    ''' <summary>
    ''' The for, if, do, while and select counters give each block a unique label stem such as
    ''' __if3; reg_indice is the next free expression register.
    ''' </summary>
    Public for_indice, for_att, do_indice, do_att, while_indice, while_att, reg_indice, idx_index, cmp_indice, if_indice, params_passed As Integer
    Public select_indice, matriz_args_passed, matriz_index, local_stack_alloc, crash_counter As Integer
    Public if_bck_final_label, actual_statement_size, var_size_t, select_bck_final_label, matriz_dec_size_str, sys_func, accessed_var_type As String

    ''' <summary>
    ''' The order is relied on: tam maps these types by position to "bwwl" and bytes to 1, 2, 2, 4.
    ''' </summary>
    Dim tipos_basic As String() = {"byte", "word", "integer", "long"}
    ''' <summary>
    ''' tipos maps global variables and ROM tables to their type; locais maps the parameters and
    ''' locals of the routine being parsed, and it is cleared at end sub or end function.
    ''' </summary>
    Dim tipos As New Dictionary(Of String, String), locais As New Dictionary(Of String, String)
    ''' <summary>
    ''' constantes holds const and enum values for compile-time use. matriz marks indexed names: a
    ''' 1-D array or ROM table maps to 0, and a 2-D array maps to its second dimension.
    ''' </summary>
    Dim constantes As New Dictionary(Of String, Long), matriz As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Each open block is a String array of kind, label stem, counter or loop variable or meta
    ''' index, opening line and, for a for loop, the step. topo returns the array itself, so changes
    ''' to its counter persist.
    ''' </summary>
    Dim blocos As New List(Of String())
    ''' <summary>
    ''' assinatura holds one letter per parameter, "r" for byref and "v" for by value. retorno is ""
    ''' for a sub. declarados holds names given by declare that still await a body.
    ''' </summary>
    Dim assinatura As New Dictionary(Of String, String), retorno As New Dictionary(Of String, String), declarados As New List(Of String)
    ''' <summary>
    ''' tk and pos form the token cursor shared by every parse routine; ram_atual is the next free
    ''' global address; enum_v is the value of the next enum member.
    ''' </summary>
    Dim tk As New List(Of String), pos, linha_n As Integer, ram_atual, enum_v As Long
    ''' <summary>
    ''' Precedence levels from lowest to highest. A level matches when its space-padded string
    ''' contains the token padded with spaces. In "a + b * c", level 4 reads a, then level 5 parses
    ''' b * c before the add.
    ''' </summary>
    Dim niveis As String() = {"or xor", "and", "= <> < > <= >=", "<< >>", "+ -", "* / mod"}
    ''' <summary>
    ''' ops_t, ops_u and ops_s run in parallel. op_bin depends on these positions: 2 to 4 are * /
    ''' mod, 7 to 9 are bitwise, and 10 onward give comparison results.
    ''' </summary>
    Dim ops_t As String() = {"+", "-", "*", "/", "mod", "<<", ">>", "and", "or", "xor", "=", "<>", "<", ">", "<=", ">=", "isbit"}
    Dim ops_u As Integer() = {_add, _sub, _mult, _div, _mod, _shiftl, _shiftr, _and, _or, _xor, _iseq, _isdf, _islt, _isgt, _isleq, _isgeq, _isbit_s}
    Dim ops_s As Integer() = {_add, _sub, _smult, _sdiv, _mod, _sshiftl, _sshiftr, _and, _or, _xor, _iseq, _isdf, _islts, _isgts, _isleqs, _isgeqs, _isbit_s}

    ''' <summary>
    ''' Clears names, types, constants and output from an earlier compilation. Counters and the RAM
    ''' cursor are reset by compilar instead.
    ''' </summary>
    Public Sub Setup()
        clr_meta()
        For Each l In {lista_var, lista_func, lista_sub, lista_labels, lista_enum, lista_var_enum, asm_to_inc}
            l.Clear()
        Next
        tipos.Clear() : locais.Clear() : constantes.Clear() : matriz.Clear() : blocos.Clear()
        assinatura.Clear() : retorno.Clear() : declarados.Clear()
        Program = ""
        Module1.source_map = ""
    End Sub

    Public Function compilar() As Boolean
        ' CRLF is first collapsed to LF and every LF is then expanded, so Split on vbNewLine
        ' yields each line exactly once for either input style.
        basic_source = basic_source.Replace(vbCrLf, vbLf).Replace(vbLf, vbNewLine)
        If Not get_asm_block() Then
            Console.WriteLine("Erro: bloco _asm_block #__ ... __# _asm_block_end mal formado")
            Return False
        End If
        zera_indices()
        ' Globals are allocated upward from Ponteiro_Ram as declara_global advances ram_atual.
        ram_atual = Ponteiro_Ram
        Dim linhas = Split(basic_source, vbNewLine)
        Try
            For i = 0 To linhas.Length - 1
                linha_n = i + 1
                tk = tokens(linhas(i))
                pos = 0
                ' Blank and comment-only lines produce no meta at all. Every other line gets a
                ' comment entry holding its trimmed text and line number, which later drives the
                ' source map.
                If tk.Count = 0 Then Continue For
                adc_meta(_comment, "", linhas(i).Trim, linha_n, "")
                comando()
                ' nx moves pos past the end on purpose, so tokens left after a full statement show
                ' up only through this check.
                If pos < tk.Count Then erro("simbolo inesperado: " & tk(pos))
            Next
            ' The error is reported at the line that opened the innermost unclosed block, which is
            ' kept in element 3.
            If blocos.Count > 0 Then
                linha_n = blocos.Last()(3)
                erro("bloco " & blocos.Last()(0) & " nao fechado")
            End If
        Catch ex As Exception
            crash_counter += 1
            Console.WriteLine("Erro na linha " & linha_n & ": " & ex.Message)
            Console.WriteLine(linhas(linha_n - 1).Trim)
            Return False
        End Try
        gera_programa()
        Return True
    End Function

    Function tokens(l As String) As List(Of String)
        Dim r As New List(Of String)
        ' Alternatives are tried in order: quoted strings, $ and % prefixed words, words, <= and
        ' <>, >=, <<, >>, then any single character. A lone apostrophe token ends the line, but an
        ' apostrophe inside quotes stays part of its string. Text outside strings is lowercased,
        ' so "If A<>1 ' x" gives if, a, <>, 1.
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(l, """[^""]*""|\$\w+|%\w+|\w+|<[=>]|>=|<<|>>|\S")
            If m.Value = "'" Then Exit For
            r.Add(If(m.Value.StartsWith(""""), m.Value, m.Value.ToLower))
        Next
        Return r
    End Function

    Function pk() As String
        ' At the end of the line this returns "", which every caller treats as the
        ' end-of-statement sentinel.
        Return If(pos < tk.Count, tk(pos), "")
    End Function

    Function nx() As String
        nx = pk()
        pos += 1
    End Function

    Sub espera(t As String)
        If nx() <> t Then erro("esperado '" & t & "'")
    End Sub

    Sub erro(m As String)
        ' The exception unwinds straight to the Catch in compilar; no parse routine recovers from
        ' it.
        Throw New Exception(m)
    End Sub

    Sub alerta(m As String)
        Console.WriteLine("Alerta na linha " & linha_n & ": " & m)
        Module1.warnings_alert += 1
    End Sub

    Function rg(n As Integer) As String
        ' d0 is kept for function results, and expressions use d1 to d7.
        Return "d" & n
    End Function

    Function tam(tp As String) As String
        ' Returns "" for a name that is not a type, which le_tipo uses to reject it. For example
        ' "word" is at index 1 and gives "w".
        Dim i = Array.IndexOf(tipos_basic, tp)
        Return If(i < 0, "", "bwwl".Substring(i, 1))
    End Function

    Function bytes(tp As String) As Integer
        ' Expects a known type; any other name gives index -1 and throws, and compilar then
        ' reports that exception.
        Return {1, 2, 2, 4}(Array.IndexOf(tipos_basic, tp))
    End Function

    Function imed(v As Long) As String
        ' Negative values are parenthesized, for example -5 becomes "#(-5)" and 7 becomes "#7".
        Return If(v < 0, "#(-" & -v & ")", "#" & v)
    End Function

    ' "u": cabe em 16 bits sem sinal; "s": 32 bits com sinal; "c": resultado de comparacao (-1 ou 0)
    Function tipo_k(v As Long) As String
        ' For example 65535 gives "u", while 65536 and -1 give "s".
        Return If(v < 0 Or v > 65535, "s", "u")
    End Function

    Function e_numero(t As String) As Boolean
        ' A token counts as a number when it starts with a digit, $ or %. A token such as 1abc is
        ' also matched as a word by tokens, so it is caught later by numero.
        Return t <> "" AndAlso (Char.IsDigit(t(0)) Or t(0) = "$" Or t(0) = "%")
    End Function

    Function e_nome(t As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(t, "^[a-z_]\w*$")
    End Function

    Function numero(t As String) As Long
        ' The literal is evaluated by get_const with a # prefix. A throw and the marker value
        ' below are both turned into the same error.
        Try
            numero = get_const("#" & t)
        Catch
            numero = 888888888888
        End Try
        If numero = 888888888888 Then erro("numero invalido: " & t)
    End Function

    ''' <summary>
    ''' Reads a compile-time value: an optional leading minus, then a literal or an existing
    ''' constant. No expression is allowed, which is why dim bounds, step and case values must be
    ''' constant.
    ''' </summary>
    Function valor_const() As Long
        Dim neg = pk() = "-"
        If neg Then nx()
        Dim t = nx(), v As Long
        If e_numero(t) Then
            v = numero(t)
        ElseIf constantes.ContainsKey(t) Then
            v = constantes(t)
        Else
            erro("constante esperada: " & t)
        End If
        Return If(neg, -v, v)
    End Function

    Function le_tipo() As String
        espera("as")
        le_tipo = nx()
        If tam(le_tipo) = "" Then erro("tipo desconhecido: " & le_tipo)
    End Function

    ''' <summary>
    ''' Rejects malformed names, and names already known globally or as a local of the current
    ''' routine. Passing Nothing records the name in no list, as locals do.
    ''' </summary>
    Sub declara(n As String, lista As List(Of String))
        If Not e_nome(n) Then erro("nome invalido: " & n)
        If e_identificador_declarado(n) OrElse locais.ContainsKey(n) Then erro("nome ja declarado: " & n)
        lista?.Add(n)
    End Sub

    Sub declara_global(n As String, tp As String, qtd As Long)
        declara(n, lista_var)
        tipos(n) = tp
        ' Words, integers and longs get an even address: with ram_atual at $1001, a word is placed
        ' at $1002, the entry's end is $1004 and ram_atual becomes $1004. Bytes are never aligned.
        If bytes(tp) > 1 Then ram_atual += ram_atual Mod 2
        ' The end address goes into the result field; gera_programa keeps the last one seen to
        ' size the cleared RAM.
        adc_meta(_dec_var, tam(tp), n, "$" & Hex(ram_atual), "$" & Hex(ram_atual + bytes(tp) * qtd))
        ram_atual += bytes(tp) * qtd
    End Sub

    Function tipo_var(n As String) As String
        ' Locals are looked up first.
        If locais.ContainsKey(n) Then Return locais(n)
        If tipos.ContainsKey(n) Then Return tipos(n)
        If Not Auto_dec_vars Then erro("variavel nao declarada: " & n)
        ' This can run in the middle of an expression. The _dec_var it emits still ends up among
        ' the equates, since gera_programa sorts entries by kind.
        declara_global(n, "integer", 1)
        alerta("variavel " & n & " declarada automaticamente como integer")
        Return "integer"
    End Function

    ' poe um valor no proximo registrador da pilha de expressao (d1..d7)
    Function empilha(op As Integer, s As String, p1 As String, k As String) As String
        ' The stack has seven registers, d1 to d7; reg_indice starts at 1 for each statement and
        ' each condition. The kind is returned unchanged so callers can return it directly.
        If reg_indice > 7 Then erro("expressao muito complexa")
        adc_meta(op, s, p1, "", rg(reg_indice))
        reg_indice += 1
        Return k
    End Function

    Function carrega(n As String, operando As String) As String
        ' accessed_var_type records the type of the last variable read.
        accessed_var_type = tipo_var(n)
        Return carrega_tipo(accessed_var_type, operando)
    End Function

    Function carrega_tipo(tp As String, operando As String) As String
        ' integer is sign-extended; byte and word are zero-extended and marked "u"; long is copied
        ' whole and marked "s".
        Return empilha(If(tp = "integer", _scopyext, _copyext), tam(tp), operando, If(tp = "byte" Or tp = "word", "u", "s"))
    End Function

    Function expressao(Optional n As Integer = 0) As String
        ' One recursion level per precedence tier. The While loop folds results to the left, so 8
        ' - 2 - 1 is (8 - 2) - 1. The returned kind is the one the last operation produced.
        If n = niveis.Length Then Return unario()
        Dim k = expressao(n + 1)
        While pk() <> "" AndAlso (" " & niveis(n) & " ").Contains(" " & pk() & " ")
            Dim op = nx()
            k = op_bin(op, k, expressao(n + 1))
        End While
        Return k
    End Function

    ' com sinal quando um operando e integer, long ou negativo; * / mod de 16 bits sem sinal usam mulu/divu
    Function op_bin(op As String, ka As String, kb As String) As String
        Dim i = Array.IndexOf(ops_t, op)
        ' Either operand of kind "s" or "c" makes the operation signed.
        signed_ = ka <> "u" Or kb <> "u"
        ' The right operand in rg(reg_indice) is consumed and the result replaces the left one.
        ' With d1 and d2 live, + emits add.l d2,d1 and leaves one register live.
        reg_indice -= 1
        ' Only unsigned * / mod use word size, so that traduz can emit mulu.w or divu.w;
        ' everything else is done on longs.
        Dim s = If(Not signed_ And i >= 2 And i <= 4, "w", "l")
        adc_meta(If(signed_, ops_s(i), ops_u(i)), s, rg(reg_indice - 1), rg(reg_indice), rg(reg_indice - 1))
        If i >= 10 Then Return "c"
        ' Unsigned results stay "u" only when they are known to fit in 16 bits: / and mod on
        ' words, and and, or, xor. For example word + word gives "s" because the sum can exceed
        ' 65535, and mulu gives "s" because its product is 32 bits.
        Return If(Not signed_ And (s = "w" And i <> 2 Or i >= 7), "u", "s")
    End Function

    Function unario() As String
        Dim t = pk()
        If t = "-" Then
            nx()
            ' A minus directly before a literal is folded into a negative immediate instead of a
            ' neg instruction.
            If e_numero(pk()) Then Return empilha(_copy, "l", "#(-" & nx() & ")", "s")
            unario()
            adc_meta(_neg, "l", rg(reg_indice - 1), "", rg(reg_indice - 1))
            Return "s"
        End If
        If t = "not" Then
            nx()
            ' not on a comparison result stays logical (tst/seq) and keeps kind "c"; on any other
            ' value it is a bitwise not.l with kind "s". flag_bitwise records which case was
            ' taken.
            flag_bitwise = unario() <> "c"
            adc_meta(If(flag_bitwise, _inv, _isnot), "l", rg(reg_indice - 1), "", rg(reg_indice - 1))
            Return If(flag_bitwise, "s", "c")
        End If
        Return primario()
    End Function

    Function primario() As String
        ' Literals and constants are tried before callables, and callables before variables, so a
        ' routine name is always parsed as a call.
        Dim t = nx()
        If t = "(" Then
            Dim kp = expressao()
            espera(")")
            Return kp
        ElseIf e_numero(t) Then
            Return empilha(_copy, "l", "#" & t, tipo_k(numero(t)))
        ElseIf constantes.ContainsKey(t) Then
            Return empilha(_copy, "l", imed(constantes(t)), tipo_k(constantes(t)))
        ElseIf assinatura.ContainsKey(t) Then
            Return chamada(t, True)
        ElseIf t = "isbit" Then
            espera("(")
            Dim k = expressao()
            espera(",")
            Dim kb = expressao()
            espera(")")
            ' isbit uses function syntax but reuses op_bin at index 16, which is the same op in
            ' both tables and yields kind "c".
            Return op_bin(t, k, kb)
        ElseIf t = "addressof" Then
            espera("(")
            Dim v = nx()
            ' This only validates the name, and it may auto-declare it; lea then yields the
            ' address as a signed long.
            tipo_var(v)
            espera(")")
            Return empilha(_lv_pointer, "l", v, "s")
        End If
        If Not e_nome(t) Then erro("expressao esperada")
        If Not matriz.ContainsKey(t) Then Return carrega(t, t)
        ' indice leaves the byte offset in the top register. Lowering reg_indice makes carrega
        ' load the element into that same register: with reg_indice at 1 the offset sits in d1,
        ' the operand is t(d1) and the value replaces it in d1.
        Dim o = indice(t)
        reg_indice -= 1
        Return carrega(t, o)
    End Function

    ' deslocamento em bytes do elemento t(i) ou t(i, j), deixado na pilha de expressao
    Function indice(t As String) As String
        espera("(")
        Dim k = expressao(), b = bytes(tipo_var(t))
        If matriz(t) > 0 Then
            espera(",")
            ' 2-D arrays are stored row by row: the offset is i times the second dimension plus j.
            k = op_bin("+", op_bin("*", k, empilha(_copy, "l", imed(matriz(t)), "u")), expressao())
        End If
        espera(")")
        ' The index is scaled by shifting: by 1 for word and integer, by 2 for long. For dim
        ' m(2,3) as word, m(1,2) gives 1*4+2 = 6, then 12 bytes.
        If b > 1 Then op_bin("<<", k, empilha(_copy, "l", If(b = 2, "#1", "#2"), "u"))
        Return t & "(" & rg(reg_indice - 1) & ")"
    End Function

    Sub atribuicao(n As String)
        ' The element offset is computed before the value, so for a(i) = x the offset sits in d1,
        ' x goes to d2 and the store uses a(d1).
        Dim tp = tipo_var(n), alvo = If(matriz.ContainsKey(n), indice(n), n)
        espera("=")
        expressao()
        actual_statement_size = tam(tp)
        ' The 32-bit result is stored at the target's size, so only its low bytes are kept.
        adc_meta(_copy, actual_statement_size, rg(reg_indice - 1), "", alvo)
    End Sub

    Sub define_const(n As String, v As Long, lista As List(Of String))
        declara(n, lista)
        constantes(n) = v
        ' The value is also emitted as an equ, so assembly code can use the name.
        adc_meta(_dec_const, "", n, imed(v), "")
    End Sub

    ' tabela de constantes ou arquivo incluido na ROM, lido como n(i)
    Sub declara_rom(n As String, tp As String, op As Integer, p2 As String)
        declara(n, lista_var)
        tipos(n) = tp
        ' matriz 0 makes reads go through indice as a 1-D table; no RAM is allocated for it.
        matriz(n) = 0
        adc_meta(op, tam(tp), n, p2, "")
    End Sub

    Sub comando()
        ' Every statement starts with an empty expression stack. A one-line if reaches here again
        ' for its inner statement, which resets it too.
        reg_indice = 1
        Dim t = nx()
        Select Case t
            Case "dim"
                Dim n = nx(), qtd As Long = 1
                If pk() = "(" Then
                    nx()
                    ' A bound N gives N+1 elements, 0 to N; dim a(2,3) reserves 3*4 = 12 elements
                    ' with matriz 4.
                    qtd = valor_const() + 1
                    matriz(n) = 0
                    If pk() = "," Then
                        nx()
                        matriz(n) = valor_const() + 1
                        qtd *= matriz(n)
                    End If
                    espera(")")
                End If
                Dim tp = le_tipo()
                ' Arrays are always global, even inside a routine; scalars inside a routine become
                ' frame locals.
                If matriz.ContainsKey(n) Then
                    declara_global(n, tp, qtd)
                ElseIf in_sub Or in_func Then
                    local_stack_alloc += bytes(tp)
                    ' Locals grow downward from a6 and words or longs are kept even. A byte then a
                    ' word give offsets -1 and -4, since 1+2 = 3 is rounded up to 4.
                    If bytes(tp) > 1 Then local_stack_alloc += local_stack_alloc Mod 2
                    declara_local(n, tp, _dec_local_v, -local_stack_alloc)
                Else
                    declara_global(n, tp, 1)
                End If
            Case "const"
                Dim n = nx()
                If pk() = "(" Then
                    nx()
                    espera(")")
                    Dim tp = le_tipo(), vs = ""
                    espera("=")
                    espera("{")
                    ' Values are gathered as ",1,2,3". The loop reads one token past each value,
                    ' so pos is stepped back for the closing brace, and the leading comma is
                    ' dropped afterwards.
                    Do
                        vs &= "," & valor_const()
                    Loop While nx() = ","
                    pos -= 1
                    espera("}")
                    declara_rom(n, tp, _constdec, vs.Substring(1))
                Else
                    espera("=")
                    define_const(n, valor_const(), lista_var)
                End If
            Case "enum"
                declara(nx(), lista_enum)
                flag_enum_dec = True
                enum_v = 0
                ' Lines up to end enum are read as members by the Case Else branch, which numbers
                ' them from 0.
                blocos.Add({"enum", "", "", linha_n})
            Case "incfile"
                Dim n = nx()
                espera(",")
                Dim f = IO.Path.Combine(pasta_projeto, nx().Trim(""""c))
                ' The included file must exist at compile time; it becomes a byte table read as
                ' n(i).
                If Not IO.File.Exists(f) Then erro("arquivo nao encontrado: " & f)
                declara_rom(n, "byte", _incfile, f)
            Case "setb", "clrb"
                espera("(")
                Dim v = nx(), tp = tipo_var(v)
                espera(",")
                expressao()
                espera(")")
                ' The bit number is in d1, because expressao ran with reg_indice at 1.
                adc_meta(If(t = "setb", _setb, _clrb), tam(tp), v, "d1", "")
            Case "goto", "gosub"
                ' The label name is passed on as written; nothing checks that it exists.
                adc_meta(If(t = "goto", _jump, _call), "", nx(), "", "")
            Case "return"
                If in_func Then
                    expressao()
                    ' A function's value is evaluated into d1 and then moved to d0, where chamada
                    ' reads it.
                    adc_meta(_copy, "l", "d1", "", "d0")
                End If
                ' corpo refuses to nest a routine in another block, so blocos(0) is always the
                ' routine and every return jumps to its single epilogue label. Outside a routine
                ' it is a plain rts.
                If in_sub Or in_func Then pula("__r_" & blocos(0)(1)) Else adc_meta(_ret, "", "", "", "")
            Case "sub", "function"
                corpo(t)
            Case "declare"
                flag_declare = True
                ' The next token selects sub or function; with flag_declare set, corpo records
                ' only the signature.
                corpo(nx())
                flag_declare = False
            Case "end"
                ' A bare end jumps to __fim, the halt loop placed after the main program.
                If pos = tk.Count Then
                    pula("__fim")
                    Exit Select
                End If
                Dim w = nx(), b = fecha(w, "end " & w)
                If w = "if" Or w = "select" Then
                    ' Places the label of the last pending branch test, then the common exit label
                    ' _f.
                    rotulo(b(1) & "_" & b(2))
                    rotulo(b(1) & "_f")
                End If
                ' Drops the 4 bytes that select pushed to hold its value.
                If w = "select" Then adc_meta(_stack_dealoc, "", "#4", "", "")
                If w = "enum" Then flag_enum_dec = False
                If w = "sub" Or w = "function" Then
                    rotulo("__r_" & b(1))
                    adc_meta(_retd, "", b(1), "", "")
                    ' Patches the link size reserved at the routine's start, whose meta index is
                    ' in b(2), with the final local size rounded up to even: 5 becomes #6.
                    meta_p1(b(2)) = "#" & local_stack_alloc + local_stack_alloc Mod 2
                    locais.Clear()
                    in_sub = False
                    in_func = False
                End If
            Case "if"
                if_indice += 1
                Dim b = "__if" & if_indice
                ' When the condition is zero, control jumps to the _1 label.
                salto(b & "_1", True)
                espera("then")
                ' With tokens after then, the rest of the line is compiled as one statement and no
                ' block is opened.
                If pos < tk.Count Then
                    comando()
                    rotulo(b & "_1")
                Else
                    blocos.Add({"if", b, "1", linha_n})
                End If
            Case "elseif", "else"
                ' The previous branch jumps to the exit, then its pending label is placed and the
                ' counter moves on. An if with one elseif and an else uses labels _1, _2, _3 and
                ' _f.
                Dim b = topo("if", t)
                pula(b(1) & "_f")
                rotulo(b(1) & "_" & b(2))
                b(2) += 1
                If t = "elseif" Then
                    salto(b(1) & "_" & b(2), True)
                    espera("then")
                End If
            Case "for"
                Dim v = pk(), st As Long = 1
                ' The loop variable name is noted before atribuicao parses v = start.
                atribuicao(nx())
                espera("to")
                Dim i0 = pos
                ' The limit tokens are copied as text up to step or the end of the line, so the
                ' limit is recompiled and re-evaluated at the top of every iteration.
                While pk() <> "" And pk() <> "step"
                    pos += 1
                End While
                Dim lim = String.Join(" ", tk.GetRange(i0, pos - i0))
                ' This consumes step when present, and otherwise only moves pos past the end. The
                ' step must be a constant, because its sign picks <= or >= below.
                If nx() = "step" Then st = valor_const()
                for_indice += 1
                Dim b = "__for" & for_indice
                rotulo(b)
                avalia(v & If(st < 0, " >= (", " <= (") & lim & ")", Sub() salto(b & "_f", True))
                blocos.Add({"for", b, v, linha_n, st})
            Case "next"
                Dim b = fecha("for", t)
                ' The variable after next is optional, but when given it must match the for.
                If pos < tk.Count AndAlso nx() <> b(2) Then erro("next " & tk(pos - 1) & " nao fecha for " & b(2))
                ' The increment is compiled by reparsing the text "v = v + (step)" as an ordinary
                ' statement.
                avalia(b(2) & " = " & b(2) & " + (" & b(4) & ")", AddressOf comando)
                fim_laco(b)
            Case "do"
                do_indice += 1
                Dim b = "__do" & do_indice
                rotulo(b)
                ' Testing at the top: do while leaves when the condition is zero, and do until
                ' leaves when it is nonzero.
                If pos < tk.Count Then condicao(b & "_f", True)
                blocos.Add({"do", b, "", linha_n})
            Case "loop"
                Dim b = fecha("do", t)
                ' Testing at the bottom: loop while jumps back when nonzero, and loop until when
                ' zero. A plain loop always jumps back.
                If pos < tk.Count Then condicao(b(1), False) : rotulo(b(1) & "_f") Else fim_laco(b)
            Case "while"
                while_indice += 1
                Dim b = "__wh" & while_indice
                rotulo(b)
                salto(b & "_f", True)
                blocos.Add({"while", b, "", linha_n})
            Case "wend"
                fim_laco(fecha("while", t))
            Case "select"
                espera("case")
                select_indice += 1
                expressao()
                ' The selector stays on the stack, so nested expressions can reuse d1 and each
                ' case reloads it from (sp).
                adc_meta(_copyesp, "l", "d1", "", "")
                blocos.Add({"select", "__sel" & select_indice, "0", linha_n})
            Case "case"
                Dim b = topo("select", t)
                ' Every case after the first ends the previous body with a jump to _f. The label
                ' placed here is where the previous case's tests jump when none matched. The first
                ' case's _0 is never targeted.
                If b(2) > 0 Then pula(b(1) & "_f")
                rotulo(b(1) & "_" & b(2))
                b(2) += 1
                If pk() = "else" Then
                    nx()
                Else
                    adc_meta(_copy, "l", "(sp)", "", "d1")
                    Do
                        ' Each constant in the list jumps to the body label _cN on equality. Only
                        ' when all of them fail does the jump to the next case label below run.
                        adc_meta(_jmpeq, "l", "d1", imed(valor_const()), b(1) & "_c" & b(2))
                    Loop While pk() = "," AndAlso nx() = ","
                    pula(b(1) & "_" & b(2))
                    rotulo(b(1) & "_c" & b(2))
                End If
            Case "_asm"
                espera("(")
                Dim s = nx()
                If Not s.StartsWith("""") Then erro("texto esperado")
                espera(")")
                adc_meta(_incasm, "", s.Trim(""""c), "", "")
            Case Else
                ' Inside an enum every statement is a member, so labels, calls and assignments are
                ' not recognized until end enum.
                If flag_enum_dec Then
                    If pk() = "=" Then
                        nx()
                        enum_v = valor_const()
                    End If
                    define_const(t, enum_v, lista_var_enum)
                    enum_v += 1
                ElseIf pk() = ":" Then
                    nx()
                    declara(t, lista_labels)
                    rotulo(t)
                ElseIf assinatura.ContainsKey(t) Then
                    chamada(t, False)
                Else
                    atribuicao(t)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Locals are checked only against names already declared, and they are recorded only in
    ''' locais.
    ''' </summary>
    Sub declara_local(n As String, tp As String, op As Integer, d As Integer)
        declara(n, Nothing)
        locais(n) = tp
        adc_meta(op, tam(tp), n, d, "")
    End Sub

    ' sub ou function (com corpo, ou so declarada com declare): parametros de 4 bytes na pilha, o primeiro mais fundo
    Sub corpo(t As String)
        If t <> "sub" And t <> "function" Then erro("esperado sub ou function")
        If blocos.Count > 0 Then erro(t & " dentro de outro bloco")
        Dim n = nx(), ps As New List(Of String())
        ' A name first given by declare is taken out of declarados instead of being declared
        ' again. A second declare of the same name fails as a duplicate.
        If flag_declare OrElse Not declarados.Remove(n) Then declara(n, If(t = "sub", lista_sub, lista_func))
        espera("(")
        While pk() <> ")" And pk() <> ""
            If ps.Count > 0 Then espera(",")
            Dim r = pk() = "byref"
            If r Then nx()
            ' Each parameter is stored as name, type and "r" or "v".
            ps.Add({nx(), le_tipo(), If(r, "r", "v")})
        End While
        espera(")")
        assinatura(n) = String.Concat(ps.Select(Function(p) p(2)))
        retorno(n) = If(t = "function", le_tipo(), "")
        If flag_declare Then
            declarados.Add(n)
            Return
        End If
        in_sub = t = "sub"
        in_func = Not in_sub
        local_stack_alloc = 0
        adc_meta(_dec_func, "", n, "", "")
        adc_meta(_stack_alloc, "", "#0", "", "")
        ' Element 2 keeps the meta index of the _stack_alloc placeholder so that end sub can patch
        ' it.
        blocos.Add({t, n, meta_op.Count - 1, linha_n})
        For i = 0 To ps.Count - 1
            ' After link, 8(a6) holds the last argument pushed, and earlier arguments lie 4 bytes
            ' deeper each.
            Dim d = 8 + 4 * (ps.Count - 1 - i)
            ' A by-value byte or word sits in the low-order end of its 4-byte big-endian slot. For
            ' (a as byte, b as word), a is at 12+3 = 15 and b at 8+2 = 10. A byref slot holds the
            ' pointer.
            declara_local(ps(i)(0), ps(i)(1), If(ps(i)(2) = "r", _dec_local_r, _dec_local_v), If(ps(i)(2) = "r", d, d + 4 - bytes(ps(i)(1))))
        Next
    End Sub

    ' os registradores em uso sao guardados; os argumentos vao na pilha; o resultado volta em d0
    Function chamada(n As String, em_expressao As Boolean) As String
        ' k is the first free register: d1 to d(k-1) hold the caller's partial results and are
        ' saved with movem.
        Dim k = reg_indice, sig = assinatura(n)
        If em_expressao And retorno(n) = "" Then erro("sub nao retorna valor: " & n)
        If k > 1 Then adc_meta(_backup, "l", "d1-" & rg(k - 1), "", "")
        espera("(")
        Dim np = 0
        While pk() <> ")" And pk() <> ""
            If np > 0 Then espera(",")
            If np < sig.Length AndAlso sig(np) = "r" Then
                Dim v = nx()
                ' A byref argument must be exactly one scalar global or local name, followed by a
                ' comma or closing parenthesis.
                If Not (locais.ContainsKey(v) OrElse tipos.ContainsKey(v) AndAlso Not matriz.ContainsKey(v)) Or pk() <> "," And pk() <> ")" Then erro("byref exige uma variavel")
                adc_meta(_lv_pointer, "l", v, "", rg(k))
            Else
                expressao()
            End If
            ' Each argument is built in rg(k) and pushed, and the register stack is reset to k for
            ' the next one.
            adc_meta(_copyesp, "l", rg(k), "", "")
            reg_indice = k
            np += 1
        End While
        espera(")")
        ' Arguments beyond the signature are parsed as values, so the count check here is what
        ' rejects them.
        If np <> sig.Length Then erro("numero de argumentos errado em " & n)
        adc_meta(_call, "", n, "", "")
        ' The caller pops the arguments.
        If np > 0 Then adc_meta(_stack_dealoc, "", "#" & 4 * np, "", "")
        If k > 1 Then adc_meta(_backdown, "l", "d1-" & rg(k - 1), "", "")
        If retorno(n) = "" Then Return ""
        ' The result is moved from d0 into rg(k) after the restore, extended by the return type.
        ' In x = a + f(b), a stays in d1, b is pushed from d2 and the result lands in d2.
        Return carrega_tipo(retorno(n), "d0")
    End Function

    Sub rotulo(l As String)
        adc_meta(_label, "", l, "", "")
    End Sub

    Sub pula(l As String)
        adc_meta(_jump, "", l, "", "")
    End Sub

    ' avalia a condicao e salta para l quando ela e zero (ou quando nao e)
    Sub salto(l As String, se_zero As Boolean)
        reg_indice = 1
        expressao()
        ' When se_zero is true this becomes cmp.l #0,d1 then beq; otherwise it is tst.l d1 then
        ' bne.
        adc_meta(If(se_zero, _jmpeq, _jmpdfz), "l", "d1", If(se_zero, "#0", ""), l)
    End Sub

    Sub condicao(l As String, sair As Boolean)
        Dim w = nx()
        If w <> "while" And w <> "until" Then erro("esperado while ou until")
        ' The jump happens on zero exactly when "while" matches sair, so do while and loop until
        ' take opposite branches.
        salto(l, (w = "while") = sair)
    End Sub

    ' volta ao inicio do laco; o rotulo _f e a saida
    Sub fim_laco(b As String())
        pula(b(1))
        rotulo(b(1) & "_f")
    End Sub

    Function topo(t As String, palavra As String) As String()
        ' Only the innermost block can be continued or closed, so crossed blocks such as for
        ' inside if closed by end if are rejected.
        If blocos.Count = 0 OrElse blocos.Last()(0) <> t Then erro(palavra & " sem " & t)
        Return blocos.Last()
    End Function

    Function fecha(t As String, palavra As String) As String()
        fecha = topo(t, palavra)
        blocos.RemoveAt(blocos.Count - 1)
    End Function

    ' compila um texto gerado pelo proprio compilador (condicao e passo do for)
    Sub avalia(texto As String, acao As Action)
        ' Saving and restoring tk and pos lets the statement being parsed continue after the
        ' generated text is compiled; acao is salto or comando.
        Dim tk0 = tk, p0 = pos
        tk = tokens(texto)
        pos = 0
        acao()
        tk = tk0
        pos = p0
    End Sub

    ' gera o assembly somente a partir da meta: inicio, programa principal, parada, corpos e dados, equ
    Sub gera_programa()
        Dim nl = vbNewLine, sb As New Text.StringBuilder, linha_asm = 0, mapa = "", ram_fim = "", n = meta_op.Count
        Dim o = Sub(s As String)
                    sb.Append(s & nl)
                    linha_asm += Split(s, nl).Length
                End Sub
        ' Section 3 holds variable and constant equates. Section 2 holds routine bodies, from a
        ' header, or the source comment just before it, through _retd, plus ROM data. Section 1
        ' holds the main program.
        Dim sec(n) As Integer, corpo = False
        For i = 0 To n - 1
            ' And binds tighter than Or, and AndAlso checks i + 1 < n before meta_op(i + 1) is
            ' read.
            If meta_op(i) = _dec_func Or meta_op(i) = _comment And i + 1 < n AndAlso meta_op(i + 1) = _dec_func Then corpo = True
            sec(i) = If(meta_op(i) = _dec_var Or meta_op(i) = _dec_const, 3, If(corpo Or meta_op(i) = _incfile Or meta_op(i) = _constdec, 2, 1))
            If meta_op(i) = _retd Then corpo = False
        Next
        If generate_vector_table Then
            o("    dc.l $" & Hex(ponteiro_stack) & ",__inicio")
            o("    dcb.l 62,__rte")
        End If
        ' At startup sp is set and RAM from Ponteiro_Ram up to __ram_fim is cleared one word at a
        ' time. dbra needs the word count minus one.
        o("__inicio:" & nl & "    move.l #$" & Hex(ponteiro_stack) & ",sp" & nl & "    lea $" & Hex(Ponteiro_Ram) & ",a0")
        o("    move.w #(__ram_fim-$" & Hex(Ponteiro_Ram) & ")/2-1,d0" & nl & "__limpa:" & nl & "    clr.w (a0)+" & nl & "    dbra d0,__limpa")
        o("    move.l #__ram_fim,ram_pointer")
        For pass = 1 To 3
            For i = 0 To n - 1
                If sec(i) <> pass Then Continue For
                ' The source map pairs each source line with the number of the next assembly line,
                ' counted by o. This happens only when the comment's statement produced code in
                ' the same section.
                If meta_op(i) = _comment AndAlso i + 1 < n AndAlso meta_op(i + 1) <> _comment AndAlso sec(i + 1) = pass Then mapa &= meta_p2(i) & " " & (linha_asm + 1) & nl
                If meta_op(i) = _dec_var Then ram_fim = meta_re(i)
                Dim e = traduz(i)
                If e <> "" Then o(e)
            Next
            If pass = 1 Then o("__fim:" & nl & "    stop #$2700" & nl & "    bra __fim")
            ' The multiply helper is emitted only when a signed multiply was compiled. It forms
            ' the low 32 bits from three 16-bit mulu products and writes the result at 20(sp),
            ' past 16 saved bytes and the return address, into the slot of the operand pushed
            ' last.
            If pass = 2 And meta_op.Contains(_smult) Then o(rotina("__mul32:|movem.l d0-d3,-(sp)|movem.l 20(sp),d1-d2|move.l d1,d0|mulu.w d2,d0|move.l d1,d3|swap d3|mulu.w d2,d3|swap d2|mulu.w d1,d2|add.w d3,d2|swap d2|clr.w d2|add.l d2,d0|move.l d0,20(sp)|movem.l (sp)+,d0-d3|rts"))
            ' Divide and modulo work on magnitudes by 32 shift-subtract steps. Bit 0 of d4 negates
            ' the quotient when the signs differ; bit 1 negates the remainder when the dividend
            ' was negative. The remainder goes to 24(sp) and the quotient to 28(sp), which the
            ' caller pops according to the op.
            If pass = 2 And (meta_op.Contains(_sdiv) Or meta_s.Where(Function(s, i) s = "l" And meta_op(i) = _mod).Any) Then
                o(rotina("__div32:|movem.l d0-d4,-(sp)|movem.l 24(sp),d1-d2|moveq #0,d4|tst.l d1|bpl.s __dv1|neg.l d1|moveq #3,d4|__dv1:|tst.l d2|bpl.s __dv2|neg.l d2|eori.b #1,d4|__dv2:|moveq #0,d0|moveq #31,d3|__dv3:|add.l d1,d1|addx.l d0,d0|cmp.l d2,d0|bcs.s __dv4|sub.l d2,d0|addq.l #1,d1|__dv4:|dbra d3,__dv3|btst #0,d4|beq.s __dv5|neg.l d1|__dv5:|btst #1,d4|beq.s __dv6|neg.l d0|__dv6:|movem.l d0-d1,24(sp)|movem.l (sp)+,d0-d4|rts"))
            End If
            If pass = 2 And generate_vector_table Then o("__rte:" & nl & "    rte")
        Next
        ' The end of the last variable is rounded up to even, so the word-wise clear covers every
        ' byte.
        o("__ram_fim equ (" & ram_fim & "+1)&-2")
        Program = sb.ToString
        Module1.source_map = mapa
    End Sub

    Function rotina(s As String) As String
        ' Splits the helper text on "|"; labels, which end in ':', stay at column 0 and
        ' instructions are indented.
        Return String.Join(vbNewLine, Split(s, "|").Select(Function(l) If(l.EndsWith(":"), l, "    " & l)))
    End Function

    ''' <summary>
    ''' Maps each local to its a6 offset as its declaration entry is translated, and is cleared at
    ''' each routine header. Only entries that follow a header inside its section resolve as locals.
    ''' </summary>
    Dim loc As New Dictionary(Of String, String)

    Function opnd(x As String, ByRef pre As String) As String
        ' Immediates are re-evaluated through get_const.
        If x.StartsWith("#") Then Return "#" & get_const(x)
        Dim m = Text.RegularExpressions.Regex.Match(x, "^(\w+)\((d\d)\)$")
        ' An element such as t(d1) becomes lea t,a0 placed in pre, then 0(a0,d1.l); pre collects
        ' setup instructions that precede the main one.
        If m.Success Then
            pre &= "    lea " & opnd(m.Groups(1).Value, pre) & ",a0" & vbNewLine
            Return "0(a0," & m.Groups(2).Value & ".l)"
        End If
        If Not loc.ContainsKey(x) Then Return x
        ' A by-value local is addressed from a6. A byref local first loads its pointer into a0 and
        ' is then used through (a0).
        If Not lista_byref.Contains(x) Then Return loc(x) & "(a6)"
        pre &= "    movea.l " & loc(x) & "(a6),a0" & vbNewLine
        Return "(a0)"
    End Function

    Function traduz(i As Integer) As String
        Dim op = meta_op(i), s = "." & meta_s(i), x = meta_p1(i), y = meta_p2(i), r = meta_re(i), pre = "", nl = vbNewLine + "    "
        ' These operations carry names, offsets or values instead of operands, so they skip
        ' operand resolution.
        If Array.IndexOf({_comment, _dec_func, _label, _jump, _call, _dec_local_v, _dec_local_r, _dec_const, _dec_var, _incasm, _incfile, _constdec}, op) < 0 Then
            x = opnd(x, pre)
            y = opnd(y, pre)
            r = opnd(r, pre)
        End If
        ' scc sets a byte to 0 or $FF; extending it to a long gives 0 or -1, the value used for
        ' comparison results.
        Dim e = "", ext = nl & "ext.w " & r & nl & "ext.l " & r
        Select Case op
            Case _comment : Return "; " & x
            Case _ret : e = "rts"
            Case _retd : e = "unlk a6" & nl & "rts"
            Case _dec_func
                loc.Clear()
                lista_byref.Clear()
                Return x & ":"
            Case _label : Return x & ":"
            Case _jump : e = If(compile_relative_pc, "bra ", "jmp ") & x
            Case _call : e = If(compile_relative_pc, "bsr ", "jsr ") & x
            Case _lv_pointer : e = "lea " & x & ",a0" & nl & "move.l a0," & r
            ' Reserves the local size patched in by end sub.
            Case _stack_alloc : e = "link a6,#-" & get_const(meta_p1(i))
            ' lea moves sp without touching the condition codes.
            Case _stack_dealoc : e = "lea " & get_const(meta_p1(i)) & "(sp),sp"
            Case _backup : e = "movem.l " & x & ",-(sp)"
            Case _backdown : e = "movem.l (sp)+," & x
            ' Works through d0, because bset and bclr on a data register reach all 32 bits while
            ' on memory they reach a single byte.
            Case _setb, _clrb : e = "move" & s & " " & x & ",d0" & nl & If(op = _setb, "bset ", "bclr ") & y & ",d0" & nl & "move" & s & " d0," & x
            ' btst sets Z when the bit is clear, so sne gives $FF when the bit is set.
            Case _isbit_s : e = "btst " & y & "," & x & nl & "sne " & r & ext
            Case _dec_local_v, _dec_local_r
                loc(x) = y
                If op = _dec_local_r Then lista_byref.Add(x)
                Return ""
            Case _dec_const : Return x & " equ " & get_const(y)
            Case _dec_var : Return x & " equ " & y
            ' Zero-extension masks off the upper bits after a byte or word move; a long needs no
            ' mask.
            Case _copyext : e = "move" & s & " " & x & "," & r & If(s = ".l", "", nl & "and.l #$" & If(s = ".b", "FF", "FFFF") & "," & r)
            Case _scopyext : e = "move" & s & " " & x & "," & r & If(s = ".b", nl & "ext.w " & r, "") & nl & "ext.l " & r
            Case _incasm
                ' An asm_to_inc(N) placeholder is replaced by stored block N; any other text is
                ' emitted as it is.
                If x.StartsWith("asm_to_inc(") Then Return asm_to_inc(CInt(x.Substring(11).TrimEnd(")"c))).TrimEnd
                Return x
            Case _copy : e = "move" & s & " " & x & "," & r
            Case _copyesp : e = "move.l " & x & ",-(sp)"
            Case _jmpdfz : e = "tst.l " & x & nl & "bne " & r
            Case _jmpeq : e = "cmp.l " & y & "," & x & nl & "beq " & r
            ' cmp.l y,x compares x with y. The condition list is indexed by op - _isnot, so it
            ' follows the numeric order of the codes from _isnot to _isgts.
            Case _isnot To _isgts : e = If(op = _isnot, "tst.l " & x, "cmp.l " & y & "," & x) & nl & "s" & Split("eq ne eq ls cc cs hi le ge lt gt")(op - _isnot) & " " & r & ext
            Case _neg, _inv : e = If(op = _neg, "neg.l ", "not.l ") & x
            ' mulu.w gives the full 32-bit product of the low words; op_bin chooses it only for
            ' unsigned operands.
            Case _mult : e = "mulu.w " & y & "," & x
            Case _div, _sdiv, _mod
                If s = ".l" Or op = _sdiv Then
                    ' Operands are pushed divisor first and dividend last. A signed divide skips
                    ' the remainder slot and pops the quotient; modulo pops the remainder and
                    ' skips the quotient.
                    e = "move.l " & y & ",-(sp)" & nl & "move.l " & x & ",-(sp)" & nl & "jsr __div32" & nl & If(op = _sdiv, "addq.l #4,sp" & nl & "move.l (sp)+," & x, "move.l (sp)+," & x & nl & "addq.l #4,sp")
                Else
                    ' divu.w leaves the quotient in the low word and the remainder in the high
                    ' word; mod swaps them, and the mask keeps only the chosen half.
                    e = "divu.w " & y & "," & x & If(op = _mod, nl & "swap " & x, "") & nl & "and.l #$FFFF," & x
                End If
            Case _smult : e = "move.l " & y & ",-(sp)" & nl & "move.l " & x & ",-(sp)" & nl & "jsr __mul32" & nl & "move.l (sp)+," & x & nl & "addq.l #4,sp"
            ' even after the included data keeps whatever follows at an even address.
            Case _incfile : Return x & ":" & nl & "incbin """ & y & """" & nl & "even"
            Case _constdec : Return x & ":" & nl & "dc" & s & " " & y & nl & "even"
            ' The mnemonic list is indexed by op - _add, so it follows the numeric order of those
            ' codes; only ops not handled above reach it.
            Case Else : e = Split("add sub mul smul div sdiv mod asl lsl asr lsr and or eor")(op - _add) & ".l " & y & "," & x
        End Select
        Return pre & "    " & e
    End Function
End Module
