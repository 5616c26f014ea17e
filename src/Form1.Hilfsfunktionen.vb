Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop   'Exel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "globale Deklarationen"


    Private prozess1() As Process
    Private prozess2() As Process

#End Region

    ''' <summary>
    ''' Win32 progress bar messages; wParam is 0 and lParam carries the color in COLORREF form.
    ''' </summary>
    Public Const PBM_SETBARCOLOR = &H409
    Public Const PBM_SETBKCOLOR = &H2001

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Entries are colored by their text: green if it contains "ok!", otherwise red if it contains
    ''' "fehlgeschlagen!", otherwise the normal item color. "ok!" is tested first, so an entry with
    ''' both turns green. Index -1 (empty list) draws empty text, and drawing errors are swallowed.
    ''' </summary>
    Private Sub ListBox1_DrawItem(sender As Object, e As DrawItemEventArgs) Handles ListBox1.DrawItem
        Try
            Dim text As String = ""
            Dim b As SolidBrush

            If e.Index <> -1 Then
                text = Me.ListBox1.Items(e.Index).ToString()
            End If

            e.DrawBackground()
            e.DrawFocusRectangle()

            If text.Contains("ok!") Then
                b = New SolidBrush(Color.Green)
            ElseIf text.Contains("fehlgeschlagen!") Then
                b = New SolidBrush(Color.Red)
            Else
                b = New SolidBrush(e.ForeColor)
            End If

            e.Graphics.DrawString(text, Me.ListBox1.Font, b, e.Bounds.Location)
            b.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Objekte Referenzen freigeben
    ''' </summary> 
    '''<remarks>
    ''' Notwendig f黵 einen korrekten Arbeitsspeicher
    '''</remarks>
    Private Sub objektFreigeben(ByVal o As Object)
        ' ReleaseComObject throws for objects that are not COM wrappers; the empty Catch lets
        ' callers pass any object here.
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Catch
        Finally
            o = Nothing
        End Try
    End Sub

    Private Delegate Sub image2AktivierenDelegate(ByVal name As String)

    ' Dialoge aus DoWork laufen auf dem Thread des Fensters: unter Mono stürzt der X11-Treiber ab,
    ' wenn ein zweiter Thread Dialoge zeigt, während das Fenster zeichnet.
    Private Function dialogZeigen(ByVal dialog As Func(Of Object)) As Object
        Return Invoke(dialog)
    End Function

    ' Während der Konvertierung: Abbrechen zeigen, Öffnen sperren.
    Private Sub image2Aktivieren(ByVal name As String)
        ImageButton2.Visible = True
        ImageButton1.Enabled = False
    End Sub


