Imports System.IO

Public Class Form1
    Private Const START As String = "Start" ' Logfile
    Private Const RESTART As String = "Restart" ' Logfile

    ' Define a Sleep function with "stdcall" calling convention
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' The loop never exits, so Load never returns and the form is never shown; the process runs
    ''' until it is ended externally.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Invisible form
        Me.Visible = False

        ' Creates Logfile
        LogFileManagement(START)

        ' Loop
        Do
            ' Sleep for 1 second
            Sleep(1000)

            ' Restart Mivolix FP Mate application if it is not running
            If isMivolixFpMateRunning() = False Then
                ' Logfile
                LogFileManagement(RESTART)

                ' Restart
                Process.Start("MivolixFpMate.exe")
            End If

        Loop While True
    End Sub

    '''''' Verify if Mivolix FP Mate process exists ''''''
    Private Function isMivolixFpMateRunning() As Boolean
        Dim processList() As System.Diagnostics.Process
        Dim thisProcess As System.Diagnostics.Process
        Dim processName As String
        Dim result As Boolean = False

        ' ProcessName has no ".exe" extension, so the match below uses the bare name.
        processList = Process.GetProcesses()

        For Each thisProcess In processList
            ' Process name
            processName = thisProcess.ProcessName

            ' Verify if Mivolix FP Mate is running
            If processName = "MivolixFpMate" Then
                ' Return true
                result = True
                ' One matching instance is enough, however many are running.
                Exit For

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Size is checked before every write. Once the log reaches 1024000 bytes it becomes the .old
    ''' file, replacing any earlier one, so at most the current log and one older log exist.
    ''' </summary>
    Private Sub LogFileManagement(ByVal logInfo As String)
        Dim fullPath As String

        ' Log file name
        Dim logFileName As String = "ZalvaTixLog"
        Dim fileExtension As String = ".txt"

        ' Log file directory
        Dim directory As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        directory = directory + "\MIVOLIX\MivolixFpMate"

        ' Verify if directory exists
        If IO.Directory.Exists(directory) = False Then
            ' CreateDirectory also creates a missing MIVOLIX parent folder.
            IO.Directory.CreateDirectory(directory)
        End If

        ' A trailing separator lets the log and .old names be appended directly.
        directory = directory + "\"

        ' Full path
        fullPath = directory + logFileName + fileExtension

        ' Maximun log file size in bytes
        Dim logFileMaxSize As Long = 1024000

        ' Verify if file exists
        If System.IO.File.Exists(fullPath) = True Then

            ' Create a FileInfo object to get file information
            Dim fileInf As New System.IO.FileInfo(fullPath)

            ' Verify file size
            If fileInf.Length >= logFileMaxSize Then
                ' Log file size greater than maximun value
                ' Verify if .old file already exists
                If System.IO.File.Exists(directory + logFileName + ".old") = True Then
                    ' Delete .old file
                    Kill(directory + logFileName + ".old")
                End If

                ' Rename log file
                Rename(fullPath, directory + logFileName + ".old")

            End If
        End If

        ' Verify if file exists
        If System.IO.File.Exists(fullPath) = False Then
            ' Create file
            Dim sw As StreamWriter = File.CreateText(fullPath)

            ' Initial log file info
            sw.WriteLine("=============================================")
            ' The header is written only when the file is new, including right after a rotation.
            sw.WriteLine("====== MivolixFpMate Supervisor Log File ======")
            sw.WriteLine("====== File Created: " + DateTime.Now)
            sw.WriteLine("=============================================")

            ' Close file
            sw.Close()
        End If

        ' Any value other than START is logged as a restart.
        If logInfo = START Then
            ' Log start
            Dim sw As StreamWriter = File.AppendText(fullPath)

            ' start log info
            sw.WriteLine("*********************************************")
            sw.WriteLine("* MivolixFpMate Started: " + DateTime.Now)
            sw.WriteLine("*********************************************")

            ' Close file
            sw.Close()
        Else
            ' Log restart
            Dim sw As StreamWriter = File.AppendText(fullPath)

            ' Restart log info
            sw.WriteLine("- MivolixFpMate Restarted: " + DateTime.Now)
            sw.WriteLine("---------------------------------------------")

            ' Close file
            sw.Close()

        End If
    End Sub
End Class
