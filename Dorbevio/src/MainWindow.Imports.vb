Imports System.Data.OleDb
Imports SharpGL.OpenGL
Imports System.Windows.Controls
Imports SharpGL.Enumerations
Imports System.Windows
Imports System.Drawing.Imaging
Imports System.Timers
Imports System.Threading.Thread

Partial Public Class MainWindow

End Class
