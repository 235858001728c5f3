''' <summary>
''' What the plug-in's parts share: the host's translation and session, the user agent of the
''' SIP server, and the SIP log (GetProperty "SIPLOG").
''' </summary>
Public Module devSIPGlobal
    Public gTranslate As UCClient.Translation
    Public gSession As UCClient.Session
    Public gUserAgent As String = ""
    Public gSipLog As String = ""

    ''' <summary>Translates sText and fills in &lt;1&gt; and &lt;2&gt;, as Device.QT does.</summary>
    Public Function QT(ByVal sText As String, Optional ByVal bAccelerator As Boolean = False, Optional ByVal sP1 As String = "", Optional ByVal sP2 As String = "") As String
        If gTranslate Is Nothing Then Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        Return gTranslate.Translate(sText, bAccelerator, sP1, sP2)
    End Function

    Private ReadOnly m_SipLogLock As New Object

    ''' <summary>Adds a line, and a SIP message, to gSipLog; the engine's threads call it at once.</summary>
    Public Sub AddSipLog(ByVal sText As String, Optional ByVal sMessage As String = "")
        SyncLock m_SipLogLock
            gSipLog &= Format(Now(), "HH:mm:ss.fff") & " " & sText & If(Len(sMessage) > 0, vbCrLf & sMessage, "") & vbCrLf
        End SyncLock
    End Sub
End Module
