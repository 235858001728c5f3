''' <summary>
''' The configuration dialog that Configure opens: ConfigControl1 edits Device.ConfigTemp, and
''' cmbMode lists the licences (ConfigControl fills it through its parent form). OK stores the
''' edited configuration in ConfigTemp; Cancel leaves it as it was.
''' </summary>
Public Class frmConfig
    Inherits Form

    Public WithEvents ConfigControl1 As New ConfigControl
    Public cmbMode As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
    Public WithEvents OK As New Button With {.Text = "OK"}
    Public WithEvents Cancel As New Button With {.Text = "Cancel"}

    Public Sub New()
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.AddRange({Cancel, OK, cmbMode})
        ClientSize = New Size(ConfigControl1.Width, ConfigControl1.Height + 40)
        ConfigControl1.Dock = DockStyle.Fill
        Controls.Add(ConfigControl1)
        Controls.Add(pnlButtons)
        AcceptButton = OK
        CancelButton = Cancel
        Text = QT("Configuration")
    End Sub

    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        If gTranslate IsNot Nothing Then gTranslate.TranslateComponent(Me)
        ConfigControl1.SetValues(ConfigControl1.m_Device.ConfigTemp)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig_Load")
        Resume Next
    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        ConfigControl1.m_Device.ConfigTemp = ConfigControl1.GetValues()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
