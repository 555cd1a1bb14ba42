' Stand-in for the ERP framework (RBControl): the wait screen with its progress bars. No window
' here; it logs what it is told.
Public Class windowWaitScreen

    Public Sub updateProgressMajor(message As String, value As Integer, maximum As Integer)
        LogManager.logDebug("[Warten] " & message & " (" & value & "/" & maximum & ")")
    End Sub

    Public Sub updateProgressMinor(message As String, value As Integer, maximum As Integer)
        LogManager.logDebug("[Warten]   " & message & " (" & value & "/" & maximum & ")")
    End Sub

    Public Sub closeWaitScreen()
        LogManager.logDebug("[Warten] geschlossen")
    End Sub

End Class
