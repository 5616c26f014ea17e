''' <summary>
''' Checks the main window right after start and the tooltip of the open button. Control state is
''' read on the UI thread through AufUI. The tooltip test raises the protected OnMouseEnter and
''' OnClick handlers by reflection. It then waits for the frmToolTip window and checks its text,
''' position and width.
''' </summary>
<Collection("Programm")>
Public Class StartTests
    Private ReadOnly programm As Programm

    Public Sub New(ByVal p As Programm)
        programm = p
    End Sub

    <Fact>
    Public Sub Start_zeigtHauptfensterMitSteuerelementen()
        Dim f As Form = programm.Hauptfenster
        Programm.AufUI(f, Function()
                              For Each name In {"ListBox1", "ProgressBar1", "TextBox1", "ImageButton1"}
                                  Assert.True(f.Controls(name).Visible, name)
                              Next
                              Assert.True(f.Controls("ImageButton1").Enabled)
                              Assert.False(f.Controls("ImageButton2").Visible)
                              Return True
                          End Function)
    End Sub

    ' Maus über "Öffnen...": der Tipp erscheint daneben mit seinem Text; ein Klick schließt ihn.
    <Fact>
    Public Sub Tipp_erscheintUeberButtonUndSchliesstBeiKlick()
        Dim f As Form = programm.Hauptfenster
        ' Finds non-public instance methods of Control by name, so the protected event raisers can
        ' be called from outside the control.
        Dim ereignis = Function(name As String) GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        f.Invoke(New Action(Sub() ereignis("OnMouseEnter").Invoke(programm.Steuerelement("ImageButton1"), {EventArgs.Empty})))
        Dim tipp As Form = Programm.Warte(Function() Programm.Fenster(Of ZenlaRix.frmToolTip)())
        Dim label As Control = tipp.Controls("lblToolTip")
        Programm.AufUI(tipp, Function()
                                 Assert.Equal("MSCONS-Datei öffnen und konvertieren", label.Text)
                                 ' The tooltip must not overlap the button: its left edge lies at
                                 ' or beyond the form's left plus the button's right edge.
                                 Assert.True(tipp.Left >= f.Left + programm.Steuerelement("ImageButton1").Right)
                                 ' The width must equal the measured width of the label text in
                                 ' the tooltip font, converted with CInt.
                                 Assert.Equal(CInt(tipp.CreateGraphics.MeasureString(label.Text, tipp.Font).Width), tipp.Width)
                                 ereignis("OnClick").Invoke(label, {EventArgs.Empty})
                                 Return True
                             End Function)
        ' IsDisposed is read after AufUI has returned, once the click handler has run on the UI
        ' thread.
        Assert.True(tipp.IsDisposed)
    End Sub
End Class
