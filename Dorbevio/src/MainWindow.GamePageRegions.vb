Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Home Page"


#End Region

#Region "Game Page"

    'Tabel1
    'Tabel1B

    'Tabel2
    'Tabel2B

    'Tabel3
    'Tabel3B

    'Tabel4
    'Tabel4B

    'Tabel5
    'Tabel5B

    'Tabel6
    'Tabel6B


    'Tabel7
    'Tabel7B


    'Tabel8
    'Tabel8B



    'Tabel9


    'Tabel10

    'Tabel11

    'Tabel12

#End Region

End Class
