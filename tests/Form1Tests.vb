' Runs Form1 as the program does, against the stand-in feeds (stubs/) and the PostgreSQL database
' that setup.sh starts. The test command gives the tests their own HOME, and so their own settings.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Climbs four directories from the test output folder to reach the repository root, which
    ''' holds both stubs/quotes.txt and src/sql/caja.sql.
    ''' </summary>
    Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Shared ReadOnly Quotes As String = Path.Combine(Repo, "stubs", "quotes.txt")
    Shared ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "prendario-tests")
    ''' <summary>
    ''' Upper-cased because the local rows the tests insert and the server query in Contratos both
    ''' use this form in the usuario column.
    ''' </summary>
    Shared ReadOnly User As String = Environment.UserName.ToUpper
    ''' <summary>
    ''' Lies under the Home directory that the constructor saves as the "home" setting, in a
    ''' subfolder named for the user.
    ''' </summary>
    Shared ReadOnly Caja As String = Path.Combine(Home, Environment.UserName, "caja.s3db")
    ' Pesos per gram at gold 2000 and silver 25 USD per troy ounce, 17 MXN per USD, 80 % and 70 %.
    Const AU As Double = 2000 * 17 / 31.1034768 * 0.8
    ''' <summary>
    ''' Worked example: 25 × 17 / 31.1034768 ≈ 13.664 pesos per gram, and × 0.7 gives 9.5649, stored
    ''' as "9.56". Gold likewise gives 1093.125 × 0.8 = 874.50.
    ''' </summary>
    Const AG As Double = 25 * 17 / 31.1034768 * 0.7
    ReadOnly shippedQuotes As String = File.ReadAllText(Quotes)

    Public Sub New()
        ' The stub reads this file again on each request, so these prices take effect at once,
        ' with no restart.
        File.WriteAllText(Quotes, "AU 2000" & vbLf & "AG 25" & vbLf & "USDMXN 17" & vbLf)
        SaveSetting("Prendario", "keys", "porcentajeAU", "80")
        SaveSetting("Prendario", "keys", "porcentajeAG", "70")
        SaveSetting("prendario", "keys", "server", "localhost")
        SaveSetting("prendario", "keys", "home", Home)
        SaveSetting("prendario", "keys", "sucursal", "PRUEBA")
        SaveSetting("prendario", "keys", "sugerido", "0.7")
        SaveSetting("prendario", "keys", "maximo", "0.9")
        ' An empty local cash table.
        Directory.CreateDirectory(Path.GetDirectoryName(Caja))
        ' Deleting first means each test starts from a freshly created, empty cash table rather
        ' than rows left by an earlier test.
        File.Delete(Caja)
        Local(Caja, File.ReadAllText(Path.Combine(Repo, "src", "sql", "caja.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(Quotes, shippedQuotes)
    End Sub

    ' Shown, Form1 runs its first cycle in Load.
    Function Started() As Form1
        Dim f As New Form1
        f.Show()
        Return f
    End Function

    <Fact>
    Sub StartRunsFirstCycleAndClosingDropsTrayIcon()
        Dim f As Form1 = Started()
        Assert.Equal(3, f.ListBox1.Items.Count)
        Dim icon As NotifyIcon = f.NotifyIcon1
        Assert.True(icon.Visible)
        f.Close()
        Assert.False(icon.Visible)
        ' Closing the form must both hide the icon and release the field, so no tray icon lingers.
        Assert.Null(f.NotifyIcon1)
    End Sub

    <Fact>
    Sub CycleStoresGoldAndSilverPricePerGram()
        Using f As Form1 = Started()
            Assert.StartsWith("AU OK", f.ListBox1.Items(0))
            Assert.StartsWith("AG OK", f.ListBox1.Items(1))
        End Using
        Assert.Equal("874.50", GetSetting("Prendario", "keys", "AU"))
        Assert.Equal("9.56", GetSetting("Prendario", "keys", "AG"))
    End Sub

    <Fact>
    Sub UnsetPercentageKeepsGoldAndStillStoresSilver()
        ' A first cycle uploads today's prices; in the second, gold's price is unknown.
        Started().Dispose()
        SaveSetting("Prendario", "keys", "porcentajeAU", "")
        ' The 1.00 values act as markers: after the second cycle, gold must still read 1.00 while
        ' silver is overwritten with 9.56.
        SaveSetting("Prendario", "keys", "AU", "1.00")
        SaveSetting("Prendario", "keys", "AG", "1.00")
        Using f As Form1 = Started()
            Assert.Contains("Double", f.ListBox1.Items(0))
            Assert.StartsWith("AG OK", f.ListBox1.Items(1))
            Assert.StartsWith("CAJA OK", f.ListBox1.Items(2))
        End Using
        Assert.Equal("1.00", GetSetting("Prendario", "keys", "AU"))
        Assert.Equal("9.56", GetSetting("Prendario", "keys", "AG"))
        ' The server still holds gold's suggested price from the first cycle, because the failed
        ' gold step uploads nothing new.
        Assert.Equal(AU * 0.7, CDbl(Server("select sugerido from prendario_precios where sucursal = @p0 and fecha = current_date and tipo = 'ORO'", "PRUEBA").Rows(0)(0)), 6)
    End Sub

    <Fact>
    Sub CycleUploadsTodaysPricesAndMirrorsLocalRows()
        For Each contrato As String In {"C1", "C2"}
            Local(Caja, "insert into tmp_dinero (operacion, capital, usuario, fecha, hora, contrato) values (@p0, @p1, @p2, @p3, @p4, @p5)",
                  "PAGO", 150.25D, User, Today, "10:30", contrato)
        Next
        Using f As Form1 = Started()
            Assert.StartsWith("CAJA OK", f.ListBox1.Items(2))
            Dim prices As DataTable = Server("select tipo, sugerido, maximo from prendario_precios where sucursal = @p0 and fecha = current_date order by tipo", "PRUEBA")
            Assert.Equal({"ORO", "PLATA"}, From r As DataRow In prices.Rows Select r("tipo"))
            Assert.Equal(AU * 0.7, CDbl(prices.Rows(0)("sugerido")), 6)
            Assert.Equal(AU * 0.9, CDbl(prices.Rows(0)("maximo")), 6)
            Assert.Equal(AG * 0.7, CDbl(prices.Rows(1)("sugerido")), 6)
            Assert.Equal(AG * 0.9, CDbl(prices.Rows(1)("maximo")), 6)
            Assert.Equal({"C1", "C2"}, Contratos())

            Local(Caja, "delete from tmp_dinero where contrato = @p0", "C1")
            ' A 100 ms timer makes the next cycle start almost at once. DoEvents below pumps the
            ' message loop so the tick can fire, and the 30-second deadline keeps a stalled cycle
            ' from hanging the test.
            f.Timer1.Interval = 100
            Dim deadline As Date = Now.AddSeconds(30)
            ' Each cycle adds three lines, so six lines means the second cycle has finished.
            Do While f.ListBox1.Items.Count < 6 AndAlso Now < deadline
                Application.DoEvents()
            Loop
            f.Timer1.Stop()
            Assert.StartsWith("CAJA OK", f.ListBox1.Items(5))
            ' The server mirror drops C1 once it is gone from the local table.
            Assert.Equal({"C2"}, Contratos())
            ' A second cycle on the same day still leaves exactly one gold row and one silver row
            ' for today.
            Assert.Equal(2, Server("select 1 from prendario_precios where sucursal = @p0 and fecha = current_date", "PRUEBA").Rows.Count)
        End Using
    End Sub

    Function Contratos() As String()
        Return (From r As DataRow In Server("select contrato from tmp_caja where usuario = @p0 order by contrato", User).Rows Select CStr(r(0))).ToArray
    End Function

    Sub Local(file As String, sql As String, ParamArray values() As Object)
        Using cn As New SQLite.SQLiteConnection("Data Source=" & file & ";"), cm As New SQLite.SQLiteCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cm.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ' The password is the one that Form1.tmpCaja logs in with.
    Function Server(sql As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using cn As New NpgsqlConnection("Host=localhost;Database=dorronor;Username=postgres;Password=YOUR_DB_PASSWORD"), da As New NpgsqlDataAdapter(sql, cn)
            For i As Integer = 0 To values.Length - 1
                ' Npgsql takes the name without the @ prefix, and it matches the @p0, @p1 and
                ' later placeholders in the SQL text.
                da.SelectCommand.Parameters.AddWithValue("p" & i, values(i))
            Next
            da.Fill(table)
        End Using
        Return table
    End Function
End Class
