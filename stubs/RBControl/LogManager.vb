' Stand-in for the ERP framework (RBControl): the log. Messages of a sync target are collected
' for the user (getTargetSyncCollectedMessages) and written to <DataFolder>/log/<target>.log by
' flushSyncLogToFolder; other messages go to <DataFolder>/log/general.log at once.
Imports System.IO
Imports System.Text
Imports RBControl.DBs

Public Class LogManager

    Public Enum SyncTarget
        edifact
        EdifactSync = edifact
        Hartmann
        Bergmann
    End Enum

    ''' <summary>
    ''' Asks the screen of the target to show its collected messages.
    ''' </summary>
    Public Shared Event SyncFinishedDisplayMsg(target As SyncTarget, success As Boolean)

    Private Shared ReadOnly collected As New Dictionary(Of SyncTarget, StringBuilder)
    Private Shared ReadOnly unflushed As New Dictionary(Of SyncTarget, StringBuilder)

    Public Shared ReadOnly Property LogFolder As String
        Get
            Return Path.Combine(DataBaseManager.DataFolder, "log")
        End Get
    End Property

    Private Shared Function buffer(buffers As Dictionary(Of SyncTarget, StringBuilder), target As SyncTarget) As StringBuilder
        If Not buffers.ContainsKey(target) Then buffers(target) = New StringBuilder()
        Return buffers(target)
    End Function

    ''' <summary>
    ''' Keeps the message for the target. The flags tell the ERP's screen how to show it.
    ''' </summary>
    Public Shared Sub logToTargetSync(target As SyncTarget, message As String, Optional writeToLogFile As Boolean = True, Optional showInSyncLog As Boolean = True, Optional showMessageBox As Boolean = False, Optional showSyncLogAfterSyncCompleted As Boolean = False)
        SyncLock collected
            buffer(collected, target).AppendLine(message)
            buffer(unflushed, target).AppendLine(Now.ToString("yyyy-MM-dd HH:mm:ss ") & message)
        End SyncLock
    End Sub

    Public Shared Sub logHartmannSync(message As String, Optional writeToLogFile As Boolean = True, Optional showInSyncLog As Boolean = True, Optional showMessageBox As Boolean = False, Optional showSyncLogAfterSyncCompleted As Boolean = False)
        logToTargetSync(SyncTarget.Hartmann, message, writeToLogFile, showInSyncLog, showMessageBox, showSyncLogAfterSyncCompleted)
    End Sub

    Public Shared Sub logEdifactSync(message As String, Optional writeToLogFile As Boolean = True, Optional showInSyncLog As Boolean = True, Optional showMessageBox As Boolean = False, Optional showSyncLogAfterSyncCompleted As Boolean = False)
        logToTargetSync(SyncTarget.edifact, message, writeToLogFile, showInSyncLog, showMessageBox, showSyncLogAfterSyncCompleted)
    End Sub

    Public Shared Sub logBergmannSync(message As String, Optional writeToLogFile As Boolean = True, Optional showInSyncLog As Boolean = True, Optional showMessageBox As Boolean = False, Optional showSyncLogAfterSyncCompleted As Boolean = False)
        logToTargetSync(SyncTarget.Bergmann, message, writeToLogFile, showInSyncLog, showMessageBox, showSyncLogAfterSyncCompleted)
    End Sub

    ''' <summary>
    ''' The folder the result mails of the nightly runs are dropped in, as .eml files.
    ''' </summary>
    Public Shared Property MailPickupFolder As String

    ''' <summary>
    ''' Mails the result of a target's nightly run with its collected messages.
    ''' </summary>
    Public Shared Sub mailNightSyncRunResult(target As SyncTarget, success As Boolean, syncStart As Date, Optional isTest As Boolean = False)
        Dim folder = If(MailPickupFolder, Path.Combine(DataBaseManager.DataFolder, "mail"))
        Directory.CreateDirectory(folder)
        Dim subject = If(isTest, "TEST: ", "") & target.ToString() & " Nachtabgleich vom " & syncStart.ToString("dd.MM.yyyy HH:mm") & If(success, " erfolgreich", " fehlgeschlagen")
        Using client As New Net.Mail.SmtpClient("localhost") With {.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = folder},
              mail As New Net.Mail.MailMessage("garnovel@localhost", "nachtabgleich@localhost", subject, getTargetSyncCollectedMessages(target))
            client.Send(mail)
        End Using
        writeGeneral("INFO", "Mail: " & subject)
    End Sub

    ''' <summary>
    ''' Opens the log file with the collected messages of all targets.
    ''' </summary>
    Public Shared Sub openCollectedLogMessageFile()
        Dim file = Path.Combine(LogFolder, "collected.log")
        SyncLock collected
            Directory.CreateDirectory(LogFolder)
            IO.File.WriteAllText(file, String.Join(Environment.NewLine, collected.Select(Function(c) "[" & c.Key.ToString() & "]" & Environment.NewLine & c.Value.ToString())))
        End SyncLock
        Process.Start(file)
    End Sub

    Public Shared Sub pleaseRaiseSyncFinishedDisplayMsgEvent(target As SyncTarget, success As Boolean)
        RaiseEvent SyncFinishedDisplayMsg(target, success)
    End Sub

    Public Shared Function getTargetSyncCollectedMessages(target As SyncTarget) As String
        SyncLock collected
            Return buffer(collected, target).ToString()
        End SyncLock
    End Function

    Public Shared Sub clearTargetSyncCollectedMessages(target As SyncTarget)
        SyncLock collected
            buffer(collected, target).Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends the target's messages since the last flush to its log file.
    ''' </summary>
    Public Shared Sub flushSyncLogToFolder(target As SyncTarget)
        SyncLock collected
            Directory.CreateDirectory(LogFolder)
            File.AppendAllText(Path.Combine(LogFolder, target.ToString() & ".log"), buffer(unflushed, target).ToString())
            buffer(unflushed, target).Clear()
        End SyncLock
    End Sub

    Private Shared Sub writeGeneral(level As String, message As String)
        SyncLock collected
            Directory.CreateDirectory(LogFolder)
            File.AppendAllText(Path.Combine(LogFolder, "general.log"), Now.ToString("yyyy-MM-dd HH:mm:ss ") & level & " " & message & Environment.NewLine)
        End SyncLock
    End Sub

    Public Shared Sub logError(ex As Exception, message As String, Optional writeToLogFile As Boolean = True, Optional showMessageBox As Boolean = False)
        writeGeneral("ERROR", message & If(IsNothing(ex), "", Environment.NewLine & ex.ToString()))
        Console.Error.WriteLine("ERROR " & message & If(IsNothing(ex), "", ": " & ex.Message))
    End Sub

    Public Shared Sub logInfo(message As String, Optional writeToLogFile As Boolean = True, Optional showMessageBox As Boolean = False)
        writeGeneral("INFO", message)
    End Sub

    ''' <summary>
    ''' The ERP shows the message in a box; here it is logged and written to the console.
    ''' </summary>
    Public Shared Sub logInfoMessageBox(message As String, title As String, Optional writeToLogFile As Boolean = True, Optional showMessageBox As Boolean = True)
        writeGeneral("INFO", title & ": " & message)
        Console.WriteLine(title & ": " & message)
    End Sub

    Public Shared Sub logAccessDenied(ex As Exception, message As String, Optional showMessageBox As Boolean = True)
        writeGeneral("DENIED", message)
        Console.Error.WriteLine("DENIED " & message)
    End Sub

    Public Shared Sub logDebug(message As String, Optional writeToLogFile As Boolean = False, Optional sender As Object = Nothing)
        writeGeneral("DEBUG", message)
    End Sub

End Class
