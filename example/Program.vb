' Rebuilds ZAIDY once, as a caller does:
'   dotnet run --project example -- "<connection string>" KAISYA TENPO TNMTNO SDate EDate
Module Program

    Sub Main(ByVal args() As String)
        Dim objZAIDY As New clsZAIDY.mclsZAIDY

        objZAIDY.mcnnMate.ConnectionString = args(0)
        objZAIDY.mcnnMate.Open()
        objZAIDY.mintKAISYA = CInt(args(1))
        objZAIDY.mintTENPO = CInt(args(2))
        objZAIDY.mintTNMTNO = CInt(args(3))
        objZAIDY.mintSDate = CInt(args(4))
        objZAIDY.mintEDate = CInt(args(5))
        Console.WriteLine(objZAIDY.FncZAIDY_SET_Main())
        objZAIDY.mcnnMate.Close()
    End Sub

End Module
