''' <summary>
''' Example caller: checks the BMCP hex string given as its argument, reads it into a slave and
''' prints the ident number, the modules and the string written back.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim sBMCP As String = If(args.Length > 0, args(0), "")

        If CSlaveBMCP.IsValidBMCP(sBMCP) = False Then
            Console.WriteLine("Not a valid BMCP string: " & sBMCP)
            Return 1
        End If
        Console.WriteLine("Valid BMCP string.")

        Dim slave As New CSlaveBMCP(True)
        slave.SetBMCP(sBMCP)
        Console.WriteLine("Ident number: " & slave.Prm_Ident_Number)
        For n As Integer = 1 To slave.GetModulesCount()
            Console.WriteLine("Module " & n & ": " & slave.GetModuleTypeID(n) & " - " & slave.GetModuleDescription(n))
        Next
        Console.WriteLine("Written back: " & slave.GetBMCP())
        Return 0
    End Function

End Module
