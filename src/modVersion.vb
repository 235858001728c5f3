Public Module modVersion
    '<!!!  NOTE:  UPDATE PRODUCT VERSION IN SOLUTION(S) PROPERTIES TOO!!!>
    Public Const Major = "3.0"
    Public Const Minor = 13
    Public Const Revision = 18195
    Public Function GetVersion() As String
        Return "3.0" & "." & Minor
    End Function
    Public Function GetVersionFull() As String
        ' Gives "3.0.13.18195"; uses literal "3.0", so changing Major alone changes neither
        ' string.
        Return "3.0" & "." & Minor & "." & Revision
    End Function
End Module
