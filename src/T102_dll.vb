' Drives a serial-port I/O device with eight on/off inputs and eight on/off outputs. It exchanges
' hex-written frames whose last two bytes are the high-byte-first sum of all the bytes before
' them. Connect opens the port with the configured settings and sends a first request. From then
' on, each chunk that reaches DataReceivedHandler triggers the next send, alternating between an
' input poll and a frame carrying the eight output flags, so the exchange keeps going only while
' the device answers. The first valid reply is checked against an expected model string, and only
' after a match are input frames decoded. ReadInput_n and WriteOutput_n work purely on cached
' flags that the port's event thread shares with the caller.
Imports System
Imports System.IO.Ports
Imports System.Threading
Imports System.Text

Public Class T102_dll
    ''' <summary>
    ''' Expected first reply, written in ByteToHex's format with a trailing space so the strings can
    ''' be compared directly. Its checksum holds: 0x16+0x08+0x06+0x12 = 0x36, matching the closing
    ''' bytes 00 36.
    ''' </summary>
    Dim USB_T102 As String = "16 00 08 00 06 12 00 36 "
    ''' <summary>
    ''' The single port object; Connect reconfigures and reopens this same instance on each call.
    ''' </summary>
    Dim COMM As New SerialPort
    Dim m_CommPort As String
    Dim m_BaudRate As Integer = 115200
    Dim m_Parity As System.IO.Ports.Parity = System.IO.Ports.Parity.None
    Dim m_StopBits As System.IO.Ports.StopBits = System.IO.Ports.StopBits.One
    Dim m_DataBits As Integer = 8
    Dim m_Handshake As System.IO.Ports.Handshake = System.IO.Ports.Handshake.None
    ''' <summary>
    ''' Flipped by Actividad as replies arrive, so a caller polling Activity sees it change while
    ''' the exchange runs.
    ''' </summary>
    Dim m_Activity As Boolean
    ''' <summary>
    ''' Written on the port's event thread by ActualizaEstadoEntradas and read by the ReadInput
    ''' functions on the caller's thread.
    ''' </summary>
    Dim In1, In2, In3, In4, In5, In6, In7, In8 As Boolean
    ''' <summary>
    ''' First five bytes of the output frame; Out1 to Out8 and the BccFinal placeholder follow in
    ''' that order.
    ''' </summary>
    Dim Cabecera As String = "16000FFF02"
    ''' <summary>
    ''' Each output is held as one hex byte, "01" for on and "00" for off, ready to be concatenated
    ''' into the frame.
    ''' </summary>
    Dim Out1 As String = "00"
    Dim Out2 As String = "00"
    Dim Out3 As String = "00"
    Dim Out4 As String = "00"
    Dim Out5 As String = "00"
    Dim Out6 As String = "00"
    Dim Out7 As String = "00"
    Dim Out8 As String = "00"
    ''' <summary>
    ''' Only its length of four characters matters: CalcularBcc cuts that many characters off the
    ''' end before appending the sum.
    ''' </summary>
    Dim BccFinal As String = "0000"
    ''' <summary>
    ''' Holds the last chunk read by DataReceivedHandler; UpdateControls and ActualizaEstadoEntradas
    ''' read it afterwards on the same thread.
    ''' </summary>
    Dim comBuffer As Byte()
    Dim Conectado As Boolean
    ''' <summary>
    ''' Set by the first checksum-valid frame after the object is created and never cleared, so a
    ''' later reconnect skips the model check.
    ''' </summary>
    Dim VerificarModelo As Boolean
    Dim ModeloCorrecto As Boolean
    ''' <summary>
    ''' Decides which of the two commands the next received chunk triggers.
    ''' </summary>
    Dim Alternar As Boolean = False
    Dim countLed As Integer = 0
    Dim _msg As String
    Dim _type As MessageType
    Dim write As Boolean = True
    Private Enum MessageType
        Incoming
        Outgoing
        Normal
        Warning
        [Error]
    End Enum

#Region "PROPIEDADES"

    ''' <summary>
    ''' Every property is untyped, and its value is copied into the port only by Connect, so a
    ''' change made while connected has no effect until the next Connect.
    ''' </summary>
    Public Property PortName()
        Get
            Return m_CommPort
        End Get
        Set(value)
            m_CommPort = value
        End Set
    End Property
    Public Property BaudRate()
        Get
            Return m_BaudRate
        End Get
        Set(value)
            m_BaudRate = value
        End Set
    End Property
    Public Property Parity()
        Get
            Return m_Parity
        End Get
        Set(value)
            m_Parity = value
        End Set
    End Property
    Public Property StopBits()
        Get
            Return m_StopBits
        End Get
        Set(value)
            m_StopBits = value
        End Set
    End Property
    Public Property DataBits()
        Get
            Return m_DataBits
        End Get
        Set(value)
            m_DataBits = value
        End Set
    End Property
    Public Property Handshake()
        Get
            Return m_Handshake
        End Get
        Set(value)
            m_Handshake = value
        End Set
    End Property
    Public Property Activity()
        Get
            Return m_Activity
        End Get
        Set(value)
            m_Activity = value
        End Set
    End Property
#End Region

#Region "FUNCIONES"
    'Solo un equipo por PC
    Function Connect() As Boolean
        ' A second call while connected does nothing and returns True.
        If Conectado = False Then
            Try
                COMM.PortName = m_CommPort             'Set the Comport
                COMM.BaudRate = m_BaudRate             'Set the Baudrate 
                COMM.Parity = m_Parity                             'Set the Parity
                COMM.StopBits = m_StopBits                            'Set the number of stopbits
                COMM.DataBits = m_DataBits                            'Set the number of databits
                COMM.Handshake = m_Handshake                                'Set the Handshake
                COMM.ReadTimeout = 500                      'Set the Timeout
                COMM.WriteTimeout = 500                     'Set the WriteTimeout!
                ' Removing first keeps repeated connects from attaching the handler twice, which
                ' would double every send.
                RemoveHandler COMM.DataReceived, AddressOf DataReceivedHandler
                AddHandler COMM.DataReceived, AddressOf DataReceivedHandler
                COMM.Open()
                ' Opening request; its last two bytes 01 21 are the sum 0x16+0x07+0xFF+0x05 =
                ' 0x121. The device's reply starts the polling chain in DataReceivedHandler.
                DataSend("160007FF050121")
                ' Set even if the write failed, because DataSend swallows its own errors; only a
                ' failure in configuring or opening the port returns False.
                Conectado = True
            Catch ex As Exception
                Conectado = False
            End Try
        End If
        Return Conectado
    End Function
    'Desconectar T102
    Function Disconnect() As Boolean
        ' Cleared before closing, so the read and write functions stop reporting device state at
        ' once.
        Conectado = False
        COMM.Close()
        Return True
    End Function
    'Resetear T102
    Function Reset() As Boolean
        ' Clears the cached outputs before sending, so the next output frame in the polling cycle
        ' also carries all zeros.
        If Conectado = True Then
            'salidas a false
            Out1 = "00"
            Out2 = "00"
            Out3 = "00"
            Out4 = "00"
            Out5 = "00"
            Out6 = "00"
            Out7 = "00"
            Out8 = "00"
            ' Checksum 0x11D = 0x16+0x07+0xFF+0x01.
            DataSend("160007FF01011D")
            Return True
        End If
        Return False
    End Function
    'Leer Entradas
    Function ReadInput_1() As Boolean
        ' Returns the last decoded state, or False while disconnected, whatever the cached value
        ' is.
        If Conectado = True Then
            Return In1
        End If
        Return False
    End Function

    Function ReadInput_2() As Boolean
        If Conectado = True Then
            Return In2
        End If
        Return False
    End Function

    Function ReadInput_3() As Boolean
        If Conectado = True Then
            Return In3
        End If
        Return False
    End Function

    Function ReadInput_4() As Boolean
        If Conectado = True Then
            Return In4
        End If
        Return False
    End Function

    Function ReadInput_5() As Boolean
        If Conectado = True Then
            Return In5
        End If
        Return False
    End Function

    Function ReadInput_6() As Boolean
        If Conectado = True Then
            Return In6
        End If
        Return False
    End Function

    Function ReadInput_7() As Boolean
        If Conectado = True Then
            Return In7
        End If
        Return False
    End Function

    Function ReadInput_8() As Boolean
        If Conectado = True Then
            Return In8
        End If
        Return False
    End Function

    'Escribir Salidas
    Function WriteOutput_1(ByRef State As Boolean) As Boolean
        ' Only stores the flag; the device receives it when the polling cycle next sends an output
        ' frame. While disconnected the stored flag is left as it was.
        If Conectado = True Then
            If State = True Then
                Out1 = "01"
            Else
                Out1 = "00"
            End If
        End If
        ' The "00"/"01" string is converted implicitly to Boolean, so the result is the stored
        ' output state, not a success flag.
        Return Out1
    End Function

    Function WriteOutput_2(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out2 = "01"
            Else
                Out2 = "00"
            End If
        End If
        Return Out2
    End Function

    Function WriteOutput_3(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out3 = "01"
            Else
                Out3 = "00"
            End If
        End If
        Return Out3
    End Function

    Function WriteOutput_4(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out4 = "01"
            Else
                Out4 = "00"
            End If
        End If
        Return Out4
    End Function

    Function WriteOutput_5(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out5 = "01"
            Else
                Out5 = "00"
            End If
        End If
        Return Out5
    End Function

    Function WriteOutput_6(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out6 = "01"
            Else
                Out6 = "00"
            End If
        End If
        Return Out6
    End Function

    Function WriteOutput_7(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out7 = "01"
            Else
                Out7 = "00"
            End If
        End If
        Return Out7
    End Function

    Function WriteOutput_8(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then
                Out8 = "01"
            Else
                Out8 = "00"
            End If
        End If
        Return Out8
    End Function
#End Region

#Region "FUNCIONES PRIVADAS"
    'Convertir String en formato Hex to Byte
    Private Function HexToByte(ByVal msg As String) As Byte()
        'Remueve Espacios libres
        If msg.Length Mod 2 = 0 Then
            ' The even-length test runs on the input before spaces are removed. The loop below
            ' fills a local array that shadows the comBuffer field, so received data is not
            ' overwritten.
            _msg = msg.Replace(" ", "")

            'crear un buffer de bytes del string
            Dim comBuffer As Byte() = New Byte(_msg.Length / 2 - 1) {}
            For i As Integer = 0 To _msg.Length - 1 Step 2
                comBuffer(i / 2) = Convert.ToByte(_msg.Substring(i, 2), 16)
            Next
            'retornar por funcion
            Return comBuffer
        Else
            ' Callers get Nothing here; in DataSend the resulting exception is caught, so nothing
            ' is written.
            Return Nothing
        End If
    End Function
    'Convertir byte en string Hex
    Private Function ByteToHex(ByVal comByte As Byte()) As String
        'crear un string	builder
        Dim builder As New StringBuilder(comByte.Length * 3)
        'Loop through each byte in the array
        For Each data As Byte In comByte
            ' Each byte becomes two hex digits followed by one space, e.g. 0x0F,0xFF becomes "0F
            ' FF " after uppercasing.
            builder.Append(Convert.ToString(data, 16).PadLeft(2, "0"c).PadRight(3, " "c))
            'convert the byteHex to hex string
        Next
        Return builder.ToString().ToUpper()
    End Function
    'Crear Bcc
    Private Function CalcularBcc(ByVal Data As String) As String
        ' Sums every byte except the two placeholder bytes, the same rule DataReceivedHandler uses
        ' to check incoming frames.
        Dim ArraydeBytes = HexToByte(Data)
        Dim BccInvertido As String
        Dim Suma As Integer
        For i As Integer = 0 To ArraydeBytes.Length - 3
            Suma = Suma + ArraydeBytes(i)
        Next
        ' Hex gives no leading zero, so an odd-length result is padded to keep whole bytes.
        BccInvertido = Hex(Suma)
        If BccInvertido.Length Mod 2 = 0 Then
        Else
            BccInvertido = "0" + BccInvertido
        End If
        ' The sum takes the place of the two placeholder bytes at the end of Data, so an output
        ' changed meanwhile waits for the next frame. With all outputs off the sum is 0x126, giving
        ' "0126" and a 15-byte frame.
        Return Data.Substring(0, Data.Length - BccFinal.Length) + BccInvertido
    End Function
    'Funcion para enviar comandos al Modulo T102
    Private Sub DataSend(ByRef Data As String)
        Try
            ' Strings are written as raw bytes; any conversion or port error is swallowed.
            Dim ArraydeBytes = HexToByte(Data)
            COMM.Write(ArraydeBytes, 0, ArraydeBytes.Length)
        Catch ex As Exception
            'do nothing;
        End Try
    End Sub
    'Funcion de Evento Data Received
    Private Sub DataReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        ' SerialPort raises this on a secondary thread, once per chunk of arrived bytes, not
        ' necessarily once per frame.
        ' A chunk that arrives while Disconnect closes the port is dropped, and nothing is sent
        ' after it, so the polling ends with the port.
        Try
            ' Reads only what has arrived so far, so one frame may be split across calls or two
            ' frames may arrive in one buffer.
            Dim bytes As Integer = COMM.BytesToRead
            comBuffer = New Byte(bytes - 1) {}
            COMM.Read(comBuffer, 0, bytes)
        Catch ex As Exception
            Exit Sub
        End Try
        ' Only a checksum-valid chunk is passed on, but the send below runs whether or not it was
        ' accepted.
        If comBuffer.Length >= 7 Then
            Dim bcc, suma As Integer
            Dim penultimo, ultimo As Integer
            penultimo = comBuffer(comBuffer.Length - 2)
            ultimo = comBuffer(comBuffer.Length - 1)
            ' Example with the model reply: the closing bytes 00 36 give 0*256+54 = 54.
            bcc = penultimo * 256 + ultimo
            ' A frame is accepted only when the sum of all bytes but the last two equals those two
            ' bytes, high byte first. Anything shorter than 7 bytes is dropped.
            For i As Integer = 0 To comBuffer.Length - 3
                suma = suma + comBuffer(i)
            Next
            If bcc = suma Then
                UpdateControls(ByteToHex(comBuffer))
            Else
                'do nothing
            End If
        End If

        ' Each received chunk sends exactly one command: first the input poll (checksum 0x11F =
        ' 0x16+0x07+0xFF+0x03), then the output frame on the next chunk, and so on.
        If Alternar = False Then
            Alternar = True
            DataSend("160007FF03011F")
        Else
            Alternar = False
            ActualizaEstadoSalidas()
        End If

        ' Counts this received chunk toward the activity toggle.
        Actividad()

    End Sub
    'Disparador Estado de Entradas y Salidas
    Private Sub UpdateControls(ByVal Cadena As String)
        ' The first accepted frame is used only for the model check; a mismatch shows a message
        ' box and leaves ModeloCorrecto False, so inputs are never decoded afterwards.
        If VerificarModelo = False Then
            VerificarModelo = True
            If USB_T102 = Cadena Then
                ModeloCorrecto = True
            Else
                ModeloCorrecto = False
                MsgBox("Model error!!!")
            End If
        Else
            If ModeloCorrecto = True Then
                ' Uses byte 4 of the shared buffer as the command code; Hex gives no leading zero,
                ' so 0x04 matches "4". Only that case changes any state.
                Dim Comando As String = Hex(comBuffer(4))
                Select Case Comando
                    Case "4"
                        ActualizaEstadoEntradas(comBuffer)
                    Case "6"
                    Case "8"
                    Case "B"
                    Case "F"
                    Case "12"
                    Case "AA"
                        'do nothing
                End Select
            End If
        End If
    End Sub
    'Cambio Estado de las entradas
    Private Sub ActualizaEstadoEntradas(ByVal DataArray As Byte())
        ' Only a 15-byte frame is decoded; bytes 5 to 12 map to inputs 1 to 8.
        If DataArray.Length = 15 Then
            ' Only the exact value 1 counts as on; any other byte value reads as off.
            If DataArray(5) = 1 Then
                In1 = True
            Else
                In1 = False
            End If

            If DataArray(6) = 1 Then
                In2 = True
            Else
                In2 = False
            End If

            If DataArray(7) = 1 Then
                In3 = True
            Else
                In3 = False
            End If

            If DataArray(8) = 1 Then
                In4 = True
            Else
                In4 = False
            End If

            If DataArray(9) = 1 Then
                In5 = True
            Else
                In5 = False
            End If

            If DataArray(10) = 1 Then
                In6 = True
            Else
                In6 = False
            End If

            If DataArray(11) = 1 Then
                In7 = True
            Else
                In7 = False
            End If

            If DataArray(12) = 1 Then
                In8 = True
            Else
                In8 = False
            End If
        End If
    End Sub
    'Cambio del Estado de las Salidas
    Private Sub ActualizaEstadoSalidas()
        ' Builds the 15-byte output frame from the current flags and replaces the placeholder with
        ' the checksum.
        DataSend(CalcularBcc(Cabecera + Out1 + Out2 + Out3 + Out4 + Out5 + Out6 + Out7 + Out8 + BccFinal))
    End Sub
    'Led Actividad T102
    Private Sub Actividad()
        ' Tracing from zero, the counter runs 1..9. On the 10th call it reaches 10, toggles
        ' m_Activity and jumps to 12. It then climbs to 20 on the 18th call and resets to 0, so
        ' the flag flips once every 18 received chunks.
        If countLed < 10 Then
            countLed = countLed + 1
        End If
        If countLed = 10 Then
            If m_Activity = False Then
                m_Activity = True
            Else
                m_Activity = False
            End If
            countLed = countLed + 1
        End If
        If countLed > 10 Then
            countLed = countLed + 1
        End If
        If countLed >= 20 Then
            countLed = 0
        End If
    End Sub
#End Region

End Class
