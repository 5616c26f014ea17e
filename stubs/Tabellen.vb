' Gemeinsames Zellenmodell der Stand-ins für Excel und OpenOffice Calc (beide sind hier nicht zu
' haben). Ein Blatt behält jeden Wert und jedes Format, das ihm gegeben wird; Tabellentext schreibt
' die Blätter als einfachen Text in eine Datei.
Imports System.IO
Imports System.Text
Imports System.Globalization

Namespace Tabellen

    Public Class Zelle
        Public Wert As Object
        ' Formate unter dem Namen des Members, über den sie gesetzt wurden (z.B. "Interior.ColorIndex").
        Public ReadOnly Formate As New Dictionary(Of String, Object)
    End Class

    Public Class Blatt
        Public Overridable Property Name As String
        ' Zeile und Spalte beginnen bei 1.
        Public ReadOnly Zellen As New Dictionary(Of (Integer, Integer), Zelle)
        Public ReadOnly Spaltenbreiten As New Dictionary(Of Integer, Object)
        Public ReadOnly Verbunden As New List(Of (Integer, Integer, Integer, Integer))

        Public Function Zelle(ByVal zeile As Integer, ByVal spalte As Integer) As Zelle
            If Not Zellen.ContainsKey((zeile, spalte)) Then Zellen((zeile, spalte)) = New Zelle
            Return Zellen((zeile, spalte))
        End Function

        ' Übernimmt alle Zellen, Breiten und verbundenen Bereiche eines anderen Blattes.
        Public Sub KopiereVon(ByVal quelle As Blatt)
            For Each eintrag In quelle.Zellen
                Dim neu As Zelle = Zelle(eintrag.Key.Item1, eintrag.Key.Item2)
                neu.Wert = eintrag.Value.Wert
                For Each f In eintrag.Value.Formate
                    neu.Formate(f.Key) = f.Value
                Next
            Next
            For Each breite In quelle.Spaltenbreiten
                Spaltenbreiten(breite.Key) = breite.Value
            Next
            Verbunden.AddRange(quelle.Verbunden)
        End Sub

        ' Setzt einen Wert (schluessel Nothing) oder ein Format in jeder Zelle des Bereichs.
        Public Sub Setzen(ByVal z1 As Integer, ByVal s1 As Integer, ByVal z2 As Integer, ByVal s2 As Integer, ByVal schluessel As String, ByVal wert As Object)
            For z As Integer = z1 To z2
                For s As Integer = s1 To s2
                    If schluessel Is Nothing Then
                        Zelle(z, s).Wert = wert
                    Else
                        Zelle(z, s).Formate(schluessel) = wert
                    End If
                Next
            Next
        End Sub

        ' Liest eine Adresse wie "A1", "A1:C112" oder "A:A" als (Zeile1, Spalte1, Zeile2, Spalte2).
        Public Shared Function Adresse(ByVal text As String) As (Integer, Integer, Integer, Integer)
            Dim teile As String() = text.ToUpper.Split(":"c)
            Dim von = Punkt(teile(0), 1)
            Dim bis = Punkt(teile(teile.Length - 1), 1048576)
            Return (von.Item1, von.Item2, bis.Item1, bis.Item2)
        End Function

        Private Shared Function Punkt(ByVal text As String, ByVal ohneZeile As Integer) As (Integer, Integer)
            Dim spalte As Integer = 0
            Dim i As Integer = 0
            While i < text.Length AndAlso Char.IsLetter(text(i))
                spalte = spalte * 26 + Asc(text(i)) - 64
                i += 1
            End While
            If i = text.Length Then Return (ohneZeile, spalte)
            Return (CInt(text.Substring(i)), spalte)
        End Function
    End Class

    ' Ein rechteckiger Bereich eines Blattes, Grundlage der Bereiche beider Stand-ins.
    Public Class Zellbereich
        Protected ReadOnly blatt As Blatt
        Protected ReadOnly bereich As (z1 As Integer, s1 As Integer, z2 As Integer, s2 As Integer)

        Friend Sub New(ByVal b As Blatt, ByVal adresse As (Integer, Integer, Integer, Integer))
            blatt = b
            bereich = adresse
        End Sub

        Friend Sub Setzen(ByVal schluessel As String, ByVal wert As Object)
            blatt.Setzen(bereich.z1, bereich.s1, bereich.z2, bereich.s2, schluessel, wert)
        End Sub

        Public Property Value As Object
            Get
                Return blatt.Zelle(bereich.z1, bereich.s1).Wert
            End Get
            Set(ByVal wert As Object)
                Setzen(Nothing, wert)
            End Set
        End Property
    End Class

    Public Module Tabellentext
        ' Die Blätter der zuletzt geschriebenen Datei, mit allen Formaten.
        Public Property ZuletztGespeichert As List(Of Blatt)

        ' Je Blatt eine Zeile mit dem Namen, dann je Zeile mit einem Wert die Werte ihrer Spalten,
        ' durch Tabulatoren getrennt (leere Zellen als leere Felder).
        Public Sub Schreiben(ByVal datei As String, ByVal blaetter As IEnumerable(Of Blatt))
            Dim text As New StringBuilder
            For Each b As Blatt In blaetter
                text.AppendLine(b.Name)
                Dim gefuellt = b.Zellen.Where(Function(z) Not String.IsNullOrEmpty(Convert.ToString(z.Value.Wert, CultureInfo.InvariantCulture))).Select(Function(z) z.Key).ToList
                For Each zeile As Integer In gefuellt.Select(Function(k) k.Item1).Distinct.OrderBy(Function(k) k)
                    Dim letzte As Integer = gefuellt.Where(Function(k) k.Item1 = zeile).Max(Function(k) k.Item2)
                    Dim felder As New List(Of String)
                    For s As Integer = 1 To letzte
                        felder.Add(If(b.Zellen.ContainsKey((zeile, s)), Convert.ToString(b.Zellen((zeile, s)).Wert, CultureInfo.InvariantCulture), ""))
                    Next
                    text.AppendLine(String.Join(vbTab, felder))
                Next
            Next
            File.WriteAllText(datei, text.ToString)
            ZuletztGespeichert = blaetter.ToList
        End Sub
    End Module

End Namespace
