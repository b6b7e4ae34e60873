Imports System
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Speech
Imports System.Speech.Synthesis

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports System.Windows.Controls.Primitives

Imports System.Windows.Forms

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " DECLARE FIELDS / VARIABLES FOR WINDOW LOAD AND INIT "

#End Region

End Class
