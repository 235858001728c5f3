' Lets the user choose microphone, speaker and ringer devices, echo cancellation, auto gain
' control and noise reduction levels, and which codecs are enabled. The caller hands settings in
' through the public Config packet. Load fills every list and restores the stored choices.
' OK_Click replaces Config with a new packet of the current choices and closes with DialogResult
' OK, while Cancel closes without touching Config. Each handler sends errors to DealError and
' resumes at the next statement.
Imports UCClient

Friend Class frmConfigAudio
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Read by Load and replaced by OK_Click, so a caller should set it before showing the form and
    ''' read it back only after an OK result.
    ''' </summary>
    Public Config As New dbPacket
    ''' <summary>
    ''' Loading the Config form
    ''' </summary>
    Private Sub frmConfigAudio_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' With Resume Next, a failing step is reported and loading carries on, so the form can
        ' still open with some lists partly filled.
        On Error GoTo ErrorHandler


        Dim devDefault As dbPacket
        Dim devAdd As dbPacket
        Dim Dev As Object


        ' The default entry goes first in each device list so that Items(0) supplies the fallback
        ' text when the stored device values are restored below.
        devDefault = New dbPacket("Device")
        devDefault.ToStringName = "Name"
        devDefault.Value("Id") = ""
        devDefault.Value("Name") = "(" + QT("Default device") + ")"
        cmbMicrophone.Items.Add(devDefault)
        cmbSpeaker.Items.Add(devDefault)
        cmbRinger.Items.Add(devDefault)

        ' Microphones are listed from one enumeration, and speakers and ringers from a second one,
        ' with the product name used as both Id and display text.
        For Each Dev In New Object().GetDevices
            devAdd = New dbPacket("Device")
            devAdd.ToStringName = "Name"
            devAdd.Value("Id") = Dev.ProductName
            devAdd.Value("Name") = Dev.ProductName
            cmbMicrophone.Items.Add(devAdd)
        Next
        For Each Dev In New Object().GetDevices
            devAdd = New dbPacket("Device")
            devAdd.ToStringName = "Name"
            devAdd.Value("Id") = Dev.ProductName
            devAdd.Value("Name") = Dev.ProductName
            cmbSpeaker.Items.Add(devAdd)
            ' The same packet object is added to both the speaker list and the ringer list.
            cmbRinger.Items.Add(devAdd)
        Next

        ' Devices are restored by display text, not Id, which matches OK_Click saving the combo
        ' Text for these three keys.
        cmbMicrophone.Text = Config.Value("Microphone", cmbMicrophone.Items(0).ToString)
        cmbSpeaker.Text = Config.Value("Speaker", cmbSpeaker.Items(0).ToString)
        cmbRinger.Text = Config.Value("Ringer", cmbRinger.Items(0).ToString)

        'echo cancelation
        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        ' The Id string is what OK_Click stores under Echo, and the number in the name repeats it,
        ' so choosing "Medium (250)" saves "250".
        devAdd.Value("Id") = "0"
        devAdd.Value("Name") = QT("None")
        cmbEcho.Items.Add(devAdd)
        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "125"
        devAdd.Value("Name") = QT("Low") + " (125)"
        cmbEcho.Items.Add(devAdd)

        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "250"
        devAdd.Value("Name") = QT("Medium") + " (250)"
        cmbEcho.Items.Add(devAdd)

        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "500"
        devAdd.Value("Name") = QT("High") + " (500)"
        cmbEcho.Items.Add(devAdd)

        'auto gain control
        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        ' The AGC Ids 0, 15, 30 and 45 are saved under AGC in the same way.
        devAdd.Value("Id") = "0"
        devAdd.Value("Name") = QT("None")
        cmbAGC.Items.Add(devAdd)
        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "15"
        devAdd.Value("Name") = QT("Low") + " (15)"
        cmbAGC.Items.Add(devAdd)

        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "30"
        devAdd.Value("Name") = QT("Medium") + " (30)"
        cmbAGC.Items.Add(devAdd)

        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "45"
        devAdd.Value("Name") = QT("High") + " (45)"
        cmbAGC.Items.Add(devAdd)

        'noise reduction
        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        ' The noise reduction names show no number, but their Ids 0 to 3 are what gets saved.
        devAdd.Value("Id") = "0"
        devAdd.Value("Name") = QT("None")
        cmbNR.Items.Add(devAdd)
        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "1"
        devAdd.Value("Name") = QT("Low")
        cmbNR.Items.Add(devAdd)

        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "2"
        devAdd.Value("Name") = QT("Medium")
        cmbNR.Items.Add(devAdd)

        devAdd = New dbPacket("Device")
        devAdd.ToStringName = "Name"
        devAdd.Value("Id") = "3"
        devAdd.Value("Name") = QT("High")
        cmbNR.Items.Add(devAdd)

        'Value
        SetComboId(cmbEcho, Config.Value("Echo", "250"))
        ' Level lists are restored by Id through SetComboId, and the second arguments 250, 30 and
        ' 1 match the Medium, Medium and Low entries.
        SetComboId(cmbAGC, Config.Value("AGC", "30"))
        SetComboId(cmbNR, Config.Value("NR", "1"))

        Dim i As Integer
        For i = 0 To LstCodecs.Items.Count - 1
            ' Each codec uses the key "Codec" plus its item text, so an item "G711" reads
            ' "CodecG711", the same key OK_Click writes as "1" or "0".
            LstCodecs.SetItemChecked(i, IsTrue(Config.Value("Codec" & LstCodecs.Items.Item(i))))
        Next i


        'End
        Exit Sub

        'Error
ErrorHandler:
        ' The location tag is added to the error text before it is reported.
        DealError(Err.Description & " @ devUC.frmConfig.Form_Load")
        Resume Next
    End Sub

    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo ErrorHandler

        'Khoi tao
        Config = New dbPacket
        Config.Value("Microphone", True) = cmbMicrophone.Text()
        Config.Value("Speaker", True) = cmbSpeaker.Text()
        Config.Value("Ringer", True) = cmbRinger.Text()
        ' If a level list has no selection, reading Id fails, the error is reported, and that key
        ' is left unset.
        Config.Value("Echo", True) = cmbEcho.SelectedItem.Id()
        Config.Value("AGC", True) = cmbAGC.SelectedItem.Id()
        Config.Value("NR", True) = cmbNR.SelectedItem.Id()

        For i = 0 To LstCodecs.Items.Count - 1
            Config.Value("Codec" & LstCodecs.Items.Item(i), True) = IIf(LstCodecs.GetItemChecked(i), "1", "0")
        Next i

        ' Gan lai gia tri de ve
        DialogResult = DialogResult.OK

        ' Hide
        Me.Close()

        'End
        Exit Sub

        'Trap error
ErrorHandler:
        DealError(Err.Description & " @ devUC.frmConfig.OK_Click")
        Resume Next
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo ErrorHandler

        ' Config keeps the object set by the caller.
        DialogResult = DialogResult.Cancel
        Me.Close()

        'end
        Exit Sub
        'Error
ErrorHandler:
        DealError(Err.Description & " @ devUC.frmConfig.Cancel_Click")
        Resume Next
    End Sub


End Class
