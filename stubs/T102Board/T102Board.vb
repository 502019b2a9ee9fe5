' Stand-in for the T102 USB I/O board (a device, which is not rebuilt here). It plays the board's
' side of the protocol on standard input and output, so that socat joins it to a virtual serial port.
' Argument 1: inputs 1 to 8 as eight 0/1. Argument 2, optional: the model byte in hex (12, a T102).
' What it says goes to standard error, since standard output is the serial line.
Module T102Board
    Dim Salida As IO.Stream = Console.OpenStandardOutput()

    Sub Main(args As String())
        Dim entradas = args(0).Select(Function(c) CByte(c.ToString())).ToArray()
        Dim modelo As Byte = If(args.Length > 1, Convert.ToByte(args(1), 16), &H12)
        Dim salidas = "00000000"
        Dim entrada = Console.OpenStandardInput()
        Dim trama(255) As Byte
        ' A frame: 16 00, its length, FF from the PC, the command, the data, then the two-byte sum
        ' of all bytes before it, high byte first.
        While Leer(entrada, trama, 0, 3) AndAlso Leer(entrada, trama, 3, trama(2) - 3)
            Dim largo = trama(2)
            If Suma(trama, largo - 2) <> trama(largo - 2) * 256 + trama(largo - 1) Then
                Console.Error.WriteLine("Checksum error")
                Continue While
            End If
            Select Case trama(4)
                Case &H5
                    Responder(&H6, modelo)
                Case &H3
                    Responder(New Byte() {&H4}.Concat(entradas).ToArray())
                Case &H2
                    Dim nuevas = String.Concat(trama.Skip(5).Take(8).Select(Function(b) b.ToString()))
                    If nuevas <> salidas Then Console.Error.WriteLine("Outputs: " & nuevas)
                    salidas = nuevas
                    Responder(&HAA)
                Case &H1
                    ' No answer: every reply makes the PC send a frame, so one here would start a
                    ' second polling chain.
                    salidas = "00000000"
                    Console.Error.WriteLine("Reset")
            End Select
        End While
    End Sub

    Function Leer(entrada As IO.Stream, trama As Byte(), desde As Integer, cuantos As Integer) As Boolean
        While cuantos > 0
            Dim leidos = entrada.Read(trama, desde, cuantos)
            If leidos = 0 Then Return False
            desde += leidos
            cuantos -= leidos
        End While
        Return True
    End Function

    Function Suma(trama As Byte(), cuantos As Integer) As Integer
        Return trama.Take(cuantos).Sum(Function(b) CInt(b))
    End Function

    Sub Responder(ParamArray datos As Byte())
        Dim trama = New Byte() {&H16, 0, datos.Length + 6, 0}.Concat(datos).ToArray()
        Dim total = Suma(trama, trama.Length)
        trama = trama.Concat({CByte(total \ 256), CByte(total Mod 256)}).ToArray()
        Salida.Write(trama, 0, trama.Length)
        Salida.Flush()
    End Sub
End Module
