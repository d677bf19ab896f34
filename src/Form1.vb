Imports System.IO
Imports System.Net
Imports MetroFramework
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
''' <summary>
''' Exports a per-article stock comparison between two chosen dates from a SQL Server database to a
''' semicolon-separated file, after a one-time connection setup and a licence check. On first run
''' the user enters server, user, password and database and tests them with Button2, which lists the
''' tenants from tMandant. Button1 then writes them to set.ini and restarts the program. On later
''' starts Form1_Load reads set.ini back with the same character transform, locks the setup controls
''' and calls Lizenzcheck, which can end the program. Button3 and Lizenzcheck build their
''' connections from the four text boxes, so those boxes are the state all handlers share.
''' </summary>
Public Class Form1
    Public Pfad As String = Directory.GetCurrentDirectory
    Public fileReader As String
    Public Verbund As String
    ''' <summary>
    ''' Holds the saved tenant entry split at "|": index 0 is the tenant name and index 1 is its
    ''' database.
    ''' </summary>
    Public Mandanteninfo() As String
    Public myAdapter As New SqlConnection
    Public conn As SqlConnection
    Public conn2 As SqlConnection
    Public Server As String
    Public User As String
    Public PW As String
    Public DB As String
    Public abrufstring As String
    Public RegistriertAm As String
    ''' <summary>
    ''' Set from the licence response and compared with "disabled" and "demo" in Lizenzcheck.
    ''' </summary>
    Public Lizenz As String
    ''' <summary>
    ''' Company name with quotes, ampersands, spaces and apostrophes removed; it is sent as the host
    ''' value of the licence request and shown in the failure message.
    ''' </summary>
    Public Firmenname As String

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim Pfad As String = Directory.GetCurrentDirectory

        ' Enabled only once a saved configuration exists, so the export controls stay locked until
        ' setup has been saved.
        GroupBox1.Enabled = False
        If My.Computer.FileSystem.FileExists(Pfad & "\set.ini") = True Then
            GroupBox2.Enabled = False
            Button1.Enabled = False
            GroupBox1.Enabled = True

            ' Lines are read in the order Button1_Click_1 writes them: server, user, password,
            ' database, tenant entry.
            Dim fs As System.IO.FileStream = New System.IO.FileStream("set.ini", System.IO.FileMode.Open)
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(fs)
            Dim abl As String
            Dim c1 As Integer
            Dim Z1 As Integer
            abl = sr.ReadLine()
            For Z1 = 1 To Len(abl)
                ' Reverses the transform used when saving. Each code is subtracted from 255
                ' together with its distance from the last character, and applying the same
                ' formula twice restores the original. For "ab", position 1 gives 255-97-1=157 and
                ' position 2 gives 255-98-0=157; decoding 157 at position 1 gives 255-157-1=97
                ' again.
                c1 = 255 - Asc(Mid(abl, Z1, 1)) - (Len(abl) - Z1)
                Verbund = Verbund & Chr(c1)
            Next
            TextBox1.Text = Verbund
            ' Verbund is a field used as the accumulator, so it must be cleared before each line
            ' or the next value would be appended to the previous one.
            Verbund = ""

            abl = sr.ReadLine()
            For Z1 = 1 To Len(abl)
                c1 = 255 - Asc(Mid(abl, Z1, 1)) - (Len(abl) - Z1)
                Verbund = Verbund & Chr(c1)
            Next
            TextBox2.Text = Verbund
            Verbund = ""

            abl = sr.ReadLine()
            For Z1 = 1 To Len(abl)
                c1 = 255 - Asc(Mid(abl, Z1, 1)) - (Len(abl) - Z1)
                Verbund = Verbund & Chr(c1)
            Next
            TextBox3.Text = Verbund
            Verbund = ""

            abl = sr.ReadLine()
            For Z1 = 1 To Len(abl)
                c1 = 255 - Asc(Mid(abl, Z1, 1)) - (Len(abl) - Z1)
                Verbund = Verbund & Chr(c1)
            Next
            TextBox4.Text = Verbund
            Verbund = ""

            abl = sr.ReadLine()
            For Z1 = 1 To Len(abl)
                c1 = 255 - Asc(Mid(abl, Z1, 1)) - (Len(abl) - Z1)
                Verbund = Verbund & Chr(c1)
            Next
            ComboBox1.Items.Add(Verbund)
            ' Setting the index raises SelectedIndexChanged, which overwrites TextBox4 with the
            ' database part of the saved entry.
            ComboBox1.SelectedIndex = 0
            Mandanteninfo = Split(ComboBox1.SelectedItem, "|")

            Verbund = ""

            sr.Close()
            Button2.Enabled = False
            ' Runs only when a configuration exists and uses the text box values just filled in.
            Lizenzcheck()
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            conn = New SqlConnection
            ' Credentials go straight from the text boxes into the connection string;
            ' Button3_Click and Lizenzcheck build the same string.
            conn.ConnectionString = "server=" & TextBox1.Text & ";user id=" & TextBox2.Text & ";password=" & TextBox3.Text & ";database=" & TextBox4.Text
            conn.Open()
            MsgBox("Verbindung OK. Bitte Mandanten & DB auswählen, danach speichern.")
            ComboBox1.Enabled = True
            ' Each tenant becomes one item "name|database", the format that
            ' ComboBox1_SelectedIndexChanged splits and Button1_Click_1 saves.
            Dim cmd As SqlCommand = New SqlCommand("SELECT cName, cDB from tMandant", conn)
            Dim myReader As SqlDataReader
            myReader = cmd.ExecuteReader
            ComboBox1.Items.Clear()
            While myReader.Read()
                ComboBox1.Items.Add(myReader.GetString(0) & "|" & myReader.GetString(1))
            End While
            conn.Close()
            ' Saving is enabled only after the connection and the tenant query have succeeded.
            Button1.Enabled = True
        Catch ex As SystemException
            MsgBox("Keine Verbindung zur Datenbank: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim abl() As String
        abl = Split(ComboBox1.SelectedItem, "|")
        ' Points the connection at the chosen tenant's database by copying the part after "|" into
        ' the database box.
        TextBox4.Text = abl(1)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Disabled while the export runs so a second click cannot start a parallel export; the
        ' button is restored after the Try block.
        Button3.Text = "Lade..."
        Button3.Enabled = False
        Dim sw As StreamWriter = Nothing

        Try
            ' Dates are passed as yyyy-MM-dd strings, and the query appends T00:00:00 and
            ' T23:59:59, so both chosen days are covered in full.
            Dim abl1 As String = MonthCalendar1.SelectionRange.Start.ToString("yyyy-MM-dd")
            Dim abl2 As String = MonthCalendar2.SelectionRange.Start.ToString("yyyy-MM-dd")

            ' The file is created, or overwritten, in the current directory as
            ' Export_<start>_<end>.csv before the connection opens; the same path is built again
            ' at the end to open it.
            Dim fs As System.IO.FileStream = New System.IO.FileStream(Directory.GetCurrentDirectory & "\Export_" & Replace(abl1, ".", "") & "_" & Replace(abl2, ".", "") & ".csv", System.IO.FileMode.Create)
            sw = New StreamWriter(fs)
            conn = New SqlConnection
            conn.ConnectionString = "server=" & TextBox1.Text & ";user id=" & TextBox2.Text & ";password=" & TextBox3.Text & ";database=" & TextBox4.Text
            conn.Open()

            ' Works out stock levels backwards from the current stock. Movements from the end time
            ' up to now are undone to get the end stock, then movements inside the range are
            ' undone to get the start stock. Example: current 100, with 30 out and 10 in since the
            ' end, gives 120 at the end; 20 out and 50 in within the range gives 120+20-50=90 at
            ' the start and Differenz 30. The range window stops one second before the end time,
            ' so a movement stamped exactly then is counted once. Only the first row per article
            ' is kept.
            Dim cmd As SqlCommand = New SqlCommand("-- Zur richtigen Daten wechseln


            SET NOCOUNT ON;
            -- Benötigte Variablen deklarieren
            DECLARE @Startzeitpunkt datetime
            DECLARE @Endzeitpunkt datetime
            DECLARE @kArtikel int
            DECLARE @cArtNr varchar(100)
            DECLARE @cBarcode varchar(255)
            DECLARE @fEKNetto decimal(28,15)
            DECLARE @cName varchar(255)
            DECLARE @Bestand_Aktuell decimal(28,15)
            DECLARE @Bestand_Endzeitpunkt decimal(28,15)
            DECLARE @Bestand_Startzeitpunkt decimal(28,15)
            DECLARE @Menge_Warenausgang decimal(28,15)
            DECLARE @Menge_Wareneingang decimal(28,15)

            -- Den Start und Endzeitpunkt für die Auswertung definieren
            SET @Startzeitpunkt = CAST(@Startdatum + 'T00:00:00' as datetime)
            SET @Endzeitpunkt = CAST(@Enddatum + 'T23:59:59' as datetime)

            -- Temporäre Tabelle erstellen in der die ausgewerteten Daten gesammelt werden
            CREATE TABLE #Bestandsauswertung ( InterneID int, Artikelnummer varchar(255), Artikelbezeichnung varchar(255), Barcode varchar(255), EKNetto decimal(28,15), Bestand_Start decimal(28,15), Bestand_Ende decimal(28,15), Differenz decimal(28,15) )

            -- Die gesuchten Artikeldaten abrufen
            DECLARE Artikeldaten CURSOR FOR
            SELECT tArtikel.kArtikel,  tArtikel.cArtNr, tArtikel.cBarcode, tArtikel.fEKNetto, tArtikelBeschreibung.cName, tlagerbestand.fLagerbestandEigen
            FROM tArtikel INNER JOIN tArtikelBeschreibung ON (tArtikel.kArtikel = tArtikelBeschreibung.kArtikel) INNER JOIN tlagerbestand ON (tArtikel.kArtikel = tlagerbestand.kArtikel)
            WHERE tArtikel.cLagerAktiv = 'Y' AND tArtikel.kStueckliste = 0 AND tArtikel.nIstVater = 0 AND tArtikelBeschreibung.kSprache = 1 AND tArtikelBeschreibung.kShop = 0 AND tArtikelBeschreibung.kPlattform = 1

            -- Die Variablen mit den entsprechenden Werten belegen und 
            OPEN Artikeldaten;
            FETCH NEXT FROM Artikeldaten INTO @kArtikel, @cArtNr, @cBarcode, @fEKNetto, @cName, @Bestand_Aktuell;

            -- Alle gefundenen Artikel nacheinander durchlaufen
            WHILE @@FETCH_STATUS = 0
            BEGIN
                -- Ermittle die Warenausgänge seit dem heutigen Datum und dem Endzeitpunkt
                SELECT @Menge_Warenausgang = COALESCE(SUM(fAnzahl), 0) FROM tWarenLagerAusgang WHERE kArtikel = @kArtikel AND dErstellt BETWEEN @Endzeitpunkt AND CURRENT_TIMESTAMP

                -- Ermittle die Wareningänge seit dem heutigen Datum und dem Endzeitpunk
                SELECT @Menge_Wareneingang = COALESCE(SUM(fAnzahl), 0) FROM tWarenLagerEingang WHERE kArtikel = @kArtikel AND dErstellt BETWEEN @Endzeitpunkt AND CURRENT_TIMESTAMP

                -- Speichere den Bestand der zum Endzeitpunkt vorhanden war in eine Variable
                SET @Bestand_Endzeitpunkt = @Bestand_Aktuell + @Menge_Warenausgang - @Menge_Wareneingang

                -- Ermittle die Warenausgänge seit dem heutigen Datum und dem Endzeitpunkt
                SELECT @Menge_Warenausgang = COALESCE(SUM(fAnzahl), 0) FROM tWarenLagerAusgang WHERE kArtikel = @kArtikel AND dErstellt BETWEEN @Startzeitpunkt AND DATEADD(second, -1, @Endzeitpunkt)

                -- Ermittle die Wareningänge seit dem heutigen Datum und dem Endzeitpunk
                SELECT @Menge_Wareneingang = COALESCE(SUM(fAnzahl), 0) FROM tWarenLagerEingang WHERE kArtikel = @kArtikel AND dErstellt BETWEEN @Startzeitpunkt AND DATEADD(second, -1, @Endzeitpunkt)

                -- Speichere den Bestand der zum Startzeit vorhanden war in eine Variable
                SET @Bestand_Startzeitpunkt = @Bestand_Endzeitpunkt + @Menge_Warenausgang - @Menge_Wareneingang

                -- Prüfe ob bereits eine Auswertung für diesen Artikel vorhanden ist, kann passieren wenn der Artikel in mehreren Kategorien der Abfrage vorhanden ist
                IF NOT EXISTS(SELECT InterneID FROM #Bestandsauswertung WHERE InterneID = @kArtikel)
                BEGIN
                    -- Füge die Bestandsdaten in die temporäre Tabelle ein
                    INSERT INTO #Bestandsauswertung
                    (InterneID , Artikelnummer , Artikelbezeichnung, Barcode , EKNetto, Bestand_Start, Bestand_Ende, Differenz)
                    VALUES
                    (@kArtikel, @cArtNr, @cName, @cBarcode, @fEKNetto, @Bestand_Startzeitpunkt, @Bestand_Endzeitpunkt, @Bestand_Endzeitpunkt - @Bestand_Startzeitpunkt)
                END
                FETCH NEXT FROM Artikeldaten INTO @kArtikel, @cArtNr, @cBarcode, @fEKNetto, @cName, @Bestand_Aktuell;
            END
            CLOSE Artikeldaten;
            DEALLOCATE Artikeldaten;

            -- Rufe die gesammelten Daten aus der temporären Tabelle ab und lösche sie anschliessend
            SELECT * FROM #Bestandsauswertung
            DROP TABLE #Bestandsauswertung", conn)

            ' The header matches the eight columns of the temporary table in order, since SELECT *
            ' returns them in that order.
            sw.WriteLine("InterneID;Artikelnummer;Artikelbezeichnung;Barcode;EKNetto;Bestand_Start;Bestand_Ende;Differenz")
            ' Zero removes the command time limit, because the cursor visits every stock-kept
            ' article one by one and can run long.
            cmd.CommandTimeout = 0
            cmd.Parameters.AddWithValue("@Startdatum", abl1)
            cmd.Parameters.AddWithValue("@Enddatum", abl2)

            Dim myReader As SqlDataReader
            myReader = cmd.ExecuteReader
            ' One buffer sized to the column count is reused for every row.
            Dim myArray(myReader.FieldCount - 1) As Object
            While myReader.Read()
                myReader.GetValues(myArray)
                ' A field is quoted only if it contains a semicolon, a quote or a line break, and
                ' inner quotes are doubled: a"b becomes "a""b" and 12;5 becomes "12;5". Database
                ' NULLs arrive as DBNull and are written as empty fields.
                sw.WriteLine(String.Join(";", myArray.Select(Function(f) If(f.ToString.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, f.ToString, """" & f.ToString.Replace("""", """""") & """"))))

            End While

            conn.Close()
            sw.Close()

            ' Opens the finished file with the program associated with .csv; the writer is closed
            ' first so all content has been written.
            System.Diagnostics.Process.Start(Directory.GetCurrentDirectory & "\Export_" & Replace(abl1, ".", "") & "_" & Replace(abl2, ".", "") & ".csv")
        Catch ex As SystemException
            MsgBox("Keine Verbindung zur Datenbank: " & ex.Message)
        Finally
            ' Closes the writer and the connection even when an error occurred midway, in which
            ' case the rows written so far stay in the file.
            If sw IsNot Nothing Then sw.Close()
            If conn IsNot Nothing Then conn.Close()
        End Try

        Button3.Text = "Export Erstellen"
        Button3.Enabled = True
    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        Dim abl1 As String = ""
        Dim abl2 As String = ""
        'Einstellungen abspeichern
        Dim fs As System.IO.FileStream = New System.IO.FileStream(Directory.GetCurrentDirectory & "\set.ini", System.IO.FileMode.Create)
        ' Writes five lines in the order Form1_Load reads them, so any change to the order or
        ' count here must be made there too.
        Dim sw As StreamWriter = New StreamWriter(fs)
        For a = 1 To Len(TextBox1.Text)
            ' This is the same per-character transform as in Form1_Load, which undoes it because,
            ' for the same length and position, the formula is its own inverse. abl1 is a String
            ' holding the number, and Chr converts it back.
            abl1 = 255 - Asc(Mid(TextBox1.Text, a, 1)) - (Len(TextBox1.Text) - a)
            abl2 = abl2 & Chr(abl1)
        Next
        sw.WriteLine(abl2)

        abl2 = ""
        For a = 1 To Len(TextBox2.Text)
            abl1 = 255 - Asc(Mid(TextBox2.Text, a, 1)) - (Len(TextBox2.Text) - a)
            abl2 = abl2 & Chr(abl1)
        Next
        sw.WriteLine(abl2)

        abl2 = ""
        For a = 1 To Len(TextBox3.Text)
            abl1 = 255 - Asc(Mid(TextBox3.Text, a, 1)) - (Len(TextBox3.Text) - a)
            abl2 = abl2 & Chr(abl1)
        Next
        sw.WriteLine(abl2)

        abl2 = ""
        For a = 1 To Len(TextBox4.Text)
            abl1 = 255 - Asc(Mid(TextBox4.Text, a, 1)) - (Len(TextBox4.Text) - a)
            abl2 = abl2 & Chr(abl1)
        Next
        sw.WriteLine(abl2)

        abl2 = ""
        ' Saves the selected tenant entry, which Form1_Load later splits at "|" into
        ' Mandanteninfo.
        For a = 1 To Len(ComboBox1.SelectedItem)
            abl1 = 255 - Asc(Mid(ComboBox1.SelectedItem, a, 1)) - (Len(ComboBox1.SelectedItem) - a)
            abl2 = abl2 & Chr(abl1)
        Next
        sw.WriteLine(abl2)

        sw.Close()
        MsgBox("Verbindung Gespeichert. Anwendung wird neu gestartet.")
        ' Restarting makes Form1_Load run again with set.ini present, which locks the setup
        ' controls and runs the licence check.
        Application.Restart()
    End Sub
    Public Sub Lizenzcheck()
        Try
            ' A local connection, separate from the field of the same name.
            Dim myAdapter As New SqlConnection
            myAdapter.ConnectionString = "server=" & TextBox1.Text & ";user id=" & TextBox2.Text & ";password=" & TextBox3.Text & ";database=" & TextBox4.Text
            myAdapter.Open()
            ' TOP 1 means the loop below runs at most once; with no active company, Firmenname
            ' keeps its previous value.
            Dim cmd As SqlCommand = New SqlCommand("Select top 1 cname from dbo.tFirma where cAktiv = 'Y'", myAdapter)
            Dim myReader As SqlDataReader
            myReader = cmd.ExecuteReader
            While myReader.Read()
                ' Characters that would disturb the query string are stripped before the name goes
                ' into the licence URL.
                Firmenname = myReader.GetString(0).Replace(Chr(34), "").Replace("&", "").Replace(" ", "").Replace("'", "")
            End While
            myAdapter.Close()
            'Lizenz abrufen
            Dim request As Net.WebRequest
            Dim response As Net.WebResponse
            Dim data As IO.Stream
            Dim reader As IO.StreamReader
            ' Queries the licence service, passing the cleaned company name, the application title
            ' and the version as query values.
            request = Net.WebRequest.Create("https://lizenz.musterhaus.example/api.php?bratavan_api=true&type=check_licence&host=" & Firmenname & "&plugin_id=" & My.Application.Info.Title & "&installed_version=" & My.Application.Info.Version.ToString)
            response = request.GetResponse()
            data = response.GetResponseStream()
            reader = New IO.StreamReader(data)
            Dim abf As String = reader.ReadToEnd()
            Dim JsonObject As JObject = JObject.Parse(abf)
            Dim objects = JsonObject.Children().ToList

            'Ausgabe
            For Each jp As JProperty In objects
                ' Only the top-level properties licence and register_date are used; any other
                ' property is skipped by the Select Case.
                jp.CreateReader()

                Select Case jp.Name
                    Case "licence"
                        Lizenz = jp.Value.ToString

                    Case "register_date"
                        RegistriertAm = jp.Value.ToString
                End Select
            Next

            ' Any licence value other than disabled or demo lets the program continue without a
            ' message.
            If Lizenz = "disabled" Then
                MsgBox("Die Lizenz für diese Software ist abgelaufen. Bitte wenden Sie sich an den Musterhaus Support (support@musterhaus.example).")
                Application.Exit()
            End If
            If Lizenz = "demo" Then
                ' register_date is parsed with the date rules of the current culture.
                Dim datum As Date = Convert.ToDateTime(RegistriertAm)
                ' Whole days since registration: a registration 10 days ago gives 10 and a message
                ' with 4 remaining days, and from 14 days on the program exits.
                Dim differenz As Integer = (Date.Now.Subtract(datum)).Days

                If differenz < 14 Then
                    MsgBox("Dies ist eine Demolizenz. Sie können die Anwendung noch " & (14 - differenz).ToString & " Tag(e) testen.")
                Else
                    MsgBox("Die Lizenz für diese Software ist abgelaufen. Bitte wenden Sie sich an den Musterhaus Support (support@musterhaus.example).")
                    Application.Exit()
                End If
            End If

            reader.Close()
            response.Close()
        Catch ex As SystemException
            ' A failure in the database query, the web request or the JSON parsing ends the
            ' program, so it does not run without a completed check.
            MsgBox("Die Lizenzprüfung kann gerade nicht durchgeführt werden. Bitte prüfen Sie Ihre Internetverbindung und versuchen Sie es später erneut. Die Lizenzkennung lautet: " & Firmenname & " - " & ex.Message.ToString)
            Application.Exit()
        End Try
    End Sub
End Class
