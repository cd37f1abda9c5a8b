Module MainModule

    Sub Main()
        Dim cnt As Integer
        Dim sProgramData As String ' only set when a PROGRAMDATA path can be found
        Dim sInstallDir As String
        Dim sWINDIR As String
        Dim sRegName As String
        Dim sRegCompany As String
        Dim sRegKey As String
        Dim sCfgIniPath As String


        ' This is the folder holding this executable, so the helper must sit in the install root
        ' for the paths below to resolve.
        sInstallDir = My.Application.Info.DirectoryPath
        ' When PROGRAMDATA is unset, the INI goes to the WINDIR path instead and no folders are
        ' created.
        sProgramData = Environment.GetEnvironmentVariable("PROGRAMDATA")
        sWINDIR = Environment.GetEnvironmentVariable("WINDIR")

        ' Find the os-dependant path to Snip.INI
        If (Not sProgramData Is Nothing) Then
            Dim sAnyUserApp As String
            Dim sAnyUserAppSnip As String

            sAnyUserApp = sProgramData + "\PELNELIN"
            sAnyUserAppSnip = sProgramData + "\PELNELIN\Snip38"

            If Not My.Computer.FileSystem.DirectoryExists(sAnyUserApp) Then
                My.Computer.FileSystem.CreateDirectory(sAnyUserApp)
            End If

            If Not My.Computer.FileSystem.DirectoryExists(sAnyUserAppSnip) Then
                My.Computer.FileSystem.CreateDirectory(sAnyUserAppSnip)
            End If

            sCfgIniPath = sAnyUserAppSnip + "\Snip.INI"
        Else
            ' earlier version of snip: keeps Snip.ini in windows directory.
            sCfgIniPath = sWINDIR + "\Snip.INI"
        End If

        ' Check if cmd-line args for regname/company etc were supplied
        cnt = My.Application.CommandLineArgs.Count
        ' Only the first three arguments are read; any extra ones are ignored.
        If cnt < 3 Then
            MsgBox("Wrong no of args to InitializeSnipInstall" & vbCrLf & _
                   "Requires: reg_name, reg_company, reg_key")
            Return
        End If

        sRegName = My.Application.CommandLineArgs.Item(0)
        sRegCompany = My.Application.CommandLineArgs.Item(1)
        sRegKey = My.Application.CommandLineArgs.Item(2)

        ' If it's the demo version then don't touch Snip.ini
        ' either a demo version is being installed:
        '   don't disturb existing Key even fi mismatch with extant INI
        ' OR A full version then don't disturb existing Key even fi mismatch with extant INI
        If (My.Computer.FileSystem.FileExists(sCfgIniPath)) Then
            ' The demo check runs only when an INI already exists; with no INI, a demo name is
            ' written like any other.
            If sRegName = "SNIP Demo" Then
                ' don't modify ini file. 
                Return
            End If

            Dim sIniText As String

            sIniText = My.Computer.FileSystem.ReadAllText(sCfgIniPath)
            ' Both must appear for the write to be skipped. Files this program writes begin with a
            ' blank line, so neither key sits at index 0. It is a substring test, so a stored
            ' value that merely starts with the supplied one also counts.
            If sIniText.IndexOf("Name=" & sRegName) > 0 And sIniText.IndexOf("Key=" & sRegKey) > 0 Then
                ' don't modify ini file. 
                Return
            End If
        End If


        ' Make ABSOLUTE PATHS as that's all MyDocuments knows how to expand.
        ' CodeGen needs to know:
        '       DsmSearchPath
        '       TemplateSearchPath
        '       OutputDir
        ' CfgEdit needs to know:
        '       TemplateSearchPath
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, False) ' new file 

        ' Write the License-info out to the INI
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "[License Info]" & vbCrLf, True)
        ' Every write from here on appends. The file was truncated just above, so a rerun replaces
        ' the INI rather than stacking sections.
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "Name=" & sRegName & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "Company=" & sRegCompany & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "Key=" & sRegKey & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)

        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "[LastCodegenSettings]" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "ShowFileNames=true" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "ShowGenSummary=true" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "StripReturns=false" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "TraceTemLines=false" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "NoAdaKeywords=false" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "NoCxxKeywords=false" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "NoJavaKeywords=false" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)

        ' PELNELIN server version does not support the backup keys .. since all
        ' files are under CSM control 
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "MakeBackupFiles=false" & vbCrLf, True)
        ' Entries pair a source extension with its backup extension, for example h maps to bkh and
        ' cpp to bkcpp.
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "BackupFileMap=dtd bak htm bak java bak h bkh hxx bkhxx cpp bkcpp cxx bkcxx c bkc" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "LanguageTarget=java" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "UseNamespaces=true" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)

        ' These three keys are absolute paths built from the install folder.
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "SnipRoot=" & sInstallDir & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "DsmSearchPath=" & sInstallDir & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "TemSearchPath=" & sInstallDir & "\SampleTemplates" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)

        '
        '** SAMPLE CODEGEN FILES
        ' The first call to codegen must set up the model
        ' subsequent calls can just set the template for the hierarchy
        ' it applies to.
        ' Each section ends with one blank-line-only line
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "CGenModel=" & sInstallDir & "\SampleModels\DSM\pets_and_vets.dsm" & vbCrLf, True)
        ' An empty value is written so the key exists.
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "CGenTemplate=" & vbCrLf, True)
        ' The sample output folder is fixed and does not follow the install folder.
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "CGenOutdir=C:\temp" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "CGenProj=" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)

        ' These settings supply an editor to edit DSM/TEM/DOT/EXB files
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "[Browsing]" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "Editor=NOTEPAD.EXE" & vbCrLf, True)
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)

        My.Computer.FileSystem.WriteAllText(sCfgIniPath, "[Recent File List]" & vbCrLf, True)
        ' The section header is written with no entries.
        My.Computer.FileSystem.WriteAllText(sCfgIniPath, vbCrLf, True)
    End Sub

End Module
