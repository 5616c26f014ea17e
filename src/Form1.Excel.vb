' Turns the text of an MSCONS message into an Excel workbook with one sheet per point, then saves
' it as .xls where the user chooses. excelConvert first gathers the distinct point names found
' before LOC+ segments. It then cuts the text into one block per point and builds each sheet from
' a template sheet with header, legend and 96 quarter-hour rows. TagMessung gets the block and
' fills in the values. Progress goes through thread.ReportProgress and through ListBox1 via
' Invoke, the abbruch flag is checked between steps, and the hidden Excel instance is closed and
' released at the end.
Imports System.IO
Imports System.Threading
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' locList is read at indexes 1, 2 and 4 for the country, postcode and message type cells.
    ''' allText is the whole message text, and dateiname gives the default save name; all three are
    ''' late-bound Object values.
    ''' </summary>
    Private Sub excelConvert(ByVal locList As Object, ByVal allText As Object, ByVal dateiname As Object)
        Dim zeile As Integer = 0
        Dim umbruch As Integer = 0
        ' Distinct point names in order of first appearance; its count sets both the number of
        ' text blocks and the number of sheets.
        Dim zaehlpunktListe As New List(Of String)
        Dim zaehlpunkt As String = ""
        Dim startneu As Integer = 0
        ' Each pass handles one LOC+ segment and resumes just past its closing apostrophe, so the
        ' loop ends once no further LOC+ follows.
        While allText.IndexOf("LOC+", zeile) > -1
            zeile = allText.IndexOf("LOC+", zeile)
            zeile = allText.IndexOf("'", zeile)
            umbruch = 0

            Do While True
                ' Slides a 20-character window leftwards from the apostrophe that ends the
                ' segment, one character per pass, until the window holds no colon. With umbruch 0
                ' it is the 20 characters right before the apostrophe; with umbruch 3 it ends
                ' three characters earlier.
                If allText.Substring(zeile - 20 - umbruch, 20).Contains(":") Then
                    umbruch = umbruch + 1
                Else
                    zaehlpunkt = allText.Substring(zeile - 20 - umbruch, 20)
                    Exit Do
                End If
            Loop
            ' Repeated points are kept once, so the list holds each name a single time.
            If Not zaehlpunktListe.Contains(zaehlpunkt) Then
                zaehlpunktListe.Add(zaehlpunkt)
            End If
            zeile = zeile + 1
        End While

        Dim allText_teilweise As New List(Of String)
        zeile = 0
        Dim search As String = ""
        ' Item(i) is the point after the current one, so block i ends shortly before point i+1
        ' appears. On the last pass Item(i) lies past the end of the list, the catch substitutes
        ' UNZ+, and the final block runs to the end of the text anyway.
        For i As Integer = 1 To zaehlpunktListe.Count
            Try
                search = zaehlpunktListe.Item(i)
            Catch ex As Exception
                search = "UNZ+"
            End Try
            zeile = allText.IndexOf(search, zeile)
            ' Backs up 120 characters from where the next point appears, then walks forward to the
            ' first segment boundary whose segment does not start with Q; that boundary becomes
            ' the cut.
            zeile = zeile - 120
            Do While True
                zeile = allText.IndexOf("'", zeile)
                ' Skips non-letter characters after the apostrophe, such as line breaks, so the Q
                ' test sees the first letter of the next segment.
                While allText.Substring(zeile + 1, 1).ToUpper < "A" Or allText.Substring(zeile + 1, 1).ToUpper > "Z"
                    zeile = zeile + 1
                End While
                If Not allText.Substring(zeile + 1, 1) = "Q" Then
                    Exit Do
                End If
                zeile = zeile + 1
            Loop

            ' The last block runs from the previous cut to the end of the text, so allText_teilweise
            ' ends with one entry per point, read as Item(i - 1).
            If i = zaehlpunktListe.Count Then
                allText_teilweise.Add(allText.substring(startneu, allText.length - startneu))
                Exit For
            End If
            If i = 1 Then
                ' The first block starts at offset 0. Each cut block ends at the boundary
                ' character and gets a fixed trailing text, while startneu moves one past the cut
                ' so blocks neither overlap nor leave gaps.
                allText_teilweise.Add(allText.substring(0, zeile + 1) & "zusetzlicher-30-Zeichen-Text")
            Else
                allText_teilweise.Add(allText.substring(startneu, zeile - startneu + 1) & "zusetzlicher-30-Zeichen-Text")
            End If
            startneu = zeile + 1
        Next

        ' prozess1 and prozess2 are process snapshots taken just before and just after Excel is
        ' started, kept in form fields.
        prozess1 = Process.GetProcesses
        'Excel im Hintergrund öffnen:
        Dim xlAppHidden As Excel.Application
        Try
            thread.ReportProgress(0, ("Öffne Excel im Hintergrund..."))
            xlAppHidden = CreateObject("Excel.Application")
            ' Drops the last ListBox entry so the pending message is followed by its version with
            ' a result suffix.
            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
            thread.ReportProgress(0, ("Öffne Excel im Hintergrund... ok!"))
        Catch
            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))

            thread.ReportProgress(0, ("Öffne Excel im Hintergrund... fehlgeschlagen!"))
            Exit Sub
        End Try
        prozess2 = Process.GetProcesses
        If abbruch = True Then Exit Sub

        xlAppHidden.Visible = False
        Dim xlBook As Excel.Workbook
        Dim xlBooks As Excel.Workbooks
        Dim xlSheet As Excel.Worksheet

        ' The new workbook comes with its own sheets; Tabelle3 is the template copied for every
        ' point, and all three are deleted after the loop.
        xlAppHidden.Workbooks.Add()
        xlBook = xlAppHidden.ActiveWorkbook

        Dim fortschritt As Integer = 0
        For i As Integer = 1 To zaehlpunktListe.Count
            Try
                ' Copies the template in front of position i, so sheet i is the newest copy and
                ' sheets keep list order. The copy is then named after the point, and any failure
                ' here ends the conversion with a warning about the name.
                xlBook.Sheets("Tabelle3").copy(xlBook.Sheets(i))
                xlSheet = xlBook.Sheets(i)
                xlSheet.Name = zaehlpunktListe.Item(i - 1)
            Catch
                dialogZeigen(Function() MessageBox.Show(Me, "Zählpunktbezeichnung darf nur alphanumerische Zeichen beinhalten!", "Achtung!", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1))
                prozessAbschliessen()
                thread.ReportProgress(0, ("Konvertierung... fehlgeschlagen!"))
                Exit Sub
            End Try
            'Spaltenbereite einstellen

            xlSheet.Columns("A:A").ColumnWidth = 12
            xlSheet.Columns("B:B").ColumnWidth = 12

            xlSheet.Columns("C:C").ColumnWidth = 40

            ' Text format keeps strings such as 00:15 from being turned into times or numbers by
            ' Excel.
            xlSheet.Range("A1:C112").NumberFormat = "@"

            ' Allgemeine Infos:
            xlSheet.Range("A1:D1").Interior.ColorIndex = 17
            xlSheet.Range("A1").Value = "Allgemeine Informationen:"
            xlSheet.Range("A1:B1").Merge()
            xlSheet.Range("A1:B1").Font.Bold = True

            xlSheet.Range("A2:D5").Interior.ColorIndex = 19

            xlSheet.Range("A2").Value = "Zählpunktbezeichnung:"
            xlSheet.Range("A2:B2").Merge()
            xlSheet.Range("A2:B2").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            ' Shows 33 characters of the text, starting 13 characters before the point's first
            ' occurrence.
            xlSheet.Range("C2").Value = allText.Substring(allText.IndexOf(zaehlpunktListe.Item(i - 1)) - 13, 33)
            xlSheet.Range("A3").Value = "Land:"
            xlSheet.Range("A3:B3").Merge()
            xlSheet.Range("A3:B3").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            xlSheet.Range("C3").Value = locList(1)
            xlSheet.Range("A4").Value = "Postleitzahl:"
            xlSheet.Range("A4:B4").Merge()
            xlSheet.Range("A4:B4").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            xlSheet.Range("C4").Value = locList(2)
            xlSheet.Range("A5").Value = "Nachrichtentyp:"
            xlSheet.Range("A5:B5").Merge()
            xlSheet.Range("A5:B5").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            xlSheet.Range("C5").Value = locList(4)


            'Legende

            xlSheet.Columns("E:E").ColumnWidth = 30
            xlSheet.Range("E1:E5").NumberFormat = "@"
            xlSheet.Range("E1").Interior.ColorIndex = 17
            xlSheet.Range("E1").Value = "Legende:"
            xlSheet.Range("E1").Font.Bold = True
            xlSheet.Range("E2:E5").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            xlSheet.Range("E2").Interior.ColorIndex = 35
            xlSheet.Range("E2").Value = "Wahrer Wert"

            xlSheet.Range("E3").Interior.ColorIndex = 44
            xlSheet.Range("E3").Value = "Ersatzwert"

            xlSheet.Range("E4").Interior.ColorIndex = 45
            xlSheet.Range("E4").Value = "Vorläufiger Wert"

            xlSheet.Range("E5").Interior.ColorIndex = 3
            xlSheet.Range("E5").Value = "Fehlender Wert"


            ' Daten anlegen

            xlSheet.Range("A7:B13").Interior.ColorIndex = 19

            xlSheet.Range("A7:B13").Font.Bold = True
            xlSheet.Range("A7:B13").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            xlSheet.Range("B7").Value = "Medium"
            xlSheet.Range("B8").Value = "Kanal"
            xlSheet.Range("B9").Value = "Messgröße"
            xlSheet.Range("B10").Value = "Messart"
            xlSheet.Range("B11").Value = "Tarif"
            xlSheet.Range("B12").Value = "OBIS-Kennzahl"
            xlSheet.Range("B13").Value = "Anzahl Viertelstundewerte"

            ' Datum Überschrift
            xlSheet.Range("A14").Interior.ColorIndex = 27
            xlSheet.Range("A14").Font.Bold = True
            xlSheet.Range("A14:B14").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            xlSheet.Range("A14:B14").Merge()
            xlSheet.Range("A14").Value = "Datum"

            ' Datum
            xlSheet.Range("A15:B112").Interior.ColorIndex = 15

            xlSheet.Range("A16:B16").Font.Bold = True
            xlSheet.Range("A16:B16").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            xlSheet.Range("A16").Value = "von"
            xlSheet.Range("B16").Value = "bis"

            ' Schreiben:
            For z As Integer = 17 To 112
                ' abbruch is checked on every row, so a cancel takes effect inside the current
                ' sheet.
                If abbruch = True Then
                    Exit Sub
                End If
                Dim stundeVon, stundeBis As Byte
                stundeVon = (z - 17) \ 4
                stundeBis = (z - 16) \ 4
                Dim viertelVon, viertelBis As Byte
                viertelVon = (z - 17) Mod 4
                viertelBis = (z - 16) Mod 4
                Dim minutenVon, minutenBis As String
                Select Case viertelVon
                    Case 0
                        minutenVon = "00"
                    Case 1
                        minutenVon = "15"
                    Case 2
                        minutenVon = "30"
                    Case 3
                        minutenVon = "45"
                End Select
                Select Case viertelBis
                    Case 0
                        minutenBis = "00"
                    Case 1
                        minutenBis = "15"
                    Case 2
                        minutenBis = "30"
                    Case 3
                        minutenBis = "45"
                End Select

                xlSheet.Cells(z, 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                xlSheet.Cells(z, 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                ' Hours below 10 get a leading zero, so each label has the form HH:MM.
                If stundeVon < 10 Then
                    xlSheet.Cells(z, 1).Value = ("0" & stundeVon & ":" & minutenVon)
                Else
                    xlSheet.Cells(z, 1).Value = (stundeVon & ":" & minutenVon)
                End If
                If stundeBis < 10 Then
                    xlSheet.Cells(z, 2).Value = ("0" & stundeBis & ":" & minutenBis)
                Else
                    xlSheet.Cells(z, 2).Value = (stundeBis & ":" & minutenBis)
                End If


            Next
            Dim thrd As Threading.Thread = Threading.Thread.CurrentThread
            Dim thrdCultureInfo As CultureInfo = thrd.CurrentCulture

            ' TagMessung runs under en-US culture. The previous culture is put back both after a
            ' normal return and on abort.
            thrd.CurrentCulture = New CultureInfo("en-US")
            Threading.Thread.Sleep(2000)
            thread.ReportProgress(fortschritt, ("Vorbereitung zum Schreiben von Blatt " & i & " läuft..."))
            ' Hands this point's text block, read as Item(i - 1), together with its sheet and the
            ' sheet count, so the values get filled in.
            TagMessung(allText_teilweise.Item(i - 1), xlSheet, i, zaehlpunktListe.Count, fortschritt)

            If abbruch = True Then
                thrd.CurrentCulture = thrdCultureInfo
                Exit Sub
            End If
            thrd.CurrentCulture = thrdCultureInfo

            ' Share of finished sheets in percent; i / Count is floating division, so 2 of 3 gives
            ' 66.67, stored as 67.
            fortschritt = (i / zaehlpunktListe.Count) * 100
            thread.ReportProgress(fortschritt, (("Blatt ") & i & " fertig... ok!"))

        Next
        ' Removes the three sheets the new workbook started with, including the template, and
        ' selects the first point sheet.
        xlBook.Sheets("Tabelle3").delete()
        xlBook.Sheets("Tabelle2").delete()
        xlBook.Sheets("Tabelle1").delete()
        xlBook.Sheets(1).Select()

        thread.ReportProgress(0, ("Alle Daten wurden erstellt... ok!"))

        Dim exSave As New System.Windows.Forms.SaveFileDialog
        Dim exSaveStr As String = ""
        ' speichern.txt next to the program holds the last save folder; it is used only if it
        ' names an existing folder.
        If File.Exists(My.Application.Info.DirectoryPath & "\" + "speichern.txt") Then
            exSaveStr = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\" + "speichern.txt")
        End If
        If exSaveStr <> "" And System.IO.Directory.Exists(exSaveStr) Then
            exSave.InitialDirectory = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\" + "speichern.txt")
        End If
        exSave.Filter = "Excel-Datei (*.xls)|*.xls"
        exSave.FilterIndex = 1
        exSave.RestoreDirectory = True
        exSave.Title = "MSCONS-Datei speichern unter:"
        exSave.FileName = System.IO.Path.GetFileNameWithoutExtension(dateiname)
        exSave.OverwritePrompt = True

        Invoke(Sub() Me.BringToFront())

        ' SaveAs writes the xlExcel8 format to match the .xls filter. DisplayAlerts is off
        ' meanwhile so Excel asks nothing of its own, the dialog having already confirmed any
        ' overwrite.
        If dialogZeigen(Function() exSave.ShowDialog(Me)) = Windows.Forms.DialogResult.OK Then
            xlAppHidden.DisplayAlerts = False

            Try
                thread.ReportProgress(0, ("Excel-Datei wurde erfolgreich abgespeichert..."))
                xlBook.SaveAs(exSave.FileName, Excel.XlFileFormat.xlExcel8,,,,,,,,)
                Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
                thread.ReportProgress(0, ("Excel-Datei wurde erfolgreich abgespeichert... ok!"))
            Catch ex As Exception
                dialogZeigen(Function() MsgBox(ex.Message))
            End Try
            xlAppHidden.DisplayAlerts = True
            ' The chosen folder is written back even when SaveAs failed, so the next dialog opens
            ' there.
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\speichern.txt", Path.GetDirectoryName(exSave.FileName), False, System.Text.Encoding.Default)
        Else
            Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
            thread.ReportProgress(0, ("Excel-Datei wurde erfolgreich abgespeichert... fehlgeschlagen!"))
        End If

        thread.ReportProgress(0, ("Excel im Hintergrund wird nun geschlossen..."))

        ' Releases the sheet, workbook and workbooks references before and after Quit and closes
        ' the book without saving again. It then forces a garbage collection so no runtime
        ' wrappers for the COM objects are left waiting.
        objektFreigeben(xlSheet)
        xlBook.Close(False)
        objektFreigeben(xlBook)
        objektFreigeben(xlBooks)

        xlAppHidden.Quit()
        objektFreigeben(xlAppHidden)
        System.GC.Collect()
        konverterStatus = ""
        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
        thread.ReportProgress(0, ("Excel im Hintergrund wird nun geschlossen... ok!"))
    End Sub
End Class
