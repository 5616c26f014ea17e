' Stand-in für Microsoft Excel und seine Interop-Typen (Microsoft.Office.Interop.Excel): weder als
' Paket angeboten noch auf dieser Maschine. Nur die Typen und Member, die ZenlaRix aufruft; die
' Zellen liegen im gemeinsamen Modell Tabellen.Blatt, SaveAs schreibt sie über Tabellentext.
Imports System.Runtime.InteropServices
Imports Tabellen

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Mimics the Excel interop calls on the shared in-memory model. Application creates Workbooks,
    ''' and each new Workbook holds three Worksheet objects in Sheets.Liste. Range, Interior and
    ''' Font record formats through Zellbereich.Setzen until SaveAs checks the file extension and
    ''' writes the sheets via Tabellentext.
    ''' </summary>
    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignRight = -4152
    End Enum

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
        xlExcel8 = 56
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>
        ''' This is True by default here, whereas an Excel started through automation stays
        ''' invisible until Visible is set.
        ''' </summary>
        Public Property Visible As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property ActiveWorkbook As Workbook
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public Sub Quit()
            ' Only drops the active workbook, while the real Quit ends the Excel process.
            ActiveWorkbook = Nothing
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly anwendung As Application

        Friend Sub New(ByVal app As Application)
            anwendung = app
        End Sub

        ' Eine neue Mappe hat wie in Excel die Blätter "Tabelle1" bis "Tabelle3".
        Public Function Add() As Workbook
            anwendung.ActiveWorkbook = New Workbook
            Return anwendung.ActiveWorkbook
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Sheets As New Sheets

        Public Sub New()
            For i As Integer = 1 To 3
                Sheets.Liste.Add(New Worksheet(Sheets) With {.Name = "Tabelle" & i})
            Next
        End Sub

        Public Sub SaveAs(ByVal Filename As Object, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing,
                          Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing,
                          Optional ByVal CreateBackup As Object = Nothing, Optional ByVal AccessMode As Object = Nothing,
                          Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing,
                          Optional ByVal TextCodepage As Object = Nothing)
            ' Wie ein aktuelles Excel: ohne FileFormat wird eine neue Mappe als xlOpenXMLWorkbook (.xlsx)
            ' gespeichert, und eine Endung, die nicht zum Format passt, lässt SaveAs scheitern.
            Dim endung As String = If(If(FileFormat, XlFileFormat.xlOpenXMLWorkbook) = XlFileFormat.xlExcel8, ".xls", ".xlsx")
            If Not IO.Path.GetExtension(CStr(Filename)).Equals(endung, StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException("Die Dateierweiterung passt nicht zum gewählten Dateiformat.")
            End If
            Tabellentext.Schreiben(CStr(Filename), Sheets.Liste)
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            Sheets.Liste.Clear()
        End Sub
    End Class

    Public Class Sheets
        Public ReadOnly Liste As New List(Of Blatt)

        ' Ein Blatt über seinen Namen oder seine Position (ab 1).
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    ' An unknown name gives Nothing here, while Excel raises an error.
                    Return Liste.Find(Function(b) String.Equals(b.Name, Index, StringComparison.OrdinalIgnoreCase))
                End If
                Return Liste(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Inherits Blatt

        Private ReadOnly mappe As Sheets

        Friend Sub New(ByVal blaetter As Sheets)
            mappe = blaetter
        End Sub

        ' Excel weist Namen über 31 Zeichen oder mit : \ / ? * [ ] zurück.
        Public Overrides Property Name As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal value As String)
                ' Empty and duplicate names pass this check, although Excel rejects both.
                If value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray) > -1 Then
                    Throw New COMException("Der Blattname """ & value & """ ist ungültig.")
                End If
                MyBase.Name = value
            End Set
        End Property

        ' Fügt eine Kopie dieses Blattes vor dem Blatt Before ein.
        Public Sub Copy(ByVal Before As Object)
            Dim kopie As New Worksheet(mappe) With {.Name = Name & " (2)"}
            kopie.KopiereVon(Me)
            mappe.Liste.Insert(mappe.Liste.IndexOf(Before), kopie)
        End Sub

        Public Sub Delete()
            ' Removes even the last sheet, which Excel refuses to delete.
            mappe.Liste.Remove(Me)
        End Sub

        ' Der Stand-in hat keine Oberfläche, die Auswahl ändert nichts.
        Public Sub [Select]()
        End Sub

        Public ReadOnly Property Range(ByVal Cell1 As Object) As Range
            Get
                Return New Range(Me, Adresse(CStr(Cell1)))
            End Get
        End Property

        Public ReadOnly Property Columns(ByVal Index As Object) As Range
            Get
                Return Range(Index)
            End Get
        End Property

        ' Ohne Argumente das ganze Blatt, sonst die Zelle (Zeile, Spalte).
        Public ReadOnly Property Cells(Optional ByVal RowIndex As Object = Nothing, Optional ByVal ColumnIndex As Object = Nothing) As Range
            Get
                If RowIndex Is Nothing Then Return New Range(Me, (1, 1, 1048576, 16384))
                Return New Range(Me, (CInt(RowIndex), CInt(ColumnIndex), CInt(RowIndex), CInt(ColumnIndex)))
            End Get
        End Property
    End Class

    Public Class Range
        Inherits Zellbereich

        Friend Sub New(ByVal b As Blatt, ByVal adresse As (Integer, Integer, Integer, Integer))
            MyBase.New(b, adresse)
        End Sub

        Public WriteOnly Property NumberFormat As Object
            Set(ByVal wert As Object)
                Setzen("NumberFormat", wert)
            End Set
        End Property

        Public WriteOnly Property HorizontalAlignment As Object
            Set(ByVal wert As Object)
                Setzen("HorizontalAlignment", wert)
            End Set
        End Property

        Public WriteOnly Property ColumnWidth As Object
            Set(ByVal wert As Object)
                For s As Integer = bereich.s1 To bereich.s2
                    blatt.Spaltenbreiten(s) = wert
                Next
            End Set
        End Property

        Public ReadOnly Property Interior As New Interior(Me)
        Public ReadOnly Property Font As New Font(Me)

        ' Spalte Index des Bereichs (ab 1).
        Public ReadOnly Property Columns(ByVal Index As Object) As Range
            Get
                Dim s As Integer = bereich.s1 + CInt(Index) - 1
                Return New Range(blatt, (bereich.z1, s, bereich.z2, s))
            End Get
        End Property

        Public Sub Merge()
            blatt.Verbunden.Add(bereich)
        End Sub
    End Class

    Public Class Interior
        Private ReadOnly bereich As Range

        Friend Sub New(ByVal r As Range)
            bereich = r
        End Sub

        Public WriteOnly Property ColorIndex As Object
            Set(ByVal wert As Object)
                bereich.Setzen("Interior.ColorIndex", wert)
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly bereich As Range

        Friend Sub New(ByVal r As Range)
            bereich = r
        End Sub

        Public WriteOnly Property Bold As Object
            Set(ByVal wert As Object)
                bereich.Setzen("Font.Bold", wert)
            End Set
        End Property

        Public WriteOnly Property ColorIndex As Object
            Set(ByVal wert As Object)
                bereich.Setzen("Font.ColorIndex", wert)
            End Set
        End Property
    End Class

End Namespace
