Public Class About

    ''' <summary>
    ''' Sets the title after InitializeComponent, replacing any designer-set text.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = String.Format("About PlantControlSystemPoDWebSync")

    End Sub

End Class
