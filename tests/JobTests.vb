' The jobs of ../shared/JOBS.md, through Form1 as My.Application makes it and its own handlers, against the
' SQL Server stand-in on PostgreSQL that .ci/run starts. Message boxes are closed here and their texts kept.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives the application's main form, as its own My.Application startup code builds it, by setting
''' its controls and clicking its buttons, against data that the constructor reloads from data.sql
''' before each test. It then checks the form's state, the texts of the message boxes shown and the
''' files written. A timer closes every message box shortly after it opens and keeps its text in
''' Messages, so handlers that show one carry on, and Closings records why the form was asked to
''' close. Saved chains Connected, Speichern and a second Start to stand for the program's restart
''' after saving.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ReadOnly Messages As New List(Of String)
    ReadOnly Closings As New List(Of CloseReason)
    ReadOnly Forms As New List(Of Form)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, and a modal message box pumps messages, so a
    ''' box shown from inside PerformClick is closed and the click returns.
    ''' </summary>
    WithEvents Boxes As New Timer With {.Interval = 50}

    Sub New()
        ' Fixes number formatting so that decimals in the exported CSV come out with a point, as
        ' the expected lines are written.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ' Each test gets a new empty working directory, so set.ini and export files never carry
        ' over between tests, and Start finds no set.ini unless Saved wrote one.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
        Using conn As New SqlConnection("server=localhost;user id=sa;password=sa04jT14;database=eazybusiness")
            conn.Open()
            ' xUnit builds a new instance for each test, so the whole of data.sql runs again
            ' before every test, in one command.
            Call New SqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.sql")), conn).ExecuteNonQuery()
        End Using
        Boxes.Start()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Boxes.Dispose()
        Forms.ForEach(Sub(f) f.Dispose())
    End Sub

    Sub CloseMessageBoxes() Handles Boxes.Tick
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            ' The text is read by reflection from the box's non-public msgbox_text field, since
            ' the box type offers no public way to get it.
            Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            box.Close()
        Next
    End Sub

    ' The main form as My.Application makes it, shown; an Application.Exit that asks it to close is kept, not done
    Function Start() As Form
        ' Reflection is used because MyApplication is not public; OnCreateMainForm sets MainForm
        ' as the application's startup would, but without running its message loop.
        Dim type = GetType(Form1).Assembly.GetType("Lagerbewertung.My.MyApplication"), app = Activator.CreateInstance(type)
        Dim members = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
        type.GetMethod("OnCreateMainForm", members).Invoke(app, Nothing)
        Dim form As Form = type.GetProperty("MainForm", members).GetValue(app)
        AddHandler form.FormClosing, Sub(s, e)
                                         Closings.Add(e.CloseReason)
                                         ' Only closings asked for by Application.Exit are
                                         ' cancelled, so the form stays usable after the licence
                                         ' check ends the program, and the reason is still
                                         ' recorded.
                                         e.Cancel = e.CloseReason = CloseReason.ApplicationExitCall
                                     End Sub
        Forms.Add(form)
        form.Show()
        Return form
    End Function

    Shared Function C(form As Form, name As String) As Object
        ' Single makes the test fail when the name matches no control or more than one, searching
        ' nested controls too.
        Return form.Controls.Find(name, True).Single()
    End Function

    Shared Function Mandanten(form As Form) As IEnumerable(Of String)
        Return CType(C(form, "ComboBox1"), ComboBox).Items.Cast(Of String)()
    End Function

    ' Testen with the README's login and Server localhost
    Function Connected(Optional password As String = "sa04jT14") As Form
        Dim form = Start()
        C(form, "TextBox1").Text = "localhost"
        C(form, "TextBox3").Text = password
        C(form, "Button2").PerformClick()
        Return form
    End Function

    ' Speichern with the first Mandant, then the start that the program's restart makes
    Function Saved() As Form
        Dim form = Connected()
        C(form, "ComboBox1").SelectedIndex = 0
        ' Speichern must end in an exception mentioning Restart. It is caught here rather than
        ' restarting the program, and the new Start then reads the set.ini just written in the
        ' same directory.
        Dim restart = Record.Exception(Sub() C(form, "Button1").PerformClick())
        Assert.Contains("Restart", restart.Message)
        form.Dispose()
        Return Start()
    End Function

    <Fact>
    Sub Start_without_set_ini_opens_the_connection_part_and_locks_the_export()
        Dim form = Start()
        Assert.Equal("Lagerbewertung", form.Text)
        Assert.True(C(form, "GroupBox2").Enabled)
        Assert.False(C(form, "GroupBox1").Enabled)
        Assert.False(C(form, "Button1").Enabled)
    End Sub

    <Fact>
    Sub Testen_lists_the_Mandanten_and_unlocks_Speichern()
        Dim form = Connected()
        Assert.StartsWith("Verbindung OK", Messages.Single())
        Assert.Equal({"Hauptmandant|eazybusiness", "Zweiter Mandant|mandant2"}, Mandanten(form))
        Assert.True(C(form, "Button1").Enabled)
    End Sub

    <Fact>
    Sub Testen_with_a_wrong_password_shows_why_and_lists_nothing()
        Dim form = Connected("falsch")
        Assert.StartsWith("Keine Verbindung zur Datenbank: ", Messages.Single())
        Assert.Contains("password", Messages.Single())
        Assert.Empty(C(form, "ComboBox1").Items)
        Assert.False(C(form, "Button1").Enabled)
    End Sub

    <Fact>
    Sub Choosing_a_Mandant_puts_its_database_into_Datenbank()
        Dim form = Connected()
        C(form, "ComboBox1").SelectedIndex = 1
        Assert.Equal("mandant2", C(form, "TextBox4").Text)
    End Sub

    <Fact>
    Sub Speichern_writes_set_ini_and_the_next_start_reads_it_back()
        Dim form = Saved()
        Assert.Equal(5, File.ReadAllLines("set.ini").Length)
        ' Messages(0) is the box from Testen, so the box shown by Speichern is at index 1.
        Assert.Equal("Verbindung Gespeichert. Anwendung wird neu gestartet.", Messages(1))
        Assert.Equal({"localhost", "sa", "sa04jT14", "eazybusiness"}, {1, 2, 3, 4}.Select(Function(i) C(form, "TextBox" & i).Text))
        Assert.Equal({"Hauptmandant|eazybusiness"}, Mandanten(form))
        Assert.False(C(form, "GroupBox2").Enabled)
        Assert.True(C(form, "GroupBox1").Enabled)
    End Sub

    <Fact>
    Sub The_licence_check_names_the_active_company_and_ends_the_program()
        Saved()
        Assert.StartsWith("Die Lizenzprüfung kann gerade nicht durchgeführt werden.", Messages.Last())
        Assert.Contains("Die Lizenzkennung lautet: MusterSöhneOBrienGmbH - ", Messages.Last())
        Assert.Equal(CloseReason.ApplicationExitCall, Closings.Single())
    End Sub

    <Fact>
    Sub Export_writes_the_stock_at_start_and_end_of_the_period_per_article()
        Dim form = Saved()
        C(form, "MonthCalendar1").SetDate(#11/1/2026#)
        C(form, "MonthCalendar2").SetDate(#11/30/2026#)
        C(form, "Button3").PerformClick()
        Assert.Equal({"InterneID;Artikelnummer;Artikelbezeichnung;Barcode;EKNetto;Bestand_Start;Bestand_Ende;Differenz",
                      "1;A-1;Schraube;4001;2.500000000000000;91.000000000000000;97.000000000000000;6.000000000000000",
                      "2;A-2;Mutter;;10.000000000000000;8.000000000000000;7.000000000000000;-1.000000000000000"},
                     File.ReadAllLines("Export_2026-11-01_2026-11-30.csv"))
        Assert.True(C(form, "Button3").Enabled)
    End Sub
End Class
