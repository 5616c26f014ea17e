''' <summary>
''' Formatauswahl vor der Konvertierung. Die Buttons geben ihr DialogResult zurück: CSV = OK,
''' Excel = Yes, Calc = No, Abbrechen = Cancel.
''' </summary>
Public Class Dialog1

End Class
