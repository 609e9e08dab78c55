Public Class CompilerTests
    ReadOnly TEMP As String = Path.Combine(Path.GetTempPath(), "nextbasic32655842542") & "/"

    <Fact>
    Sub Ajuda()
        Dim s = Run("mono", "NEXTBasic30.exe -? -x")
        Assert.Contains("-oa O compilador exporta", s)
        Assert.Equal(0, Codigo)
    End Sub

    <Fact>
    Sub Enderecos_de_ram_e_stack()
        Dim s = Compila("dim x as word" & vbLf & "x = 1", "-rA00000 -sA0FFFF")
        Assert.Contains("Endereco de inicio do Stack Pointer: 0xA0FFFF", s)
        Dim asm = File.ReadAllText(Pasta & "/p.s")
        Assert.Contains("move.l #$A0FFFE,sp", asm)
        Assert.Contains("x equ $A00004", asm)
    End Sub

    <Fact>
    Sub Vector_table()
        Executa("dim x as word" & vbLf & "x = 7", "-r800000 -s80FFF0 -v")
        Assert.StartsWith("    dc.l $80FFF0,__inicio" & vbCrLf & "    dcb.l 62,__rte", File.ReadAllText(Pasta & "/p.s"))
        Assert.Equal(7, V("x"))
    End Sub

    <Fact>
    Sub Auto_declaracao()
        Assert.Contains("Erro na linha 2: variavel nao declarada: y", Compila("y = 5"))
        Assert.Equal(1, Codigo)
        Executa("y = 5" & vbLf & "y = y - 7", "-r800000 -s80FFF0 -a")
        Assert.Equal(-2, CShort(V("y") - 65536))
        Assert.Contains("Alerta na linha 2: variavel y declarada automaticamente como integer", Compila("y = 5", "-a"))
        Assert.Contains("Alertas: 1", Compila("y = 5", "-a"))
    End Sub

    <Fact>
    Sub Exporta_meta()
        Compila("dim x as word" & vbLf & "x = 2", "-oa")
        Assert.Contains("copy.w  d1 ,  / x", File.ReadAllText(TEMP & "sf.m"))
        Assert.Contains("; x = 2", File.ReadAllText(TEMP & "basic_main.asm"))
        Assert.Contains("x = 2", File.ReadAllText(TEMP & "sf.b"))
        Dim mapa = File.ReadAllLines(TEMP & "src.map")
        Assert.Equal("3 " & (Array.IndexOf(File.ReadAllLines(TEMP & "basic_main.asm"), "; x = 2") + 1), mapa.Single)
    End Sub

    <Fact>
    Sub Fonte_inexistente()
        Assert.Contains("Parametro nao reconhecido: /nao/existe.bas", Run("mono", "NEXTBasic30.exe /nao/existe.bas"))
        Assert.Equal(1, Codigo)
    End Sub

    <Fact>
    Sub Erro_de_compilacao()
        If Directory.Exists(TEMP) Then Directory.Delete(TEMP, True)
        Dim s = Compila("dim x as word" & vbLf & "x = (1 +" & vbLf)
        Assert.Contains("Erro na linha 3: expressao esperada" & vbLf & "x = (1 +", s)
        Assert.Equal(1, Codigo)
        Assert.Contains("x = (1 +", File.ReadAllText(TEMP & "sf.b"))
    End Sub

    <Fact>
    Sub Erro_do_assembler()
        Dim s = Compila("_asm(""    move.q d9,d0"")")
        Assert.Contains("Errors during pass", s)
        Assert.Contains("Deu Ruim no asm gerado", s)
        Assert.Equal(1, Codigo)
    End Sub

    <Fact>
    Sub Compila_rom()
        File.Delete(Pasta & "/p.bin")
        Dim s = Compila("dim x as long" & vbLf & "x = 1")
        Assert.Equal(0, Codigo)
        Assert.Contains("Tamanho da ROM : " & New FileInfo(Pasta & "/p.bin").Length & " Bytes", s)
        Assert.True(File.Exists(Pasta & "/p.s"))
    End Sub

    <Fact>
    Sub Operacoes_com_e_sem_sinal()
        Executa("dim w as word
dim i as integer
dim a as long
dim b as long
dim c as long
dim d as long
w = 65535
i = -1
a = w > 1
b = i > 1
c = w >> 4
d = i >> 4")
        Assert.Equal({-1L, 0, 4095, -1}, {V("a", 4), V("b", 4), V("c", 4), V("d", 4)})
    End Sub

    <Fact>
    Sub Precedencia()
        Executa("dim p as long
dim q as long
dim r as long
dim s as long
p = 2 + 3 * 4 << 1
q = 1 + 2 = 3 and 4 > 3
r = 6 or 1 xor 3 and 2
s = -2 * -3 - not 0")
        Assert.Equal({28L, -1, 5, 7}, {V("p", 4), V("q", 4), V("r", 4), V("s", 4)})
    End Sub

    <Fact>
    Sub Multiplicacao_e_divisao_de_32_bits()
        Executa("dim w as word
dim a as long
dim b as long
dim c as long
dim d as long
dim e as word
dim f as word
w = 65535
a = 123456 * -789
b = -1000000 / 7
c = -1000000 mod 7
d = w * w
e = w / 256
f = w mod 300")
        Assert.Equal({-97406784L, -142857, -1, -131071, 255, 135}, {V("a", 4), V("b", 4), V("c", 4), V("d", 4), V("e"), V("f")})
    End Sub

    <Fact>
    Sub Atribuicao_trunca()
        Executa("dim b as byte
dim w as word
dim i as integer
dim l as long
b = 1000
w = 70000
i = 40000
l = i")
        Assert.Equal({232L, 4464, -25536}, {V("b", 1), V("w"), V("l", 4)})
    End Sub

    <Fact>
    Sub Gosub_e_asm_block()
        Executa("dim x as word
_asm_block #__
    move.w #5,x
__# _asm_block_end
gosub dobra
gosub dobra
end
x = 1000
dobra:
x = x * 2 + 1
return")
        Assert.Equal(23, V("x"))
    End Sub

    <Fact>
    Sub Nome_duplicado()
        Assert.Contains("Erro na linha 3: nome ja declarado: x", Compila("dim x as word" & vbLf & "X:"))
        Assert.Equal(1, Codigo)
    End Sub
End Class
