Imports System.IO
Imports GarnoVel
Imports RBControl
Imports RBControl.DBs

''' <summary>
''' Does the ERP host's part: creates the sync class named on the command line, as the tabs do,
''' runs one step through startProcess, or the nightly run or a Bergmann image step as the
''' Bergmann tab does, and prints the target's collected messages. A new data folder is seeded
''' first.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim arguments = args.ToList()
        Dim dataIndex = arguments.IndexOf("--data")
        If dataIndex >= 0 AndAlso dataIndex + 1 < arguments.Count Then
            DataBaseManager.DataFolder = arguments(dataIndex + 1)
            arguments.RemoveRange(dataIndex, 2)
        End If
        If arguments.Count <> 2 Then
            Console.WriteLine("SyncHost [--data FOLDER] Hartmann|Edifact|Bergmann STEP" & Environment.NewLine &
                              "  STEP: " & String.Join(", ", [Enum].GetNames(GetType(BaseSync.BackgroundThreadType)).Skip(1)) & ", Nachtabgleich" & Environment.NewLine &
                              "  Bergmann also: Bilder_Herunterladen, Bilder_Verarbeiten")
            Return 2
        End If

        If Not File.Exists(Path.Combine(DataBaseManager.DataFolder, Configs.DranolorNGConfig.RootNameSpace & ".sqlite")) Then
            Seed.run()
            Console.WriteLine("Neue Daten angelegt in " & DataBaseManager.DataFolder)
        End If

        Dim sync As BaseSync
        Select Case arguments(0).ToLower()
            Case "hartmann"
                sync = New HartmannSync()
            Case "edifact"
                sync = New EdifactSync()
            Case "bergmann"
                sync = New BergmannSync()
            Case Else
                Console.WriteLine("Unbekanntes Ziel: " & arguments(0))
                Return 2
        End Select

        Dim ok As Boolean
        Select Case arguments(1).ToLower()
            Case "nachtabgleich"
                sync.startNightlyAutoSync().Join()
                ok = True
                Console.WriteLine("Ergebnis-Mail in " & Path.Combine(DataBaseManager.DataFolder, "mail"))
            Case "bilder_herunterladen"
                ok = DirectCast(sync, BergmannSync).downloadAndExtractImageFiles()
            Case "bilder_verarbeiten"
                ok = DirectCast(sync, BergmannSync).syncArticleImagesFromDirectory(False, False) > 0
            Case Else
                ok = sync.startProcess(DirectCast([Enum].Parse(GetType(BaseSync.BackgroundThreadType), arguments(1), True), BaseSync.BackgroundThreadType))
        End Select

        Console.WriteLine(LogManager.getTargetSyncCollectedMessages(sync.SYNC_TARGET))
        Console.WriteLine(arguments(0) & " " & arguments(1) & ": " & If(ok, "OK", "fehlgeschlagen"))
        Return If(ok, 0, 1)
    End Function

End Module
