Imports System.IO.Ports
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Data.Common
Imports System.Runtime
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Speech.Recognition
Imports System.Windows.Automation
Imports System.Security


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Declarations"



#Region "DesignerItems"


#End Region

#End Region

End Class
