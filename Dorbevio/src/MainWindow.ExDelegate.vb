Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Parameterless callback; ExCall wraps FlowOverOff in it for Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub ExDelegate()
End Class
