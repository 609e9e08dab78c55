' Supports MyParser's translation of basic_source by defining numeric codes for its meta
' operations and providing helpers around them. adc_meta appends one record across five parallel
' MyParser lists, clr_meta empties them together, and meta_paraString turns the recorded sequence
' back into text by using each code as an index into a name table. The other helpers prepare or
' inspect input and state. get_asm_block lifts inline assembly blocks out of basic_source,
' format_text_to_gp strips accents, and get_const parses immediate literals. zera_indices resets
' parser state, and e_identificador_declarado looks up declared names.
Imports System.Text.RegularExpressions

Module Module2
    '     *******************REGISTER META CALLS*********************
    Public Const _comment As Integer = 0

    ''' <summary>
    ''' Each code from _comment (0) to _constdec (54) is also the index of its name in op_strs
    ''' inside meta_paraString, so adding or renumbering a code means editing that table at the same
    ''' position.
    ''' </summary>
    Public Const _ret As Integer = 1
    Public Const _retd As Integer = 2
    Public Const _dec_func As Integer = 3
    Public Const _label As Integer = 4
    Public Const _jump As Integer = 5
    Public Const _call As Integer = 6
    Public Const _lv_pointer As Integer = 7

    Public Const _stack_alloc As Integer = 8
    Public Const _stack_dealoc As Integer = 9
    Public Const _backup As Integer = 10
    Public Const _backdown As Integer = 11

    Public Const _setb As Integer = 12
    Public Const _clrb As Integer = 13
    Public Const _isbit_s As Integer = 14

    Public Const _dec_local_v As Integer = 15
    Public Const _dec_local_r As Integer = 16
    Public Const _dec_const As Integer = 17
    Public Const _dec_var As Integer = 18

    Public Const _copyext As Integer = 19
    Public Const _incasm As Integer = 20
    Public Const _copy As Integer = 21
    Public Const _copyesp As Integer = 22
    Public Const _jmpdfz As Integer = 23

    Public Const _isnot As Integer = 24
    Public Const _isdf As Integer = 25

    Public Const _iseq As Integer = 26
    Public Const _isleq As Integer = 27
    Public Const _isgeq As Integer = 28
    Public Const _islt As Integer = 29
    Public Const _isgt As Integer = 30

    Public Const _isleqs As Integer = 31
    Public Const _isgeqs As Integer = 32
    Public Const _islts As Integer = 33
    Public Const _isgts As Integer = 34

    Public Const _jmpeq As Integer = 35

    Public Const _neg As Integer = 36
    Public Const _inv As Integer = 37

    Public Const _add As Integer = 38
    Public Const _sub As Integer = 39
    Public Const _mult As Integer = 40
    Public Const _smult As Integer = 41
    Public Const _div As Integer = 42
    Public Const _sdiv As Integer = 43
    Public Const _mod As Integer = 44


    Public Const _sshiftl As Integer = 45
    Public Const _shiftl As Integer = 46
    Public Const _sshiftr As Integer = 47
    Public Const _shiftr As Integer = 48

    Public Const _and As Integer = 49
    Public Const _or As Integer = 50
    Public Const _xor As Integer = 51

    Public Const _scopyext As Integer = 52
    Public Const _incfile As Integer = 53
    Public Const _constdec As Integer = 54

    ''' <summary>
    ''' Records one meta operation by appending to all five lists; entry k of every list belongs to
    ''' the same record, so the lists stay aligned only if they grow here and are emptied through
    ''' clr_meta.
    ''' </summary>
    Public Sub adc_meta(ByVal op As Integer, ByVal s As String, ByVal p1 As String, ByVal p2 As String, ByVal re As String)
        MyParser.meta_op.Add(op)
        MyParser.meta_s.Add(s)
        MyParser.meta_p1.Add(p1)
        MyParser.meta_p2.Add(p2)
        MyParser.meta_re.Add(re)
    End Sub
    ''' <summary>
    ''' Empties all five record lists together so their counts remain equal.
    ''' </summary>
    Public Sub clr_meta()
        MyParser.meta_op.Clear()
        MyParser.meta_s.Clear()
        MyParser.meta_p1.Clear()
        MyParser.meta_p2.Clear()
        MyParser.meta_re.Clear()
    End Sub
    ''' <summary>
    ''' Replaces each listed accented letter, and the marks ª and º, with a plain ASCII letter by
    ''' pairing par1(i) with par2(i); for example "ação" becomes "acao". Characters not in par1 pass
    ''' through unchanged.
    ''' </summary>
    Public Function format_text_to_gp(ByVal str As String) As String

        Dim par1 As String() = {"ç", "Ç", "á", "é", "í", "ó", "ú", "ý", "Á", "É", "Í", "Ó",
                            "Ú", "Ý", "à", "è", "ì", "ò", "ù", "À", "È", "Ì",
                            "Ò", "Ù", "ã", "õ", "ñ", "ä", "ë", "ï", "ö", "ü",
                            "ÿ", "Ä", "Ë", "Ï", "Ö", "Ü", "Ã", "Õ", "Ñ", "â",
                            "ê", "î", "ô", "û", "Â", "Ê", "Î", "Ô", "Û", "ª", "º"}
        ' Must keep the same length and order as par1, since the loop indexes both arrays with one
        ' counter.
        Dim par2 As String() = {"c", "C", "a", "e", "i", "o", "u", "y", "A", "E", "I", "O",
                            "U", "Y", "a", "e", "i", "o", "u", "A", "E", "I",
                            "O", "U", "a", "o", "n", "a", "e", "i", "o", "u",
                            "y", "A", "E", "I", "O", "U", "A", "O", "N", "a",
                            "e", "i", "o", "u", "A", "E", "I", "O", "U", "a", "o"}

        Dim int As Integer

        For int = 0 To par1.Length - 1

            str = str.Replace(par1(int), par2(int))
        Next

        Return str
    End Function
    ''' <summary>
    ''' Parses an immediate literal that starts with '#': decimal, '%' binary or '$' hex, each
    ''' optionally wrapped as '(-...)' for a negative value. The first pattern that matches the
    ''' whole string decides the base and the substring offsets.
    ''' </summary>
    Public Function get_const(ByVal str As String) As Long

        Dim exp_t1 As Regex = New Regex("^[#][0-9]+$",
        RegexOptions.IgnorePatternWhitespace)

        Dim exp_t2 As Regex = New Regex("^[#][%][0-1]+$",
        RegexOptions.IgnorePatternWhitespace)

        Dim exp_t3 As Regex = New Regex("^[#][$][0-9a-fA-F]+$",
        RegexOptions.IgnorePatternWhitespace)

        Dim exp_t4 As Regex = New Regex("^[#][(][-][0-9]+[)]$",
        RegexOptions.IgnorePatternWhitespace)

        Dim exp_t5 As Regex = New Regex("^[#][(][-][%][0-1]+[)]$",
        RegexOptions.IgnorePatternWhitespace)

        Dim exp_t6 As Regex = New Regex("^[#][(][-][$][0-9a-fA-F]+[)]$",
        RegexOptions.IgnorePatternWhitespace)

        ' Example: "#42" drops the '#' and returns 42.
        If exp_t1.IsMatch(str) Then
            Return Convert.ToInt32(str.Substring(1))
        End If

        If exp_t2.IsMatch(str) Then
            Return Convert.ToInt32(str.Substring(2), 2)
        End If

        ' Example: "#$1F" drops two characters and returns 31; eight hex digits are read as a
        ' 32-bit two's complement pattern, so "#$FFFFFFFF" yields -1.
        If exp_t3.IsMatch(str) Then
            Return Convert.ToInt32(str.Substring(2), 16)
        End If

        ' The minus sign stays inside the substring, so "#(-12)" reads "-12" directly and needs no
        ' negation.
        If exp_t4.IsMatch(str) Then
            Return Convert.ToInt32(str.Substring(2, str.LastIndexOf(")") - 2))
        End If

        ' For "#(-%101)" the digits start at index 4 and end before ')' at index 7, giving "101" =
        ' 5, which is then negated to -5.
        If exp_t5.IsMatch(str) Then
            Return Convert.ToInt32(str.Substring(4, str.LastIndexOf(")") - 4), 2) * -1
        End If

        If exp_t6.IsMatch(str) Then
            Return Convert.ToInt32(str.Substring(4, str.LastIndexOf(")") - 4), 16) * -1
        End If

        ' Any string that fits none of the six patterns, including an empty one, returns this
        ' fixed value instead of throwing.
        Return 888888888888
    End Function

    ''' <summary>
    ''' Moves each block between an '_asm_block #__' line and a '__# _asm_block_end' line out of
    ''' basic_source into MyParser.asm_to_inc, leaving a placeholder call in its place. Returns
    ''' False without rewriting basic_source when a start marker appears inside an open block or an
    ''' end marker has no start.
    ''' </summary>
    Public Function get_asm_block() As Boolean

        Dim lines As String() = Split(MyParser.basic_source, vbNewLine)
        Dim asm_all As String = ""
        Dim in_asm As Boolean = False

        For i As Integer = 0 To UBound(lines) Step 1
            Dim str_src As String = ""
            ' Markers are searched for only in the text before an apostrophe, so a commented-out
            ' marker is ignored, while the collected block keeps the full original line.
            If lines(i).Contains("'") Then
                str_src = lines(i).Substring(0, lines(i).IndexOf("'"))
            Else
                str_src = lines(i)
            End If

            ' This test runs before the marker checks, so the start-marker line is not collected
            ' (in_asm is still False at that point), and the end-marker line is kept out by the
            ' Contains test.
            If in_asm = True Then

                If Not str_src.ToLower.Contains("__# _asm_block_end") Then
                    asm_all &= lines(i) & vbNewLine
                    lines(i) = ""
                End If
            End If

            If str_src.ToLower.Contains("_asm_block #__") Then
                lines(i) = ""

                If in_asm = True Then
                    Return False
                End If
                asm_all = ""

                in_asm = True
            ElseIf str_src.ToLower.Contains("__# _asm_block_end") Then
                lines(i) = ""

                If in_asm = True Then
                    MyParser.asm_to_inc.Add(asm_all)
                    ' The end line becomes an empty line followed by _asm("asm_to_inc(n)"), where
                    ' n is the new block's index in asm_to_inc; the first block gives
                    ' asm_to_inc(0).
                    lines(i) &= vbNewLine & "_asm(" & Chr(34) & "asm_to_inc(" & Convert.ToString(MyParser.asm_to_inc.Count - 1) & ")" & Chr(34) & ")"

                Else
                    Return False
                End If

                in_asm = False

            End If

        Next

        ' Rebuilds the source from the edited lines; every line, including the last, gets a
        ' trailing newline.
        MyParser.basic_source = ""
        For i As Integer = 0 To UBound(lines) Step 1
            MyParser.basic_source &= lines(i) & vbNewLine
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns the parser's counters, flags and pending strings to their starting values and
    ''' empties lista_byref, so nothing set during earlier parsing carries into the next run.
    ''' </summary>
    Public Sub zera_indices()

        MyParser.in_sub = False
        MyParser.in_func = False
        MyParser.sub_can = False
        MyParser.for_indice = 0
        MyParser.for_att = 0

        MyParser.do_indice = 0
        MyParser.do_att = 0

        MyParser.while_indice = 0
        MyParser.while_att = 0

        MyParser.reg_indice = 0
        MyParser.idx_write = False
        MyParser.idx_index = 0

        MyParser.cmp_indice = 0

        MyParser.if_indice = 0
        MyParser.flag_declare = False
        MyParser.flag_enum_dec = False
        MyParser.if_bck_final_label = ""
        MyParser.flag_m_var = False
        MyParser.actual_statement_size = ""
        MyParser.get_var_size = False
        MyParser.var_size_t = ""
        MyParser.params_passed = 0

        MyParser.in_select = False
        MyParser.select_indice = 0
        MyParser.select_bck_final_label = ""

        MyParser.matriz_dec_size_str = ""
        MyParser.matriz_args_passed = 0
        MyParser.matriz_index = 0

        MyParser.sys_func = ""
        MyParser.sys_func_flag = False

        MyParser.local_stack_alloc = 0

        MyParser.signed_ = False

        MyParser.crash_counter = 0

        MyParser.accessed_var_type = ""
        MyParser.addr_get_flag = False

        MyParser.lista_byref.Clear()
        MyParser.flag_bitwise = False
    End Sub
    ''' <summary>
    ''' Returns True if str appears in any of the six lista_* collections, compared
    ''' case-insensitively under the current culture; the first collection that contains it ends the
    ''' search.
    ''' </summary>
    Public Function e_identificador_declarado(ByVal str As String) As Boolean

        If MyParser.lista_func.Contains(str, StringComparer.CurrentCultureIgnoreCase) Then
            Return True
        End If

        If MyParser.lista_sub.Contains(str, StringComparer.CurrentCultureIgnoreCase) Then
            Return True
        End If

        If MyParser.lista_var.Contains(str, StringComparer.CurrentCultureIgnoreCase) Then
            Return True
        End If

        If MyParser.lista_labels.Contains(str, StringComparer.CurrentCultureIgnoreCase) Then
            Return True
        End If

        If MyParser.lista_enum.Contains(str, StringComparer.CurrentCultureIgnoreCase) Then
            Return True
        End If

        If MyParser.lista_var_enum.Contains(str, StringComparer.CurrentCultureIgnoreCase) Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Renders the recorded meta operations as text, one line per record in the form name.s  p1 ,
    ''' p2 / re. The name is looked up in op_strs by the record's numeric code, so each code must
    ''' lie between 0 and 54.
    ''' </summary>
    Public Function meta_paraString() As String

        Dim str As String = ""
        ' Position k holds the printed name for code k; for example, _add = 38 prints "add", and
        ' code 0 (_comment) prints ";".
        Dim op_strs As String() = {";", "ret", "retd", "dec_func", "label", "jump", "call", "lv_pointer",
                                    "stack_alloc", "stack_dealloc", "backup", "backdown", "setb", "clrb", "isBit_S",
                                    "dec_local_v", "dec_local_r",
                                    "dec_const",
                                    "dec_var",
                                    "copyext", "incasm", "copy", "copy_esp",
                                    "jmpdfz",
                                    "isnot", "isdf",
                                    "iseq", "isleq", "isgeq", "islt", "isgt",
                                    "isleqs", "isgeqs", "islts", "isgts",
                                    "jmpeq",
                                    "neg", "inv",
                                    "add", "sub", "mult", "smult", "div", "sdiv", "mod",
                                    "sshiftl", "shiftl", "sshiftr", "shiftr",
                                    "and", "or", "xor",
                                    "scopy_ext", "incfile", "const_dec"}
        Dim int As Integer
        For int = 0 To MyParser.meta_op.Count - 1 Step 1
            str &= op_strs(MyParser.meta_op(int)) & "." & MyParser.meta_s(int) & "  " & MyParser.meta_p1(int) & " , " & MyParser.meta_p2(int) & " / " & MyParser.meta_re(int) & vbNewLine
        Next

        Return str
    End Function

End Module
