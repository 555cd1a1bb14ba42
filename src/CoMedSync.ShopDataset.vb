' Reads the shop's XML transfer files from the local download folder into one DataSet, chosen by
' file type. The file pattern comes from transferFilenames. Each matching file is read in turn
' into the same DataSet, and it is archived afterwards when requested. A file that fails to read
' has its rows rolled back. Depending on the archiving flag, the type, the nightly-run flag and
' the user's answer, a failed file either stops the whole call or is skipped. The file also
' declares carrier codes and a handler signature for sync-finished messages.
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports System.Windows
Imports System.Xml
Imports DorraRel

Partial Public Class CoMedSync : Inherits BaseSync

#Region "declarations"
    ''' <summary>
    ''' Numeric carrier and service codes: 1 and 2 are the plain GLS and Trans-o-Flex entries, 10–13
    ''' are GLS variants and 20–25 are Trans-o-Flex variants.
    ''' </summary>
    Private Enum comedSpediteurs
        GLS_Normalversand = 1
        Trans_o_Flex = 2
        GLS_Normalversand_10 = 10
        GLS_Pharmaservice = 11
        GLS_Pharmaservice_Plus = 12
        GLS_Delivery_At_Work = 13

        Trans_o_Flex_20 = 20
        Trans_o_Flex_8_Uhr = 21
        Trans_o_Flex_9_Uhr = 22
        Trans_o_Flex_10_Uhr = 23
        Trans_o_Flex_12_Uhr = 24
        Trans_o_Flex_Tag = 25

    End Enum

    ''' <summary>
    ''' A handler receives only whether the sync succeeded.
    ''' </summary>
    Public Delegate Sub SyncFinishedDisplayMessagesEventHandler(ByVal success As Boolean)

#End Region 'declarations

    ''' <summary>
    ''' Reads every file matching the transfer pattern for the type into one dataset; an empty
    ''' file is moved aside and skipped. Returns Nothing if the type has no pattern, no file
    ''' matches, the user declines a full catalogue, or a read error stops the run.
    ''' </summary>
    Public Function getShopDataset(ByVal _type As BaseSync.ShopFileType _
                                   , Optional ByVal doArchiving As Boolean = False) As DataSet
        If Not transferFilenames.ContainsKey(_type) Then Return Nothing
        Dim filename = transferFilenames(_type)
        ' Dir with the wildcard pattern serves as an existence check; it returns an empty string
        ' when no file matches.
        If Dir(localDownloadPath & filename, FileAttribute.Normal) = "" Then
            LogManager.logToTargetSync(SYNC_TARGET, "KEINE XML-Dateien zur Verarbeitung vorhanden (" & filename & ") ", True, True)
            Return Nothing
        End If

        Dim handledFiles As New List(Of String)
        Dim data As New DataSet("stapel")
        ' Only the top level is searched, so files moved into the archiv subfolder are not picked
        ' up again.
        For Each file In My.Computer.FileSystem.GetFiles(localDownloadPath, FileIO.SearchOption.SearchTopLevelOnly, {filename})
            'skip if this file was handled already
            If (handledFiles.Contains(file)) Then Continue For
            ' Recording each path lets a path that appears twice be read only once.
            handledFiles.Add(file)
            If (My.Computer.FileSystem.GetFileInfo(file).Length < 1) Then
                LogManager.logDebug("Renaming empty file from " & file & " to datei_leer", True)
                ' Month and day are not zero-padded, and the overwrite flag means a second empty
                ' file on the same day replaces the first in the archive.
                My.Computer.FileSystem.MoveFile(file, localDownloadPath & "archiv\" & "datei_leer_" _
                                                & Year(Now) & Month(Now) & Day(Now) & ".xml", True)
                LogManager.logToTargetSync(SYNC_TARGET, "XML-Datei ist leer und kann nicht verarbeitet werden: " & file, True, True, True, True)
                ' Rows already read from earlier files are kept.
                Continue For
            End If
            If _type = ShopFileType.ArticleData Then
                ' A path containing ARTIKELKOMP prompts only on a manual run; Cancel returns
                ' Nothing and discards rows already read from earlier files.
                If file.Contains("ARTIKELKOMP") AndAlso Not isNightlyAutoSyncRunning AndAlso
                    MessageBoxResult.Cancel = MessageBox.Show("Ein kompletter Artikelkatalog ist vorhanden (" & file & "), dieser sollte vorzugsweise nur nachts eingespielt werden. Trotzdem einspielen?", "Co-Med Abgleich", MessageBoxButton.OKCancel) Then
                    LogManager.logDebug("Skipping file " & file & " because user chose not to import complete artikel.xml", True)
                    Return Nothing
                End If
            End If
            LogManager.logToTargetSync(SYNC_TARGET, "Einlesen von: " & UCase(file), True, True)
            Dim fsr As XmlTextReader = Nothing
            Try
                Dim fs As New FileStream(file, FileMode.Open)
                fsr = New XmlTextReader(fs)
                ' Ignoring the DTD lets a file with a DOCTYPE declaration be read without
                ' processing it.
                fsr.DtdProcessing = System.Xml.DtdProcessing.Ignore

                ' Each ReadXml merges into the same DataSet, so rows from later files are added to
                ' tables created by earlier ones.
                data.ReadXml(fsr)
                fsr.Close()
                fsr = Nothing
                ' After the loop the name holds the path of the last file read successfully.
                data.DataSetName = file
                If doArchiving Then archiveFiles(1, file)
                ' Rows of a fully read file are kept; the Catch drops the rows of a failed one.
                data.AcceptChanges()
            Catch ex As Exception
                ' This undoes only rows added since the last AcceptChanges, which are the rows
                ' from the failing file.
                data.RejectChanges()
                LogManager.logError(ex, " Failed parsing XML-File " & file)
                LogManager.logToTargetSync(SYNC_TARGET, "Fehler beim Einlesen der XML-Datei, Einspielen nicht möglich: " & ex.Message, True, True, False, True)
                ' Under archiving or for dropshipment returns, a nightly run stops with Nothing
                ' and a manual run asks the user; Yes continues to the next file.
                If doArchiving OrElse _type = ShopFileType.OrderReturnDropshipment Then
                    If isNightlyAutoSyncRunning Then
                        LogManager.logToTargetSync(SYNC_TARGET, "Fehler beim Einlesen der XML-Datei, Einspielen nicht möglich: " & ex.Message, True, True, False, True)
                        Return Nothing
                    End If
                    If MessageBoxResult.No = MessageBox.Show("Es ist ein Fehler beim Einlesen der XML-Datei " & localDownloadPath & file _
                                                             & " aufgetreten." _
                                                             & "Soll der Fehler ignoriert werden und das Einlesen der Datei übersprungen werden?",
                                                             "Fehler beim Einlesen der XML-Datei", MessageBoxButton.YesNo) Then
                        LogManager.logToTargetSync(SYNC_TARGET, "Fehler beim Einlesen der XML-Datei '" & localDownloadPath & file & "' , Einspielen wurde abgebrochen: " _
                                                   & ex.Message, True, True, False, True)
                        Return Nothing
                    End If
                End If
                ' This is reached when the failed file is skipped and the loop goes on.
                LogManager.logToTargetSync(SYNC_TARGET, "Einspielen der Datei nicht möglich: " & ex.Message, True, True)
            Finally
                Try
                    ' The reader is still open only if reading failed; on success it was already
                    ' closed and set to Nothing.
                    If Not IsNothing(fsr) Then
                        fsr.Close()
                    End If
                Catch ex As Exception
                    'ignore
                End Try
            End Try
        Next
        ' The result can hold no rows if every file was empty or failed and was skipped.
        Return data
    End Function

End Class
