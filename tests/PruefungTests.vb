''' <summary>
''' Covers how a run ends when validation fails, after the city lookup, and on cancel. A file
''' without UNS must raise a message naming that segment, and the city must be found for two
''' postcodes before the user cancels at the format dialog. Every test drives the shared Programm
''' and finishes with WarteAufEnde, so the next test starts with the open button enabled again.
''' </summary>
<Collection("Programm")>
Public Class PruefungTests
    Private ReadOnly programm As Programm

    Public Sub New(ByVal p As Programm)
        programm = p
    End Sub

    <Fact>
    Public Sub FehlendesSegment_meldetFehlerUndGibtStartFrei()
        programm.Oeffnen(MsconsDatei.Schreiben(Programm.NeuerOrdner, "01067", mitUns:=False))
        ' Meldung returns the drawn text of the message box, which must contain the missing
        ' segment in quotes.
        Assert.Contains("""UNS+""", Programm.Meldung("Überprüfung nicht bestanden"))
        Programm.Klicken("Überprüfung nicht bestanden", "OK")
        programm.WarteAufEnde("Überprüfung, ob alle wichtigen Service-Segmente vorhanden... fehlgeschlagen!")
    End Sub

    ' 10115 steht in plz.txt, 01067 liegt zwischen 01001 und 04103.
    <Theory>
    <InlineData("10115")>
    <InlineData("01067")>
    Public Sub Stadt_wirdAusPlzGefunden(ByVal plz As String)
        programm.Oeffnen(MsconsDatei.Schreiben(Programm.NeuerOrdner, plz))
        Programm.Klicken("Format wählen", "Abbrechen")
        programm.WarteAufEnde("Konvertierung... fehlgeschlagen!")
        Assert.Contains("Ermittle Stadt aus PLZ... ok!", programm.Statuszeilen)
    End Sub

    <Fact>
    Public Sub Abbrechen_beendetLaufUndSetztButtonsZurueck()
        programm.Oeffnen(MsconsDatei.Schreiben(Programm.NeuerOrdner, "01067"))
        Dim abbrechen As Control = programm.Steuerelement("ImageButton2")
        ' The test waits until the run has visibly started, so the click lands while the
        ' conversion is running.
        Programm.Warte(Function() Programm.AufUI(abbrechen, Function() abbrechen.Visible AndAlso Not programm.Steuerelement("ImageButton1").Enabled))
        abbrechen.Invoke(New Action(AddressOf CType(abbrechen, Button).PerformClick))
        programm.WarteAufEnde("Abbruch durch Anwender, Konvertierung... fehlgeschlagen!")
    End Sub
End Class
