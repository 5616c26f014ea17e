' Converts one metering message, held as a single string, into spreadsheet columns with one column
' per day and line. It makes four passes over the text. The first turns each PIA+ segment into an
' A-B:C.D.E code and fills six parallel metadata lists. The second reads each DTM+163 date and
' repeats it once for each LIN+ before the next date. The third groups the QTY+ values into one
' list per line, and the last writes column k from the k-th entry of every list to an Excel or a
' Calc sheet. All passes share one position cursor, reset between them, and each loop checks the
' abbruch flag, so a cancel returns with the sheet partly written.
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The parameters are untyped, so every call on allText and oSheet is late-bound. allText must
    ''' be the whole message as a String, and oSheet an Excel worksheet when konverterStatus is
    ''' "Excel" or a Calc sheet when it is "Calc". blattNummer counts from 1 and, with blattAnzahl,
    ''' only scales the progress value; fortschritt is passed unchanged to each status report.
    ''' Column k pairs the k-th PIA+ code, the k-th date entry and the k-th QTY+ group, so every
    ''' metadata list and kumuTexte need at least as many entries as allTage, or Item throws.
    ''' </summary>
    Private Sub TagMessung(ByVal allText, ByVal oSheet, ByVal blattNummer, ByVal blattAnzahl, ByVal fortschritt)
        '######################################
        '#           Setzen der Variablen
        '######################################
        Dim positionLIN As Integer = 0 'Suchposition für "LIN+"
        ' Each pass sets this cursor to the index of the segment it found and then moves it one
        ' step on, so the next IndexOf finds the following segment instead of the same one again.
        Dim position As Integer = 0 'Aktuelle absolute Position im InputString
        ' Counts the LIN+ segments between the current DTM+163 and the next one; the date pass
        ' uses it to repeat that date once per line.
        Dim positionAktuelleSpalte As Integer = 0 'Zählt die "LIN+" des aktuellen Tages
        ' Index of the colon after the current QTY+; the value text starts one character after it.
        Dim zeitFloatPosEnd As Integer
        ' Found by IndexOf(":", zeitFloatPosEnd), which returns zeitFloatPosEnd itself when a
        ' colon was found, so both hold the same index; it ends the qualifier taken from after
        ' QTY.
        Dim zeitFloatPositionStart As Integer
        ' Zero marks the start of a new line group: the first QTY+ of a group is then searched
        ' from the cursor, and the value is set back to zero whenever a group is closed.
        Dim zeitFloatPosEndNach As Integer 'nächstes Auftauchen von "QTY+" absolute Position
        ' Built from the value text followed by the qualifier with its leading plus, so the
        ' writing pass can later split the entry at the first plus after index 0.
        Dim zeitFloatPosEndNachRel As String 'Viertelstundenwert mit Kennung
        Dim positionLOC As Integer
        Dim positionUNT As Integer
        ' Holds one inner list per line group, in file order. Its Count, usually 92, 96 or 100,
        ' chooses the row layout used by the writing pass.
        Dim kumuTexte As List(Of List(Of String)) 'Spalten Zählung
        Dim zeitfloatWert As List(Of String)
        ' Overall progress percent across all sheets, recomputed after each written column.
        Dim aktList As Integer
        ' Digit counts, 1 or 2, of the five code fields; A and E stay at 1, while B, C and D are
        ' detected for each code from the characters at fixed offsets.
        Dim laengeA, laengeB, laengeC, laengeD, laengeE As Byte
        ' Holds the raw code text first, then the rebuilt A-B:C.D.E form that all later field
        ' offsets refer to.
        Dim obisString As String = ""
        'Initializierung der Listen bzw. Leerschreibung
        Dim kanalID As List(Of String) = New List(Of String)
        ' Field B, prefixed with "Kanal ", without any lookup.
        Dim kanalnummer As List(Of String) = New List(Of String)
        Dim kanalInfoArr As List(Of String) = New List(Of String)
        ' Label looked up by field D in fArr, or the raw D text when there is no entry.
        Dim kennwertArr As List(Of String) = New List(Of String)
        Dim totalTarif As List(Of String) = New List(Of String)
        ' Unit text chosen together with the name in kanalInfoArr; it is written to row 16 of the
        ' column.
        Dim kanalBeschreibungArr As List(Of String) = New List(Of String)
        ' The rebuilt code text, written unchanged to row 12 of the column.
        Dim quellcode As List(Of String) = New List(Of String)
        ' Hold the three characters starting at the entry's qualifier plus, for example "+22" for
        ' a qualifier of 220. Five known codes choose the cell fill.
        Dim ukenn1a, ukenn1b As String

        #Region "Listdeclaration"
        ' Name by field A. The index is the field text, which VB converts to an Integer, so a
        ' non-numeric text or a value of 10 or more throws, and the Catch then writes the raw
        ' field.
        Dim eArr As String() = New String() {"abstrakte Objekte", _
                                             "Elektrizität", _
                                             "2", _
                                             "3", _
                                             "Wärme (Cost)", _
                                             "Kälte", _
                                             "Wärme", _
                                             "Gas", _
                                             "Wasser (kalt)", _
                                             "Wasser (warm)"}

        ' Power names by field C, used when field D is neither 8 nor 9. It and dArr hold 11
        ' entries, 0 to 10, so a C of 11 or more falls into the Catch.
        Dim cArr As String() = New String() {"0", _
                                             "Wirkleistung Bezug (+)", _
                                             "Wirkleistung Lieferung (-)", _
                                             "Blindleistung Bezug (+)", _
                                             "Blindleistung Lieferung (-)", _
                                             "Blindleistung Q I", _
                                             "Blindleistung Q II", _
                                             "Blindleistung Q III", _
                                             "Blindleistung Q IV", _
                                             "Scheinleistung Bezug (+)", _
                                             "Scheinleistung Lieferung (-)"}

        ' Energy names by field C, chosen when field D is 8 or 9, the two D values that fArr
        ' labels as time integrals of meter readings and advances.
        Dim dArr As String() = New String() {"0", _
                                             "Wirkarbeit Bezug (+)", _
                                             "Wirkarbeit Lieferung (-)", _
                                             "Blindarbeit Bezug (+)", _
                                             "Blindarbeit Lieferung (-)", _
                                             "Blindarbeit Q I", _
                                             "Blindarbeit Q II", _
                                             "Blindarbeit Q III", _
                                             "Blindarbeit Q IV", _
                                             "Scheinarbeit Bezug (+)", _
                                             "Scheinarbeit Lieferung (-)"}

        ' Labels by field D, 30 entries from 0 to 29. Entries such as "17" equal their own index,
        ' so such D values show their number unchanged.
        Dim fArr As String() = New String() {"0", _
                                             "Kumulativ-Minimum 1", _
                                             "Kumulativ-Maximum 1", _
                                             "Minimum 1", _
                                             "Aktueller Mittelwert", _
                                             "Letzter Mittelwert", _
                                             "Maximum", _
                                             "Momentanwert", _
                                             "Zeitintegral 1 (Zählerstände)", _
                                             "Zeitintegral 2 (Vorschübe)", _
                                             "Zeitintegral 3", _
                                             "Kumulativ-Minimum 2", _
                                             "Kumulativ-Maximum 2", _
                                             "Minimum 2", _
                                             "Aktueller Mittelwert 2", _
                                             "Letzter Mittelwert 2", _
                                             "Maximum", _
                                             "17", _
                                             "18", _
                                             "19", _
                                             "20", _
                                             "Kumulativ-Minimum 3", _
                                             "Kumulativ-Maximum 3", _
                                             "Minimum 3", _
                                             "Aktueller Mittelwert 3", _
                                             "Letzter Mittelwert 3", _
                                             "Maximum 3", _
                                             "27", _
                                             "28", _
                                             "Zeitintegral 5 (Lastgang)"}

        ' Energy units by field C, paired with dArr. With 15 entries a valid C never fails here
        ' after dArr succeeded, so the name and the unit are always added as a pair.
        Dim gArr As String() = New String() {"", _
                                             "kWh", _
                                             "kWh", _
                                             "kvarh", _
                                             "kvarh", _
                                             "kvarh", _
                                             "kvarh", _
                                             "kvarh", _
                                             "kvarh", _
                                             "kVAh", _
                                             "kVAh", _
                                             "", _
                                             "", _
                                             "", _
                                             "Hz"}
        ' Power units by field C, paired with cArr in the same way as gArr is paired with dArr.
        Dim hArr As String() = New String() {"", _
                                             "kW", _
                                             "kW", _
                                             "kvar", _
                                             "kvar", _
                                             "kvar", _
                                             "kvar", _
                                             "kvar", _
                                             "kvar", _
                                             "kVA", _
                                             "kVA", _
                                             "", _
                                             "", _
                                             "", _
                                             "Hz"}

