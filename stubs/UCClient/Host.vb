' Stand-in for the host's helpers (UCClient.dll): Common, AccountManagementGlobal, the translation
' and session objects, the branding object, Audio.LoopStream and UCClientUI.Resources.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports UCClient.Interfaces

Namespace UCClient

    Public Module Common
        Public gAppDisplayName As String = "UC Client"

        ''' <summary>The host's error log: each error goes to the diagnostics output.</summary>
        Public Sub DealError(sError As String)
            DiagnosticsOutput("Error: " & sError)
        End Sub

        Public Sub DiagnosticsOutput(sText As String, Optional s1 As String = "", Optional s2 As String = "", Optional s3 As String = "")
            Diagnostics.Trace.WriteLine(sText)
            If Environment.GetEnvironmentVariable("UC_DIAGNOSTICS") = "1" Then Console.Error.WriteLine(sText)
        End Sub

        Public Function GetGuid(Optional bBraces As Boolean = True) As String
            Return Guid.NewGuid().ToString(If(bBraces, "B", "D"))
        End Function

        Public Function IsTrue(vValue As Object) As Boolean
            Dim s As String = UCase(Trim(CStr(If(vValue, ""))))
            If IsNumeric(s) Then Return Val(s) <> 0
            Return s = "TRUE" OrElse s = "YES" OrElse s = "Y" OrElse s = "ON"
        End Function

        Public Function IsFalse(vValue As Object) As Boolean
            Dim s As String = UCase(Trim(CStr(If(vValue, ""))))
            If IsNumeric(s) Then Return Val(s) = 0
            Return s = "FALSE" OrElse s = "NO" OrElse s = "N" OrElse s = "OFF"
        End Function

        Public Function Exist(sPath As String) As Boolean
            Return Len(sPath) > 0 AndAlso (File.Exists(sPath) OrElse Directory.Exists(sPath))
        End Function

        ''' <summary>How the host stores a secret in its settings (Base64 of the UTF-8 text).</summary>
        Public Function EncodeText(sText As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(sText, "")))
        End Function

        Public Function DecodeText(sText As String) As String
            Try
                Return Encoding.UTF8.GetString(Convert.FromBase64String(If(sText, "")))
            Catch ex As FormatException
                Return ""
            End Try
        End Function

        Public Function EncodeHash(sText As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(If(sText, ""))))
            End Using
        End Function

        ''' <summary>Selects the item whose Id equals vId.</summary>
        Public Sub SetComboId(cmb As ComboBox, vId As Object)
            For i As Integer = 0 To cmb.Items.Count - 1
                If CStr(CallByName(cmb.Items(i), "Id", CallType.Get)) = CStr(vId) Then cmb.SelectedIndex = i : Exit Sub
            Next
        End Sub

        ''' <summary>Selects the item shown as sText, or else the first shown as "sText - …".</summary>
        Public Sub SetComboText(cmb As ComboBox, sText As String)
            For i As Integer = 0 To cmb.Items.Count - 1
                If cmb.Items(i).ToString() = sText Then cmb.SelectedIndex = i : Exit Sub
            Next
            For i As Integer = 0 To cmb.Items.Count - 1
                If cmb.Items(i).ToString().StartsWith(sText & " ") Then cmb.SelectedIndex = i : Exit Sub
            Next
        End Sub

        ''' <summary>"make call" gives "Make Call", or "MakeCall" without bSpaces.</summary>
        Public Function Proper(sText As String, Optional bSpaces As Boolean = True) As String
            Dim s As String = StrConv(If(sText, ""), VbStrConv.ProperCase)
            Return If(bSpaces, s, Replace(s, " ", ""))
        End Function

        ''' <summary>Letters and digits only, each run of anything else one space (or kept commas).</summary>
        Public Function WordsOnly(sText As String, Optional bKeepCommas As Boolean = False) As String
            Dim sb As New StringBuilder
            For Each c As Char In If(sText, "")
                If Char.IsLetterOrDigit(c) OrElse (bKeepCommas AndAlso c = ","c) Then
                    sb.Append(c)
                ElseIf sb.Length > 0 AndAlso sb(sb.Length - 1) <> " "c Then
                    sb.Append(" "c)
                End If
            Next
            Return Trim(sb.ToString())
        End Function
    End Module

    Public Module AccountManagementGlobal
        ''' <summary>Loads sFile from the host's folder and creates its class sClass.</summary>
        Public Function CreateDevice(sFile As String, sClass As String) As Object
            Return Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile)).CreateInstance(sClass)
        End Function
    End Module

    ''' <summary>The host's translation: known texts are replaced, then &lt;1&gt; and &lt;2&gt; filled.</summary>
    Public Class Translation
        Public Texts As New Dictionary(Of String, String)
        Public RightToLeft As RightToLeft = RightToLeft.No

        Public Function Translate(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
            Dim s As String = If(sText, "")
            If Texts.ContainsKey(s) Then s = Texts(s)
            If Not bAccelerator Then s = Replace(s, "&", "")
            ' Replace gives Nothing for an empty text: an empty text stays empty.
            Return If(Replace(Replace(s, "<1>", sP1), "<2>", sP2), "")
        End Function

        Public Sub TranslateComponent(oControl As Control)
            oControl.Text = Translate(oControl.Text, True)
            For Each oChild As Control In oControl.Controls
                TranslateComponent(oChild)
            Next
        End Sub
    End Class

    ''' <summary>The host's session. Licences are the licence server's to grant: always refused.</summary>
    Public Class Session
        Public Function RequestResource(sResource As String) As dbResult
            Return New dbResult("FAILURE", "NOPERMISSION", "No license")
        End Function
    End Class

    ''' <summary>The host's branding object: texts and numbers from a packet.</summary>
    Public Class Branding
        Implements IBranding
        Private ReadOnly m_Packet As dbPacket

        Public Sub New(xPacket As dbPacket)
            m_Packet = If(xPacket, New dbPacket("Branding"))
        End Sub

        Public ReadOnly Property Id As String Implements IBranding.Id
            Get
                Return m_Packet.Value("Id")
            End Get
        End Property

        Public Function GetText(sName As String, Optional sDefault As String = "") As String Implements IBranding.GetText
            Return m_Packet.Value(sName, sDefault)
        End Function

        Public Function GetInteger(sName As String, Optional iDefault As Integer = 0) As Integer Implements IBranding.GetInteger
            Return CInt(Val(m_Packet.Value(sName, iDefault)))
        End Function
    End Class

End Namespace

Namespace UCClient.Audio
    ''' <summary>Plays a WAV stream over and over.</summary>
    Public Class LoopStream
        Inherits NAudio.Wave.WaveStream
        Private ReadOnly m_Source As NAudio.Wave.WaveStream

        Public Sub New(oWav As Stream)
            m_Source = New NAudio.Wave.WaveFileReader(oWav)
        End Sub

        Public Overrides ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat
            Get
                Return m_Source.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return m_Source.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return m_Source.Position
            End Get
            Set(value As Long)
                m_Source.Position = value
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Dim iRead As Integer = 0
            While iRead < count
                Dim n As Integer = m_Source.Read(buffer, offset + iRead, count - iRead)
                If n = 0 Then
                    If m_Source.Length = 0 Then Exit While
                    m_Source.Position = 0
                End If
                iRead += n
            End While
            Return iRead
        End Function
    End Class
End Namespace

Namespace UCClientUI
    Public Class Resources
        ''' <summary>The host's built-in files: "ContactCache" is the empty call-history database.</summary>
        Public Shared Function GetFile(sName As String) As Byte()
            Using s As Stream = GetType(Resources).Assembly.GetManifestResourceStream(sName)
                Dim ms As New MemoryStream
                s.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace
