Imports System.Drawing.Drawing2D
Public Class frmToolTip

#Region " So erhalten Sie von jedem Punkt im Programm Zugriff auf dieses Form "

    ''' <summary>
    ''' One shared instance, created on first access and again after it has been disposed (for
    ''' example by closing), so callers always get a usable form with its designer settings.
    ''' </summary>
    Public Shared Property GlobalForm() As frmToolTip
        Get
            If (m_GlobalForm Is Nothing) OrElse m_GlobalForm.IsDisposed Then
                m_GlobalForm = New frmToolTip()
            End If
            Return m_GlobalForm
        End Get
        Set(ByVal value As frmToolTip)
            m_GlobalForm = value
        End Set
    End Property
    Private Shared m_GlobalForm As frmToolTip


    'Nun können Sie von jedem Punkt im Programm aus wie folgt auf das Form, dessen Instanz im Property GlobalForm gespeichert ist
    ' zugreifen

    'Beispiel
    '--------

    'frmToolTip.GlobalForm.ShowDialog() 
    'Die Instanz vergleicht beim ersten Aufruf den Wert von m_GlobalForm mit nichts. Ist der Vergleich wahr oder ist das Formular geschlossen, wird in dieser Eigenschaft eine neue Instanz eingetragen
    'Die Designereigenschaften bleiben erhalten
#End Region


#Region " Überschreiben des CreateParam Property - Schatten für das Fenster "

    'Damit erhält das Fenster einen Schatten
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' 131072 is &H20000, the CS_DROPSHADOW class style.
            cp.ClassStyle = cp.ClassStyle Or 131072
            Return cp
        End Get
    End Property

#End Region


    Private Sub lblToolTip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblToolTip.Click
        Me.Close()
    End Sub

    'Bei jedem Timerlauf die Opacity um 0.01 erhöhen
    'Bis zur gewüschten Opazität (hier 0.85)
    Private Sub tmrToolTip_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrToolTip.Tick
        ' Ticks are 10 ms apart and add 0.01 each, so going from Opacity 0 to 0.85 takes 85 ticks,
        ' at least 0.85 s. The timer keeps ticking afterwards with no effect.
        If Me.Opacity < 0.85 Then
            Me.Opacity += 0.01
        End If
    End Sub

    'Größe des Fensters anhand des Textes und der Schrift festlegen
    Private Sub frmToolTip_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' MeasureString returns Single; the assignment rounds it to whole pixels. The window takes
        ' the size of the label text in the form's font.
        Using g As Graphics = Me.CreateGraphics
            Me.Width = g.MeasureString(lblToolTip.Text, Me.Font).Width
            Me.Height = g.MeasureString(lblToolTip.Text, Me.Font).Height
        End Using
    End Sub

    Private Sub frmToolTip_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LocationChanged
        ' Measured again on every move, so text set before repositioning also resizes the window.
        Using g As Graphics = Me.CreateGraphics
            Me.Width = g.MeasureString(lblToolTip.Text, Me.Font).Width
            Me.Height = g.MeasureString(lblToolTip.Text, Me.Font).Height
        End Using
    End Sub

    Private Sub frmToolTip_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics

        g = e.Graphics

        'Rahmenfarbe/Linie oben (line)
        Using rahmen As New Pen(Color.FromArgb(86, 125, 176))
            g.DrawLine(rahmen, 0, 0, Me.Width - 1, 0)
        End Using
        'Textschatten nachempfunden
        g.DrawLine(Pens.White, 0, 1, Me.Width - 1, 1)

        ' Und erstelle den obren Gradienten zum Hintergrund
        Dim recTopGradient As New Rectangle
        ' The upper third gets the first gradient. For example, Height 17 gives Int(16 / 3) = 5
        ' rows, of which the fill covers rows 2 to 4 below the two lines, and the second gradient
        ' fills the remaining 12 rows from row 5 down.
        Dim intHeight As Integer = Int((Me.Height - 1) / 3)
        recTopGradient.Width = Me.Width
        recTopGradient.X = 0
        recTopGradient.Y = 0
        recTopGradient.Height = intHeight

        Dim brushHG As New LinearGradientBrush(recTopGradient, _
                                               Color.FromArgb(215, 230, 249), _
                                               Color.FromArgb(199, 220, 248), _
                                               LinearGradientMode.Vertical)

        'Fühlle ihn, unter Rahmenlinie und Textschatten (Zeilen 0 und 1)
        g.FillRectangle(brushHG, _
                        recTopGradient.X, _
                        recTopGradient.Y + 2, _
                        recTopGradient.Width, _
                        recTopGradient.Height - 2)
        brushHG.Dispose()

        'Setze Recheck-Eigenschaften
        recTopGradient.Y += intHeight
        recTopGradient.Height = Me.Height - recTopGradient.Y

        'Create second brush
        brushHG = New LinearGradientBrush(recTopGradient, _
                                          Color.FromArgb(179, 208, 245), _
                                          Color.FromArgb(205, 224, 247), _
                                          LinearGradientMode.Vertical)

        'Fühlle ihn
        g.FillRectangle(brushHG, _
                        recTopGradient.X, _
                        recTopGradient.Y, _
                        recTopGradient.Width, _
                        recTopGradient.Height)
        brushHG.Dispose()

    End Sub

End Class
