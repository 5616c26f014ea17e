Imports System.IO
Imports System.Text

''' <summary>
''' The shared collection hands every test class the same running Programm. xUnit does not run tests
''' of one collection in parallel, so only one test drives the main window at a time.
''' </summary>
<Collection("Programm")>
Public Class CsvTests
    Private ReadOnly programm As Programm

    Public Sub New(ByVal p As Programm)
        programm = p
    End Sub

    <Fact>
    Public Sub Csv_schreibtKopfUndViertelstundenUndMerktOrdner()
        Dim ordner As String = Programm.NeuerOrdner
        Dim ziel As String = Path.Combine(ordner, "ausgabe.csv")
        ' Oeffnen clicks the open button and answers the file dialog. The format dialog, the save
        ' dialog and WarteAufEnde then have to follow in this order.
        programm.Oeffnen(MsconsDatei.Schreiben(ordner, "01067"))
        Programm.Klicken("Format wählen", "CSV")
        Programm.DateiAngeben("Datei speichern unter:", ziel)
        programm.WarteAufEnde("CSV-Datei wurde erfolgreich abgespeichert... ok!")

        ' The file is read in the system default encoding, and the expected lines assume that
        ' encoding.
        Dim zeilen As String() = File.ReadAllLines(ziel, Encoding.Default)
        Assert.Equal("Zeitstempel;1-1:1.29.0 [kW];1-1:2.29.0 [kW]; Zählpunkt", zeilen(0))
        ' One header line plus 96 quarter hours on each of the two days: 1 + 2 × 96 = 193 lines.
        Assert.Equal(1 + 2 * 96, zeilen.Length)
        ' The first row is day 1, quarter 0, stamped with its end time 00:15. Its values are
        ' Wert(1, 1, 0) = "110.00" and Wert(1, 2, 0) = "120.00", written with a decimal comma.
        Assert.Equal("01·01·2021 00:15;110,00;120,00;00000000000000001234", zeilen(1))
        ' Row 54 is quarter 53 of day 1. It ends at 54 × 15 = 810 minutes, which is 13:30.
        Assert.Equal("01·01·2021 13:30;110,53;120,53;00000000000000001234", zeilen(54))
        ' The last quarter of a day ends at 24:00 and not at 00:00 of the next day.
        Assert.Equal("02·01·2021 24:00;210,95;220,95;00000000000000001234", zeilen(192))
        Assert.Equal(ordner, File.ReadAllText(Path.Combine(Programm.Programmordner, "oeffnen.txt")))
        Assert.Equal(ordner, File.ReadAllText(Path.Combine(Programm.Programmordner, "speichern.txt")))
        ' Jede "..."-Zeile ist durch ihr Ergebnis ersetzt, keine andere Zeile fehlt.
        Assert.Equal({"Überprüfung, ob alle wichtigen Service-Segmente vorhanden... ok!", "Ermittle Stadt aus PLZ... ok!",
                      "Überprüfung, ob alle Lokationsdaten vorhanden... ok!", "Überprüfung, wieviele Spalten benötigt werden... ok!",
                      "Konvertierung wird vorbereitet, bitte warten!", "(Je größer die MSCONS-Datei ist, desto länger kann die Startphase dauern!)",
                      "Anzahl der Tage ermitteln... ok!", "Daten werden nun geschrieben (siehe Fortschrittbalken)...",
                      "1. Tag wird geschrieben", "2. Tag wird geschrieben", "Daten wurden erstellt... ok!",
                      "CSV-Datei wurde erfolgreich abgespeichert... ok!"}, programm.Statuszeilen)
    End Sub

    ' Eine Datei ohne LOC und ein Tag ohne Werte halten die Konvertierung nicht auf: die Zeilen der
    ' Tage mit Werten werden geschrieben, ohne LOC mit leerem Zählpunkt.
    <Theory>
    <InlineData(Nothing, New Integer() {96}, "")>
    <InlineData("10115", New Integer() {96, 0}, "00000000000000001234")>
    Public Sub Csv_ohneLocOderTagOhneWerte_schreibtDieTageMitWerten(ByVal plz As String, ByVal werte As Integer(), ByVal zaehlpunkt As String)
        Dim ordner As String = Programm.NeuerOrdner
        Dim ziel As String = Path.Combine(ordner, "ausgabe.csv")
        ' With plz Nothing there is no LOC segment. With {96, 0} the second day has its DTM and
        ' LIN segments but no QTY.
        programm.Oeffnen(MsconsDatei.Schreiben(ordner, plz, werte:=werte))
        Programm.Klicken("Format wählen", "CSV")
        Programm.DateiAngeben("Datei speichern unter:", ziel)
        programm.WarteAufEnde("CSV-Datei wurde erfolgreich abgespeichert... ok!")

        Dim zeilen As String() = File.ReadAllLines(ziel, Encoding.Default)
        ' Only the header and the 96 rows of day 1 are written, so the day without values adds no
        ' row.
        Assert.Equal(1 + 96, zeilen.Length)
        Assert.Equal("01·01·2021 00:15;110,00;120,00;" & zaehlpunkt, zeilen(1))
        Assert.Equal("01·01·2021 24:00;110,95;120,95;" & zaehlpunkt, zeilen(96))
    End Sub
End Class
