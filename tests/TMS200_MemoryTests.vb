''' <summary>
''' Checks the late-bound memory object's read length, its read of a /dev/shm file, and empty
''' results for absent or empty names.
''' </summary>
Public Class TMS200_MemoryTests

    Private ReadOnly Memory As Object = CreateObject("TMS200.TMS200_Memory")

    <Fact>
    Public Sub Get_ReadLength_Reports93()
        Assert.Equal(93, Memory.Get_ReadLength())
    End Sub

    <Fact>
    Public Sub Read_GivesTheSections101BytesTrimmed()
        ' A random suffix keeps separate runs from sharing a file.
        Dim Name As String = "TMS200_Test_" & Guid.NewGuid().ToString("N")
        ' The 14 written characters plus 87 zero bytes make 101; dropping the two leading spaces
        ' leaves 99.
        IO.File.WriteAllText("/dev/shm/" & Name, "  TMS200 READY")
        Try
            ' In this 64-bit process the view lies above 4 GiB: a 32-bit address crashes the host.
            Assert.Equal("TMS200 READY" & New String(Chr(0), 87), Memory.Read(Name))
        Finally
            IO.File.Delete("/dev/shm/" & Name)
        End Try
    End Sub

    <Fact>
    Public Sub Read_GivesEmptyWithoutASection()
        Assert.Equal("", Memory.Read("TMS200_Test_Missing"))
        Assert.Equal("", Memory.Read(""))
    End Sub

End Class
