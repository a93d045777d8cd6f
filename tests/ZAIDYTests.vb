' Runs FncZAIDY_SET_Main as a caller does, against the MariaDB that db/setup starts.
' One class, since the tests share the tables.
Public Class ZAIDYTests

    ''' <summary>
    ''' The ZAIDY_DB environment variable overrides the local default connection string.
    ''' </summary>
    Private ReadOnly mstrCS As String = If(Environment.GetEnvironmentVariable("ZAIDY_DB"),
        "Server=localhost;User ID=zaidy;Password=zaidy;Database=zaidy")

    Private Sub Exec(ByVal strSQL As String, ByVal ParamArray values() As Object)
        Using cnn As New MySqlConnection(mstrCS)
            cnn.Open()
            Using cmd As New MySqlCommand(strSQL, cnn)
                For intI = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & intI, values(intI))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each test uses its own company code (101 to 104), so clearing one company leaves the other
    ''' tests' rows alone.
    ''' </summary>
    Private Sub Clear(ByVal intKAISYA As Integer)
        For Each strTable In {"TENPO", "TANRI", "ZAIDY"}
            Exec("DELETE FROM " & strTable & " WHERE KAISYA = @p0", intKAISYA)
        Next
    End Sub

    ''' <summary>
    ''' Each row becomes "TENPO,TNMTNO,TTENPO,STDATE,ETDATE", ordered so it can be compared with a
    ''' fixed array.
    ''' </summary>
    Private Function ZAIDYRows(ByVal intKAISYA As Integer) As List(Of String)
        ZAIDYRows = New List(Of String)
        Using cnn As New MySqlConnection(mstrCS)
            cnn.Open()
            Using cmd As New MySqlCommand("SELECT TENPO, TNMTNO, TTENPO, STDATE, ETDATE FROM ZAIDY WHERE KAISYA = @p0 ORDER BY TENPO, TNMTNO, TTENPO", cnn)
                cmd.Parameters.AddWithValue("@p0", intKAISYA)
                Using drd = cmd.ExecuteReader()
                    While drd.Read()
                        ZAIDYRows.Add(String.Join(",", drd(0), drd(1), drd(2), drd(3), drd(4)))
                    End While
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Store 5 and TNMTNO 7 are fixed, so only those ZAIDY rows are rebuilt.
    ''' </summary>
    Private Function Rebuild(ByVal intKAISYA As Integer, ByVal intSDate As Integer, ByVal intEDate As Integer) As Boolean
        Dim objZAIDY As New clsZAIDY.mclsZAIDY
        objZAIDY.mcnnMate.ConnectionString = mstrCS
        objZAIDY.mcnnMate.Open()
        objZAIDY.mintKAISYA = intKAISYA
        objZAIDY.mintTENPO = 5
        objZAIDY.mintTNMTNO = 7
        objZAIDY.mintSDate = intSDate
        objZAIDY.mintEDate = intEDate
        Rebuild = objZAIDY.FncZAIDY_SET_Main()
        objZAIDY.mcnnMate.Close()
    End Function

    <Fact>
    Public Sub RebuildsOneRowPerStoreWithLastStocktakingBeforeEachDate()
        Clear(101) : Clear(102)
        For Each intCD In {10, 20, 30}
            Exec("INSERT INTO TENPO VALUES (101, @p0)", intCD)
        Next
        Exec("INSERT INTO TENPO VALUES (102, 99)")
        ' Store 10 has dates 100, 200 (third value 5), 300 and 400; store 40 is absent from TENPO.
        For Each row In {({10, 100, 0}), ({10, 200, 5}), ({10, 300, 0}), ({10, 400, 0}), ({20, 350, 0}), ({40, 150, 0})}
            Exec("INSERT INTO TANRI VALUES (101, @p0, @p1, @p2)", row(0), row(1), row(2))
        Next
        Exec("INSERT INTO TANRI VALUES (102, 10, 250, 0)")
        Exec("INSERT INTO ZAIDY VALUES (101, 5, 7, 777, 1, 1), (101, 5, 8, 888, 1, 1)")

        Assert.True(Rebuild(101, 300, 500))
        ' With SDate 300 and EDate 500, store 10 starts at 100, skipping 200, and ends at 400;
        ' store 20 has nothing before 300, so it gets 0 and 350; store 30 has no rows and gets
        ' 0,0; store 40 still gets a row, from TANRI alone; the old 777 row is replaced, while the
        ' TNMTNO 8 row stays.
        Assert.Equal({"5,7,10,100,400", "5,7,20,0,350", "5,7,30,0,0", "5,7,40,150,150", "5,8,888,1,1"}, ZAIDYRows(101))
        ' Company 102's data must not leak into a rebuild for 101.
        Assert.Empty(ZAIDYRows(102))
    End Sub

    <Fact>
    Public Sub CompanyWithNothingLeavesNoRows()
        Clear(103)
        ' With no stores or stocktakings, the old row is removed, nothing is inserted, and the
        ' call still answers True.
        Exec("INSERT INTO ZAIDY VALUES (103, 5, 7, 1, 1, 1)")

        Assert.True(Rebuild(103, 300, 500))
        Assert.Empty(ZAIDYRows(103))
    End Sub

    <Fact>
    Public Sub FailedStatementIsLoggedAndAnswersFalse()
        Dim strLog = IO.Path.Combine(AppContext.BaseDirectory, "ERR.log")
        ' The log may already hold lines from earlier runs, so the test checks that exactly one
        ' line was added.
        Dim intBefore = If(IO.File.Exists(strLog), IO.File.ReadAllLines(strLog).Length, 0)
        Clear(104)
        Exec("INSERT INTO TENPO VALUES (104, 10)")
        ' The missing table makes the rebuild's statement fail; Finally restores it so the tests
        ' that share it still work.
        Exec("RENAME TABLE TANRI TO TANRI_GONE")
        Try
            Assert.False(Rebuild(104, 300, 500))
        Finally
            Exec("RENAME TABLE TANRI_GONE TO TANRI")
        End Try

        Dim strLines = IO.File.ReadAllLines(strLog)
        Assert.Equal(intBefore + 1, strLines.Length)
        Assert.Contains("clsZAIDY", strLines.Last())
        ' The logged SQL text is matched exactly, including its spacing and the company and date
        ' values.
        Assert.Contains("FROM  TANRI  WHERE  DELDATE = 0     AND  KAISYA = 104    AND  TAN_DATE < 300", strLines.Last())
    End Sub

End Class
