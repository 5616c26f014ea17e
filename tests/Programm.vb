Imports System.Threading

' Startet ZenlaRix einmal für alle Tests wie das Programm selbst (über seinen Einstiegspunkt).
Public Class Programm
    Implements IDisposable

    Public ReadOnly Hauptfenster As Form

    Public Sub New()
        Dim start As New Thread(Sub() GetType(ZenlaRix.Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        start.SetApartmentState(ApartmentState.STA)
        start.IsBackground = True
        start.Start()
        Hauptfenster = Warte(Function() Fenster(Of ZenlaRix.Form1)())
    End Sub

    ' Das erste sichtbare Fenster eines Typs, wahlweise mit diesem Titel (Formulare anderer Threads
    ' eingeschlossen: die Dialoge zeigt DoWork auf dem Thread des BackgroundWorkers).
    Public Shared Function Fenster(Of T As Form)(Optional ByVal titel As String = Nothing) As T
        Try
            Return Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible AndAlso (titel Is Nothing OrElse f.Text = titel))
        Catch
            Return Nothing
        End Try
    End Function

    Public Function Steuerelement(ByVal name As String) As Control
        Return Hauptfenster.Controls(name)
    End Function

    Public Function Statuszeilen() As List(Of String)
        Return AufUI(Hauptfenster, Function() CType(Steuerelement("ListBox1"), ListBox).Items.Cast(Of Object).Select(Function(z) CStr(z)).ToList)
    End Function

    ' Klickt "Öffnen..." und wählt die Datei im Dialog von DoWork.
    Public Sub Oeffnen(ByVal datei As String)
        Hauptfenster.BeginInvoke(New Action(AddressOf CType(Steuerelement("ImageButton1"), Button).PerformClick))
        DateiAngeben("MSCONS-Datei öffnen:", datei)
    End Sub

    Public Shared Function Dialog(ByVal titel As String) As Form
        Return Warte(Function() Fenster(Of Form)(titel))
    End Function

    ' Der Text einer MessageBox: Mono zeichnet ihn selbst, er steht im Feld msgbox_text.
    Public Shared Function Meldung(ByVal titel As String) As String
        Dim box As Form = Dialog(titel)
        Return CStr(box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
    End Function

    ' Trägt im Datei-Dialog den Pfad ein und bestätigt ihn.
    Public Shared Sub DateiAngeben(ByVal titel As String, ByVal pfad As String)
        Dim d As Form = Dialog(titel)
        d.Invoke(New Action(Sub()
                                d.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = pfad
                                CType(d.AcceptButton, Button).PerformClick()
                            End Sub))
    End Sub

    Public Shared Sub Klicken(ByVal titel As String, ByVal button As String)
        Dim d As Form = Dialog(titel)
        d.Invoke(New Action(AddressOf d.Controls.OfType(Of Button).First(Function(b) b.Text = button).PerformClick))
    End Sub

    ' Wartet, bis die letzte Statuszeile erscheint und die Buttons zurückgesetzt sind.
    Public Sub WarteAufEnde(ByVal letzteZeile As String)
        Warte(Function() Statuszeilen().LastOrDefault = letzteZeile)
        Warte(Function() AufUI(Hauptfenster, Function() Not Steuerelement("ImageButton2").Visible AndAlso Steuerelement("ImageButton1").Enabled))
    End Sub

    ' Ordner neben dem Programm, in dem oeffnen.txt und speichern.txt liegen.
    Public Shared ReadOnly Property Programmordner As String
        Get
            Return IO.Path.GetDirectoryName(GetType(ZenlaRix.Form1).Assembly.Location)
        End Get
    End Property

    Public Shared Function NeuerOrdner() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "zenlarix-" & Guid.NewGuid.ToString("N"))).FullName
    End Function

    Public Shared Function Warte(Of T)(ByVal bedingung As Func(Of T), Optional ByVal sekunden As Integer = 60) As T
        Dim ende As Date = Date.Now.AddSeconds(sekunden)
        Do
            Dim ergebnis As T = bedingung()
            If ergebnis IsNot Nothing AndAlso Not ergebnis.Equals(False) Then Return ergebnis
            If Date.Now > ende Then Throw New TimeoutException("Zeit abgelaufen")
            Thread.Sleep(100)
        Loop
    End Function

    ' Führt eine Abfrage auf dem Thread des Fensters aus.
    Public Shared Function AufUI(Of T)(ByVal f As Control, ByVal abfrage As Func(Of T)) As T
        Return CType(f.Invoke(abfrage), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Hauptfenster.BeginInvoke(New Action(AddressOf Hauptfenster.Close))
    End Sub
End Class

<CollectionDefinition("Programm")>
Public Class ProgrammSammlung
    Implements ICollectionFixture(Of Programm)
End Class
