' Validates one scheduled task when the application starts. It takes the task name from the first
' command-line argument and logs a start entry. It then checks, in order, that the settings
' database file exists, that tblScheduleMain lists the task, that CheckEval returns True and that
' gblnEvalPeriodExpired is still False. Each failed check logs a reason, plus an end entry after
' the first, and sets e.Cancel, which stops the application from starting.
Imports ScheduleReporter

Namespace My
    
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            
            ' INITIALIZE
            gblnEvalPeriodExpired = False
            ' Index 0 is the executable path, so the task name is the first argument. With no
            ' argument the problem is logged and startup is cancelled.
            If Environment.GetCommandLineArgs().Length < 2 Then
                WriteToLog(0, "No task name was given on the command line.", "SCHEDULE", "Main", "")
                e.Cancel = True
                Exit Sub
            End If
            ' Kept in a global so each log entry below can name the task.
            gstrCurrentTaskName = Environment.GetCommandLineArgs(1)
            WriteToLog(0, "Schedule Start: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
            
            ' CHECK FOR SCHEDULER MAIN DATABASE
            If Len(Dir(CurrentPath("ARKADSettings.src", True))) = 0 Then
                WriteToLog(0, "Could not find the schedule information database.", "SCHEDULE", "Main", "")
                WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
                e.Cancel = True
                Exit Sub
            End If
            
            ' CHECK FOR TASK
            If Not HasData("Select [Task Name] from tblScheduleMain" _
            & " where [Task Name] = " & Quotes(gstrCurrentTaskName), _
            CurrentPath("ARKADSettings.src", True)) Then
                WriteToLog(0, "Could not find task info in schedlue database.", "SCHEDULE", "Main", "")
                WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
                e.Cancel = True
                Exit Sub
            End If
            
            ' CHECK EVAL
            If Not CheckEval() Then
                WriteToLog(0, "CheckEval method returned FALSE.", "SCHEDULE", "Main", "")
                WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
                e.Cancel = True
                Exit Sub
            End If
            
            ' CHECK EVALUATION PERIOD
            If gblnEvalPeriodExpired Then
                WriteToLog(0, "Eval period expired.", "SCHEDULE", "Main", "")
                WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
                e.Cancel = True
                Exit Sub
            End If
            
        End Sub    
    End Class
End Namespace
