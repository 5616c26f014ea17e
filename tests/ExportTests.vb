Imports System.IO

<Collection("Programm")>
Public Class ExportTests
    Private ReadOnly programm As Programm

    ' Qualifier je Viertelstunde reihum: wahrer Wert, Ersatzwert, fehlender Wert; dazu die Zeile
    ' ihrer Farbe in der Legende (Spalte E).
    Private Shared ReadOnly Qualifier As String() = {"220", "99", "ZZ"}
    Private Shared ReadOnly Legendenzeile As Integer() = {2, 3, 5}

    Public Sub New(ByVal p As Programm)
        programm = p
    End Sub

    <Theory>
    <InlineData("Excel", "xls", ".", "Interior.ColorIndex")>
    <InlineData("Calc", "ods", ",", "CellBackColor")>
    Public Sub Export_schreibtBlattJeZaehlpunktMitKopfRasterWertenUndFarben(ByVal format As String, ByVal endung As String, ByVal komma As String, ByVal farbe As String)
        Dim ordner As String = Programm.NeuerOrdner
        Dim ziel As String = Path.Combine(ordner, "ausgabe." & endung)
        programm.Oeffnen(MsconsDatei.Schreiben(ordner, "10115", status:=Function(q) Qualifier(q Mod 3)))
        Programm.Klicken("Format wählen", format)
        Programm.DateiAngeben("MSCONS-Datei speichern unter:", ziel)
        programm.WarteAufEnde(format & " im Hintergrund wird nun geschlossen... ok!")

        Dim zeilen As String() = File.ReadAllLines(ziel)
        Dim feld = Function(anfang As String, spalte As Integer) zeilen.First(Function(z) z.StartsWith(anfang)).Split(CChar(vbTab))(spalte - 1)
        Assert.Equal("00000000000000001234", zeilen(0))
        Assert.DoesNotContain(zeilen, Function(z) z.StartsWith("Tabelle"))
        Assert.Equal("DE0000011011500000000000000001234", feld("Zählpunktbezeich", 3))
        Assert.Equal("Deutschland", feld("Land:", 3))
        Assert.Equal("10115 Berlin", feld("Postleitzahl:", 3))
        Assert.Equal("Lastgang für beliebige Zeiträume", feld("Nachrichtentyp:", 3))

        ' Raster 00:00 bis 24:00, je Tag und Kanal eine Spalte (C bis F) mit den Werten der Datei.
        Dim raster As List(Of String) = zeilen.Where(Function(z) z Like "##:##" & vbTab & "##:##*").ToList
        Assert.Equal(96, raster.Count)
        Dim blatt As Tabellen.Blatt = Tabellen.Tabellentext.ZuletztGespeichert(0)
        For q As Integer = 0 To 95
            Dim werte = From t In {1, 2} From k In {1, 2} Select MsconsDatei.Wert(t, k, q).Replace(".", komma)
            Dim zeit = Function(v As Integer) (v \ 4).ToString("00") & ":" & ((v Mod 4) * 15).ToString("00")
            Assert.Equal(String.Join(vbTab, {zeit(q), zeit(q + 1)}.Concat(werte)), raster(q))
            For spalte As Integer = 3 To 6
                Assert.Equal(blatt.Zelle(Legendenzeile(q Mod 3), 5).Formate(farbe), blatt.Zelle(17 + q, spalte).Formate(farbe))
            Next
        Next
    End Sub

    ' Zwei Zählpunkte, der erste mit Qualifier hinter der Bezeichnung, und am ersten Tag die Umstellung
    ' auf Sommerzeit (92 Werte): jedes Blatt trägt Namen und Bezeichnung seines Zählpunkts, jede Farbe
    ' steht bei ihrem Wert, und die vier Zeilen der ausgefallenen Stunde bleiben leer.
    <Theory>
    <InlineData("Excel", "xls", ".", "Interior.ColorIndex")>
    <InlineData("Calc", "ods", ",", "CellBackColor")>
    Public Sub Export_zweiZaehlpunkteUndTagMit92Werten(ByVal format As String, ByVal endung As String, ByVal komma As String, ByVal farbe As String)
        Dim ordner As String = Programm.NeuerOrdner
        programm.Oeffnen(MsconsDatei.Schreiben(ordner, "10115", status:=Function(q) Qualifier(q Mod 3), zaehlpunktEnde:={"1234::89", "5678"}, werte:={92, 96}))
        Programm.Klicken("Format wählen", format)
        Programm.DateiAngeben("MSCONS-Datei speichern unter:", Path.Combine(ordner, "ausgabe." & endung))
        programm.WarteAufEnde(format & " im Hintergrund wird nun geschlossen... ok!")

        Dim blaetter As List(Of Tabellen.Blatt) = Tabellen.Tabellentext.ZuletztGespeichert
        Assert.Equal({"00000000000000001234", "00000000000000005678"}, blaetter.Select(Function(b) b.Name))
        Assert.Equal("DE0000011011500000000000000001234", blaetter(0).Zelle(2, 3).Wert)
        Assert.Equal("DE0000011011500000000000000005678", blaetter(1).Zelle(2, 3).Wert)
        For q As Integer = 0 To 91
            For spalte As Integer = 3 To 4
                Dim zelle As Tabellen.Zelle = blaetter(0).Zelle(If(q < 8, 17, 21) + q, spalte)
                Assert.Equal(MsconsDatei.Wert(1, spalte - 2, q).Replace(".", komma), zelle.Wert)
                Assert.Equal(blaetter(0).Zelle(Legendenzeile(q Mod 3), 5).Formate(farbe), zelle.Formate(farbe))
            Next
        Next
        For zeile As Integer = 25 To 28
            Assert.Null(blaetter(0).Zelle(zeile, 3).Wert)
            Assert.False(blaetter(0).Zelle(zeile, 3).Formate.ContainsKey(farbe))
        Next
    End Sub

    ' Ein kurzer Prozess, der beim Öffnen von Excel schon lief und vor dem OK der Warnung endet, darf
    ' prozessAbschliessen nicht aufhalten: danach ist der Start wieder frei.
    <Fact>
    Public Sub Excel_ungueltigerBlattname_meldetFehlerAuchWennEinProzessInzwischenEndete()
        programm.Oeffnen(MsconsDatei.Schreiben(Programm.NeuerOrdner, "10115", zaehlpunktEnde:={"AB/1"}))
        Programm.Dialog("Format wählen")
        Dim kurz As Process = Process.Start("sleep", "3")
        Programm.Klicken("Format wählen", "Excel")
        Assert.Equal("Zählpunktbezeichnung darf nur alphanumerische Zeichen beinhalten!", Programm.Meldung("Achtung!"))
        kurz.WaitForExit()
        Programm.Klicken("Achtung!", "OK")
        programm.WarteAufEnde("Konvertierung... fehlgeschlagen!")
    End Sub
End Class
