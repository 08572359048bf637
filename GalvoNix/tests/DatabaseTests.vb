Imports System.Data.OleDb

Public Class DatabaseTests

    ''' <summary>
    ''' Three statements sent as one RunSQLCommand string. The first row has a datetime with
    ''' milliseconds, and the second has a null date, so both RowItemString date paths are used. The
    ''' fees total 350.
    ''' </summary>
    Private Const Matters As String = "create table matters (code text primary key, opened datetime, fee integer);" &
        "insert into matters values ('CL1/0001', '2026-03-04 05:06:07.089', 100);" &
        "insert into matters values ('CL1/0002', null, 250);"

    <Fact>
    Public Sub QueryReadsEveryRow()
        Dim oData As KHData = TestHome.UseDatabase()
        Assert.True(oData.RunSQLCommand(Matters))
        Assert.True(oData.GetSQLTable("select code, opened, fee from matters order by code"))
        ' GetSQLTable has already made row 0 current. ReadFirst resets to that same row, so the
        ' next ReadNext lands on the second row.
        Assert.True(oData.ReadFirst())
        Assert.Equal("CL1/0001", oData.RowItemString("code"))
        ' A DateTime comes back in the fixed 17-digit yyyyMMddHHmmssfff form, so the milliseconds
        ' are the last three digits.
        Assert.Equal("20260304050607089", oData.RowItemString("opened"))
        Assert.True(oData.ReadNext())
        ' The null date is DBNull, which reads as "".
        Assert.Equal("", oData.RowItemString("opened"))
        Assert.Equal("250", oData.RowItemString("fee"))
        ' Stepping past the last row returns False and disposes the cached table.
        Assert.False(oData.ReadNext())
    End Sub

    <Fact>
    Public Sub StatementsChangeRows()
        Dim oData As KHData = TestHome.UseDatabase()
        Assert.True(oData.RunSQLCommand(Matters))
        ' The test expects the number of rows changed, so 2 for both rows.
        Assert.Equal(2, oData.ExecuteStatement("update matters set fee = fee + 1"))
        Assert.True(oData.GetSQLTable("select sum(fee) as total from matters"))
        ' (100+1) + (250+1) = 352.
        Assert.Equal("352", oData.RowItemString("total"))
    End Sub

    <Fact>
    Public Sub StoredProceduresRun()
        ' The extra arguments are procedure name and body pairs, and the calls below use those
        ' names.
        Dim oData As KHData = TestHome.UseDatabase(
            "ky_Matters", "select code from matters order by code;",
            "ky_MatterFee", "select fee from matters where code = @code;",
            "ky_Both", "select code from matters; select sum(fee) as total from matters;",
            "ky_Raise", "update matters set fee = fee + @by;")
        Assert.True(oData.RunSQLCommand(Matters))
        ' Bracketed, dbo-qualified and bare names are all expected to reach the same procedure.
        Assert.Equal(2, oData.FillDataTable("[dbo].[ky_Matters]").Rows.Count)
        Assert.Equal(250L, oData.FillDataTable("dbo.ky_MatterFee", {New OleDbParameter("@code", "CL1/0002")}).Rows(0)("fee"))
        Dim oBoth As DataSet = oData.FillDataSet("ky_Both")
        Assert.Equal(2, oBoth.Tables.Count)
        ' The second result set of ky_Both holds the sum 100 + 250 = 350.
        Assert.Equal(350L, oBoth.Tables(1).Rows(0)("total"))
        Assert.Equal(1, oData.FillDataSet("ky_MatterFee", {New OleDbParameter("@code", "CL1/0001")}).Tables(0).Rows.Count)
        Assert.Equal(2, oData.FillDataSetWithoutTransaction("ky_Both").Tables.Count)
        Assert.Equal(100L, oData.FillDataSetWithoutTransaction("ky_MatterFee", {New OleDbParameter("@code", "CL1/0001")}).Tables(0).Rows(0)("fee"))
        Assert.Equal("CL1/0001", oData.ExecuteScalar("ky_Matters"))
        Assert.Equal(100L, CLng(oData.ExecuteScalar("ky_MatterFee", {New OleDbParameter("@code", "CL1/0001")})))
        ' Both rows are raised by 5, so 2 rows are affected and CL1/0001 goes from 100 to 105.
        Assert.Equal(2, oData.ExecuteNonQuery("ky_Raise", {New OleDbParameter("@by", 5)}))
        Assert.Equal(105L, CLng(oData.ExecuteScalar("ky_MatterFee", {New OleDbParameter("@code", "CL1/0001")})))
        ' An unknown procedure name is expected to throw InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() oData.ExecuteNonQuery("ky_Missing"))
    End Sub

    <Fact>
    Public Sub ExecuteReaderReturnsTheLogoFlag()
        Dim oData As KHData = TestHome.UseDatabase(
            "ky_IsLogoChanged", "select case when @Logo = 'new.png' then 'True' else 'False' end as IsLogoChanged;")
        Dim oFlag As New OleDbParameter("@IsLogoChanged", "") With {.Direction = ParameterDirection.Output}
        ' The output parameter's value is expected back as the return value: "True" because @Logo
        ' matches.
        Assert.Equal("True", oData.ExecuteReader("ky_IsLogoChanged", {New OleDbParameter("@Logo", "new.png"), oFlag}))
    End Sub

    <Fact>
    Public Sub HandlerCodeIsTheConnectionsContextInfo()
        Dim oData As KHData = TestHome.UseDatabase()
        ' The handler code is expected to show up as CONTEXT_INFO on the connection, where the
        ' query reads it back.
        oData.CurrentHandlerCode = "AB"
        Assert.True(oData.GetSQLTable("select CONTEXT_INFO() as h"))
        Assert.Equal("AB", oData.RowItemString("h"))
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedToTheTableOrToAFile()
        Dim oData As KHData = TestHome.UseDatabase(
            "spInsertErrorLog", "insert into errorlog values (@CurrentLogOn, @ExceptionMessage, @Source, @MethodName, @StackTrace);")
        Assert.True(oData.RunSQLCommand("create table errorlog (logon text, message text, source text, method text, stack text)"))
        oData.CurrentHandlerCode = "AB"
        ' "OK" means the error row went to the errorlog table, with the logon from the handler
        ' code and the method from the second argument.
        Assert.Equal("OK", oData.LogError(New InvalidOperationException("first"), "Filing"))
        Assert.True(oData.GetSQLTable("select logon, method from errorlog"))
        Assert.Equal("AB", oData.RowItemString("logon"))
        Assert.Equal("Filing", oData.RowItemString("method"))

        ' Deleting the procedure's file makes logging to the table fail, so LogError falls back to
        ' a per-handler text file.
        File.Delete(Path.Combine(TestHome.ServerFolder, "spInsertErrorLog.sql"))
        Dim oError As Exception
        Try
            ' The exception is thrown and caught so that it carries a stack trace.
            Throw New InvalidOperationException("second")
        Catch ex As Exception
            oError = ex
        End Try
        Dim sLog As String = oData.LogError(oError, "Filing")
        Dim sExpected As String = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "Evlavel", "Errors", "LOGHandlerAB.txt")
        Assert.True(File.Exists(sExpected), sLog)
        Assert.Contains("second", File.ReadAllText(sExpected))

        ' With no server to reach, the error goes to the file too.
        Directory.Delete(TestHome.ServerFolder, True)
        Dim sNoServer As String = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "Evlavel", "Errors", "LOGHandler.txt")
        ' A KHData with no server and no handler code writes to LOGHandler.txt. Backslashes are
        ' normalized before the compare.
        Assert.Equal(sNoServer, New KHData().LogError(oError, "Filing").Replace("\", "/"))
    End Sub

    <Fact>
    Public Sub ApplicationNameIsNamedOnce()
        Dim oData As KHData = TestHome.UseDatabase()
        oData.ApplicationName("First")
        oData.ApplicationName("Second")
        Dim sConnection As String = oData.EvlavelConnection().ConnectionString
        ' Splitting on the key gives one more piece than there are occurrences, so one occurrence
        ' gives 2 pieces, and the last name given wins.
        Assert.Equal(1, sConnection.Split({"Application Name="}, StringSplitOptions.None).Length - 1)
        Assert.EndsWith("Application Name=Second;", sConnection)
    End Sub

    <Fact>
    Public Sub FailuresAreReported()
        Dim oData As KHData = TestHome.UseDatabase()
        Assert.False(oData.GetSQLTable("select * from missingtable"))
        Assert.Equal(7, oData.KHErrorCode)
        ' The SQL text ends up in KHError because a second failed fill appends strSQL to the
        ' message.
        Assert.Contains("select * from missingtable", oData.KHError)
        ' RunSQLCommand rethrows once its retry also fails, instead of returning False.
        Assert.ThrowsAny(Of Exception)(Function() oData.RunSQLCommand("insert into missingtable values (1)"))
    End Sub

End Class