#End Region

        '######################################
        '#   Lese Obiskennzahldaten 
        '######################################
        thread.ReportProgress(fortschritt, "OBIS-Kennzahldaten ermitteln...")
        ' Reads every PIA+ segment once, from front to back; the loop ends when no further PIA+
        ' exists after the cursor.
        Do
            ' Checked once per segment; a cancel in this pass returns before any cell is written.
            If abbruch = True Then
                Return
            End If

            If Not allText.IndexOf("PIA+", position) = -1 Then
                position = allText.IndexOf("PIA+", position)
                ' Skips PIA+ and the next two characters, then takes the text up to and including
                ' the next apostrophe. The checks below read single characters at fixed offsets,
                ' so a code shorter than those offsets throws out of the method.
                obisString = allText.Substring(position + 6, allText.IndexOf("'", position) - position - 5)
                laengeA = 1
                laengeE = 1

                ' The raw offsets assume A at 0, one separator, B at 2, two separator characters,
                ' C at 4+B, one separator, D at 5+B+C, one separator and E at 6+B+C+D. B has two
                ' digits when the characters at 2 and 3 are both numeric.
                If IsNumeric(obisString.Substring(2, 1)) And _
                    IsNumeric(obisString.Substring(3, 1)) Then
                    laengeB = 2
                Else
                    laengeB = 1
                End If

                ' C has two digits when the characters at 4+B and 5+B are both numeric; with B = 1
                ' these are indices 5 and 6.
                If IsNumeric(obisString.Substring(4 + laengeB, 1)) And _
                    IsNumeric(obisString.Substring(5 + laengeB, 1)) Then
                    laengeC = 2
                Else
                    laengeC = 1
                End If

                ' D has two digits when the characters at 5+B+C and 6+B+C are both numeric; with B
                ' = 1 and C = 1 these are indices 7 and 8.
                If IsNumeric(obisString.Substring(5 + laengeB + laengeC, 1)) And _
                    IsNumeric(obisString.Substring(6 + laengeB + laengeC, 1)) Then
                    laengeD = 2
                Else
                    laengeD = 1
                End If

                ' Rebuilds the code as A-B:C.D.E, so in the new string A starts at 0, B at 1+A, C
                ' at 2+A+B, D at 3+A+B+C and E at 4+A+B+C+D, the offsets every lookup below uses.
                ' Example: 1-1:1.29.0 has lengths 1, 1, 1, 2, 1 and fields starting at 0, 2, 4, 6
                ' and 9.
                obisString = allText.Substring(position + 6, laengeA) & "-" & allText.Substring(position + 8, laengeB) & ":" & _
                            allText.Substring(position + 10 + laengeB, laengeC) & "." & _
                            allText.Substring(position + 11 + laengeB + laengeC, laengeD) & "." & _
                            allText.Substring(position + 12 + laengeB + laengeC + laengeD, laengeE)

                'In die Listen die Obis-Kennzahlen + Einheit schreiben und eine kanalId
                Try
                    'kanalInfoArr Format "1+3+10901.1.1"
                    kanalID.Add(eArr(obisString.Substring(0, laengeA)))
                Catch
                    ' Reached when field A is not a number from 0 to 9; the raw field then goes
                    ' into the list in place of a name.
                    kanalID.Add(obisString.Substring(0, laengeA))
                End Try
                ' Written to row 8 of the column.
                kanalnummer.Add("Kanal " & obisString.Substring(1 + laengeA, laengeB))
                Try
                    ' A D of 8 or 9 selects the energy names and units (dArr, gArr), and any other
                    ' D selects the power ones (cArr, hArr). Example: 1-1:1.29.0 has C = 1 and D =
                    ' 29, so it gets cArr(1) and hArr(1).
                    If obisString.Substring(3 + laengeA + laengeB + laengeC, laengeD) = "8" Or _
                        obisString.Substring(3 + laengeA + laengeB + laengeC, laengeD) = "9" Then
                        kanalInfoArr.Add(dArr(obisString.Substring(2 + laengeA + laengeB, laengeC)))
                        kanalBeschreibungArr.Add(gArr(obisString.Substring(2 + laengeA + laengeB, laengeC)))
                    Else
                        kanalInfoArr.Add(cArr(obisString.Substring(2 + laengeA + laengeB, laengeC)))
                        kanalBeschreibungArr.Add(hArr(obisString.Substring(2 + laengeA + laengeB, laengeC)))
                    End If

                Catch
                    ' Reached when C is not a number from 0 to 10. The raw C text and a fixed note
                    ' go into the two lists, keeping them aligned.
                    kanalInfoArr.Add(obisString.Substring(2 + laengeA + laengeB, laengeC))
                    kanalBeschreibungArr.Add("keine Einheit bekannt!")
                End Try

                Try
                    ' Example: D = 29 gives the last fArr entry; a D of 30 or more, or a
                    ' non-numeric D, falls into the Catch and writes D itself.
                    kennwertArr.Add(fArr(obisString.Substring(3 + laengeA + laengeB + laengeC, laengeD)))
                Catch
                    kennwertArr.Add(obisString.Substring(3 + laengeA + laengeB + laengeC, laengeD))
                End Try

                ' An E of "0" is written as Total, and any other digit as Tarif followed by that
                ' digit.
                If obisString.Substring(4 + laengeA + laengeB + laengeC + laengeD, laengeE) = "0" Then
                    totalTarif.Add("Total")
                Else
                    totalTarif.Add("Tarif " & obisString.Substring(4 + laengeA + laengeB + laengeC + laengeD, laengeE))
                End If

                quellcode.Add(obisString)
                ' Moves one past the current PIA+ so that the next IndexOf finds the following
                ' segment.
                position = position + 1
            Else
                Exit Do
            End If
        Loop
        ' Invoke runs the removal on the form's thread; the ListBox's last item is dropped before
        ' the finished message of this pass is reported.
        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
        thread.ReportProgress(fortschritt, "OBIS-Kennzahldaten ermitteln... ok!")
        '###################################################################################################################################
        '#   1.Lies die Anzahl der Spalten, also alle Tage in der Legende und füge sie in das Array "allTage" übergebene 
        '###################################################################################################################################
        Dim allTage As New List(Of String)
        ' The date pass starts at the beginning of the text again. positionLIN is not reset here
        ' and only moves forward, so each LIN+ is counted for exactly one date.
        position = 0
        ' Blocks the worker thread for two seconds between passes; it changes timing and nothing
        ' else.
        System.Threading.Thread.Sleep(2000)
        thread.ReportProgress(fortschritt, "Anzahl der zu schreibenden Spalten ermitteln...")
        ' Each iteration first repeats the previous date and then reads the next one and counts
        ' its lines. The repeat lags one iteration, so the last date gets its copies in the
        ' iteration that finds no further DTM+163 and leaves the loop.
        Do
            If abbruch = True Then
                Return
            End If

            ' position is non-zero from the second iteration on. A date with n LIN+ has to appear
            ' n times and was added once, so n − 1 copies follow; three lines give two copies,
            ' while zero or one line copy nothing.
            If position <> 0 Then
                If positionAktuelleSpalte > 1 Then
                    For kopie As Byte = 0 To (positionAktuelleSpalte - 2)
                        allTage.Add(allTage(allTage.Count - 1))
                    Next
                End If
                positionAktuelleSpalte = 0
            End If

            If Not allText.IndexOf("DTM+163:", position) = -1 Then
                position = allText.IndexOf("DTM+163:", position)
                ' Expects eight digits after DTM+163: with the year at +8, the month at +12 and
                ' the day at +14, and writes them as day.month.year. A non-numeric part returns
                ' from the whole method, so no cell is written.
                If IsNumeric(allText.Substring(position + 14, 2)) And _
                    IsNumeric(allText.Substring(position + 12, 2)) And _
                    IsNumeric(allText.Substring(position + 8, 4)) Then
                    allTage.Add(allText.Substring(position + 14, 2) & "." & allText.Substring(position + 12, 2) & "." & allText.Substring(position + 8, 4))
                Else
                    thread.ReportProgress(fortschritt, "Anzahl der zu schreibenden Spalten ermitteln... fehlgeschlagen!")
                    'Ist kein Datum vorhanden, dann breche die Funktion ab.
                    Return
                End If
                ' Moves past this DTM+163 so the following search finds the next date.
                position = position + 1

                ' The LIN+ count for this date stops at the next DTM+163.
                Dim positionDTM As Integer = allText.IndexOf("DTM+163:", position)
                positionUNT = allText.IndexOf("UNT+", position)
                If positionUNT = -1 Then positionUNT = allText.Length
                If positionDTM = -1 Then
                    ' With a single date there is no next DTM+163, so the end of the message at
                    ' UNT+ becomes the limit for counting LIN+. A point's part cut off before the
                    ' next point has no UNT+, so there the end of the part is the limit.
                    positionDTM = positionUNT 'Es kann vorkommen, dass in der Datei nur ein Datum steht, dies wird überprüft.
                End If

                ' IndexOf returns -1 when no LIN+ is left, which is smaller than any positionDTM,
                ' hence the explicit exit below. Each match moves positionLIN one past it, and
                ' LIN+ that come before the first date are counted for the first date.
                Do While allText.IndexOf("LIN+", positionLIN) < positionDTM
                    If allText.IndexOf("LIN+", positionLIN) = -1 Then
                        Exit Do
                    End If
                    positionAktuelleSpalte += 1
                    positionLIN = allText.IndexOf("LIN+", positionLIN) + 1
                Loop
            Else
                Exit Do
            End If
        Loop
        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
        thread.ReportProgress(fortschritt, "Anzahl der zu schreibenden Spalten ermitteln... ok!")


        '###################################################################################################################################
        '#   ermittle die Anzahl der Viertelstundenwerte, wie oft also "LIN#" + "QTY+67" auftaucht. Danach den Zeit-Float-Wert bestimmen.
        '###################################################################################################################################
        zeitfloatWert = New List(Of String)
        kumuTexte = New List(Of List(Of String))
        'Das "LOC+"-Auftauchen ist für die positionUNT wichtig.
        positionLOC = allText.IndexOf("LOC+", position)
        positionUNT = allText.IndexOf("UNT+", position)
        ' The value pass also starts at the beginning of the text.
        position = 0
        zeitFloatPosEndNachRel = ""
        If positionLOC = -1 Then
            positionLOC = positionUNT
        End If

        zeitFloatPositionStart = 0
        zeitFloatPosEnd = 0
        zeitFloatPosEndNach = 0
        System.Threading.Thread.Sleep(2000)
        thread.ReportProgress(fortschritt, "Alle Viertelstundenwerte ermitteln...")
        ' Each iteration reads one QTY+ into zeitfloatWert and then checks whether the current
        ' line group has ended.
        Do While allText.IndexOf("QTY+", position) > 0
            If abbruch = True Then
                Return
            End If

            If zeitfloatWert.Count = 95 Then ' Wichtig für Debugging von Fehlerdateien
                position = position
            End If


            ' For the first value of a group the QTY+ and its colon are searched from the cursor;
            ' later values search the colon from the cursor directly. In both cases position lands
            ' on the apostrophe that ends the segment.
            If zeitFloatPosEndNach = 0 Then

                zeitFloatPosEndNach = allText.IndexOf("QTY+", position)
                zeitFloatPosEnd = allText.IndexOf(":", zeitFloatPosEndNach)
                zeitFloatPositionStart = allText.IndexOf(":", zeitFloatPosEnd)
                position = allText.IndexOf("'", zeitFloatPosEndNach)
            Else
                zeitFloatPosEndNach = allText.IndexOf("QTY+", position)
                zeitFloatPosEnd = allText.IndexOf(":", position)
                zeitFloatPositionStart = allText.IndexOf(":", zeitFloatPosEnd)
                position = allText.IndexOf("'", position)
            End If

            ' A K three places before the apostrophe marks a three-character suffix after the
            ' value. The length shrinks by three more, which drops the suffix but keeps the
            ' character before it; that character is removed later by the cut at the plus or by
            ' the Regex.
            If allText.Substring(position - 3, 1).ToUpper.Contains("K") Then

                ' Excel gets dots and Calc gets commas as the decimal separator: a comma is
                ' replaced only for Excel and a dot only for Calc, and any other konverterStatus
                ' keeps the text unchanged.
                If allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 4).contains(",") Then
                    If konverterStatus = "Excel" Then
                        ' The appended part runs from the plus after QTY up to the colon, so the
                        ' entry reads value, plus, qualifier.
                        zeitFloatPosEndNachRel = Replace(allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 4), ",", ".") & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    Else
                        zeitFloatPosEndNachRel = allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 4) & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    End If
                Else
                    If konverterStatus = "Calc" Then
                        zeitFloatPosEndNachRel = Replace(allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 4), ".", ",") & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    Else
                        zeitFloatPosEndNachRel = allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 4) & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    End If
                End If
                zeitfloatWert.Add(zeitFloatPosEndNachRel)
            Else
                ' Without the suffix the value runs up to the apostrophe; the separator rule is
                ' the same as above.
                If allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 1).contains(",") Then
                    If konverterStatus = "Excel" Then
                        ' Example: QTY+220:12,5' for Excel gives the value 12.5 and the entry
                        ' "12.5+220".
                        zeitFloatPosEndNachRel = Replace(allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 1), ",", ".") & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    Else
                        zeitFloatPosEndNachRel = allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 1) & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    End If
                Else
                    If konverterStatus = "Calc" Then
                        zeitFloatPosEndNachRel = Replace(allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 1), ".", ",") & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    Else
                        zeitFloatPosEndNachRel = allText.Substring(zeitFloatPosEnd + 1, position - zeitFloatPosEnd - 1) & allText.Substring(zeitFloatPosEndNach + 3, zeitFloatPositionStart - zeitFloatPosEndNach - 3)
                    End If
                End If
                zeitfloatWert.Add(zeitFloatPosEndNachRel)
            End If


            ' Moves past the apostrophe. A group ends when the next 20 characters contain no QTY+;
            ' an NAD+ there is skipped up to its apostrophe so that the next search starts after
            ' it.
            position = position + 1
            ' Substring throws when fewer than 20 characters remain; the Catch then repeats the
            ' test over 10 characters, so the last value of the text still closes its group.
            Try
                If Not allText.substring(position, 20).contains("QTY+") Then
                    If allText.substring(position, 20).contains("NAD+") Then
                        position = allText.IndexOf("NAD+", position)
                        position = allText.IndexOf("'", position + 1)
                    End If

                    If kumuTexte.Count = 91 Then ' Wichtig für Debugging von Fehlerdateien
                        position = position
                    End If

                    ' Stores the finished group as a whole and starts a new list. Resetting
                    ' zeitFloatPosEndNach makes the next QTY+ open a new group.
                    kumuTexte.Add(zeitfloatWert)
                    zeitfloatWert = New List(Of String)
                    zeitFloatPosEndNach = 0
                End If
            Catch
                If Not allText.substring(position, 10).contains("QTY+") Then
                    If allText.substring(position, 10).contains("NAD+") Then
                        position = allText.IndexOf("NAD+", position)
                        position = allText.IndexOf("'", position + 1)
                    End If

                    kumuTexte.Add(zeitfloatWert)
                    zeitfloatWert = New List(Of String)
                    zeitFloatPosEndNach = 0
                End If
            End Try
        Loop

        Invoke(Sub() ListBox1.Items.RemoveAt(ListBox1.Items.Count - 1))
        thread.ReportProgress(fortschritt, "Alle Viertelstundenwerte ermitteln... ok!")
        '######################################
        '#           Schreibvorgang
        '######################################
        System.Threading.Thread.Sleep(2000)
        thread.ReportProgress(fortschritt, "Daten werden nun geschrieben (siehe Fortschrittbalken)...")
        ' Writes one sheet column per entry of allTage, and column k reads index k − 1 of every
        ' list.
        For aktueleSpalte As Integer = 1 To allTage.Count
            If abbruch = True Then
                Return
            End If

            ' Excel cells are 1-based, so aktueleSpalte + 2 puts column 1 into sheet column C. The
            ' Calc block below writes the same cells with 0-based indices.
            If konverterStatus = "Excel" Then
            '----------------------------------------------------------
            '----------------------------------------------------------
            '------ für EXCEL Programm allg
            '----------------------------------------------------------
            '----------------------------------------------------------

                oSheet.Cells.Columns(aktueleSpalte + 2).ColumnWidth = 30 'Spaltenbreite einstellen

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für EXCEL Programm Bereich Tagesdaten
                '----------------------------------------------------------
                '----------------------------------------------------------
                For i As Integer = 7 To 13 Step +1
                    ' Rows 7 to 13 are the column header. For a 100-value day the count cell in
                    ' row 13 gets fill index 1 and font index 6, the same as the folded rows
                    ' further down; it is set again on each pass of this loop.
                    oSheet.Cells(i, aktueleSpalte + 2).Interior.ColorIndex = 19
                    If kumuTexte(aktueleSpalte - 1).Count = 100 Then
                        oSheet.Cells(13, aktueleSpalte + 2).Interior.ColorIndex = 1
                        oSheet.Cells(13, aktueleSpalte + 2).Font.ColorIndex = 6
                    End If
                    oSheet.Cells(i, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                Next i

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für EXCEL Programm Bereich Datum und Typ
                '----------------------------------------------------------
                '----------------------------------------------------------

                oSheet.Cells(7, aktueleSpalte + 2).Value = kanalID.Item(aktueleSpalte - 1)
                ' Rows 7 to 12 take the k-th entry of the six metadata lists in fixed order, and
                ' row 13 the number of values.
                oSheet.Cells(8, aktueleSpalte + 2).Value = kanalnummer.Item(aktueleSpalte - 1)
                oSheet.Cells(9, aktueleSpalte + 2).Value = kanalInfoArr.Item(aktueleSpalte - 1)
                oSheet.Cells(10, aktueleSpalte + 2).Value = kennwertArr.Item(aktueleSpalte - 1)
                oSheet.Cells(11, aktueleSpalte + 2).Value = totalTarif.Item(aktueleSpalte - 1)
                oSheet.Cells(12, aktueleSpalte + 2).Value = quellcode.Item(aktueleSpalte - 1)

                ' The labels mark 92 values as the day with a missing hour and 100 as the day with
                ' a doubled hour; 96 or any other count shows the bare number.
                If kumuTexte(aktueleSpalte - 1).Count = 92 Then
                    oSheet.Cells(13, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1).Count & " (Winter- auf Sommerzeit)"     'Anzahl aller Werte
                ElseIf kumuTexte(aktueleSpalte - 1).Count = 100 Then
                    oSheet.Cells(13, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1).Count & " (Sommer- auf Winterzeit)"     'Anzahl aller Werte
                Else
                    oSheet.Cells(13, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1).Count     'Anzahl aller Werte
                End If

                ' Row 14 carries the date, row 16 the unit, and the values always start at row 17
                ' whatever their count.
                oSheet.Cells(14, aktueleSpalte + 2).Interior.ColorIndex = 27
                oSheet.Cells(14, aktueleSpalte + 2).Font.Bold = True
                oSheet.Cells(14, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                oSheet.Cells(14, aktueleSpalte + 2).Value = allTage.Item(aktueleSpalte - 1)

                'schreibe die grauen Spalten für Y,X-Bezeichnung (1.Spalte) und Min (2.Spalte)
                oSheet.Cells(15, aktueleSpalte + 2).Interior.ColorIndex = 15
                oSheet.Cells(16, aktueleSpalte + 2).Interior.ColorIndex = 15
                oSheet.Cells(16, aktueleSpalte + 2).Font.Bold = True
                oSheet.Cells(16, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                oSheet.Cells(16, aktueleSpalte + 2).Value = kanalBeschreibungArr.Item(aktueleSpalte - 1)

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für EXCEL Programm Bereich 1. Uhrzeit (Max, qb) schreibenprozess
                '----------------------------------------------------------
                '----------------------------------------------------------

                '---
                'schreibe die drei Versionen der Uhrzeitnennung in die Zelle (keine, -1xxxx)
                '----------------
                If kumuTexte(aktueleSpalte - 1).Count = 92 Then

                    ' A 92-value day is spread over the same 96 rows as a full day. Values 0 to 7
                    ' go to rows 17 to 24 and values 8 to 91 to rows 29 to 112, leaving rows 25 to
                    ' 28 empty; value 8 lands in row 8 + 21 = 29.
                    For tagesQHzaehler As Integer = 0 To 91 Step +1
                        ' IndexOf starts at index 1, so a plus in the first place is skipped. An
                        ' entry with no plus after that gives -1, and Substring then throws.
                        ukenn1a = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1), 3)

                        ' The qualifier starts at the first "+" after index 0. A known status code
                        ' sets the fill of the row the value is written to and cuts the suffix off;
                        ' an unknown code keeps its suffix until the Regex below.
                        If ukenn1a = "+22" Then    '1A
                            oSheet.Cells(tagesQHzaehler + If(tagesQHzaehler < 8, 17, 21), aktueleSpalte + 2).Interior.ColorIndex = 35
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+46" Then
                            oSheet.Cells(tagesQHzaehler + If(tagesQHzaehler < 8, 17, 21), aktueleSpalte + 2).Interior.ColorIndex = 35
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+99" Then
                            oSheet.Cells(tagesQHzaehler + If(tagesQHzaehler < 8, 17, 21), aktueleSpalte + 2).Interior.ColorIndex = 44
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+26" Then
                            oSheet.Cells(tagesQHzaehler + If(tagesQHzaehler < 8, 17, 21), aktueleSpalte + 2).Interior.ColorIndex = 45
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+ZZ" Then
                            oSheet.Cells(tagesQHzaehler + If(tagesQHzaehler < 8, 17, 21), aktueleSpalte + 2).Interior.ColorIndex = 3
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        End If
                        ' Alignment and number format follow the unshifted row, so they cover rows
                        ' 17 to 108, including the four empty rows.
                        oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).NumberFormat = "General"
                        ' The per-value alignment and number format reach only row 91 + 17 = 108,
                        ' but the shifted values end at 91 + 21 = 112. Rows 109 to 112 therefore
                        ' get them here; their fill comes from their own status codes above.
                        If tagesQHzaehler = 91 Then
                            oSheet.Cells(tagesQHzaehler + 18, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            oSheet.Cells(tagesQHzaehler + 19, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            oSheet.Cells(tagesQHzaehler + 20, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            oSheet.Cells(tagesQHzaehler + 21, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            oSheet.Cells(tagesQHzaehler + 18, aktueleSpalte + 2).NumberFormat = "General"
                            oSheet.Cells(tagesQHzaehler + 19, aktueleSpalte + 2).NumberFormat = "General"
                            oSheet.Cells(tagesQHzaehler + 20, aktueleSpalte + 2).NumberFormat = "General"
                            oSheet.Cells(tagesQHzaehler + 21, aktueleSpalte + 2).NumberFormat = "General"
                        End If

                        '#############################################################
                        If tagesQHzaehler < 8 Then 'Behebt die fehlende Zuweisung der Vorschübe bzw. Zählerstand-Differenz.
                            ' Keeps the first run of digits, commas and dots and stores it back in
                            ' kumuTexte. This also drops the suffix of an unknown status code, and
                            ' a leading minus sign is not part of the match. An entry without such
                            ' a run gives no capture, and Captures(0) throws.
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler)     '5 qb-Tageswert
                        Else
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.Cells(tagesQHzaehler + 21, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler)     '5 qb-Tageswert
                        End If
                        '#############################################################
                    Next tagesQHzaehler
                End If

                'schreibe die Viertelstundenwerte in die Zelle Vorpostentag (96 Werte) mit zugehörigem Bereich (qa)
                If kumuTexte(aktueleSpalte - 1).Count = 96 Then

                    ' A full day maps value n directly to row n + 17, so rows 17 to 112 are used.
                    For tagesQHzaehler As Integer = 0 To 95 Step +1
                        ukenn1a = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1), 3)

                        If ukenn1a = "+22" Then    '1A
                            oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 35
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+46" Then
                            oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 35
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+99" Then
                            oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 44
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+26" Then
                            oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 45
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+ZZ" Then
                            oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 3
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        End If

                        oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).NumberFormat = "General"

                        ' The same Regex clean-up as in the 92-value case, applied after the fill
                        ' is chosen; the cleaned text becomes the cell value.
                        kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler), "\b[0-9,.]+\b").Captures(0).Value
                        oSheet.Cells(tagesQHzaehler + 17, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) '1 qa-Vorpostenzeitwert

                        If tagesQHzaehler = 95 Then
                            tagesQHzaehler = tagesQHzaehler
                        End If
                    Next tagesQHzaehler
                End If

            
                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für Beide Programm Bereich 2. Uhrzeit und 3. Uhrzeit (Min, qb) schreibenprozess
                '----------------------------------------------------------
                '----------------------------------------------------------

                If kumuTexte(aktueleSpalte - 1).Count = 100 Then
                    '----------------------------------------------------------
                    '----------------------------------------------------------
                    '------ für Beide Programme füllt die zellen A B C D also maximales und minimales Uhrzeit, Nachtpostenwert und Zählerstand
                    '----------------------------------------------------------
                    '----------------------------------------------------------


                    For zaehler As Integer = 0 To 95 Step +1

                        ' A 100-value day is folded into 96 rows. Values 0 to 7 go to rows 17 to
                        ' 24 and values 16 to 99 to rows 29 to 112. Rows 25 to 28 each get the sum
                        ' of two values: 8 with 12, 9 with 13, 10 with 14 and 11 with 15.
                        oSheet.Cells(zaehler + 17, aktueleSpalte + 2).NumberFormat = "General"

                        If zaehler < 8 Then   '1a + Tagesdaten.Min.Wert
                            ukenn1b = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1), 3)
                            If ukenn1b = "+22" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 35
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+46" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 35
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+99" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 44
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+26" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 45
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+ZZ" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 3
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            End If
                            kumuTexte(aktueleSpalte - 1)(zaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1)(zaehler)     '1A
                            '############################################################################################################################################
                        ElseIf zaehler > 11 Then
                            ' A zaehler from 12 to 95 reads entry zaehler + 4, so entries 16 to 99
                            ' fill rows 29 to 112, and that entry's status code picks the fill.
                            ukenn1b = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1), 3)
                            If ukenn1b = "+22" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 35
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+46" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 35
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+99" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 44
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+26" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 45
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+ZZ" Then
                                oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 3
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            End If
                            kumuTexte(aktueleSpalte - 1)(zaehler + 4) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler + 4), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Value = kumuTexte(aktueleSpalte - 1)(zaehler + 4)     '1A
                            '############################################################################################################################################
                        Else 'Ist die Zelle grau darf nicht grau werden, also die grauen zeit position rausnehmen!!!!
                            ' Rows 25 to 28 get a fixed fill whatever the status codes. Both
                            ' entries are cut at their plus, cleaned by the Regex and stored back
                            ' before they are added.
                            oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Interior.ColorIndex = 1 'Nachpostenfarbe ist schwarz

                            oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Font.ColorIndex = 6
                            If kumuTexte(aktueleSpalte - 1)(zaehler).Contains("+") Then
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            End If
                            If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                            End If
                            kumuTexte(aktueleSpalte - 1)(zaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler), "\b[0-9,.]+\b").Captures(0).Value
                            kumuTexte(aktueleSpalte - 1)(zaehler + 4) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler + 4), "\b[0-9,.]+\b").Captures(0).Value
                            ' CDec converts both strings using the current culture, so the decimal
                            ' separator chosen for Excel has to suit it; the sum is written as
                            ' text. Example: zaehler 9 writes entry 9 plus entry 13 into row 26.
                            oSheet.Cells(zaehler + 17, aktueleSpalte + 2).Value = (CDec(kumuTexte(aktueleSpalte - 1)(zaehler)) + CDec(kumuTexte(aktueleSpalte - 1)(zaehler + 4))).ToString  '1) 2) 3) 4) plus Zählerstand
                            '############################################################################################################################################
                        End If
                    Next zaehler
                End If

            End If

            ' Calc cells are addressed as (column, row) from 0, so column aktueleSpalte + 1 and
            ' row r − 1 reach the cell that Excel writes at (r, aktueleSpalte + 2). Column 1 with
            ' Excel row 7 becomes position (2, 6) here.
            If konverterStatus = "Calc" Then

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für Calc Programm allg
                '----------------------------------------------------------
                '----------------------------------------------------------

                oSheet.getColumns.getByIndex(aktueleSpalte + 1).Width = 6000

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für Calc Programm Bereich Tagesdaten
                '----------------------------------------------------------
                '----------------------------------------------------------
                For i As Integer = 6 To 12 Step +1
                    ' Rows 6 to 12 here are header rows 7 to 13 of the Excel layout, with RGB
                    ' colours in place of palette indices.
                    oSheet.getCellByPosition(aktueleSpalte + 1, i).CellBackColor = RGB(204, 255, 255)
                    If kumuTexte(aktueleSpalte - 1).Count = 100 Then
                        oSheet.getCellByPosition(aktueleSpalte + 1, 12).CellBackColor = RGB(0, 0, 0)
                        oSheet.getCellByPosition(aktueleSpalte + 1, 12).CharColor = RGB(0, 255, 255)
                    End If
                    oSheet.getCellByPosition(aktueleSpalte + 1, i).HoriJustify = 2 ' Center 
                Next i
                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für Calc Programm Bereich Datum und Typ
                '----------------------------------------------------------
                '----------------------------------------------------------
                oSheet.getCellByPosition(aktueleSpalte + 1, 6).String = kanalID.Item(aktueleSpalte - 1)
                oSheet.getCellByPosition(aktueleSpalte + 1, 7).String = kanalnummer.Item(aktueleSpalte - 1)
                oSheet.getCellByPosition(aktueleSpalte + 1, 8).String = kanalInfoArr.Item(aktueleSpalte - 1)
                oSheet.getCellByPosition(aktueleSpalte + 1, 9).String = kennwertArr.Item(aktueleSpalte - 1)
                oSheet.getCellByPosition(aktueleSpalte + 1, 10).String = totalTarif.Item(aktueleSpalte - 1)
                oSheet.getCellByPosition(aktueleSpalte + 1, 11).String = quellcode.Item(aktueleSpalte - 1)
                ' The same count labels as in the Excel header, in the row below the metadata.
                If kumuTexte(aktueleSpalte - 1).Count = 92 Then
                    oSheet.getCellByPosition(aktueleSpalte + 1, 12).String = kumuTexte(aktueleSpalte - 1).Count & " (Winter- auf Sommerzeit)"     'Anzahl aller Werte
                ElseIf kumuTexte(aktueleSpalte - 1).Count = 100 Then
                    oSheet.getCellByPosition(aktueleSpalte + 1, 12).String = kumuTexte(aktueleSpalte - 1).Count & " (Sommer- auf Winterzeit)"     'Anzahl aller Werte
                Else
                    oSheet.getCellByPosition(aktueleSpalte + 1, 12).String = kumuTexte(aktueleSpalte - 1).Count     'Anzahl aller Werte
                End If

                oSheet.getCellByPosition(aktueleSpalte + 1, 13).CellBackColor = RGB(0, 255, 255)
                oSheet.getCellByPosition(aktueleSpalte + 1, 13).CharWeight = 150
                oSheet.getCellByPosition(aktueleSpalte + 1, 13).HoriJustify = 2
                oSheet.getCellByPosition(aktueleSpalte + 1, 13).String = allTage.Item(aktueleSpalte - 1)

                'schreibe die grauen Flächen für Y,X-Bezeichnung (1.Spalte) und Min (2.Spalte)
                oSheet.getCellByPosition(aktueleSpalte + 1, 14).CellBackColor = RGB(192, 192, 192)
                oSheet.getCellByPosition(aktueleSpalte + 1, 15).CellBackColor = RGB(192, 192, 192)
                oSheet.getCellByPosition(aktueleSpalte + 1, 15).CharWeight = 150
                oSheet.getCellByPosition(aktueleSpalte + 1, 15).HoriJustify = 2
                oSheet.getCellByPosition(aktueleSpalte + 1, 15).String = kanalBeschreibungArr.Item(aktueleSpalte - 1)

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für Calc Programm Bereich 1. Uhrzeit (Max, qb) schreibenprozess
                '----------------------------------------------------------
                '----------------------------------------------------------
                '---
                'schreibe die drei Versionen der Uhrzeitnennung in die Zelle (keine, -1xxxx)
                '----------------
                If kumuTexte(aktueleSpalte - 1).Count = 92 Then
                    ' The same 92-value spread as for Excel, one row lower in 0-based terms.
                    ' Values 0 to 7 go to rows 16 to 23 and values 8 to 91 to rows 28 to 111,
                    ' leaving rows 24 to 27 empty.
                    For tagesQHzaehler As Integer = 0 To 91 Step +1
                        ukenn1a = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1), 3)

                        If ukenn1a = "+22" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + If(tagesQHzaehler < 8, 16, 20)).CellBackColor = RGB(204, 255, 204)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+46" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + If(tagesQHzaehler < 8, 16, 20)).CellBackColor = RGB(204, 255, 204)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+99" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + If(tagesQHzaehler < 8, 16, 20)).CellBackColor = RGB(0, 204, 255)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+26" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + If(tagesQHzaehler < 8, 16, 20)).CellBackColor = RGB(0, 153, 255)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+ZZ" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + If(tagesQHzaehler < 8, 16, 20)).CellBackColor = RGB(0, 0, 255)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        End If

                        ' Alignment and number format follow the unshifted row, which here means
                        ' rows 16 to 107.
                        oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).HoriJustify = 2 ' Center
                        oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).NumberFormat = 5106
                        ' Rows 108 to 111 receive the last four shifted values but lie beyond the
                        ' per-value alignment and number format, which end at row 107. Their fill
                        ' comes from their own status codes above.
                        If tagesQHzaehler = 91 Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 17).HoriJustify = 2 ' Center 
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 18).HoriJustify = 2 ' Center 
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 19).HoriJustify = 2 ' Center 
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 20).HoriJustify = 2 ' Center 
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 17).NumberFormat = 5106
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 18).NumberFormat = 5106
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 19).NumberFormat = 5106
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 20).NumberFormat = 5106
                        End If

                        If tagesQHzaehler < 8 Then 'Behebt die fehlende Zuweisung der Vorschübe bzw. Zählerstand-Differenz.
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).Value = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler)     '5 qb-Tageswert
                        Else
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 20).Value = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler)     '5 qb-Tageswert
                        End If
                    Next tagesQHzaehler
                End If

                'schreibe die Viertelstundenwerte in die Zelle Vorpostentag (96 Werte) mit zugehörigem Bereich (qa)
                If kumuTexte(aktueleSpalte - 1).Count = 96 Then

                    ' A full day maps value n to row n + 16.
                    For tagesQHzaehler As Integer = 0 To 95 Step +1
                        ukenn1a = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1), 3)
                        If ukenn1a = "+22" Then    '1A
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).CellBackColor = RGB(204, 255, 204)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+46" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).CellBackColor = RGB(204, 255, 204)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+99" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).CellBackColor = RGB(0, 204, 255)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+26" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).CellBackColor = RGB(0, 153, 255)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        ElseIf ukenn1a = "+ZZ" Then
                            oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).CellBackColor = RGB(0, 0, 255)
                            kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(tagesQHzaehler).IndexOf("+", 1))
                        End If

                        oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).HoriJustify = 2 ' Center 
                        oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).NumberFormat = 5106

                        kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(tagesQHzaehler), "\b[0-9,.]+\b").Captures(0).Value
                        oSheet.getCellByPosition(aktueleSpalte + 1, tagesQHzaehler + 16).Value = kumuTexte(aktueleSpalte - 1)(tagesQHzaehler) '1 qa-Vorpostenzeitwert
                    Next tagesQHzaehler

                End If

                '----------------------------------------------------------
                '----------------------------------------------------------
                '------ für Beide Programm Bereich 2. Uhrzeit und 3. Uhrzeit (Min, qb) schreibenprozess
                '----------------------------------------------------------
                '----------------------------------------------------------
                '---
                'schreibe die drei Versionen der Uhrzeitnennung in die Zelle (keine, -1xxxx)
                '----------------
                If kumuTexte(aktueleSpalte - 1).Count = 100 Then
                    '----------------------------------------------------------
                    '----------------------------------------------------------
                    '------ für Beide Programme füllt die zellen A B C D also maximales und minimales Uhrzeit, Nachtpostenwert und Zählerstand
                    '----------------------------------------------------------
                    '----------------------------------------------------------
                    For zaehler As Integer = 0 To 95 Step +1

                        ' Unlike the Excel fold, alignment is set here for every row of the folded
                        ' day along with the number format.
                        oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).HoriJustify = 2 ' Center
                        oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).NumberFormat = 5106

                        If zaehler < 8 Then  '1A + Tagesdaten.Min.Wert
                            ukenn1b = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1), 3)
                            If ukenn1b = "+22" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(204, 255, 204)
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+46" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(204, 255, 204)
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+99" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 204, 255)
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+26" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 153, 255)
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            ElseIf ukenn1b = "+ZZ" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 0, 255)
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            End If
                            kumuTexte(aktueleSpalte - 1)(zaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).Value = kumuTexte(aktueleSpalte - 1)(zaehler)     '1A
                            '################################################
                        ElseIf zaehler > 11 Then
                            ' Entries 16 to 99 go to rows 28 to 111, and the status code of the
                            ' entry picks the fill, as in the Excel fold.
                            ukenn1b = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1), 3)
                            If ukenn1b = "+22" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(204, 255, 204)
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+46" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(204, 255, 204)
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+99" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 204, 255)
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+26" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 153, 255)
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            ElseIf ukenn1b = "+ZZ" Then
                                oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 0, 255)
                                If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                    kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                                End If
                            End If
                            kumuTexte(aktueleSpalte - 1)(zaehler + 4) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler + 4), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).Value = kumuTexte(aktueleSpalte - 1)(zaehler + 4)     '1A
                            '##############################################################################
                        Else 'Ist die Zelle grau darf nicht grau werden, also die grauen zeit position rausnehmen!!!!
                            ' Rows 24 to 27 get the fixed fill and, below, the sum of entry
                            ' zaehler and entry zaehler + 4.
                            oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CellBackColor = RGB(0, 0, 0) 'Nachpostenfarbe ist schwarz

                            oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).CharColor = RGB(0, 255, 255)
                            If kumuTexte(aktueleSpalte - 1)(zaehler).Contains("+") Then
                                kumuTexte(aktueleSpalte - 1)(zaehler) = kumuTexte(aktueleSpalte - 1)(zaehler).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler).IndexOf("+", 1))
                            End If
                            If kumuTexte(aktueleSpalte - 1)(zaehler + 4).Contains("+") Then
                                kumuTexte(aktueleSpalte - 1)(zaehler + 4) = kumuTexte(aktueleSpalte - 1)(zaehler + 4).Substring(0, kumuTexte(aktueleSpalte - 1)(zaehler + 4).IndexOf("+", 1))
                            End If
                            kumuTexte(aktueleSpalte - 1)(zaehler) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler), "\b[0-9,.]+\b").Captures(0).Value
                            kumuTexte(aktueleSpalte - 1)(zaehler + 4) = Regex.Match(kumuTexte(aktueleSpalte - 1)(zaehler + 4), "\b[0-9,.]+\b").Captures(0).Value
                            oSheet.getCellByPosition(aktueleSpalte + 1, zaehler + 16).Value = (CDec(kumuTexte(aktueleSpalte - 1)(zaehler)) + CDec(kumuTexte(aktueleSpalte - 1)(zaehler + 4))).ToString  '1) 2) 3) 4) plus Zählerstand
                        End If
                    Next zaehler
                End If

            End If
            ' Runs on the form's thread and sets the ListBox text to a line naming the sheet, the
            ' column and its number of values.
            Invoke(Sub() ListBox1.Text = "Blatt " & blattNummer & ": " & aktueleSpalte & ". Spalte wird geschrieben, Tag hat " & kumuTexte(aktueleSpalte - 1).Count & " Viertelstundenwerte")
            ' The finished share of this sheet plus all earlier sheets, times 100. Example: sheet
            ' 2 of 3 at column 5 of 10 gives (0.5/3 + 1/3) × 100 = 50. / divides in floating
            ' point, and the result is rounded into the Integer.
            aktList = ((((aktueleSpalte / allTage.Count) * 1) / blattAnzahl) + ((blattNummer - 1) / blattAnzahl)) * 100
            ' The status text is read back from ListBox1 on the form's thread and reported with
            ' the progress value.
            thread.ReportProgress(aktList, Invoke(Function() ListBox1.Text))
        Next aktueleSpalte
    End Sub


End Class
