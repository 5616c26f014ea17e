' Schreibt eine kleine MSCONS-Datei so, wie ZenlaRix sie liest: Kopf bis UNS, je Tag LOC+172,
' DTM+163 und je Kanal LIN, PIA und die QTY hintereinander; zwei Kanäle.
Public Module MsconsDatei
    Public ReadOnly Obis As String() = {"1-1?:1.29.0", "1-1?:2.29.0"}

    ' Wert des Kanals (1, 2) am Tag (ab 1) in der Viertelstunde (ab 0), z.B. "120.07".
    Public Function Wert(ByVal tag As Integer, ByVal kanal As Integer, ByVal viertelstunde As Integer) As String
        Return (tag * 100 + kanal * 10) & "." & viertelstunde.ToString("00")
    End Function

    ' status gibt den Qualifier je Viertelstunde an (Standard "220", wahrer Wert), zaehlpunktEnde die
    ' letzten Zeichen der Zählpunktbezeichnung je Tag (ein Eintrag gilt für alle Tage), werte die Zahl
    ' der Viertelstunden je Tag (Standard zwei Tage mit 96); ohne plz fehlt LOC.
    Public Function Schreiben(ByVal ordner As String, ByVal plz As String, Optional ByVal mitUns As Boolean = True,
                              Optional ByVal status As Func(Of Integer, String) = Nothing, Optional ByVal zaehlpunktEnde As String() = Nothing,
                              Optional ByVal werte As Integer() = Nothing) As String
        Dim ende As String() = If(zaehlpunktEnde, {"1234"})
        Dim anzahl As Integer() = If(werte, {96, 96})
        Dim s As New List(Of String) From {
            "UNB+UNOC:3+9900000000001:500+9900000000002:500+210103:0800+ZR0001++TL",
            "UNH+1+MSCONS:D:04B:UN:2.2e", "BGM+7+MSI0001+9", "DTM+137:202101030800:203",
            "NAD+MS+9900000000001::293", "NAD+MR+9900000000002::293"}
        If mitUns Then s.Add("UNS+D")
        For tag As Integer = 1 To anzahl.Length
            If plz IsNot Nothing Then s.Add("LOC+172+DE000001" & plz & "0000000000000000" & ende(Math.Min(tag, ende.Length) - 1))
            s.Add("DTM+163:2021010" & tag & "0000:203")
            For kanal As Integer = 1 To 2
                s.Add("LIN+" & kanal)
                s.Add("PIA+5+" & Obis(kanal - 1) & ":SRW")
                For q As Integer = 0 To anzahl(tag - 1) - 1
                    s.Add("QTY+" & If(status Is Nothing, "220", status(q)) & ":" & Wert(tag, kanal, q))
                Next
            Next
        Next
        s.Add("UNT+" & (s.Count - 1) & "+1")
        s.Add("UNZ+1+ZR0001")
        Dim datei As String = IO.Path.Combine(ordner, "mscons.txt")
        IO.File.WriteAllText(datei, String.Join("'" & vbCrLf, s) & "'" & vbCrLf)
        Return datei
    End Function
End Module
