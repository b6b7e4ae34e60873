Imports System.Math
Imports System.Windows.Threading
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Effects


Imports System.Media

Partial Public Class MainWindow
    Inherits Window

End Class
