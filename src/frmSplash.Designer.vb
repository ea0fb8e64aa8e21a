<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSplash
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Base disposal sits in Finally, so it runs even when disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblOznam = New Label()
        LabelNadpis = New Label()
        GroupBoxOkraj = New GroupBox()
        GroupBoxOkraj.SuspendLayout()
        SuspendLayout()
        ' 
        ' lblOznam
        ' 
        lblOznam.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblOznam.Location = New Point(6, 34)
        lblOznam.Name = "lblOznam"
        lblOznam.Size = New Size(379, 13)
        lblOznam.TabIndex = 0
        lblOznam.Text = "Štart..."
        ' 
        ' LabelNadpis
        ' 
        LabelNadpis.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LabelNadpis.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(238))
        LabelNadpis.Location = New Point(6, 14)
        LabelNadpis.Name = "LabelNadpis"
        LabelNadpis.Size = New Size(379, 13)
        LabelNadpis.TabIndex = 1
        LabelNadpis.Text = "Fiscal Modul Elcom EFox eKasa"
        ' 
        ' GroupBoxOkraj
        ' 
        GroupBoxOkraj.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        GroupBoxOkraj.Controls.Add(lblOznam)
        GroupBoxOkraj.Controls.Add(LabelNadpis)
        GroupBoxOkraj.Location = New Point(3, -3)
        GroupBoxOkraj.Name = "GroupBoxOkraj"
        GroupBoxOkraj.Size = New Size(394, 56)
        GroupBoxOkraj.TabIndex = 2
        GroupBoxOkraj.TabStop = False
        ' 
        ' frmSplash
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(400, 55)
        ControlBox = False
        Controls.Add(GroupBoxOkraj)
        FormBorderStyle = FormBorderStyle.None
        Name = "frmSplash"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Fiscal Modul Kaso TaxIS"
        GroupBoxOkraj.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents LabelNadpis As Label
    Friend WithEvents GroupBoxOkraj As GroupBox
    Friend WithEvents PictureBox1 As PictureBox
    Public WithEvents lblOznam As Label
End Class
