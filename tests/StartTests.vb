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
End Class
