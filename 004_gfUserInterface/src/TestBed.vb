''' <summary>
''' Holds no logic; its controls come only from the designer.
''' </summary>
Public Class TestBed
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
