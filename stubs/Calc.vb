' Stand-in für die Automatisierung von OpenOffice Calc (com.sun.star.ServiceManager): Calc ist ein
' Host-Programm und auf dieser Maschine nicht vorhanden. Nur die Member, die ZenlaRix spät gebunden
' aufruft; die Zellen liegen im gemeinsamen Modell Tabellen.Blatt, storeToURL schreibt sie über
' Tabellentext wie SaveAs des Excel-Stand-ins.
Imports System.Runtime.InteropServices
Imports Tabellen

Namespace OpenOffice.Calc

    ''' <summary>
    ''' Mimics OpenOffice Calc automation on an in-memory model. The service manager hands out a
    ''' desktop, and the desktop hands out a new spreadsheet document. Sheets, columns and cell
    ''' ranges of that document write into the shared Blatt and Zellbereich objects until storeToURL
    ''' passes the sheet list to Tabellentext.
    ''' </summary>
    <ProgId("com.sun.star.ServiceManager")>
    Public Class ServiceManager
        Public Function createInstance(ByVal dienst As String) As Object
            If dienst = "com.sun.star.frame.Desktop" Then Return New Desktop
            Throw New COMException("Dienst """ & dienst & """ ist nicht bekannt.")
        End Function

        Public Function Bridge_GetStruct(ByVal name As String) As Object
            If name = "com.sun.star.beans.PropertyValue" Then Return New PropertyValue
            Throw New COMException("Struktur """ & name & """ ist nicht bekannt.")
        End Function
    End Class

    Public Class PropertyValue
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class Locale
        Public Property Language As String
        Public Property Country As String
    End Class

    Public Class Desktop
        ' Nur neue Calc-Dokumente; ein neues Dokument hat die Blätter "Tabelle1" bis "Tabelle3".
        Public Function loadComponentFromURL(ByVal url As String, ByVal ziel As String, ByVal suchFlags As Integer, ByVal argumente As Object) As Object
            ' Only the URL for a new Calc document is accepted here, while Calc itself also loads
            ' existing documents from file URLs.
            If url <> "private:factory/scalc" Then Throw New COMException("URL """ & url & """ kann nicht geladen werden.")
            Return New SpreadsheetDocument
        End Function
    End Class

    Public Class SpreadsheetDocument
        Public ReadOnly Property Sheets As New Spreadsheets
        Private ReadOnly zahlenformate As New NumberFormats
        Private ReadOnly eigenschaften As New Dictionary(Of String, Object) From {
            {"CharLocale", New Locale With {.Language = "de", .Country = "DE"}}}

        Public Sub New()
            For i As Integer = 1 To 3
                Sheets.Liste.Add(New Spreadsheet With {.Name = "Tabelle" & i})
            Next
        End Sub

        Public Function getSheets() As Spreadsheets
            Return Sheets
        End Function

        Public Function getNumberFormats() As NumberFormats
            Return zahlenformate
        End Function

        Public Function getPropertyValue(ByVal name As String) As Object
            Return eigenschaften(name)
        End Function

        Public Function createInstance(ByVal dienst As String) As Object
            If dienst = "com.sun.star.sheet.Spreadsheet" Then Return New Spreadsheet
            Throw New COMException("Dienst """ & dienst & """ ist nicht bekannt.")
        End Function

        ' Erwartet "file:///" und den Pfad mit "/" als Trenner.
        Public Sub storeToURL(ByVal url As String, ByVal argumente As Object)
            ' The argument list, including any filter name, is ignored, and the file is always
            ' written through Tabellentext.
            Tabellentext.Schreiben(url.Substring("file:///".Length), Sheets.Liste)
        End Sub

        Public Sub Close(ByVal abgeben As Boolean)
            Sheets.Liste.Clear()
        End Sub
    End Class

    Public Class NumberFormats
        Private ReadOnly formate As New List(Of String)

        ' Schlüssel eines Formats, -1 wenn das Dokument es nicht kennt.
        Public Function queryKey(ByVal format As String, ByVal gebietsschema As Object, ByVal scannen As Boolean) As Integer
            ' The list starts empty, so every format gives -1 until addNew stores it, while Calc
            ' already knows its built-in formats; the locale is ignored.
            Return formate.IndexOf(format)
        End Function

        Public Function addNew(ByVal format As String, ByVal gebietsschema As Object) As Integer
            formate.Add(format)
            Return formate.Count - 1
        End Function
    End Class

    Public Class Spreadsheets
        Public ReadOnly Liste As New List(Of Blatt)

        ' Calc weist leere, doppelte und Namen mit : \ / ? * [ ] zurück.
        Public Sub CopyByName(ByVal quelle As String, ByVal neuerName As String, ByVal position As Integer)
            If neuerName = "" OrElse neuerName.IndexOfAny(":\/?*[]".ToCharArray) > -1 OrElse Liste.Exists(Function(b) b.Name = neuerName) Then
                Throw New COMException("Der Blattname """ & neuerName & """ ist ungültig.")
            End If
            Dim kopie As New Spreadsheet With {.Name = neuerName}
            kopie.KopiereVon(Liste.Find(Function(b) b.Name = quelle))
            Liste.Insert(position, kopie)
        End Sub

        ' Position ab 0.
        Public Function getByIndex(ByVal index As Integer) As Object
            Return Liste(index)
        End Function

        Public Sub removeByName(ByVal name As String)
            Liste.Remove(Liste.Find(Function(b) b.Name = name))
        End Sub
    End Class

    Public Class Spreadsheet
        Inherits Blatt

        Public Function getColumns() As TableColumns
            Return New TableColumns(Me)
        End Function

        Public Function getCellRangeByName(ByVal adresse As String) As CellRange
            Return New CellRange(Me, Blatt.Adresse(adresse))
        End Function

        ' Spalte und Zeile ab 0.
        Public Function getCellByPosition(ByVal spalte As Integer, ByVal zeile As Integer) As CellRange
            Return New CellRange(Me, (zeile + 1, spalte + 1, zeile + 1, spalte + 1))
        End Function
    End Class

    Public Class TableColumns
        Private ReadOnly blatt As Blatt

        Friend Sub New(ByVal b As Blatt)
            blatt = b
        End Sub

        ' Spalte ab 0.
        Public Function getByIndex(ByVal index As Integer) As TableColumn
            Return New TableColumn(blatt, index + 1)
        End Function
    End Class

    Public Class TableColumn
        Private ReadOnly blatt As Blatt
        Private ReadOnly spalte As Integer

        Friend Sub New(ByVal b As Blatt, ByVal s As Integer)
            blatt = b
            spalte = s
        End Sub

        Public WriteOnly Property Width As Object
            Set(ByVal wert As Object)
                blatt.Spaltenbreiten(spalte) = wert
            End Set
        End Property
    End Class

    Public Class CellRange
        Inherits Zellbereich

        Friend Sub New(ByVal b As Blatt, ByVal adresse As (Integer, Integer, Integer, Integer))
            MyBase.New(b, adresse)
        End Sub

        ' Text und Zahl landen beide als Wert in der Zelle.
        Public Property [String] As Object
            Get
                Return Value
            End Get
            Set(ByVal wert As Object)
                Value = wert
            End Set
        End Property

        Public WriteOnly Property NumberFormat As Object
            Set(ByVal wert As Object)
                Setzen("NumberFormat", wert)
            End Set
        End Property

        Public WriteOnly Property HoriJustify As Object
            Set(ByVal wert As Object)
                Setzen("HoriJustify", wert)
            End Set
        End Property

        Public WriteOnly Property CellBackColor As Object
            Set(ByVal wert As Object)
                Setzen("CellBackColor", wert)
            End Set
        End Property

        Public WriteOnly Property CharWeight As Object
            Set(ByVal wert As Object)
                Setzen("CharWeight", wert)
            End Set
        End Property

        Public WriteOnly Property CharColor As Object
            Set(ByVal wert As Object)
                Setzen("CharColor", wert)
            End Set
        End Property

        Public Sub Merge(ByVal verbinden As Boolean)
            If verbinden Then
                blatt.Verbunden.Add(bereich)
            Else
                blatt.Verbunden.Remove(bereich)
            End If
        End Sub
    End Class

End Namespace
