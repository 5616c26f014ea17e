' Converts an MSCONS text held in one string into a hidden OpenOffice Calc document with one sheet
' per metering point, then lets the user save it as an .ods file. calcConvert first collects the
' distinct point names from the LOC+ segments, then cuts the text into one chunk per point, each
' chunk ending at the first non-Q segment near the next point's name. It then starts Calc through
' the UNO automation bridge, copies the template sheet Tabelle3 once per point, and fills in
' headers, a legend and 96 quarter-hour time slots. Each chunk is then passed to TagMessung for
' its sheet. Status goes out through thread.ReportProgress, and the shared abbruch flag is checked
' between stages so the method can stop early.
Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' locList, allText and dateiname are untyped, so calls on them bind late. locList is read only
    ''' at indexes 1, 2 and 4, and dateiname only supplies the default save name.
    ''' </summary>
    Private Sub calcConvert(ByVal locList, ByVal allText, ByVal dateiname)
        Dim aktuelleZeile As Integer
        Dim zaehlpunkt As String = ""
        Dim anzahlAltePosition As Integer
        Dim min1, min2 As String
        Dim hour1_2 As Byte
        Dim hour2_2 As Byte
        Dim min1_2 As Byte
        Dim min2_2 As Byte
        Dim zeilenIndex As Integer
        Dim startneu As Integer
        Dim zaehlpunktListe As New List(Of String)
        Dim aktuelleZeileTeil As String
        Dim i As Integer
        Dim calcDokument As Object
        Dim blatt As Object
        Dim oDesktop As Object
        Dim oServiceManager As Object
        Dim progress As Integer


        '-----------------------------------
        '--------Suche nach Messungen-------

        aktuelleZeile = 0
        anzahlAltePosition = 0


        ' Visits the LOC+ segments in order; aktuelleZeile is moved one past each terminator so
        ' the next IndexOf finds the following segment.
        Do While allText.IndexOf("LOC+", aktuelleZeile) > -1
            aktuelleZeile = allText.IndexOf("LOC+", aktuelleZeile)
            ' Positions on the segment terminator, since the point name is read backwards from
            ' here.
            aktuelleZeile = allText.IndexOf("'", aktuelleZeile)
            anzahlAltePosition = 0

            Do
                ' Take the 20 characters that end this many characters before the terminator. If
                ' the window contains ":", it slides one more character left until it holds none.
                If allText.Substring(aktuelleZeile - 20 - anzahlAltePosition, 20).Contains(":") = False Then
                    zaehlpunkt = allText.Substring(aktuelleZeile - 20 - anzahlAltePosition, 20)
                    Exit Do
                Else
                    ' If the only colon sits 3 characters before the terminator, passes 0, 1 and 2
                    ' still contain it, and pass 3 gives the window that ends right before it.
                    anzahlAltePosition = anzahlAltePosition + 1
                End If
            Loop

            ' A repeated LOC+ segment for the same point adds no second entry, so the list keeps
            ' first-appearance order and its length sets the sheet count.
            If zaehlpunktListe.Contains(zaehlpunkt) = False Then
                zaehlpunktListe.Add(zaehlpunkt)
            End If

            aktuelleZeile = aktuelleZeile + 1
        Loop


        'allerText aufteilen nach der Liste
        '           erstellt das zeichen ' teilt die Daten auf, somit habe ich hier für jede MessID ein listeneintrag
        '           besonders wichtig für Mehrere Messungen in einer MSCONS-Datei
        Dim allText_teilweise As New List(Of String)

        aktuelleZeile = 0
        aktuelleZeileTeil = ""

        ' Builds allText_teilweise so that entry i-1 belongs to point i-1; startneu starts at 0
        ' and marks where the current chunk begins.
        For i = 1 To zaehlpunktListe.Count
            Try
                ' Item(i) is the next point's name. On the last pass the index is past the end,
                ' the lookup throws, and the end marker UNZ+ is searched for instead.
                aktuelleZeileTeil = zaehlpunktListe.Item(i)
            Catch ex As Exception
                aktuelleZeileTeil = "UNZ+"
            End Try

            aktuelleZeile = allText.IndexOf(aktuelleZeileTeil, aktuelleZeile)
            ' Steps 120 characters back from the next name so that the terminator search below
            ' starts ahead of it.
            aktuelleZeile = aktuelleZeile - 120


            ' Moves from terminator to terminator, skipping characters that are not letters.
            ' Segments whose tag starts with Q are passed over, and the first terminator followed
            ' by any other letter ends the chunk.
            Do
                aktuelleZeile = allText.IndexOf("'", aktuelleZeile)


                Do While allText.Substring(aktuelleZeile + 1, 1).ToUpper < "A"c Or allText.Substring(aktuelleZeile + 1, 1).ToUpper > "Z"c
                    aktuelleZeile = aktuelleZeile + 1
                Loop
                If allText.Substring(aktuelleZeile + 1, 1) = "Q" Then
                    aktuelleZeile = aktuelleZeile + 1
                Else
                    Exit Do
                End If

            Loop

            ' The last pass takes all text from startneu to the end and leaves the loop; with a
            ' single point this is the whole text. Earlier chunks end at the chosen terminator and
            ' get the fixed marker text appended.
            If i = zaehlpunktListe.Count Then
                allText_teilweise.Add(allText.substring(startneu, allText.length - startneu))
                Exit For
            ElseIf i = 1 Then
                allText_teilweise.Add(allText.substring(0, aktuelleZeile + 1) & "zusetzlicher-30-Zeichen-Text")
            Else
                allText_teilweise.Add(allText.substring(startneu, aktuelleZeile - startneu + 1) & "zusetzlicher-30-Zeichen-Text")


            End If

            ' The next chunk starts right after the terminator that ended this one.
            startneu = aktuelleZeile + 1


        Next


        '--------------------------------------------------
        '----------PROZESSEINBLENDUNG---------------
        '--------------------------------------------------
        prozess1 = Process.GetProcesses()

        '--------Verbinden zum Openoffice Calc--------
        'com.sun.star.ServiceManager -serveManager für Calc/Writer

        Try
            ' Each stage reports a pending line, then removes the last ListBox entry and reports
            ' the same text ending in ok or fehlgeschlagen, so the list keeps one line per stage.
            thread.ReportProgress(0, "Öffne Calc im Hintergrund...")
            ' Creates the UNO service manager by late-bound COM. If the office suite is not
            ' available this throws, and the Catch ends the conversion before any document exists.
            oServiceManager = CreateObject("com.sun.star.ServiceManager")
            oDesktop = oServiceManager.createInstance("com.sun.star.frame.Desktop")

            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
            thread.ReportProgress(0, "Öffne Calc im Hintergrund... ok!")
        Catch
            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
            thread.ReportProgress(0, "Öffne Calc im Hintergrund... fehlgeschlagen!")
            Exit Sub
        End Try

        ' prozess1 and prozess2 are form fields holding the process lists from before and after
        ' connecting to Calc; this method does not read them.
        prozess2 = Process.GetProcesses()

        '--Neue Datei-Name im Openoffice Calc öffnen z.b. EVNEMEX_MSCONS--
        If abbruch = True Then
            Exit Sub
        End If


        ' A one-element PropertyValue array with Hidden set to True. The same array is passed
        ' again to storeToURL when saving.
        Dim oPropertyValueArray(0) As Object
        oPropertyValueArray(0) = oServiceManager.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
        oPropertyValueArray(0).Name = "Hidden"
        oPropertyValueArray(0).Value = True


        ' private:factory/scalc with _blank opens a new empty spreadsheet in a new frame.
        calcDokument = oDesktop.loadComponentFromURL("private:factory/scalc", "_blank", 0, oPropertyValueArray)        'Wichtig:  übergibt die parameter um das Calcdokument unsichtbar zu schalten

        '--------------------------------------------------
        '------------Locale Informationen für NUM LIST-------
        '--------------------------------------------------

        Dim oLangID As Object = calcDokument.getPropertyValue("CharLocale") ' Demnach wird die Property "CharLocale" ausgewertet
        Dim nummernformat As Object = calcDokument.getNumberFormats.queryKey("#.##0,###", oLangID, False) ' Dieses format abfragen
        ' Ist es nicht vorhanden wird -1 weitergegeben, d.h. wir müssen es selbst hinzufügen, sonst ...
        If nummernformat = -1 Then ' ... wenn es vorhanden ist, wird dieses weitergegeben und kann benutzt werden.
            nummernformat = calcDokument.getNumberFormats.addNew("#.##0,###", oLangID) ' Beim hinzufügen - Wert in FormatKey (insertFormatString() - vorhandenen Formatkey benutzen!
        End If



        '--------------------------------------------------
        '------------Erstellung neue Calc------------------
        '--------------------------------------------------


        blatt = calcDokument.createInstance("com.sun.star.sheet.Spreadsheet")                   '1  (nur neu eingefügte Blaätter raffen das)


        '--------Variablen für Schleife von Echte Matrix Arten
        progress = 0
        ' One sheet per point: the template Tabelle3 is copied under the point's name to index
        ' i+2, after the sheets at 0 to 2. For example, point 1 goes to index 3 and point 2 to
        ' index 4.
        For i = 1 To zaehlpunktListe.Count
            Dim blattname As String = ""

            Try

                blattname = zaehlpunktListe.Item(i - 1)

                calcDokument.Sheets.CopyByName("Tabelle3", blattname, i + 2)   'ganz wichtig! Indizes sind umgekehrt zu dem, was man sieht!!!
                blatt = calcDokument.getSheets.getByIndex(i + 2) 'parameter = 1 beutetet blatt2 
            Catch ex As Exception
                ' The copy fails when the point name is rejected as a sheet name. The user is then
                ' warned, prozessAbschliessen runs, and the conversion stops.
                dialogZeigen(Function() MessageBox.Show(Me, "Zählpunktbezeichnung darf nur alphanumerische Zeichen beinhalten!", "Achtung!",
                MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1))

                prozessAbschliessen()
                thread.ReportProgress(0, "Konvertierung... fehlgeschlagen!")

                Exit Sub
            End Try

            '----Spaltenbreite einstellen----
            blatt.getColumns.getByIndex(0).Width = 2500
            ' UNO widths are in 1/100 mm, so 2500 is 2.5 cm and 6000 is 6 cm.
            blatt.getColumns.getByIndex(1).Width = 2500
            blatt.getColumns.getByIndex(2).Width = 6000

            '----Allgemeine Informationen---- 
            blatt.getCellRangeByName("A1:C112").NumberFormat = 100
            blatt.getCellRangeByName("A1:B1").Merge(True)
            blatt.getCellRangeByName("A2:B5").HoriJustify = 3
            blatt.getCellRangeByName("A1:D1").CellBackColor = RGB(255, 153, 153)
            blatt.getCellRangeByName("A1").String = "Allgemeine Informationen:"
            ' CharWeight 150 is the UNO bold font weight.
            blatt.getCellRangeByName("A1").CharWeight = 150
            blatt.getCellRangeByName("A2:B2").Merge(True)


            blatt.getCellRangeByName("A2:D5").CellBackColor = RGB(204, 255, 255)
            'Zählpunktbezeichnung
            blatt.getCellRangeByName("A2").String = "Zählpunktbezeichung:"
            ' locList needs at least five entries. Index 3 is not used. C2 holds the full ID of this
            ' sheet's point: the 13 characters before its name and the name; the other header values
            ' are the same on every sheet.
            blatt.getCellRangeByName("C2").String = allText.Substring(allText.IndexOf(zaehlpunktListe.Item(i - 1)) - 13, 33)
            '------NAD------
            '+Postleitzahl+Land
            blatt.getCellRangeByName("A3:B3").Merge(True)
            blatt.getCellRangeByName("A3").String = "Land:"
            blatt.getCellRangeByName("C3").String = locList(1)
            '------REFERENZ------
            blatt.getCellRangeByName("A4:B4").Merge(True)
            blatt.getCellRangeByName("A4").String = "Postleitzahl:"
            blatt.getCellRangeByName("C4").String = locList(2)
            '---------------
            blatt.getCellRangeByName("A5:B5").Merge(True)
            blatt.getCellRangeByName("A5").String = "Nachrichtentyp:"
            blatt.getCellRangeByName("C5").String = locList(4) 'zwischen pos 4 und 5


            'Spaltenbereite anpassen
            blatt.getColumns.getByIndex(4).Width = 6000


            '----Legende----
            blatt.getCellRangeByName("E1:E5").NumberFormat = 100
            blatt.getCellRangeByName("E1").CellBackColor = RGB(255, 153, 153)  'Überschrift
            blatt.getCellRangeByName("E1").String = "Legende:"
            blatt.getCellRangeByName("E1").CharWeight = 150
            blatt.getCellRangeByName("E2:E5").HoriJustify = 2
            blatt.getCellRangeByName("E2").CellBackColor = RGB(204, 255, 204)
            blatt.getCellRangeByName("E2").String = "Wahrer Wert"
            blatt.getCellRangeByName("E3").CellBackColor = RGB(0, 204, 255)
            blatt.getCellRangeByName("E3").String = "Ersatzwert"
            blatt.getCellRangeByName("E4").CellBackColor = RGB(0, 153, 255)
            blatt.getCellRangeByName("E4").String = "Vorläufiger Wert"
            blatt.getCellRangeByName("E5").CellBackColor = RGB(0, 0, 255)
            blatt.getCellRangeByName("E5").String = "Fehlender Wert"

            '----ZÄHLERSTAND----
            'Kanal
            'Messgröße (Leistung?)
            'Tarif (immer 24h)
            'OBIS-Kennzahl
            blatt.getCellRangeByName("A7:B13").CellBackColor = RGB(204, 255, 255)  'Zählerstand
            blatt.getCellRangeByName("A7:B13").CharWeight = 150
            blatt.getCellRangeByName("A7:B13").HoriJustify = 3
            blatt.getCellRangeByName("B7").String = "Medium"                       'Medium (Strom, Gas, ...)
            blatt.getCellRangeByName("B8").String = "Kanal"          '-------------------Kanal
            blatt.getCellRangeByName("B9").String = "Messgröße"
            blatt.getCellRangeByName("B10").String = "Messart"
            blatt.getCellRangeByName("B11").String = "Tarif"                          'Statandart
            blatt.getCellRangeByName("B12").String = "OBIS-Kennzahl"
            blatt.getCellRangeByName("B13").String = "Anzahl Viertelstundewerte"     'Statandart

            '----Datum----
            blatt.getCellRangeByName("A14").CellBackColor = RGB(0, 255, 255)  'Überschrift
            blatt.getCellRangeByName("A14").CharWeight = 150
            blatt.getCellRangeByName("A14:B14").HoriJustify = 2
            blatt.getCellRangeByName("A14:B14").Merge(True)
            blatt.getCellRangeByName("A14").String = "Datum"
            ' The grey fill covers A15:B112, which is the row below the Datum title, the von/bis
            ' row and all 96 time rows.
            blatt.getCellRangeByName("A15:B112").CellBackColor = RGB(192, 192, 192)   'angegebenes Datum
            blatt.getCellRangeByName("A16:B16").CharWeight = 150
            blatt.getCellRangeByName("A16:B16").HoriJustify = 2
            blatt.getCellRangeByName("A16").String = "von"
            blatt.getCellRangeByName("B16").String = "bis"

            '----Werte Tabelle----
            For zeilenIndex = 16 To 111
                ' Checked before every row, so a cancel takes effect within one row and returns at
                ' once, without the save step.
                If abbruch = True Then
                    Exit Sub
                End If

                ' getCellByPosition is zero-based, so zeilenIndex 16 writes sheet row 17, just
                ' below the von/bis labels, and 16 to 111 gives 96 quarter hours. Column A holds
                ' the slot start and column B its end. For 16, 0\4=0 and 0 Mod 4=0 give 00:00 and
                ' 1 gives 00:15. For 111, 95 gives 23:45 and 96\4=24 gives 24:00.
                hour1_2 = (zeilenIndex - 16) \ 4
                hour2_2 = (zeilenIndex - 15) \ 4
                min1_2 = (zeilenIndex - 16) Mod 4
                min2_2 = (zeilenIndex - 15) Mod 4


                ' Mod 4 leaves only 0 to 3, so one of these four cases always sets the minute
                ' text.
                Select Case min1_2
                    Case 0
                        min1 = "00"
                    Case 1
                        min1 = "15"
                    Case 2
                        min1 = "30"
                    Case 3
                        min1 = "45"
                End Select

                Select Case min2_2
                    Case 0
                        min2 = "00"
                    Case 1
                        min2 = "15"
                    Case 2
                        min2 = "30"
                    Case 3
                        min2 = "45"
                End Select


                blatt.getCellByPosition(0, zeilenIndex).HoriJustify = 2 '2 bedeutet zentriert


                blatt.getCellByPosition(1, zeilenIndex).HoriJustify = 2

                ' Hours below 10 get a leading zero, so every label has the form hh:mm.
                If hour1_2 < 10 Then
                    blatt.getCellByPosition(0, zeilenIndex).String = "0" & hour1_2 & ":" & min1
                Else
                    blatt.getCellByPosition(0, zeilenIndex).String = hour1_2 & ":" & min1
                End If

                If hour2_2 < 10 Then
                    blatt.getCellByPosition(1, zeilenIndex).String = "0" & hour2_2 & ":" & min2
                Else
                    blatt.getCellByPosition(1, zeilenIndex).String = hour2_2 & ":" & min2
                End If

            Next


            Threading.Thread.Sleep(2000)
            thread.ReportProgress(progress, "Vorbereitung zum Schreiben von Blatt " & i & " läuft...")
            ' TagMessung receives this point's text chunk, the sheet, its number, the sheet count
            ' and the current progress value.
            TagMessung(allText_teilweise.Item(i - 1), blatt, i, zaehlpunktListe.Count, progress)


            If abbruch = True Then
                Exit Sub
            End If


            ' Floating division scaled to percent and rounded into the Integer; for example, sheet
            ' 2 of 3 gives 66.67, which is stored as 67.
            progress = ((i / zaehlpunktListe.Count) * 100)                    'circa den letzten und den vorletzten
            thread.ReportProgress(progress, "Blatt " & i & " fertig... ok!")
        Next


        ' Removing the three template sheets leaves only the per-point copies, so index 0 is then
        ' the first point's sheet.
        calcDokument.Sheets.removeByName("Tabelle3")
        calcDokument.Sheets.removeByName("Tabelle2")
        calcDokument.Sheets.removeByName("Tabelle1")
        blatt = calcDokument.getSheets.getByIndex(0)
        thread.ReportProgress(0, "Daten wurden erstellt... ok!")

        Dim saveFile As New SaveFileDialog()

        '-----Text aus der Textdatei lesen, die Speicherort enthält-----
        Dim speicherort As String = ""
        ' speichern.txt, next to the program, keeps the folder of the last save.
        If (System.IO.File.Exists(My.Application.Info.DirectoryPath & "\speichern.txt") = True) Then
            speicherort = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\speichern.txt")
        End If


        '-----Wenn Textdatei leer, dann Pfad nicht überschreiben und Speichern, Wenn
        '     Ordner in letzter Speicherung vorhanden, dann Pfad nicht überschreiben und Speichern-----
        If speicherort <> "" And Directory.Exists(speicherort) = True Then
            ' The stored folder becomes the start folder only when it is non-empty and still
            ' exists.
            saveFile.InitialDirectory = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\speichern.txt")

        End If
        '---------

        saveFile.Filter = "Calc-Datei (*.ods)|*.ods"
        saveFile.FilterIndex = 1
        saveFile.RestoreDirectory = True
        saveFile.Title = "MSCONS-Datei speichern unter:"
        ' Suggests the input file's base name; the .ods filter supplies the extension.
        saveFile.FileName = Path.GetFileNameWithoutExtension(dateiname)


        saveFile.OverwritePrompt = True
        Invoke(Sub() Me.BringToFront())

        ' dialogZeigen shows the dialog and returns its result; Cancel leads to the Else branch.
        If dialogZeigen(Function() saveFile.ShowDialog(Me)) = DialogResult.OK Then
            Try
                ' The success line is reported before storing and replaced once storeToURL
                ' returns. On an error only the message box appears, and the pending line stays.
                thread.ReportProgress(0, "Calc-Datei wurde erfolgreich abgespeichert...")
                saveFile.FileName = Replace(saveFile.FileName, "\", "/")
                calcDokument.storeToURL("file:///" & saveFile.FileName, oPropertyValueArray)
                Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                thread.ReportProgress(0, "Calc-Datei wurde erfolgreich abgespeichert... ok!")
            Catch ex As Exception
                ' Errors from storeToURL are only shown. The folder is still written to
                ' speichern.txt after this block.
                dialogZeigen(Function() MsgBox(ex.Message))
            End Try

            '-----Speicherort für Calc in die Textdatei schreiben------

            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\speichern.txt", Path.GetDirectoryName(saveFile.FileName), False, System.Text.Encoding.Default)
        Else
            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
            thread.ReportProgress(0, "Calc-Datei wurde erfolgreich abgespeichert... fehlgeschlagen!")
        End If


        thread.ReportProgress(0, "Calc im Hintergrund wird nun geschlossen...")


        ' Closes the hidden document. The four references are then cleared so the COM objects are
        ' no longer held.
        calcDokument.Close(True)

        calcDokument = Nothing
        blatt = Nothing
        oDesktop = Nothing
        oServiceManager = Nothing

        ' konverterStatus is a form field, reset to empty once the document is closed.
        konverterStatus = ""
        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
        thread.ReportProgress(0, "Calc im Hintergrund wird nun geschlossen... ok!")
    End Sub

End Class
