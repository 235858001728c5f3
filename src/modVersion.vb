Public Module modVersion
    '<!!!  NOTE:  UPDATE PRODUCT VERSION IN SOLUTION(S) PROPERTIES TOO!!!>
    Public Const Major = "3.0"
    Public Const Minor = 13
    Public Const Revision = 18195
    Public Function GetVersion() As String
        Return Major & "." & Minor
    End Function
    Public Function GetVersionFull() As String
        ' Gives "3.0.13.18195".
        Return Major & "." & Minor & "." & Revision
    End Function
End Module
