Partial Public Class MainWindow

    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

End Class
