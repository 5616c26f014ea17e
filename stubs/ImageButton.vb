' Stand-in für VbPowerPack.ImageButton: die VbPowerPack-Bibliothek bietet kein Paket-Register an.
' Ein gewöhnlicher Button mit kurzer Beschriftung statt eines Bildes.
Namespace VbPowerPack
    Public Class ImageButton
        Inherits System.Windows.Forms.Button
    End Class
End Namespace
