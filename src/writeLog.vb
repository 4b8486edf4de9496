' Routes application messages to a log4net logger named after this module, with WriteSetupLog also
' alerting the user on errors.
Imports System.Reflection

Module writeLog
    Private log As log4net.ILog = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType)
    Public Sub WriteSetupLog(ByVal type As String, ByVal Msg As String, Optional ByVal FormName As String = "", Optional ByVal ProcedureName As String = "")
        Dim msgsText As String = ""
        msgsText = "Form \ Class Name :" & FormName & vbCrLf & "Procedure Name :" & ProcedureName & vbCrLf & "Error message  :" & Msg

        ' Only type "E" logs the text with form and procedure names and shows the raw message in a
        ' message box; other types log Msg at Info.
        If type = "E" Then
            log.Error(msgsText)
            MsgBox(Msg)
        Else
            log.Info(Msg)
        End If
    End Sub

    Public Sub WriteLog(ByVal Msg As String, Optional ByVal ProcedureName As String = "", Optional ByVal formName As String = "", Optional ByVal type As String = "I")
        Try

            ' Both branches log at Error level; type "I" writes only the message, others append
            ' form and procedure names.
            If type = "I" Then
                log.Error(Msg)
            Else
                log.Error(Msg & ". Form Name :" & formName & ". Procedure Name :" & ProcedureName)

            End If

        Catch ex As Exception
            log.Error("WriteLog Error" & ex.ToString)

        End Try

    End Sub
End Module
