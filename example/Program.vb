''' <summary>
''' Prints the memory object's read length, then its read of the first argument.
''' </summary>
Module Program

    Sub Main(ByVal Args() As String)
        Dim Memory As Object = CreateObject("TMS200.TMS200_Memory")
        Console.WriteLine(Memory.Get_ReadLength())
        Console.WriteLine(Memory.Read(Args(0)))
    End Sub

End Module
