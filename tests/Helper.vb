Imports System.Text.RegularExpressions

' Roda o NEXTBasic30.exe de verdade e, quando pedido, o programa gerado num 68000 (qemu-m68k).
Module Helper
    ''' <summary>
    ''' Every call writes p.bas, p.s, stub.s, p.elf and ram into this folder, so each run overwrites
    ''' the files of the one before.
    ''' </summary>
    Public Pasta As String = Path.Combine(Path.GetTempPath(), "nbtests")
    ''' <summary>
    ''' Exit code of the last Run, which Compila and Executa also set, so tests must read it right
    ''' after the call they check.
    ''' </summary>
    Public Codigo As Integer
    ''' <summary>
    ''' simbolos maps each variable name to its offset inside ram; Executa fills it, and V and
    ''' Endereco throw on names it lacks.
    ''' </summary>
    Dim ram As Byte(), simbolos As New Dictionary(Of String, Integer)

    ' Ao executar a instrucao privilegiada do fim (stop), o SIGILL despeja a RAM ($800000, 64 KiB) na saida.
    Const STUB = "    .section .stub,""ax""" & vbLf & "    .globl _start" & vbLf & "_start: move.l #67,%d0" & vbLf & "    move.l #4,%d1" & vbLf &
        "    move.l #act,%d2" & vbLf & "    moveq #0,%d3" & vbLf & "    trap #0" & vbLf & "    INICIO" & vbLf & "dump: move.l #4,%d0" & vbLf &
        "    move.l #1,%d1" & vbLf & "    move.l #0x800000,%d2" & vbLf & "    move.l #0x10000,%d3" & vbLf & "    trap #0" & vbLf &
        "    move.l #1,%d0" & vbLf & "    trap #0" & vbLf & "act: .long dump, 0, 0, 0" & vbLf & "    .bss" & vbLf & "    .space 65536" & vbLf

    ''' <summary>
    ''' Reading all of stdout before WaitForExit keeps the child from blocking on a full pipe;
    ''' stderr is not captured.
    ''' </summary>
    Function Run(prog As String, args As String) As String
        Dim p = Process.Start(New ProcessStartInfo(prog, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Run = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Codigo = p.ExitCode
    End Function

    Function Compila(fonte As String, Optional opcoes As String = "-r800000 -s80FFF0") As String
        Directory.CreateDirectory(Pasta)
        File.WriteAllText(Path.Combine(Pasta, "p.bas"), fonte)
        Return Run("mono", "NEXTBasic30.exe " & opcoes & " " & Path.Combine(Pasta, "p.bas"))
    End Function

    Function Executa(fonte As String, Optional opcoes As String = "-r800000 -s80FFF0") As String
        Executa = Compila(fonte, opcoes)
        Assert.True(Codigo = 0, Executa)
        ' With -v the code begins with a vector table, so the stub jumps through the long at
        ' 0x10004; otherwise it jumps straight to 0x10000, where the text is linked.
        File.WriteAllText(Path.Combine(Pasta, "stub.s"), STUB.Replace("INICIO", If(opcoes.Contains("-v"), "move.l 0x10004,%a0; jmp (%a0)", "jmp 0x10000")))
        ' Deleting the dump first means a failed build or run cannot leave an earlier dump to be
        ' read.
        File.Delete(Path.Combine(Pasta, "ram"))
        Run("sh", "-c ""cd " & Pasta & " && m68k-linux-gnu-as -M -m68000 -o p.o p.s && m68k-linux-gnu-as -m68000 -o stub.o stub.s && " &
            "m68k-linux-gnu-ld -Ttext=0x10000 -Tbss=0x800000 --section-start=.stub=0x780000 -e _start -o p.elf p.o stub.o && timeout 10 qemu-m68k -cpu m68000 p.elf > ram""")
        ram = File.ReadAllBytes(Path.Combine(Pasta, "ram"))
        ' Any size other than 64 KiB means the dump did not complete.
        Assert.Equal(65536, ram.Length)
        ' Each "name equ $hex" line becomes an offset from 0x800000, for example x equ $800004
        ' becomes 4.
        For Each m As Match In Regex.Matches(File.ReadAllText(Path.Combine(Pasta, "p.s")), "^(\w+) equ \$(\w+)", RegexOptions.Multiline)
            simbolos(m.Groups(1).Value) = Convert.ToInt32(m.Groups(2).Value, 16) - &H800000
        Next
    End Function

    Function Endereco(nome As String) As Long
        Return simbolos(nome) + &H800000
    End Function

    ' valor sem sinal da variavel com n bytes; um long volta com sinal
    Function V(nome As String, Optional n As Integer = 2) As Long
        Dim r As Long
        For i = 0 To n - 1
            r = r * 256 + ram(simbolos(nome) + i)
        Next
        Return If(n = 4 And r > Integer.MaxValue, r - 4294967296L, r)
    End Function
End Module
