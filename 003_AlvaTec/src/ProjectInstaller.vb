''' <summary>
''' Installation tools find this through RunInstaller(True) on its partial declaration.
''' </summary>
Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
