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

    ' Das erste sichtbare Fenster eines Typs (Formulare anderer Threads eingeschlossen).
    Public Shared Function Fenster(Of T As Form)() As T
        Try
            Return Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible)
        Catch
            Return Nothing
        End Try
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
