Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.TextFormatting
Imports System.Windows.Shell
Imports SharpGL
Imports SharpGL.SceneGraph
Imports SharpGL.SceneGraph.Assets
Imports SharpGL.SceneGraph.Primitives
Imports SharpGL.SceneGraph.Quadrics
Imports SharpGL.SceneGraph.Shaders
Imports SharpGL.VertexBuffers
Imports SharpGL.WPF

Partial Public Class MainWindow
    Inherits System.Windows.Window
    
    Friend WithEvents BtCPManual As System.Windows.Controls.Button
    
    Friend WithEvents Label59 As System.Windows.Controls.Label
    
    Friend WithEvents CMLabel1 As System.Windows.Controls.Label
    
    Friend WithEvents CMCodeLab1 As System.Windows.Controls.Label
    
    Friend WithEvents CMCodeLab2 As System.Windows.Controls.Label
    
    Friend WithEvents BtCMOK As System.Windows.Controls.Button
    
    Friend WithEvents CMCheck As System.Windows.Controls.CheckBox
    
    Friend WithEvents ChkCMFlip As System.Windows.Controls.CheckBox
    
    Friend WithEvents GrdHexZForm As System.Windows.Controls.Grid
    
    Friend WithEvents Label2 As System.Windows.Controls.Label
    
    Friend WithEvents Label44 As System.Windows.Controls.Label
    
    Friend WithEvents Label46 As System.Windows.Controls.Label
    
    Friend WithEvents HexZFormLab5 As System.Windows.Controls.Label
    
    Friend WithEvents HexZFormLab4 As System.Windows.Controls.Label
    
    Friend WithEvents GrdManual As System.Windows.Controls.Grid
    
    Friend WithEvents WComForm As System.Windows.Controls.ComboBox
    
    Friend WithEvents WComGroup As System.Windows.Controls.ComboBox
    
    Friend WithEvents WLstCalls As System.Windows.Controls.ListBox
    
    Friend WithEvents WBtApply As System.Windows.Controls.Button
    
    Friend WithEvents WBtRemove As System.Windows.Controls.Button
    
    Friend WithEvents Label13 As System.Windows.Controls.Label
    
    Friend WithEvents WChkTarget As System.Windows.Controls.CheckBox
    
    Friend WithEvents WChkFlip As System.Windows.Controls.CheckBox
    
    Friend WithEvents Label15 As System.Windows.Controls.Label
    
    Friend WithEvents WNameBox As System.Windows.Controls.TextBox
    
    Friend WithEvents Label16 As System.Windows.Controls.Label
    
    Friend WithEvents WBeatBox As System.Windows.Controls.TextBox
    
    Friend WithEvents WBtOK As System.Windows.Controls.Button
    
    Friend WithEvents WBtCancel As System.Windows.Controls.Button
    
    Friend WithEvents WBtUndo As System.Windows.Controls.Button
    
    Friend WithEvents WBtPreview As System.Windows.Controls.Button
    
    Friend WithEvents WBtImport As System.Windows.Controls.Button
    
    Friend WithEvents BtModeMan As System.Windows.Controls.Button
    
    Friend WithEvents BtModeClose As System.Windows.Controls.Button
    
    Friend WithEvents Label32 As System.Windows.Controls.Label
    
    Friend WithEvents BtModeRev As System.Windows.Controls.Button
    
    Friend WithEvents Label22 As System.Windows.Controls.Label
    
    Friend WithEvents Label23 As System.Windows.Controls.Label
    
    Friend WithEvents Label24 As System.Windows.Controls.Label
    
    Friend WithEvents Label26 As System.Windows.Controls.Label
    
    Friend WithEvents Label39 As System.Windows.Controls.Label
    
    Friend WithEvents BtModeCom As System.Windows.Controls.Button
    
    Friend WithEvents Label58 As System.Windows.Controls.Label
    
    Friend WithEvents Label1 As System.Windows.Controls.Label
    
    
    
    
    
    Friend WithEvents BtLayoutClose As System.Windows.Controls.Button
    
End Class
