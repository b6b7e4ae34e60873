' Collection of CallInfo items that raises change notifications when items are added or removed.
Imports System.Collections.ObjectModel
Public Class CallArray
    Inherits ObservableCollection(Of CallInfo)
End Class
