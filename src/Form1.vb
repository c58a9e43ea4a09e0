' Runs as a form kept in the tray that refreshes data on each timer tick. It fetches gold and
' silver quotes and a dollar-to-peso rate, then turns each quote into a per-gram price scaled by a
' configured percentage. Each price is stored in the application settings and in AU or AG. The
' same tick then writes today's suggested and maximum prices for the branch to PostgreSQL and
' copies the user's local SQLite cash rows into the shared tmp_caja table. Each successful step,
' and each caught exception message, is added to ListBox1.
Imports Npgsql
Imports System.Net
Imports System.IO
Public Class Form1
    ''' <summary>
    ''' Last per-gram gold value from saveOro; it is 0 until the first successful fetch and keeps
    ''' its previous value when a later fetch fails, because the assignment is the last step in the
    ''' Try.
    ''' </summary>
    Dim AU As Double
    ''' <summary>
    ''' Same as AU for silver, set by savePlata.
    ''' </summary>
    Dim AG As Double

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Hiding the tray icon before dropping the reference removes it from the notification area
        ' at once instead of leaving a stale icon.
        NotifyIcon1.Visible = False
        NotifyIcon1 = Nothing
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starts minimized and off the taskbar so the app lives only in the tray; calling
        ' Timer1_Tick directly publishes data right away instead of waiting for the first
        ' interval.
        WindowState = FormWindowState.Minimized
        ShowInTaskbar = False
        Timer1_Tick(sender, e)
    End Sub

    ''' <summary>
    ''' Derives a per-gram gold price in pesos: the quote per troy ounce times the exchange rate,
    ''' divided by 31.1034768 grams per troy ounce, then scaled by the porcentajeAU setting.
    ''' Example: 1555.17 × 20 / 31.1034768 = 1000, and porcentajeAU 80 gives 1000 / 100 × 80 = 800,
    ''' saved as "800.00".
    ''' </summary>
    Private Sub saveOro()
        Try
            Dim request As WebRequest
            Dim response As Stream
            Dim reader As StreamReader
            Dim value As String

            request = WebRequest.Create("https://kds.kitco.com:49234/iphoneFeed/getQuote?symbol=AU&apikey=YOUR_KITCO_API_KEY")
            response = request.GetResponse.GetResponseStream
            reader = New StreamReader(response)

            Using reader
                ' The price is taken as the third comma-separated field of the feed's reply.
                value = reader.ReadToEnd.Split(",")(2)
            End Using
            ' A non-positive price ends the method without touching the saved setting or AU.
            If value <= 0 Then Exit Sub
            request = WebRequest.Create("http://www.google.com/ig/calculator?hl=en&q=1USD=?MXN")
            response = request.GetResponse.GetResponseStream
            reader = New StreamReader(response)
            Dim cambio As String
            Using reader
                ' The rate is the first space-separated token of the fourth segment when the reply
                ' is split on double quotes.
                cambio = reader.ReadToEnd.Split(Chr(34))(3).Split(" ")(0)
            End Using
            If cambio <= 0 Then Exit Sub

            value = value * cambio / 31.1034768
            Dim Porciento As Double
            Porciento = GetSetting("Prendario", "Keys", "porcentajeAU", "")
            value = value / 100 * Porciento
            SaveSetting("Prendario", "keys", "AU", Val(value).ToString("0.00"))
            ListBox1.Items.Add("AU OK " & Now)
            AU = Val(value)
        Catch ex As Exception
            ' Any network, parsing or conversion error is only logged; AU and the saved setting
            ' keep their earlier values.
            ListBox1.Items.Add(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors saveOro for silver, using symbol AG and the porcentajeAG setting; it downloads the
    ''' exchange rate again rather than sharing the one fetched for gold.
    ''' </summary>
    Private Sub savePlata()
        Try
            Dim request As WebRequest
            Dim response As Stream
            Dim reader As StreamReader
            Dim value As String

            request = WebRequest.Create("https://kds.kitco.com:49234/iphoneFeed/getQuote?symbol=AG&apikey=YOUR_KITCO_API_KEY")
            response = request.GetResponse.GetResponseStream
            reader = New StreamReader(response)
            Using reader
                value = reader.ReadToEnd.Split(",")(2)
            End Using
            If value <= 0 Then Exit Sub
            request = WebRequest.Create("http://www.google.com/ig/calculator?hl=en&q=1USD=?MXN")
            response = request.GetResponse.GetResponseStream
            reader = New StreamReader(response)

            Dim cambio As String
            Using reader
                cambio = reader.ReadToEnd().Split(Chr(34))(3).Split(" ")(0)
            End Using
            If cambio <= 0 Then Exit Sub
            value = value * cambio / 31.1034768
            Dim Porciento As Double
            Porciento = GetSetting("Prendario", "Keys", "porcentajeAG", "")
            value = value / 100 * Porciento
            SaveSetting("Prendario", "keys", "AG", Val(value).ToString("0.00"))
            ListBox1.Items.Add("AG OK " & Now)
            AG = Val(value)
        Catch ex As Exception
            ListBox1.Items.Add(ex.Message)
        End Try
    End Sub


    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Both prices are refreshed before tmpCaja so it publishes the newest values; each fetch
        ' catches its own errors, so a failure in one still lets the rest of the tick run.
        saveOro()
        savePlata()
        Try
            tmpCaja()
        Catch ex As Exception
            ListBox1.Items.Add(ex.Message)
        End Try

    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        WindowState = FormWindowState.Normal
        ShowInTaskbar = True
    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' A user-driven minimize also hides the taskbar button; NotifyIcon1_MouseDoubleClick is
        ' the way back.
        If WindowState = FormWindowState.Minimized Then
            ShowInTaskbar = False
        End If
    End Sub


    ''' <summary>
    ''' Publishes branch prices and mirrors the current user's local cash rows to PostgreSQL; an
    ''' exception anywhere here reaches the handler in Timer1_Tick and skips the CAJA OK entry.
    ''' </summary>
    Private Sub tmpCaja()
        Dim str As New NpgsqlConnectionStringBuilder

        str.Host = GetSetting("prendario", "keys", "server", "")
        str.Database = "dorronor"
        str.UserName = "postgres"
        str.Password = "YOUR_DB_PASSWORD"


        Dim strCaja As String = GetSetting("Prendario", "keys", "home", "")
        ' The SQLite file is per user, found at the home setting, then the Windows user name, then
        ' caja.s3db.
        strCaja = My.Computer.FileSystem.CombinePath(strCaja, System.Environment.UserName)
        strCaja = My.Computer.FileSystem.CombinePath(strCaja, "caja.s3db")
        strCaja = "Data Source=" & strCaja & ";"
        Dim tabla As New DataTable
        Using cn As New SQLite.SQLiteConnection(strCaja)
            Using da As New SQLite.SQLiteDataAdapter("select * from tmp_dinero", cn)
                cn.Open()
                ' Every row of tmp_dinero is loaded into memory before the server is contacted.
                da.Fill(tabla)
                cn.Close()
            End Using
        End Using

        Dim sucursal As String = GetSetting("prendario", "keys", "sucursal", "")
        Dim sugerido As Double = Val(GetSetting("prendario", "keys", "sugerido", ""))
        Dim maximo As Double = Val(GetSetting("prendario", "keys", "maximo", ""))
        Using cn As New NpgsqlConnection(str.ConnectionString)
            ' AU and AG are 0 until their first fetch succeeds: today's price rows are then left as
            ' they are rather than replaced with zero prices.
            If AU > 0 AndAlso AG > 0 Then
                ' Deleting today's rows for the branch first keeps one ORO and one PLATA row per
                ' branch and day, however many ticks run.
                Using cm As New NpgsqlCommand("delete from prendario_precios where sucursal = @suc and fecha = current_date", cn)
                    cm.Parameters.AddWithValue("@suc", sucursal)
                    cn.Open()
                    cm.ExecuteNonQuery()
                    cn.Close()
                End Using

                Using cm As New NpgsqlCommand("insert into prendario_precios (sucursal,fecha,tipo,sugerido,maximo) values(@suc,current_date, 'ORO', @oro_sug,@oro_max),(@suc,current_date,'PLATA',@plata_sug,@plata_max)", cn)
                    cm.Parameters.Clear()
                    cm.Parameters.AddWithValue("@suc", sucursal)
                    ' Stored values are the per-gram price times each multiplier; with AU 800,
                    ' sugerido 0.7 and maximo 0.8, the ORO row gets 560 and 640.
                    cm.Parameters.AddWithValue("@oro_sug", AU * sugerido)
                    cm.Parameters.AddWithValue("@oro_max", AU * maximo)
                    cm.Parameters.AddWithValue("@plata_sug", AG * sugerido)
                    cm.Parameters.AddWithValue("@plata_max", AG * maximo)
                    cn.Open()
                    cm.ExecuteNonQuery()
                    cn.Close()
                End Using
            End If

            ' The user's earlier rows are cleared before reinserting, so tmp_caja holds a copy of
            ' the local table rather than piling up duplicates; rows are matched on the Windows
            ' user name in upper case.
            Using cm As New NpgsqlCommand("delete from tmp_caja where usuario =@user", cn)


                cm.Parameters.AddWithValue("@user", System.Environment.UserName.ToUpper)
                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using

            Using cm As New NpgsqlCommand("insert into tmp_caja (operacion,concepto,capital,interes,almacenaje,int_mor,alm_mor,penalizacion,comision,iva,usuario,fecha,hora,contrato,prenda,referencia,tipo,red) values(@op,@conc,@cap,@int,@alm,@int_m,@alm_m,@pena,@comi,@iva,@usuario,@fecha,@hora,@cont,@pren,@ref,@tipo,@red)", cn)
                ' One command is reused for all rows: its parameters are cleared and refilled from
                ' each row, and the connection is opened and closed around every insert. An empty
                ' local table leaves the user's tmp_caja rows deleted with nothing inserted.
                For Each r As DataRow In tabla.Rows


                    With cm.Parameters
                        .Clear()
                        .AddWithValue("@op", r.Item("operacion"))
                        .AddWithValue("@conc", r.Item("concepto"))
                        .AddWithValue("@cap", r.Item("capital"))
                        .AddWithValue("@int", r.Item("interes"))
                        .AddWithValue("@alm", r.Item("almacenaje"))
                        .AddWithValue("@int_m", r.Item("int_mor"))
                        .AddWithValue("@alm_m", r.Item("alm_mor"))
                        .AddWithValue("@pena", r.Item("penalizacion"))
                        .AddWithValue("@comi", r.Item("comision"))
                        .AddWithValue("@iva", r.Item("iva"))
                        .AddWithValue("@usuario", r.Item("usuario"))
                        .AddWithValue("@fecha", r.Item("fecha"))
                        .AddWithValue("@hora", r.Item("hora"))
                        .AddWithValue("@cont", r.Item("contrato"))
                        .AddWithValue("@pren", r.Item("prenda"))
                        .AddWithValue("@ref", r.Item("referencia"))
                        .AddWithValue("@tipo", r.Item("tipo"))
                        .AddWithValue("@red", r.Item("red"))
                    End With

                    cn.Open()
                    cm.ExecuteNonQuery()
                    cn.Close()
                Next


            End Using


        End Using

        ListBox1.Items.Add("CAJA OK " & Now())
    End Sub
End Class
