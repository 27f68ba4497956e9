Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' The start: the licence check first, then the window, the scheduler engine or the batch file
''' named by the first argument.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        CheckPublicFolder()
        Dim xActivate As New AlraTro.clsActivate
        xActivate.Load()
        ' An unactivated copy is sent to the activation window only once its expiry date has
        ' passed, and Main then ends without opening anything else. A copy with no code that is
        ' still within its expiry date starts normally. ExpiredDate is evaluated even when a code
        ' is present, because And does not short-circuit.
        If xActivate.ActivationCode = "" And xActivate.ExpiredDate() < Today Then
            Application.Run(New frmActivate With {.Shutdown = True})
            Exit Sub
        End If

        ' Only the first argument is matched, and it is lower-cased first, so the switches ignore
        ' case. Any first argument that is not a switch is taken as the path of a batch file.
        Select Case If(args.Length = 0, "", args(0).ToLower)
            Case ""
                CheckHistory(True)
                Application.Run(New frmViewHistory)
            Case "/activate"
                Application.Run(New frmActivate)
            Case "/diagnosis"
                Application.Run(New frmDiagnosis)
            Case "/smtp"
                Application.Run(New frmSMTPSettings)
            Case "/parameters"
                Dim frmParms As New frmParameters
                ' This switch needs a second argument, the schedule file; args(1) is read without
                ' checking the length.
                frmParms.LoadScheduleFile(New ReportDocument, args(1))
                Application.Run(frmParms)
            Case "/service"
                SetTraceCommon("Service")
                NewTrace("Service")
                Dim Engine As New AlraTro.clsScheduleEngine With {.HistoryFile = SharedFolder() & "EngineHistory.xml"}
                Engine.StartTimer()
                ' The engine's timer runs until a line is read from the console, and only then is
                ' it stopped.
                Console.ReadLine()
                Engine.StopTimer()
            Case Else
                Dim Batch As New AlraTro.clsBatchFile
                Batch.LoadFile(args(0))
                Batch.ProcessCommand()
        End Select
    End Sub
End Module
