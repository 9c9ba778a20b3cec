Imports Lorvavex.ADImport.Configuration

Module MainModule

  ''' <summary>
  ''' Imports each configured provider in turn. Settings are loaded by alias and a provider without
  ''' them is skipped; users are imported before roles, each only when its flag is set.
  ''' </summary>
  Sub Main()
    'Creates the main log file
    Dim logger As New DetailedLogger()
    ConsoleLogger.StartLogger()

    ConsoleLogger.ConsoleWriteLine("################################### STARTING AD IMPORT ###################################")
    If LorvavexImportConfiguration.WriteDetailedLog Then
      ' Without WriteDetailedLog neither module gets the logger, though it still records missing
      ' settings below.
      ImportUsers.SetLogger(logger)
      ImportRoles.SetLogger(logger)
    End If

    'Iterates on each AD provider
    For Each provider As ADProvider In ADConfiguration.ADConfiguration.ADProviders
      Dim importConfig As ImportConfig = LorvavexImportConfiguration.GetConfiguration(provider.ImportAlias)
      If importConfig Is Nothing Then
        logger.WriteMessage($"CANNOT READ IMPORT SETTINGS FOR {provider.ImportAlias}. SKIPPED IMPORT!!")
        ConsoleLogger.ConsoleWriteLine("CANNOT READ IMPORT SETTINGS FOR {0}. SKIPPED IMPORT!!", provider.ImportAlias)
        Continue For
      End If

      ConsoleLogger.ConsoleWriteLine("##### IMPORTING FROM {0} #####", provider.ImportAlias)

      'Import users
      If importConfig.ImportUsers Then
        ImportUsers.ImportUsers(provider, importConfig)
      End If

      'Import roles
      If importConfig.ImportRoles Then
        ImportRoles.ImportRoles(provider, importConfig)
      End If

      ConsoleLogger.ConsoleWriteLine("##### ENDED IMPORTING FROM {0} #####", provider.ImportAlias)
    Next

    ConsoleLogger.ConsoleWriteLine("################################### AD IMPORT ENDED ###################################")
    ' Flushed only when the detailed log was in use.
    If LorvavexImportConfiguration.WriteDetailedLog Then logger.Flush()
    ConsoleLogger.FlushLogger()

    'Awaits for Ctrl+C to end app
    If Not LorvavexImportConfiguration.SilentMode Then
      ConsoleLogger.ConsoleWriteLine("Hit Ctrl + C to end...")
      Dim waiting As Boolean = True
      While waiting
        Dim KeyInfo As ConsoleKeyInfo = System.Console.ReadKey(True)
        If (KeyInfo.Modifiers And ConsoleModifiers.Control) <> 0 AndAlso KeyInfo.Key = ConsoleKey.C Then
          waiting = False
        End If
        System.Threading.Thread.Sleep(500)
      End While
    End If
  End Sub
End Module
