' Drives a T102 board as a host program would.
' Arguments: the port name and the states of outputs 1 to 8 as eight 0/1, e.g. /tmp/ttyT102 01000010
Module Example
    Sub Main(args As String())
        Dim T102 As New T102_dll
        Dim salidas = args(1)
        T102.PortName = args(0)
        If T102.Connect() = False Then
            Console.WriteLine("Cannot open the port " & args(0))
            Return
        End If
        T102.WriteOutput_1(salidas(0) = "1"c)
        T102.WriteOutput_2(salidas(1) = "1"c)
        T102.WriteOutput_3(salidas(2) = "1"c)
        T102.WriteOutput_4(salidas(3) = "1"c)
        T102.WriteOutput_5(salidas(4) = "1"c)
        T102.WriteOutput_6(salidas(5) = "1"c)
        T102.WriteOutput_7(salidas(6) = "1"c)
        T102.WriteOutput_8(salidas(7) = "1"c)
        Threading.Thread.Sleep(1000)
        Console.WriteLine("Inputs: {0} {1} {2} {3} {4} {5} {6} {7}", T102.ReadInput_1(), T102.ReadInput_2(),
                          T102.ReadInput_3(), T102.ReadInput_4(), T102.ReadInput_5(), T102.ReadInput_6(),
                          T102.ReadInput_7(), T102.ReadInput_8())
        Console.WriteLine("Activity: " & T102.Activity)
        Console.WriteLine("Reset: " & T102.Reset())
        T102.Disconnect()
    End Sub
End Module
