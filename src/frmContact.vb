''' <summary>
''' Shows one contact of the device (Id, through GetContactData) or a new one (Packet), and
''' stores it through the device's Save.
''' </summary>
Public Class frmContact
    Inherits Form

    ''' <summary>
    ''' Set by the form that opens this one, before it is shown; Load uses it to translate the
    ''' form's captions, and it may be Nothing.
    ''' </summary>
    Public m_Translate As UCClient.Translation
    Public m_device As Device
    ''' <summary>
    ''' An empty Id makes this a new contact; otherwise Load fetches the contact with this Id, and
    ''' Save is given the same Id.
    ''' </summary>
    Public Id As String = ""
    Public Packet As dbPacket

    ''' <summary>The edit box of each contact field, by its path in the contact packet.</summary>
    Public ReadOnly Fields As New Dictionary(Of String, TextBox)
    Public WithEvents btnSave As New Button With {.Text = "&Save"}
    Public WithEvents btnCancel As New Button With {.Text = "Cancel"}

    ''' <summary>
    ''' Column 0 is the contact field's path in the packet and the key in Fields; column 1 is the
    ''' label. The row order here is also the row order in the table.
    ''' </summary>
    Private Shared ReadOnly FieldNames As String(,) = {{"Contact", "Name"}, {"Company", "Company"}, {"Telephone\Phone1", "Telephone"}, {"Telephone\Phone2", "Telephone 2"},
        {"Telephone\Phone3", "Telephone 3"}, {"Address\Main\Street", "Street"}, {"Address\Main\Town", "Town"}, {"Address\Main\PostalCode", "Postal code"},
        {"Email", "E-mail"}, {"Web", "Web"}, {"Notes", "Notes"}}

    Public Sub New()
        Dim tbl As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        For i As Integer = 0 To FieldNames.GetUpperBound(0)
            Dim txt As New TextBox With {.Width = 260}
            tbl.Controls.Add(New Label With {.Text = FieldNames(i, 1), .AutoSize = True}, 0, i)
            tbl.Controls.Add(txt, 1, i)
            Fields(FieldNames(i, 0)) = txt
        Next
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.AddRange({btnCancel, btnSave})
        Controls.Add(tbl)
        Controls.Add(pnlButtons)
        ClientSize = New Size(400, 380)
        AcceptButton = btnSave
        CancelButton = btnCancel
        Text = "Contact"
    End Sub

    Private Sub frmContact_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        If m_Translate IsNot Nothing Then m_Translate.TranslateComponent(Me)
        If Len(Id) > 0 Then
            Dim res As dbResult = m_device.GetContactData("Contact", Id)
            If res.Success Then Packet = res.Packet
        End If
        ' A failed lookup, or a packet that is not valid, falls back to a fresh "Contact" packet,
        ' so Save always has a packet to work from.
        If Packet Is Nothing OrElse Not Packet.Valid Then Packet = New dbPacket("Contact")
        For Each kv As KeyValuePair(Of String, TextBox) In Fields
            kv.Value.Text = Packet.Value(kv.Key)
        Next
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmContact_Load")
        ' Resume Next carries on with the statement after the one that failed, so one bad field
        ' does not leave the fields after it empty.
        Resume Next
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim xValues As dbPacket = Packet.Clone("Contact")
        ' The "Result" entry is removed so that it is not passed to Save with the contact's
        ' values.
        xValues.Remove("Result")
        For Each kv As KeyValuePair(Of String, TextBox) In Fields
            xValues.Value(kv.Key) = Trim(kv.Value.Text)
        Next
        Dim res As dbResult = m_device.Save("Contact", Id, xValues)
        ' The form closes only when the save succeeds; on failure it stays open with the user's
        ' edits, so they can try again.
        If res.Success Then
            Close()
        Else
            MsgBox(res.ErrorText, MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