#Region "Exel"
    '''<remarks>
    ''' Das funktioniert mit dem Herunterfahren irgendwo KORREKT!!!
    '''</remarks>
    Private Sub prozessAbschliessen()
        ' Ends the spreadsheet process this tool started: the first process in prozess2 with the
        ' matching name whose Id appears nowhere in prozess1. Processes already listed in prozess1
        ' are left running, and at most one process is killed per call. prozess1 must not be
        ' Nothing once prozess2 holds a matching name, because its bound is read without a check.
        Dim abbrechen As Boolean
        Dim prozess As Integer = 0
        Dim i, j, k, l As Integer

        'Prozesse, die seit dem Auflisten beendet wurden, überspringen (Mono liest ProcessName erst beim Zugriff).
        If Not prozess1 Is Nothing Then prozess1 = Array.FindAll(prozess1, AddressOf prozessLaeuftNoch)
        If Not prozess2 Is Nothing Then prozess2 = Array.FindAll(prozess2, AddressOf prozessLaeuftNoch)

        'Gehe die Liste der Executables f黵 Excel und Calc durch.
        If konverterStatus = "Excel" Then
            'Suche bei Excel ab.
            If Not prozess2 Is Nothing Then
                For i = 0 To prozess2.GetUpperBound(0)
                    'Rahme die Tests unbedingt innerhalb der IF .... ab. Sonst springt das Prog einfach aus der Funktion!!!
                    If prozess2(i).ProcessName = "EXCEL" Then
                        abbrechen = True
                        For j = 0 To prozess1.GetUpperBound(0)
                            If prozess1(j).ProcessName = "EXCEL" Then
                                If prozess2(i).Id = prozess1(j).Id Then
                                    abbrechen = False
                                    Exit For
                                End If
                            End If
                        Next
                        If abbrechen = True Then
                            prozess = prozess2(i).Id
                            If prozess = Nothing Then
                                End
                            Else
                                Process.GetProcessById(prozess).Kill()
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' Same search for Calc, matched on the process name "soffice.bin".
        If konverterStatus = "Calc" Then
            'Suche bei Calc ab.
            If Not prozess2 Is Nothing Then
                For k = 0 To prozess2.GetUpperBound(0)
                    'Rahme die Tests unbedingt innerhalb der IF .... ab. Sonst springt das Prog einfach aus der Funktion!!!
                    If prozess2(k).ProcessName = "soffice.bin" Then
                        abbrechen = True
                        For l = 0 To prozess1.GetUpperBound(0)
                            If prozess1(l).ProcessName = "soffice.bin" Then
                                If prozess2(k).Id = prozess1(l).Id Then
                                    abbrechen = False
                                    Exit For
                                End If
                            End If
                        Next
                        If abbrechen = True Then
                            prozess = prozess2(k).Id
                            If prozess = Nothing Then
                                End
                            Else
                                Process.GetProcessById(prozess).Kill()
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        'Eintragen
        If abbruch Then thread.ReportProgress(0, "Abbruch durch Anwender, Konvertierung... fehlgeschlagen!")

        ' Status, cancel flag and buttons are reset whether or not a process was found, so a new
        ' conversion can be started.
        Invoke(Sub() TextBox1.Text = "")

        konverterStatus = ""
        abbruch = False

        Invoke(Sub() ImageButton2.Visible = False)
        Invoke(Sub() ImageButton1.Enabled = True)
    End Sub

    'Liest den Namen einmal; ein inzwischen beendeter Prozess liefert keinen mehr.
    Private Function prozessLaeuftNoch(ByVal p As Process) As Boolean
        Try
            Return p.ProcessName <> ""
        Catch
            Return False
        End Try
    End Function

#End Region


    Public Sub SetProgressBackColor(ByVal pb As ProgressBar, ByVal c As Color)
        ' ToWin32 packs the color as 0x00BBGGRR and drops alpha; for example RGB(255, 128, 0)
        ' gives &H0080FF (33023).
        Dim win32color As Integer = ColorTranslator.ToWin32(c)

        SendMessage(pb.Handle, PBM_SETBKCOLOR, 0, win32color)
    End Sub

    Public Sub SetProgressForeColor(ByVal pb As ProgressBar, ByVal c As Color)
        Dim win32color As Integer = ColorTranslator.ToWin32(c)

        SendMessage(pb.Handle, PBM_SETBARCOLOR, 0, win32color)
    End Sub

    Private Sub BalloonTipps()
        'TippBeschreibungen erzeugen
        Dim ttp As New ToolTip()

        ' All delays are in milliseconds.
        ttp.AutoPopDelay = 5000		'Zeit, wie lange es angezeigt wird
        ttp.InitialDelay = 1000		'Verzoegerung bis es erscheint
        ttp.ReshowDelay = 500		'Verzoegerung bis es bei BewegungZwischen Controls erscheint
        ttp.ShowAlways = True

        'ControlBeschreibung hinzufuegen
        '--------------------------------

        ttp.SetToolTip(Me.ListBox1, "Hier erscheinen Zustands- & Fortschrittsmeldungen")
    End Sub

End Class
