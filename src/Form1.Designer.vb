<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(944, 540)
        Name = "Form1"
        Text = "Easy Screen Recorder"
    End Sub

    Private lblHost As Label
    Private cmbHost As ComboBox
    Private btnRefresh As Button
    Private statusStripMain As StatusStrip
    Private stlNote As ToolStripStatusLabel
    Private lblRec As Label
    Private cmbRec As ComboBox
    Private lblPlay As Label
    Private cmbPlay As ComboBox
    Private lblFps As Label
    Private cmbFps As ComboBox
    Private lblCrf As Label
    Private cmbCrf As ComboBox
    Private chkCursor As CheckBox
    Private lblHotkeys As Label
    Private chkMic As CheckBox
    Private chkPlayback As CheckBox
    Private lblOut As Label
    Private txtOutput As TextBox
    Private btnBrowse As Button
    Private btnStart As Button
    Private btnStop As Button
    Private btnPauseResume As Button
    Private btnOpenDir As Button
    Private lblStatusTitle As Label
    Private lblStatus As Label
    Private prgMerge As ProgressBar
    Private lnkPromo As LinkLabel

End Class
