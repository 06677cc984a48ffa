' Stand-in for the registry library that jbMail is built against on Windows. This machine has no
' registry, so RegSet keeps each value under its key and name in memory instead of writing it.
Namespace Global.VCSreg
    Public Module VCSreg
        Private ReadOnly Values As New Dictionary(Of String, String)

        Public Sub RegSet(ByVal Key As String, ByVal Name As String, ByVal Value As String, ByVal DefaultValue As String, ByVal Create As Boolean)
            Values(Key & "\" & Name) = Value
        End Sub
    End Module
End Namespace
