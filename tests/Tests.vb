''' <summary>
''' Each test runs the real compiler through Helper and checks its console text, its exit code in
''' Codigo, or the files it writes. Tests that need run-time values call Executa, which builds and
''' runs the program in qemu, and then read variables out of the RAM dump with V. Every test shares
''' Helper's Pasta folder and module state, and the TEMP folder where the compiler leaves its
''' exported files. In every expected error, the reported line is one higher than the source line it
''' points at.
''' </summary>
Public Class CompilerTests
    ''' <summary>
    ''' Fixed folder where the compiler writes sf.b, sf.m, basic_main.asm and src.map, which
    ''' Exporta_meta and Erro_de_compilacao read.
    ''' </summary>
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
        ' The given stack top A0FFFF is odd, and the emitted sp load is one lower, at an even
        ' address; the first variable sits 4 bytes past the RAM base.
        Assert.Contains("move.l #$A0FFFE,sp", asm)
        Assert.Contains("x equ $A00004", asm)
    End Sub

    <Fact>
    Sub Vector_table()
        Executa("dim x as word" & vbLf & "x = 7", "-r800000 -s80FFF0 -v")
        ' Two longs plus 62 __rte entries make 64 vectors, with the second holding the start
        ' address that Executa's stub jumps through.
        Assert.StartsWith("    dc.l $80FFF0,__inicio" & vbCrLf & "    dcb.l 62,__rte", File.ReadAllText(Pasta & "/p.s"))
        Assert.Equal(7, V("x"))
    End Sub

    <Fact>
    Sub Auto_declaracao()
        Assert.Contains("Erro na linha 2: variavel nao declarada: y", Compila("y = 5"))
        Assert.Equal(1, Codigo)
        Dim s = Executa("y = 5" & vbLf & "y = y - 7", "-r800000 -s80FFF0 -a")
        ' y is stored as the word 65534, and subtracting 65536 gives -2.
        Assert.Equal(-2, CShort(V("y") - 65536))
        Assert.Contains("Alerta na linha 2: variavel y declarada automaticamente como integer", s)
        Assert.Contains("Alertas: 1", s)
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
        ' Removing TEMP first proves that sf.b is written even when compilation fails.
        If Directory.Exists(TEMP) Then Directory.Delete(TEMP, True)
        Dim s = Compila("dim x as word" & vbLf & "x = (1 +" & vbLf)
        Assert.Contains("Erro na linha 3: expressao esperada" & vbLf & "x = (1 +", s)
        Assert.Equal(1, Codigo)
        Assert.Contains("x = (1 +", File.ReadAllText(TEMP & "sf.b"))
    End Sub

    <Fact>
    Sub Erro_do_assembler()
        ' The compiler accepts the invalid register d9 in the _asm line, so the error only appears
        ' at the assembler stage, which still sets exit code 1.
        Dim s = Compila("_asm(""    move.q d9,d0"")")
        Assert.Contains("Errors during pass", s)
        Assert.Contains("Deu Ruim no asm gerado", s)
        Assert.Equal(1, Codigo)
    End Sub

    <Fact>
    Sub Compila_rom()
        ' Deleting p.bin makes the size check below read a file from this compile.
        File.Delete(Pasta & "/p.bin")
        Dim s = Compila("dim x as long" & vbLf & "x = 1")
        Assert.Equal(0, Codigo)
        Assert.Contains("Tamanho da ROM : " & New FileInfo(Pasta & "/p.bin").Length & " Bytes", s)
        Assert.True(File.Exists(Pasta & "/p.s"))
        ' fonte dado relativo a pasta de trabalho, numa pasta com espaco e virgula
        Dim pasta_nova = Path.Combine(Pasta, "a b,c"), exe = Path.GetFullPath("NEXTBasic30.exe"), antes = Directory.GetCurrentDirectory()
        Directory.CreateDirectory(pasta_nova)
        File.WriteAllText(Path.Combine(pasta_nova, "q.bas"), "dim x as long")
        Directory.SetCurrentDirectory(pasta_nova)
        s = Run("mono", """" & exe & """ q.bas")
        ' The directory is restored before any assertion, so a failing check does not leave the
        ' process in pasta_nova.
        Directory.SetCurrentDirectory(antes)
        Assert.Equal(0, Codigo)
        Assert.True(File.Exists(Path.Combine(pasta_nova, "q.bin")), s)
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
        ' Word 65535 compares unsigned, so w > 1 is -1 (true), while integer -1 > 1 is 0; >> is
        ' logical on words (4095) and arithmetic on integers (-1).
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
        ' p = (2+12)<<1 = 28; q = (3=3) and (4>3) = -1; r = (6 or 1) xor (3 and 2) = 7 xor 2 = 5,
        ' so or binds tighter than xor; s = 6 - (not 0) = 6 + 1 = 7.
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
        ' Division truncates toward zero, -1000000/7 = -142857, with remainder -1; 65535*65535
        ' wraps to -131071 in 32 bits; 65535/256 = 255 and 65535 mod 300 = 135.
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
        ' 1000-768 = 232, 70000-65536 = 4464, and 40000-65536 = -25536, which is then
        ' sign-extended into the long.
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
        ' x goes 5, then 11, then 23, and end stops the program before x = 1000.
        Assert.Equal(23, V("x"))
    End Sub

    <Fact>
    Sub Nome_duplicado()
        Assert.Contains("Erro na linha 3: nome ja declarado: x", Compila("dim x as word" & vbLf & "X:"))
        Assert.Equal(1, Codigo)
    End Sub

    <Fact>
    Sub If_elseif_else()
        Executa("dim k as word
dim a as word
dim b as word
for k = 0 to 2
if k = 0 then
a = a + 1
elseif k = 1 then
a = a + 10
else
a = a + 100
end if
if k then b = b + 1
next")
        ' a collects 1+10+100; b counts the two nonzero values of k.
        Assert.Equal({111L, 2}, {V("a"), V("b")})
    End Sub

    <Fact>
    Sub For_com_passo()
        Executa("dim i as integer
dim w as word
dim s as long
dim n as long
for i = 10 to -5 step -3
s = s + i
next i
for w = 0 to 20 step 5
n = n + w
next
for w = 5 to 4
n = 1000
next")
        ' s = 10+7+4+1-2-5 = 15; n = 0+5+10+15+20 = 50, since 5 to 4 never runs its body; i ends
        ' at -8, read unsigned as 65528.
        Assert.Equal({15L, 50, 65528}, {V("s", 4), V("n", 4), V("i")})
    End Sub

    <Fact>
    Sub Do_loop()
        Executa("dim a as word
dim b as word
dim c as word
dim d as word
dim e as word
do while a < 7
a = a + 1
loop
do until b >= 3
b = b + 1
loop
do
c = c + 2
loop while c < 5
do
d = d + 1
loop until d = 4
do
e = e + 1
if e = 9 then goto fora
loop
fora:")
        ' The body of a test-at-end loop runs before the check, so c goes 2, 4, 6, and goto leaves
        ' the endless loop with e = 9.
        Assert.Equal({7L, 3, 6, 4, 9}, {V("a"), V("b"), V("c"), V("d"), V("e")})
    End Sub

    <Fact>
    Sub While_wend()
        Executa("dim n as word
dim s as word
while n < 4
n = n + 1
s = s + n
wend
while 0
s = 0
wend")
        Assert.Equal(10, V("s"))
    End Sub

    <Fact>
    Sub Select_case()
        Executa("dim k as integer
dim s as long
for k = -1 to 4
select case k * 2
case -2
s = s + 1
case 0, 4
s = s + 10
case else
s = s + 100
end select
next")
        ' k*2 takes the values -2, 0, 2, 4, 6 and 8, giving 1 + 10*2 + 100*3 = 321.
        Assert.Equal(321, V("s", 4))
    End Sub

    <Fact>
    Sub Blocos_aninhados()
        Executa("dim i as word
dim j as word
dim u as long
if 1 then
while j < 5
select case j
case 0, 2
for i = 1 to 3
do
u = u + 1
loop until u mod 4 = 0
next
case 1
u = u + 1000
case else
if j = 4 then u = u + 10000
end select
j = j + 1
wend
end if")
        ' For j = 0, u reaches 12; j = 1 adds 1000; j = 2 runs on to 1024; j = 3 adds nothing; j =
        ' 4 adds 10000, for 11024.
        Assert.Equal(11024, V("u", 4))
    End Sub

    <Fact>
    Sub Bloco_errado()
        Assert.Contains("Erro na linha 4: wend sem while", Compila("dim i as word" & vbLf & "do" & vbLf & "wend"))
        Assert.Contains("Erro na linha 5: next j nao fecha for i", Compila("dim i as word" & vbLf & "dim j as word" & vbLf & "for i = 1 to 2" & vbLf & "next j"))
        Assert.Contains("Erro na linha 3: bloco while nao fechado", Compila("dim i as word" & vbLf & "while i < 3" & vbLf & "i = i + 1"))
        ' Only the exit code of the last of the three compilations is checked.
        Assert.Equal(1, Codigo)
    End Sub

    <Fact>
    Sub Sub_com_byref()
        Executa("dim k as integer
sub soma_em(x as word, byref y as integer)
dim t as long
t = 5
y = y + x + t
end sub
sub duas_vezes(byref z as integer)
soma_em(1, z)
soma_em(2, z)
end sub
k = -100
duas_vezes(k)")
        ' Through both byref levels, k = -100 + (1+5) + (2+5) = -87.
        Assert.Equal(-87, CShort(V("k") - 65536))
    End Sub

    <Fact>
    Sub Funcao_recursiva_e_resultados_parciais()
        Executa("dim f as long
dim t as long
function fat(n as long) as long
if n <= 1 then return 1
return n * fat(n - 1)
end function
function soma(a as long, b as long) as long
return a + b
end function
f = fat(10)
t = 7 + soma(1, soma(2, 3)) * 2 - soma(4, 5)")
        ' 10! = 3628800, and t = 7 + soma(1,5)*2 - 9 = 7 + 12 - 9 = 10.
        Assert.Equal({3628800L, 10}, {V("f", 4), V("t", 4)})
    End Sub

    <Fact>
    Sub Declare_de_rotina_em_assembly()
        Executa("declare function dobro(x as long, y as long) as long
dim g as long
g = 1 + dobro(21, 100)
end
_asm_block #__
dobro:
    move.l 8(sp),d0
    add.l d0,d0
    add.l 4(sp),d0
    rts
__# _asm_block_end")
        ' The first argument is read at 8(sp) and the last at 4(sp), so g = 1 + 21*2 + 100 = 143.
        Assert.Equal(143, V("g", 4))
    End Sub

    <Fact>
    Sub Chamada_com_argumentos_errados()
        Assert.Contains("Erro na linha 4: numero de argumentos errado em s", Compila("sub s(a as word)" & vbLf & "end sub" & vbLf & "s(3, 4)"))
        Assert.Equal(1, Codigo)
    End Sub

    <Fact>
    Sub Matrizes()
        Executa("dim t(10) as word
dim m(2, 3) as byte
dim l(4) as long
dim i as integer
dim j as integer
dim s as long
for i = 0 to 10
t(i) = i * i
l(i mod 5) = -i
next
for i = 0 to 2
for j = 0 to 3
m(i, j) = i * 10 + j
next
next
s = t(3) + t(10) + l(4) * 1000 + m(2, 3) * 100000 + m(1, 0) * 10000000")
        ' The sum is 9 + 100 - 9000 (l(4) was last set for i = 9) + 2300000 + 100000000 =
        ' 102291109.
        Assert.Equal(102291109, V("s", 4))
    End Sub

    <Fact>
    Sub Enumeracao()
        Executa("enum Cor
vermelho
verde
azul = 10
roxo
end enum
dim e as long
e = azul + roxo * 100 + verde * 1000 + vermelho")
        ' vermelho = 0, verde = 1, azul = 10 and roxo = 11, so e = 10 + 1100 + 1000 + 0 = 2110.
        Assert.Equal(2110, V("e", 4))
    End Sub

    <Fact>
    Sub Tabela_e_incfile()
        File.WriteAllBytes(Pasta & "/dados.bin", {1, 2, 255, 16})
        Executa("const tabela() as word = {10, 20, 30, -1}
incfile sprite, ""dados.bin""
dim i as word
dim tb as long
dim fb as long
for i = 0 to 3
tb = tb + tabela(i)
fb = fb * 256 + sprite(i)
next")
        ' -1 is stored as the word 65535, so tb = 65595; the file bytes 1, 2, 255, 16 pack into
        ' &H102FF10.
        Assert.Equal({65595L, &H102FF10}, {V("tb", 4), V("fb", 4)})
    End Sub

    <Fact>
    Sub Bits_e_addressof()
        Executa("dim x as word
dim bits as long
dim ad as long
setb(x, 15)
setb(x, 2)
clrb(x, 2)
setb(x, 0)
bits = isbit(x, 15) * 10 + isbit(x, 1) + (isbit(5, 2) and 7)
ad = addressof(bits)")
        ' x keeps bits 15 and 0, which is 32769; a true isbit is -1, so bits = -10 + 0 + (-1 and
        ' 7) = -3.
        Assert.Equal({32769L, -3, Endereco("bits")}, {V("x"), V("bits", 4), V("ad", 4)})
    End Sub

    <Fact>
    Sub Incfile_inexistente()
        ' The incfile name is resolved against the folder of the source, and the error prints the
        ' full path.
        Assert.Contains("Erro na linha 3: arquivo nao encontrado: " & Pasta & "/nao.bin", Compila("dim x as word" & vbLf & "incfile foo, ""nao.bin"""))
        Assert.Equal(1, Codigo)
    End Sub
End Class
