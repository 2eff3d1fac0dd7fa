Imports System
Imports System.IO
Imports System.Xml

''' <summary>
''' A borderless 10x10 form that does all its work in Load and then ends the process.
''' </summary>
Public Class SingleClick
    '------------------------------------------------------------------------------
    ' Global Var Declarations
    '------------------------------------------------------------------------------
    Public OS64 As Boolean              ' boolean to check if system is running 32 or 64bit
    Public EnvAppData As String         ' path
    Public EnvTemp As String            ' path
    Public cmdMax As String             ' Max id (3dsmax, MAXDES)
    Public cmdBit As String             ' bit version (x86, x64)
    Public cmdSyncfg As String          ' syncfg file 
    Public SynCfgFile As String         ' syncfg file path
    Public CurInstDir As String         ' install path value
    Private wFile As StreamWriter       ' write to file class
    Private xLogFile As String          ' string log file path\name
    '------------------------------------------------------------------------------

    Private Sub SingleClick_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '------------------------------------------------------------------------------
        ' Main Processing Thread
        '------------------------------------------------------------------------------

        ' get os information
        GetSystemOS()

        ' set log file
        xLogFile = EnvTemp + "\SingleClickMax.log"

        ' read argument strings supplied by external process. if arguments pass then begin processing
        If GetArg() = True Then

            ' set and check if syncfg file is found
            SynCfgFile = EnvAppData + "\Autodesk\Synergy\" + cmdSyncfg

            ' start new logging
            CreateLogFile()
            LogHeader()

            ' start processing if syncfg file is found
            If My.Computer.FileSystem.FileExists(SynCfgFile) = True Then

                LogCurTask("Syncfg file found")

                ' check if product is installed and capture the install path
                GetMaxInstDir(cmdMax)

                ' Parses as (CurInstDir = "") = False. A missing registry key gives Nothing, which
                ' VB compares equal to "", so a missing key and an empty InstallDir both go to the
                ' error branch.
                If CurInstDir = "" = False Then

                    LogCurTask("InstallDir: " + CurInstDir)

                    ' The write comes first, and the read-back reloads the file from disk, so the
                    ' compare checks what was actually saved.
                    ModifyMaxApp(CurInstDir)

                    PerformMaxRead(CurInstDir)

                Else
                    LogCurTask("ERROR - Product is not installed (Installdir is invalid)")
                End If
            Else
                LogCurTask("ERROR - Syncfg file not found")
            End If
        End If
        ' processing finished, end app
        End
        '------------------------------------------------------------------------------
    End Sub

    '------------------------------------------------------------------------------
    ' Local Procedure
    '------------------------------------------------------------------------------
    Private Function GetArg() As Boolean
        ' read arguments supplied by external process and proceed if arguments are loaded
        If System.Environment.GetCommandLineArgs.Length = 4 Then
            ' Index 0 is the executable path, so a length of 4 means exactly three caller
            ' arguments.
            Dim cmdArgs() As String = System.Environment.GetCommandLineArgs
            cmdMax = cmdArgs(1)
            cmdBit = cmdArgs(2)
            cmdSyncfg = cmdArgs(3)
            Return True
        Else
            ' This can run before CreateLogFile, so the line is appended to the log without a
            ' header block.
            LogCurTask("ERROR - Invalid numbers of arguments supplied")
            Return False
        End If
    End Function

    '------------------------------------------------------------------------------
    ' Compares the syncfg file for max entries
    '------------------------------------------------------------------------------
    Private Sub PerformMaxRead(ByVal curInst As String)
        Dim spath As String
        Dim vPath As String
        ' InstallDir is joined as it is, so the paths match only if the stored value ends with a
        ' backslash.
        vPath = curInst + "3dsmax.exe"

        Dim xDoc As New XmlDocument()
        ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
        xDoc.XmlResolver = Nothing
        Try
            xDoc.Load(SynCfgFile)
            Dim xnode As XmlNode
            ' If the Application node is absent, xE is Nothing, and GetAttribute throws into the
            ' catch, which logs the message.
            xnode = xDoc.SelectSingleNode("SynHubConfig/Application[@Name='3ds Max']")
            Dim xE As XmlElement = CType(xnode, XmlElement)
            spath = xE.GetAttribute("ExecutablePath")

            If spath = vPath = True Then
                LogCurTask("XML File Compared Successfully")
            Else
                LogCurTask("XML File Compare Error")
            End If

        Catch ex As Exception
            LogCurTask("ERROR - " + ex.Message)
        End Try

    End Sub
    '------------------------------------------------------------------------------
    ' updates and saves max installation path
    '------------------------------------------------------------------------------
    Private Sub ModifyMaxApp(ByVal iPath As String)
        Dim nPath As String     ' new string value to add into syncfg file
        nPath = iPath + "3dsmax.exe"

        Dim xDoc As New XmlDocument()
        xDoc.XmlResolver = Nothing
        Try
            xDoc.Load(SynCfgFile)
            Dim xnode As XmlNode
            xnode = xDoc.SelectSingleNode("SynHubConfig/Application[@Name='3ds Max']")
            Dim xE As XmlElement = CType(xnode, XmlElement)
            xE.SetAttribute("ExecutablePath", nPath)
            ' Overwrites the config file in place with the changed attribute.
            xDoc.Save(SynCfgFile)
            LogCurTask("Max App XML File Modified")

        Catch ex As Exception
            LogCurTask("ERROR - " + ex.Message)
        End Try

    End Sub
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    ' Get max installation directory based for x32 and x64 operating systems
    '------------------------------------------------------------------------------
    Public Sub GetMaxInstDir(ByVal curMax As String)
        Dim max32 As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Autodesk\MaxType\15.0"
        Dim max64 As String = "HKEY_LOCAL_MACHINE\Software\Autodesk\MaxType\15.0"
        Dim mxType As String = "3dsMax"

        If curMax = "MAXDES" Then
            mxType = "3dsMaxDesign"
        End If
        ' Fills the placeholder with the product key. For example, MAXDES gives
        ' HKEY_LOCAL_MACHINE\Software\Autodesk\3dsMaxDesign\15.0; any other id gives 3dsMax.
        max32 = Replace(max32, "MaxType", mxType)
        max64 = Replace(max64, "MaxType", mxType)

        ' check if os is x64
        If OS64 = True Then
            ' check if bit version is x86 and read 32t registry
            ' else read64t registry
            If cmdBit = "x86" Then
                ' GetValue returns the "" default when the value is absent and Nothing when the
                ' key is absent.
                CurInstDir = CStr(My.Computer.Registry.GetValue(max32, "InstallDir", ""))
            Else
                ' The 64-bit view, so a 32-bit process is not redirected to Wow6432Node; a missing
                ' key gives Nothing here too.
                CurInstDir = CStr(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).OpenSubKey(Replace(max64, "HKEY_LOCAL_MACHINE\", ""))?.GetValue("InstallDir", ""))
            End If
        Else
            ' os is 32t so only read 32t version
            CurInstDir = CStr(My.Computer.Registry.GetValue(max64, "InstallDir", ""))
        End If
        '------------------------------------------------------------------------------

    End Sub

    '------------------------------------------------------------------------------
    ' Get system os bit version
    '------------------------------------------------------------------------------
    Public Sub GetSystemOS()
        ' The operating system's pointer size, 4 or 8, also when this process runs as 32-bit.
        Dim chk32Os As Integer = If(Environment.Is64BitOperatingSystem, 8, 4)
        OS64 = False
        Select Case chk32Os
            Case 4
                OS64 = False
            Case 8
                OS64 = True
            Case Else
                End
        End Select
        ' CommonApplicationData is the machine-wide data folder, not the user's roaming one.
        EnvAppData = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        EnvTemp = My.Computer.FileSystem.SpecialDirectories.Temp
    End Sub
    '------------------------------------------------------------------------------

    '------------------------------------------------------------------------------
    ' Write Logfile 
    '------------------------------------------------------------------------------
    Private Sub LogHeader()
        LogCurTask("****ARGUMENTS****")
        LogCurTask("Version: " + Application.ProductVersion)
        LogCurTask("Max: " + cmdMax)
        LogCurTask("Bit: " + cmdBit)
        LogCurTask("SynCfg File: " + cmdSyncfg)
        LogCurTask("****STATUS****")
        LogCurTask("SynCfg Path: " + SynCfgFile)
        ' & turns the Boolean into "True" or "False", whereas + would try to treat the text as a
        ' number.
        LogCurTask("OS 64bit: " & OS64)

    End Sub
    '------------------------------------------------------------------------------
    Public Sub CreateLogFile()
        ' start new log with current timestamp and version of system
        wFile = My.Computer.FileSystem.OpenTextFileWriter(xLogFile, True, System.Text.Encoding.Default)

        wFile.WriteLine("-----------------------------------")
        wFile.WriteLine("Log started : " & System.DateTime.Now.Date & " - " & GetCurTime())
        wFile.WriteLine("-----------------------------------")

        wFile.Close()
        wFile = Nothing

    End Sub

    '------------------------------------------------------------------------------
    Public Sub LogCurTask(ByVal curTask As String)
        ' The log is opened, appended and closed on every line, so each line is on disk before End
        ' stops the process without normal form shutdown.
        wFile = My.Computer.FileSystem.OpenTextFileWriter(xLogFile, True, System.Text.Encoding.Default)
        wFile.Write(GetCurTime())
        wFile.WriteLine(" - " + curTask)

        wFile.Close()
        wFile = Nothing

    End Sub

    '------------------------------------------------------------------------------
    Private Function GetCurTime() As String
        ' Minutes are not zero-padded, so 9:05 is logged as "9:5".
        Return CStr(System.DateTime.Now.Hour) + ":" + CStr(System.DateTime.Now.Minute)
    End Function
    '------------------------------------------------------------------------------
End Class
