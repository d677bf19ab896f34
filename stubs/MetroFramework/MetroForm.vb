' Stand-in for the MetroFramework UI library (not served by NuGet): a plain Windows Forms Form,
' with only what Form1 uses, so that the program builds and runs without the library's styling.
Namespace Forms
    Public Class MetroForm
        Inherits System.Windows.Forms.Form
    End Class
End Namespace
