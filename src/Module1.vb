' Compiles a BASIC source file from the command line into a 68000 ROM image. Main turns the
' arguments into MyParser settings and module fields, compiles the loaded source through MyParser,
' writes the resulting assembly beside the source and runs the external assembler on it through
' cmd_shell. The exit code is 0 only when the assembler's output has no pass errors and the .bin
' file exists; every other path returns 1. Option Compare Text makes each string "=" here
' case-insensitive, so "-OA" or "-V" also match. get_serial_number builds an encrypted string from
' machine and user details and stores a SHA1 digest in hhhh.
Option Compare Text

Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates




Module Module1
    ''' <summary>
    ''' Set by get_serial_number to the SHA1 digest of its interleaved text, written as decimal byte
    ''' values with no separators.
    ''' </summary>
    Dim hhhh As String
    Dim source_to_compile As String = ""
    Public warnings_alert As Integer = 0
    ''' <summary>
    ''' Set by -oa. It gates the four extra files written to the fixed temp folder after a
    ''' successful compile.
    ''' </summary>
    Public out_put_assembly As Boolean = False ' saida da meta data
    Public source_map As String = ""
    ''' <summary>
    ''' Both are filled from the source path: for "demo\game.bas", project_name is "game" and
    ''' project_name_w is "game.bas".
    ''' </summary>
    Public project_name As String = ""
    Public project_name_w As String = ""


    Function Main() As Integer
        ' Both patterns are anchored only at the start, so "-r12zz" matches but fails the hex
        ' conversion and lands in the Catch. The letter after the dash is case-sensitive here, so
        ' "-R10" falls through to the file test.
        Dim ram_regex As Regex = New Regex("^-r[0-9a-fA-F]+", RegexOptions.IgnorePatternWhitespace)
        Dim stack_regex As Regex = New Regex("^-s[0-9a-fA-F]+", RegexOptions.IgnorePatternWhitespace)

        MyParser.Auto_dec_vars = False
        ' Defaults used when -r or -s is not given.
        MyParser.Ponteiro_Ram = &HFF0000
        MyParser.ponteiro_stack = &HFFFFFE
        MyParser.pasta_projeto = ""
        MyParser.generate_vector_table = False
        MyParser.compile_relative_pc = False

        ' Each file argument and each unrecognized argument overwrites this flag, so the last one
        ' decides. "-x game.bas" compiles, while "game.bas -x" does not. A later file argument
        ' also resets a False left by a failed -r or -s.
        Dim okcode As Boolean
        ' processando argumentos de entrada e gerar uma rom para nouveau 68000

        okcode = False

        For count_s As Integer = 0 To My.Application.CommandLineArgs.Count - 1

            ' chamando função de ajuda
            If True = ("-?" = My.Application.CommandLineArgs(count_s)) Then
                ' The help text is printed and End stops the process at once, so arguments after
                ' "-?" are never read.
                Console.WriteLine(" VeldeVik NEXTBasic MC68000 compiler 3.0 Build 20032021")
                Console.WriteLine("  -r Define o endereco de inicio da memoria RAM")
                Console.WriteLine("  -s Define o endereco de inicio do Stack Pointer")
                Console.WriteLine("  -v O compilador Gera a vector Table ")
                Console.WriteLine("  -a Declaracao Automatica de Variavel, qualquer indentificador nao previamente declarado sera declarado automaticamente como integer")
                Console.WriteLine("  -oa O compilador exporta a meta data resultante da compilacao para a pasta TEMP ")

                End
            Else

                If True = ("-oa" = My.Application.CommandLineArgs(count_s)) Then
                    out_put_assembly = True
                Else

                    If True = ram_regex.IsMatch(My.Application.CommandLineArgs(count_s)) Then

                        Try
                            ' Substring(2) drops the "-r", so "-rFF8000" sets the RAM start to
                            ' &HFF8000.
                            MyParser.Ponteiro_Ram = Convert.ToUInt32(My.Application.CommandLineArgs(count_s).Substring(2), 16)
                            Console.WriteLine("Endereco de inicio da Memoria RAM: 0x" + My.Application.CommandLineArgs(count_s).Substring(2))
                        Catch ex As Exception
                            Console.WriteLine("Nao foi possivel identificar o parametro no comando -r")
                            okcode = False
                        End Try

                    Else


                        If True = stack_regex.IsMatch(My.Application.CommandLineArgs(count_s)) Then

                            Try
                                MyParser.ponteiro_stack = Convert.ToUInt32(My.Application.CommandLineArgs(count_s).Substring(2), 16)

                                ' An odd address is lowered by one so the stack address stays
                                ' even: "-sFFFFF" gives &HFFFFE. The message below still prints
                                ' the argument as typed.
                                If MyParser.ponteiro_stack Mod 2 Then MyParser.ponteiro_stack -= 1
                                Console.WriteLine("Endereco de inicio do Stack Pointer: 0x" + My.Application.CommandLineArgs(count_s).Substring(2))
                            Catch ex As Exception
                                Console.WriteLine("Nao foi possivel identificar o parametro no comando -s")
                                okcode = False
                            End Try


                        Else


                            If True = ("-a" = My.Application.CommandLineArgs(count_s)) Then
                                MyParser.Auto_dec_vars = True
                                Console.WriteLine("Flag Auto declaracao de variaveis = true")
                            Else


                                If True = ("-v" = My.Application.CommandLineArgs(count_s)) Then
                                    MyParser.generate_vector_table = True
                                    Console.WriteLine("Flag gerar vector Table = true")
                                Else

                                    ' Flags are tested before this, so a file literally named "-a"
                                    ' or "-v" is taken as the flag.
                                    If True = System.IO.File.Exists(My.Application.CommandLineArgs(count_s)) Then
                                        MyParser.basic_source = System.IO.File.ReadAllText(My.Application.CommandLineArgs(count_s))
                                        MyParser.pasta_projeto = IO.Path.GetDirectoryName(IO.Path.GetFullPath(My.Application.CommandLineArgs(count_s)))
                                        project_name = IO.Path.GetFileNameWithoutExtension(My.Application.CommandLineArgs(count_s))
                                        project_name_w = IO.Path.GetFileName(My.Application.CommandLineArgs(count_s))
                                        Console.WriteLine("Codigo a ser compilado: " + My.Application.CommandLineArgs(count_s))
                                        okcode = True

                                    Else
                                        okcode = False
                                        Console.WriteLine("Parametro nao reconhecido: " + My.Application.CommandLineArgs(count_s))

                                    End If


                                End If
                            End If
                        End If
                    End If
                End If
            End If


        Next

        ' Relative source paths were resolved above against the caller's working directory; only
        ' now does it move to the executable's folder, where a68k.exe lies.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Console.WriteLine()
        If okcode = True Then
            ' The timing covers setup, compilation and assembly, but not argument parsing.
            Dim pstart As Stopwatch = Stopwatch.StartNew()
            MyParser.Setup()
            ' nessa parte eu devo fazer uma varredura pelo codigo basic em busca de novos include
            ' com essa ação o codigo ficará anexado em um unico buffer
            MyParser.basic_source = module2.format_text_to_gp("dim ram_pointer as long" & vbNewLine & MyParser.basic_source & vbNewLine)
            ' compilar returning False leads to the Else below, which dumps the prepared source to
            ' the temp folder even without -oa.
            If True = MyParser.compilar() Then

                Try
                    Dim foldername As String
                    Dim romname As String
                    Dim asmname As String
                    Dim estatus As String


                    '' coloca todo o processo de criar a pasta temp ate copiar o arquivo asm aqui
                    foldername = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, "nextbasic32655842542")
                    If False = Directory.Exists(foldername) Then
                        System.IO.Directory.CreateDirectory(foldername)
                    End If

                    ' The assembly is written next to the source under the project name. asmname
                    ' below rebuilds this same path for the assembler.
                    System.IO.File.WriteAllText(My.Computer.FileSystem.CombinePath(MyParser.pasta_projeto, project_name + ".s"), MyParser.Program)
                    ' agora vou escrever uma saida e asm em tpemplate
                    If True = out_put_assembly Then System.IO.File.WriteAllText(My.Computer.FileSystem.CombinePath(foldername, "basic_main.asm"), MyParser.Program)
                    ' These copies go to a fixed folder name under the user's temp directory, so
                    ' each run overwrites the previous one.
                    If True = out_put_assembly Then System.IO.File.WriteAllText(My.Computer.FileSystem.CombinePath(foldername, "sf.m"), module2.meta_paraString)
                    If True = out_put_assembly Then System.IO.File.WriteAllText(My.Computer.FileSystem.CombinePath(foldername, "sf.b"), MyParser.basic_source)
                    If True = out_put_assembly Then System.IO.File.WriteAllText(My.Computer.FileSystem.CombinePath(foldername, "src.map"), source_map)

                    asmname = My.Computer.FileSystem.CombinePath(MyParser.pasta_projeto, project_name & ".s")

                    ' The ROM path is the source folder plus the project name: "game.bas" yields
                    ' "game.bin".
                    romname = My.Computer.FileSystem.CombinePath(MyParser.pasta_projeto, project_name & ".bin")


                    ' Source and output paths are passed as one comma-joined argument, each path
                    ' quoted so that spaces in it don't split it, and the .bin goes beside the source.
                    estatus = cmd_shell("a68k.exe", " /p /i /w /ov+ /oos+ /oop+ /oow+ /ooz+ /ooaq+ /oosq+ /oomq+ /ow+ """ & asmname & """,""" & romname & """")
                    ' Only what the assembler wrote to standard output is shown here. Its standard
                    ' error is not captured.
                    Console.WriteLine(estatus)

                    ' Failure is judged only by this text in the assembler's output. Its exit code
                    ' is not read.
                    If True = estatus.Contains("Errors during pass") Then
                        Console.WriteLine("Deu Ruim no asm gerado!!")
                        Console.WriteLine("Erro... Compilacao nao pode prosseguir")
                    Else

                        pstart.Stop()
                        Console.WriteLine("Compilacao Concluida em " & pstart.ElapsedMilliseconds & " mili Segundos")
                        If 0 < warnings_alert Then
                            Console.WriteLine("Alertas: " & Convert.ToString(warnings_alert) & " verifique o Log para mais informacoes")
                        End If
                        ' If the assembler reports no errors but leaves no .bin, execution falls
                        ' through to Return 1 with no message of its own.
                        If True = IO.File.Exists(romname) Then
                            Dim romfile As System.IO.FileInfo
                            romfile = My.Computer.FileSystem.GetFileInfo(romname)
                            Console.WriteLine("Tamanho da ROM : " & romfile.Length & " Bytes")
                            Return 0
                        End If
                    End If


                Catch ex As Exception
                    ' Any I/O or process failure above, such as the assembler executable not being
                    ' found, ends here and returns 1.
                    Console.WriteLine("Erro... Compilacao nao pode prosseguir")
                    Console.WriteLine(ex.ToString())
                End Try

            Else
                ' CreateDirectory does nothing if the folder already exists, so this can run on
                ' every failed compile.
                Directory.CreateDirectory(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, "nextbasic32655842542"))
                IO.File.WriteAllText(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, "nextbasic32655842542"), "sf.b"), MyParser.basic_source)
                Console.WriteLine("Erro... Compilacao nao pode prosseguir" & vbNewLine)
            End If
        Else
            ' se chegar aqui merda algo saiu errado

            Console.WriteLine("Erro... Compilacao nao pode prosseguir" & vbNewLine & "Parametro nao reconhecido ou source file nao encontrado")
        End If
        ' This is the shared exit for every failure path; only the successful ROM check returns 0.
        Return 1


    End Function

    ''' <summary>
    ''' Runs a program directly, without the shell, and returns everything it wrote to standard
    ''' output as one string. It blocks until the program exits.
    ''' </summary>
    Public Function cmd_shell(comando As String, param As String) As String

        Dim p = New Process()
        Dim saida As String

        ' With UseShellExecute False, a bare name such as the assembler's is resolved from the
        ' current directory that Main set earlier, or from PATH.
        p.StartInfo.FileName = comando
        p.StartInfo.Arguments = param
        p.StartInfo.UseShellExecute = False
        p.StartInfo.RedirectStandardOutput = True
        p.StartInfo.CreateNoWindow = True


        p.Start()
        ' Output is drained before WaitForExit, so a child that fills the pipe buffer cannot stall
        ' waiting for a reader.
        saida = p.StandardOutput.ReadToEnd()
        p.WaitForExit()


        Return saida


    End Function

    ''' <summary>
    ''' The result depends on the first network interface's MAC address, the user name, the Windows
    ''' serial number and a fixed string. The same machine and user always give the same output.
    ''' </summary>
    Private Function get_serial_number()
        Dim res As String = ""
        Dim rese As NetworkInterface()
        rese = NetworkInterface.GetAllNetworkInterfaces()
        Dim physicalAddress As PhysicalAddress = rese(0).GetPhysicalAddress
        Dim SerialNO As String
        SerialNO = physicalAddress.ToString
        Dim useracount As String = New String(Environment.UserName.ToCharArray)
        Dim hd As String = get_windows_serial_number()

        Dim soft_key As String = "NextBasicMC68000compiler"
        Dim dataarray As Char()
        Dim mytext As String

        Dim dados0 As Char()
        Dim dados1 As Char()
        Dim dados2 As Char()
        Dim dados3 As Char()

        dados0 = SerialNO.ToCharArray()
        dados1 = useracount.ToCharArray()
        dados2 = hd.ToCharArray()
        dados3 = soft_key.ToCharArray()
        mytext = ""

        ' The four strings are interleaved one character at a time: with hd "AB", user "x" and MAC
        ' "12", the text starts "Ax1N" then "B2e". The loop runs to the summed length, so it
        ' always covers the longest input.
        For index As Integer = 0 To SerialNO.Length + useracount.Length + hd.Length + soft_key.Length
            If index < hd.Length Then mytext += dados2(index)
            If index < useracount.Length Then mytext += dados1(index)
            If index < SerialNO.Length Then mytext += dados0(index)
            If index < soft_key.Length Then mytext += dados3(index)

        Next


        ' The two halves are swapped. A 6-character "abcdef" becomes "defabc".
        SerialNO = mytext.Substring(mytext.Length / 2) + mytext.Substring(0, mytext.Length - mytext.Length / 2)
        dataarray = SerialNO.ToCharArray()
        SerialNO = ""
        For index = 0 To UBound(dataarray)
            ' Each character is moved one code point up, so "A" becomes "B".
            SerialNO = SerialNO & Chr(Asc(dataarray(index)) - 1 + 2)
        Next
        ' The returned value is the encrypted, shifted text. The unshifted interleaved text only
        ' feeds the digest below.
        res = EncryptData(SerialNO)

        Dim sha1 As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create
        Dim hash As Byte() = sha1.ComputeHash(System.Text.Encoding.Default.GetBytes(mytext))
        Dim sb As New System.Text.StringBuilder

        For i As Integer = 0 To hash.Length - 1
            ' Each byte is appended in decimal without padding, so bytes 10 and 5 give "105". The
            ' digest string's length therefore varies.
            sb.Append(hash(i).ToString())
        Next

        hhhh = sb.ToString

        Return res


    End Function

    Private Function get_windows_serial_number() As String
        Dim theSerialNumber As String = ""
        Dim objWMIService As Object
        Dim objItems As Object = Nothing
        Dim objItem As Object
        ' WMI is reached through late binding, so the members InstancesOf and SerialNumber are
        ' resolved at run time.
        objWMIService = GetObject("WinMgmts:")
        objItems = objWMIService.InstancesOf("Win32_OperatingSystem")
        For Each objItem In objItems
            ' The serial numbers of all returned instances are concatenated. If none are returned,
            ' the result is an empty string.
            theSerialNumber &= objItem.SerialNumber
        Next
        Return theSerialNumber
    End Function

    ''' <summary>
    ''' Encrypts the UTF-8 text of Message with TripleDES and returns the bytes as Base64. A fixed
    ''' key makes the output repeatable for equal input.
    ''' </summary>
    Private Function EncryptData(ByVal Message As String) As String
        Dim Results() As Byte
        Dim UTF8 As New System.Text.UTF8Encoding()

        'Create a new instance of the MD5CryptoServiceProvider object
        'to generate a hash value from the key
        Dim HashProvider As New MD5CryptoServiceProvider()
        ' MD5 yields 16 bytes, which TripleDES accepts as a two-part key.
        Dim HashKey() As Byte = HashProvider.ComputeHash(UTF8.GetBytes("YOUR_ENCRYPTION_KEY"))


        'Create a new instance of the TripleDESCryptoServiceProvider
        'to perform the encryption
        Dim TDESAlgorithm As New TripleDESCryptoServiceProvider()
        'Sets the key and mode

        TDESAlgorithm.Key = HashKey
        ' ECB uses no IV, and PKCS7 always pads to the next multiple of 8 bytes. An 8-byte message
        ' becomes 16 bytes, which is 24 Base64 characters.
        TDESAlgorithm.Mode = CipherMode.ECB
        TDESAlgorithm.Padding = PaddingMode.PKCS7

        Dim DataToEncrypt() As Byte = UTF8.GetBytes(Message)
        Try
            Dim CryptoTransform As ICryptoTransform = TDESAlgorithm.CreateEncryptor()
            ' The Finally block clears both providers whether or not encryption throws. An
            ' exception still propagates to the caller.
            Results = CryptoTransform.TransformFinalBlock(DataToEncrypt, 0, DataToEncrypt.Length)
        Finally
            'Clear the TripleDes and Hashprovider services
            TDESAlgorithm.Clear()
            HashProvider.Clear()
        End Try
        'Return the encrypted data into unreadable string format
        Return Convert.ToBase64String(Results)
    End Function


End Module
