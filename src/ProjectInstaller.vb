Imports System.ComponentModel
Imports System.ServiceProcess

Public Class ProjectInstaller

    ''' <summary>
    ''' Installs the service to run as LocalSystem and start automatically, as set up in
    ''' InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

End Class
